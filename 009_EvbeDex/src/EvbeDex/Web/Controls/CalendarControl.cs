/*
 * Renders a month calendar as a table: a header row with previous and next links around the month
 * title, a row of day names, then six weeks of day cells. Each day cell and each arrow is a
 * postback link whose argument is one letter followed by a date in invariant yyyyMMdd form.
 * RaisePostBackEvent parses that argument back, moves VisibleMonth and, for a day, sets
 * SelectedDate and raises DateSelect. All settings live in view state, so the shown month and the
 * selection survive postbacks, and VisibleMonth follows SelectedDate until it has been set itself.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Month calendar. Clicking a day posts back, sets SelectedDate and raises DateSelect; the
    /// arrows post back to show the previous or next month.
    /// </summary>
    [DefaultEvent("DateSelect"), ToolboxData("<{0}:CalendarControl runat=server />")]
    public class CalendarControl : WebControl, IPostBackEventHandler
    {
        /// <summary>
        /// Raised only for day clicks, after SelectedDate has already been updated; month
        /// navigation does not raise it.
        /// </summary>
        public event EventHandler DateSelect;

        /// <summary>
        /// The outer element is the table itself, so RenderContents writes the rows directly inside
        /// it.
        /// </summary>
        public CalendarControl() : base(HtmlTextWriterTag.Table)
        {
        }

        /// <summary>
        /// Folder holding prev.gif and next.gif.
        /// </summary>
        public string ImagesPath
        {
            // The image name is appended with no separator, so the path needs a trailing slash:
            // "images/" gives "images/prev.gif", while "images" would give "imagesprev.gif". When
            // empty, the arrows are rendered as text.
            get { return (string)ViewState["ImagesPath"] ?? string.Empty; }
            set { ViewState["ImagesPath"] = value; }
        }

        /// <summary>
        /// Seven day names, Sunday first; the culture's short names when not set.
        /// </summary>
        public string[] DayHeaders
        {
            // The culture fallback is read on each access and never stored in view state;
            // rendering trims each name and leaves a header empty when the array has fewer than
            // seven entries.
            get { return (string[])ViewState["DayHeaders"] ?? CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedDayNames; }
            set { ViewState["DayHeaders"] = value; }
        }

        public DateTime SelectedDate
        {
            // Unset means today; the setter keeps only the date part, so the equality test against
            // midnight day values in RenderContents can match.
            get { return ViewState["SelectedDate"] == null ? DateTime.Today : (DateTime)ViewState["SelectedDate"]; }
            set { ViewState["SelectedDate"] = value.Date; }
        }

        /// <summary>
        /// First day of the month shown.
        /// </summary>
        public DateTime VisibleMonth
        {
            get
            {
                // Normalised to the first of the month on both read and write; for example, a
                // selected date on the 17th yields the 1st of that month.
                DateTime d = ViewState["VisibleMonth"] == null ? SelectedDate : (DateTime)ViewState["VisibleMonth"];
                return new DateTime(d.Year, d.Month, 1);
            }
            set { ViewState["VisibleMonth"] = new DateTime(value.Year, value.Month, 1); }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            // The default class is added only when no CssClass is set; the base call then writes
            // CssClass and the other attributes.
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "Calendar");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            DateTime month = VisibleMonth;
            writer.RenderBeginTag(HtmlTextWriterTag.Tr);
            // The argument is "m" plus the first of the previous month, always nine characters;
            // AddMonths rolls January back to December of the year before.
            RenderLink(writer, "m" + month.AddMonths(-1).ToString("yyyyMMdd", CultureInfo.InvariantCulture), "prev.gif", "&lt;");
            // Five columns plus the two arrow cells span the seven day columns.
            writer.AddAttribute(HtmlTextWriterAttribute.Colspan, "5");
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "CalendarTitle");
            writer.RenderBeginTag(HtmlTextWriterTag.Td);
            writer.WriteEncodedText(month.ToString("MMMM yyyy", CultureInfo.CurrentCulture));
            writer.RenderEndTag();
            RenderLink(writer, "m" + month.AddMonths(1).ToString("yyyyMMdd", CultureInfo.InvariantCulture), "next.gif", "&gt;");
            writer.RenderEndTag();

            writer.RenderBeginTag(HtmlTextWriterTag.Tr);
            string[] days = DayHeaders;
            for (int i = 0; i < 7; i++)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Th);
                writer.WriteEncodedText(i < days.Length ? days[i].Trim() : string.Empty);
                writer.RenderEndTag();
            }
            writer.RenderEndTag();

            // Six weeks from the Sunday on or before the first of the month cover every month.
            DateTime day = month.AddDays(-(int)month.DayOfWeek);
            // A month starting on a Wednesday (DayOfWeek 3) begins the grid three days earlier;
            // all 42 cells are always written, so trailing days of the next month also appear.
            for (int week = 0; week < 6; week++)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Tr);
                for (int i = 0; i < 7; i++, day = day.AddDays(1))
                {
                    // Days outside the shown month get OtherMonth even when they are the selected
                    // date.
                    string css = day.Month != month.Month ? "OtherMonth" : (day == SelectedDate ? "Selected" : "Day");
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, css);
                    writer.RenderBeginTag(HtmlTextWriterTag.Td);
                    // Adjacent-month days post "d" too, so clicking one both selects it and moves
                    // the view to its month.
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:" + Page.ClientScript.GetPostBackEventReference(this, "d" + day.ToString("yyyyMMdd", CultureInfo.InvariantCulture)));
                    writer.RenderBeginTag(HtmlTextWriterTag.A);
                    writer.Write(day.Day);
                    writer.RenderEndTag();
                    writer.RenderEndTag();
                }
                writer.RenderEndTag();
            }
        }

        /// <summary>
        /// Writes one cell holding a postback link; the image gets an empty alt, and the text
        /// fallback is written raw because the callers pass it already entity-encoded.
        /// </summary>
        private void RenderLink(HtmlTextWriter writer, string argument, string image, string text)
        {
            writer.RenderBeginTag(HtmlTextWriterTag.Td);
            writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:" + Page.ClientScript.GetPostBackEventReference(this, argument));
            writer.RenderBeginTag(HtmlTextWriterTag.A);
            if (ImagesPath.Length > 0)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Src, ImagesPath + image);
                writer.AddAttribute(HtmlTextWriterAttribute.Alt, "");
                writer.RenderBeginTag(HtmlTextWriterTag.Img);
                writer.RenderEndTag();
            }
            else
                writer.Write(text);
            writer.RenderEndTag();
            writer.RenderEndTag();
        }

        /// <summary>
        /// "dyyyyMMdd" selects a day, "myyyyMMdd" shows that date's month.
        /// </summary>
        public void RaisePostBackEvent(string eventArgument)
        {
            DateTime date;
            // A null argument, one whose length is not nine, or one with an unparseable date is
            // ignored silently; the first character is not checked here, so any prefix other than
            // 'd' acts like month navigation.
            if (eventArgument == null || eventArgument.Length != 9 ||
                !DateTime.TryParseExact(eventArgument.Substring(1), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                return;
            // Set before the branch so both argument kinds move the view; the setter reduces the
            // date to the first of its month.
            VisibleMonth = date;
            if (eventArgument[0] == 'd')
            {
                SelectedDate = date;
                if (DateSelect != null)
                    DateSelect(this, EventArgs.Empty);
            }
        }
    }
}
