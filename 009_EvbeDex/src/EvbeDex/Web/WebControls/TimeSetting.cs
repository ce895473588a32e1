/*
 * A span control with two browser time inputs that edit a start time and an end time kept in view
 * state. Rendering writes each input through DatePicker with the HH:mm format, under names built
 * from UniqueID. LoadPostData reads the same two names back and parses each into today's date at
 * the posted time. OnPreRender registers the control for post data, so LoadPostData runs even
 * though no posted field is named by the UniqueID alone.
 */
using System;
using System.Collections.Specialized;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.WebControls
{
    /// <summary>
    /// Setting for a time span within a day: a start and an end time, each a browser time input.
    /// The times are given as today's date at that time.
    /// </summary>
    [ToolboxData("<{0}:TimeSetting runat=server />")]
    public class TimeSetting : WebControl, IPostBackDataHandler
    {
        /// <summary>
        /// The same format writes and parses the inputs, so for example 14:30 round-trips.
        /// </summary>
        private const string TimeFormat = "HH:mm";

        public TimeSetting() : base(HtmlTextWriterTag.Span)
        {
        }

        public DateTime? StartTime
        {
            get { return (DateTime?)ViewState["StartTime"]; }
            set { ViewState["StartTime"] = value; }
        }

        public DateTime? EndTime
        {
            get { return (DateTime?)ViewState["EndTime"]; }
            set { ViewState["EndTime"] = value; }
        }

        private static DateTime? ParseTime(string text)
        {
            DateTime? time = DatePicker.Parse(text, TimeFormat);
            // "09:15" becomes today at 09:15. When Parse gives no value the result is null, which
            // clears the time.
            return time.HasValue ? DateTime.Today.Add(time.Value.TimeOfDay) : (DateTime?)null;
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page != null)
                Page.RegisterRequiresPostBack(this);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            // The default class applies only when no CssClass is set.
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "TimeSetting");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            DatePicker.RenderInput(writer, "time", UniqueID + "$start", StartTime, TimeFormat);
            writer.Write(" - ");
            DatePicker.RenderInput(writer, "time", UniqueID + "$end", EndTime, TimeFormat);
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            // A field missing from the post leaves its time unchanged. A field that is present is
            // always parsed, so unparsable text sets the time to null.
            if (postCollection[UniqueID + "$start"] != null)
                StartTime = ParseTime(postCollection[UniqueID + "$start"]);
            if (postCollection[UniqueID + "$end"] != null)
                EndTime = ParseTime(postCollection[UniqueID + "$end"]);
            // Returning false means RaisePostDataChangedEvent never runs, and the control raises
            // no change event.
            return false;
        }

        public void RaisePostDataChangedEvent()
        {
        }
    }
}
