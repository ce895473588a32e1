/*
 * Turns the inherited single-line box into a text area, five rows by forty columns, in the
 * constructor; Rows reads and writes the box's own row count directly.
 */
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A TextSetting whose box takes several lines
    /// </summary>
    [ToolboxData("<{0}:MultiLineTextSetting runat=\"server\" />")]
    public class MultiLineTextSetting : TextSetting
    {
        public MultiLineTextSetting()
            : base()
        {
            TextBox.TextMode = TextBoxMode.MultiLine;
            TextBox.Rows = 5;
            Columns = 40;
        }

        /// <summary>
        /// DefaultValue(5) matches the five rows set in the constructor, so both must change
        /// together.
        /// </summary>
        [Bindable(true), DefaultValue(5), Category("Appearance")]
        public int Rows
        {
            get { return TextBox.Rows; }
            set { TextBox.Rows = value; }
        }
    }
}
