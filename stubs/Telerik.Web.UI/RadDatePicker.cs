// Stand-in for Telerik.Web.UI.RadDatePicker, RadDateTimePicker, RadTimePicker, RadCalendar and
// RadTimeView (outside assembly Telerik.Web.UI), written from the callers in this tree. Each picker
// renders an HTML date/time input (the browser gives the popup) and reads the posted value back into
// SelectedDate; the time picker offers the times of its TimeView as a list.
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    /// <summary>
    /// Renders each picker as a single HTML5 input of type date, datetime-local or time, and the
    /// browser draws the popup. Culture, Skin, the shadow and stylesheet switches, DatePopupButton
    /// and the Calendar settings are kept but never rendered, unlike Telerik, which draws its own
    /// skinned input, popup button and calendar.
    /// </summary>
    public class RadDatePicker : WebControl, IPostBackDataHandler
    {
        private readonly PopupButton _datePopupButton = new PopupButton();
        private readonly RadCalendar _calendar = new RadCalendar();

        public RadDatePicker() : base(HtmlTextWriterTag.Input)
        {
            MinDate = new DateTime(1980, 1, 1);
            MaxDate = new DateTime(2099, 12, 31);
            Culture = CultureInfo.CurrentCulture;
        }

        public DateTime? SelectedDate
        {
            get { return (DateTime?)ViewState["SelectedDate"]; }
            set { ViewState["SelectedDate"] = value; }
        }

        public DateTime MinDate { get; set; }

        public DateTime MaxDate { get; set; }

        public CultureInfo Culture { get; set; }

        /// <summary>Not rendered: the browser's own picker opens from the input.</summary>
        public PopupButton DatePopupButton
        {
            get { return _datePopupButton; }
        }

        public RadCalendar Calendar
        {
            get { return _calendar; }
        }

        public string Skin { get; set; }

        public bool EnableEmbeddedSkins { get; set; }

        public bool EnableEmbeddedBaseStylesheet { get; set; }

        public bool EnableShadows { get; set; }

        protected virtual string InputType
        {
            get { return "date"; }
        }

        protected virtual string ValueFormat
        {
            get { return "yyyy-MM-dd"; }
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string text = postCollection[postDataKey];
            if (text == null)
                return false;
            DateTime? old = SelectedDate;
            DateTime value;
            if (text.Trim().Length == 0)
                SelectedDate = null;
            else if (DateTime.TryParseExact(text.Trim(), new[] { ValueFormat, ValueFormat.Replace(":mm", ":mm:ss") }, CultureInfo.InvariantCulture, DateTimeStyles.None, out value))
                SelectedDate = FromPosted(value, old);
            return old != SelectedDate;
        }

        /// <summary>
        /// Empty here, so no SelectedDateChanged event follows a changed post, unlike Telerik,
        /// which raises it.
        /// </summary>
        public void RaisePostDataChangedEvent()
        {
        }

        /// <summary>Turns the posted value into the new selected date.</summary>
        protected virtual DateTime FromPosted(DateTime posted, DateTime? old)
        {
            return posted;
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, InputType);
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            if (SelectedDate.HasValue)
                writer.AddAttribute(HtmlTextWriterAttribute.Value, SelectedDate.Value.ToString(ValueFormat, CultureInfo.InvariantCulture));
            AddRangeAttributes(writer);
            base.AddAttributesToRender(writer);
        }

        protected virtual void AddRangeAttributes(HtmlTextWriter writer)
        {
            writer.AddAttribute("min", MinDate.ToString(ValueFormat, CultureInfo.InvariantCulture));
            writer.AddAttribute("max", MaxDate.ToString(ValueFormat, CultureInfo.InvariantCulture));
        }
    }

    public class RadDateTimePicker : RadDatePicker
    {
        private readonly PopupButton _timePopupButton = new PopupButton();
        private readonly RadTimeView _timeView = new RadTimeView();

        /// <summary>Not rendered: the browser's own picker opens from the input.</summary>
        public PopupButton TimePopupButton
        {
            get { return _timePopupButton; }
        }

        public RadTimeView TimeView
        {
            get { return _timeView; }
        }

        protected override string InputType
        {
            get { return "datetime-local"; }
        }

        protected override string ValueFormat
        {
            get { return "yyyy-MM-dd'T'HH:mm"; }
        }
    }

    public class RadTimePicker : RadDateTimePicker
    {
        protected override string InputType
        {
            get { return "time"; }
        }

        protected override string ValueFormat
        {
            get { return "HH:mm"; }
        }

        /// <summary>The posted time keeps the date of the old value, or today.</summary>
        protected override DateTime FromPosted(DateTime posted, DateTime? old)
        {
            return (old.HasValue ? old.Value.Date : DateTime.Today).Add(posted.TimeOfDay);
        }

        protected override void AddRangeAttributes(HtmlTextWriter writer)
        {
            writer.AddAttribute("step", ((int)TimeView.Interval.TotalSeconds).ToString());
            writer.AddAttribute("list", ClientID + "_times");
        }

        protected override void Render(HtmlTextWriter writer)
        {
            base.Render(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID + "_times");
            writer.RenderBeginTag("datalist");
            if (TimeView.Interval > TimeSpan.Zero)
                for (TimeSpan t = TimeView.StartTime; t <= TimeView.EndTime; t = t.Add(TimeView.Interval))
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, DateTime.Today.Add(t).ToString(ValueFormat, CultureInfo.InvariantCulture));
                    writer.RenderBeginTag(HtmlTextWriterTag.Option);
                    writer.RenderEndTag();
                }
            writer.RenderEndTag();
        }
    }

    /// <summary>A picker's popup button: its images and attributes.</summary>
    public class PopupButton : Image
    {
        public string HoverImageUrl { get; set; }
    }

    /// <summary>The look of a picker's calendar; the browser's picker draws it.</summary>
    public class RadCalendar
    {
        public bool ShowRowHeaders { get; set; }

        public bool EnableShadows { get; set; }

        public string Skin { get; set; }

        public bool EnableEmbeddedSkins { get; set; }

        public string RowHeaderImage { get; set; }

        public string ViewSelectorImage { get; set; }

        public string FastNavigationNextText { get; set; }

        public string FastNavigationPrevText { get; set; }

        public string NavigationNextText { get; set; }

        public string NavigationPrevText { get; set; }
    }

    /// <summary>The times a time picker offers: StartTime to EndTime in steps of Interval.</summary>
    public class RadTimeView
    {
        public RadTimeView()
        {
            StartTime = TimeSpan.Zero;
            EndTime = new TimeSpan(23, 59, 0);
            Interval = TimeSpan.FromHours(1);
        }

        public TimeSpan StartTime { get; set; }

        public TimeSpan EndTime { get; set; }

        public TimeSpan Interval { get; set; }

        /// <summary>
        /// Columns and Width are not rendered: the time picker lists its times in a browser
        /// datalist, not in Telerik's table of that many columns.
        /// </summary>
        public int Columns { get; set; }

        public Unit Width { get; set; }
    }
}
