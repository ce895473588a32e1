/*
 * Renders a span with one or two HTML date inputs, named from UniqueID plus "$start" and "$end".
 * Their values use the yyyy-MM-dd format in the invariant culture. StartDate and EndDate live in
 * view state, and Date is another name for StartDate. Registering in OnPreRender makes the page
 * call LoadPostData on the next postback, which parses the posted fields back into the two dates.
 */
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.WebControls
{
    /// <summary>
    /// Date entry: one date box (SingleDate, the value is Date) or two (DateRange, StartDate and
    /// EndDate), using the browser's date input. The posted values are read back on postback.
    /// </summary>
    [ToolboxData("<{0}:DatePicker runat=server />")]
    public class DatePicker : WebControl, IPostBackDataHandler
    {
        public enum Modes
        {
            SingleDate,
            DateRange
        }

        /// <summary>
        /// This is the value format a browser date input sends and accepts, whatever the server's
        /// culture is.
        /// </summary>
        internal const string DateFormat = "yyyy-MM-dd";

        public DatePicker() : base(HtmlTextWriterTag.Span)
        {
        }

        public Modes Mode
        {
            // SingleDate applies until Mode is set.
            get { return ViewState["Mode"] == null ? Modes.SingleDate : (Modes)ViewState["Mode"]; }
            set { ViewState["Mode"] = value; }
        }

        public DateTime? StartDate
        {
            // A missing view state entry casts to a null DateTime?.
            get { return (DateTime?)ViewState["StartDate"]; }
            set { ViewState["StartDate"] = value; }
        }

        public DateTime? EndDate
        {
            get { return (DateTime?)ViewState["EndDate"]; }
            set { ViewState["EndDate"] = value; }
        }

        /// <summary>
        /// The single date; the same value as StartDate.
        /// </summary>
        public DateTime? Date
        {
            get { return StartDate; }
            set { StartDate = value; }
        }

        internal static DateTime? Parse(string text, string format)
        {
            DateTime value;
            // Only surrounding whitespace is forgiven. Any other format, and the empty value a
            // cleared box posts, gives null.
            if (DateTime.TryParseExact((text ?? string.Empty).Trim(), format, CultureInfo.InvariantCulture, DateTimeStyles.None, out value))
                return value;
            return null;
        }

        internal static void RenderInput(HtmlTextWriter writer, string type, string name, DateTime? value, string format)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, type);
            writer.AddAttribute(HtmlTextWriterAttribute.Name, name);
            // The name keeps the "$" so LoadPostData can find the field by UniqueID, while the id
            // uses "_" instead.
            writer.AddAttribute(HtmlTextWriterAttribute.Id, name.Replace('$', '_'));
            writer.AddAttribute(HtmlTextWriterAttribute.Value, value.HasValue ? value.Value.ToString(format, CultureInfo.InvariantCulture) : string.Empty);
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page != null)
                Page.RegisterRequiresPostBack(this);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            // The default class is used only when no CssClass was set.
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "DatePicker");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            RenderInput(writer, "date", UniqueID + "$start", StartDate, DateFormat);
            if (Mode == Modes.DateRange)
            {
                writer.Write(" - ");
                RenderInput(writer, "date", UniqueID + "$end", EndDate, DateFormat);
            }
        }

        public virtual bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            // A missing field leaves the stored date unchanged, as for "$end" in SingleDate mode.
            // A posted but empty field clears the date.
            if (postCollection[UniqueID + "$start"] != null)
                StartDate = Parse(postCollection[UniqueID + "$start"], DateFormat);
            if (postCollection[UniqueID + "$end"] != null)
                EndDate = Parse(postCollection[UniqueID + "$end"], DateFormat);
            // Returning false means RaisePostDataChangedEvent is never called, so no change event
            // is raised.
            return false;
        }

        public virtual void RaisePostDataChangedEvent()
        {
        }
    }
}
