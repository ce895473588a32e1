using System;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Date entry box; the browser's date picker pops up from it.
    /// </summary>
    [ToolboxData("<{0}:PopupCalendar runat=server />")]
    public class PopupCalendar : TextBox
    {
        public PopupCalendar()
        {
            TextMode = TextBoxMode.Date;
        }

        /// <summary>
        /// The entered date, null when the box is empty or holds no valid date.
        /// </summary>
        public DateTime? SelectedDate
        {
            get
            {
                DateTime date;
                if (DateTime.TryParseExact(Text, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                    return date;
                return null;
            }
            set { Text = value.HasValue ? value.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : string.Empty; }
        }

        /// <summary>
        /// Mono's TextBox writes neither type nor value in the Date mode.
        /// </summary>
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "date");
            writer.AddAttribute(HtmlTextWriterAttribute.Value, Text);
            base.AddAttributesToRender(writer);
        }
    }
}
