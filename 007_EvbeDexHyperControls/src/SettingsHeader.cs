using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A heading row across a SettingsContainer. Its text is the global resource LabelResourceID,
    /// which may start with "@" or "~" as for the settings' labels.
    /// </summary>
    [ToolboxData("<{0}:SettingsHeader runat=\"server\" />")]
    public class SettingsHeader : TableRow
    {
        private TableCell cell = new TableCell();

        [Bindable(true), DefaultValue(""), Category("Appearance")]
        public string LabelResourceID { get; set; }

        public bool ShowLabelColumn = true;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            cell.ID = this.ID + "_Header";
            cell.CssClass = "SettingsHeader";
            Controls.Add(cell);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            if (LabelResourceID.HasValue())
                cell.Text = ResourceManager.GetGlobalResourceString(LabelResourceID.StartsWith("~") ? LabelResourceID.Substring(1) : LabelResourceID);
            // The heading spans the label and setting cells.
            cell.ColumnSpan = ShowLabelColumn ? 2 : 1;
            base.Render(writer);
        }
    }
}
