/*
 * Sets up Telerik date, time and date-time pickers and calendars with one shared look. Each Setup
 * overload registers the common "Telerik" CSS file, points the popup button images at the calendar
 * image folder of the page's theme, turns off the embedded Telerik skins in favour of the
 * "EvbeDex" skin, and wires the popup buttons to the client-side CalendarPopup script. The
 * overloads that show dates pass their embedded calendar to SetupCalendar, which applies the same
 * skin and images and blanks the navigation texts. EditorDownlevel reports whether the current
 * request comes from an iPhone, iPod or iPad.
 */
using System;
using Telerik.Web.UI;
using EvbeDex.Web;
using EvbeDex.Web.HttpHandlers;
using System.Web;

namespace SSWeb.HelperClasses
{
    public class STRadHelper
    {
        /// <summary>
        /// Returns true when the user agent of HttpContext.Current's request contains "iPhone",
        /// "iPod" or "iPad"; the match is case-sensitive and needs a live request.
        /// </summary>
        public static bool EditorDownlevel(System.Web.HttpBrowserCapabilities a)
        {
            if (HttpContext.Current.Request.UserAgent.Contains("iPhone") || HttpContext.Current.Request.UserAgent.Contains("iPod") || HttpContext.Current.Request.UserAgent.Contains("iPad"))
            {
                return true;
            }

            return false;
        }

        public static void Setup(RadDateTimePicker dtpick, System.Web.UI.Page thePage)
        {
            CommonCssHandler.RegisterCommonCssFile(thePage, "Telerik");
            // The image folder is the virtual skin path followed by the page theme, so theme
            // "Default" gives VirtualSkinPath + "Default/Controls/Calendar/Img/".
            string SkinDirectory = WebPath.VirtualSkinPath + thePage.Theme + "/Controls/Calendar/Img/";

            dtpick.DatePopupButton.ImageUrl = SkinDirectory + "calendar.gif";
            dtpick.DatePopupButton.HoverImageUrl = SkinDirectory + "calendar.gif";
            dtpick.TimePopupButton.ImageUrl = SkinDirectory + "clock.gif";
            dtpick.TimePopupButton.HoverImageUrl = SkinDirectory + "clock.gif";
            RadCalendar CAL = dtpick.Calendar;
            // SetupCalendar sets the row header image, and row headers are switched off right
            // after it.
            SetupCalendar(CAL, thePage);
            CAL.ShowRowHeaders = false;

            // Only dates from 1 Jan 1900 to 1 Jan 2100 can be picked.
            dtpick.MinDate = new System.DateTime(1900, 1, 1);
            dtpick.MaxDate = new System.DateTime(2100, 1, 1);

            // The time list runs from 07:00 toward 19:00 in 15-minute steps, shown four to a row
            // in a 250px popup.
            dtpick.TimeView.StartTime = new System.TimeSpan(7, 0, 0);
            dtpick.TimeView.EndTime = new System.TimeSpan(19, 0, 0);
            dtpick.TimeView.Interval = new System.TimeSpan(0, 15, 0);
            dtpick.TimeView.Columns = 4;
            dtpick.TimeView.Width = new System.Web.UI.WebControls.Unit("250px");
            dtpick.EnableEmbeddedBaseStylesheet = false;
            // Embedded Telerik skins and base styles are turned off so the "EvbeDex" skin
            // from the common Telerik CSS applies alone.
            dtpick.EnableEmbeddedSkins = false;
            dtpick.Skin = "EvbeDex"; 
            dtpick.CssClass = "DateTimePickerOverride";

            // Each button calls CalendarPopup with the client object found by $find and a mode
            // string, "cal" for the date button and "time" for the clock button; the click handler
            // returns the script's result, so a false result cancels the button's default action.
            dtpick.DatePopupButton.Attributes.Add("onclick", string.Format("return CalendarPopup($find('{0}'),'{1}');", dtpick.ClientID, "cal"));
            dtpick.TimePopupButton.Attributes.Add("onclick", string.Format("return CalendarPopup($find('{0}'),'{1}');", dtpick.ClientID, "time"));
        }

        /// <summary>
        /// Time-only picker: it has no calendar, so SetupCalendar is not called, and it gets its
        /// own CSS class, TimePickerOverride.
        /// </summary>
        public static void Setup(RadTimePicker dtpick, System.Web.UI.Page thePage)
        {
            CommonCssHandler.RegisterCommonCssFile(thePage, "Telerik");
            string SkinDirectory = WebPath.VirtualSkinPath + thePage.Theme + "/Controls/Calendar/Img/";

            dtpick.TimePopupButton.ImageUrl = SkinDirectory + "clock.gif";
            dtpick.TimePopupButton.HoverImageUrl = SkinDirectory + "clock.gif";
            dtpick.MinDate = new System.DateTime(1900, 1, 1);
            dtpick.MaxDate = new System.DateTime(2100, 1, 1);
            dtpick.EnableEmbeddedBaseStylesheet = false;
            dtpick.EnableEmbeddedSkins = false;
            dtpick.Skin = "EvbeDex";
            dtpick.CssClass = "TimePickerOverride";
            RadTimeView TV = dtpick.TimeView;
            TV.StartTime = new System.TimeSpan(7, 0, 0);
            TV.EndTime = new System.TimeSpan(19, 0, 0);
            TV.Interval = new System.TimeSpan(0, 15, 0);
            TV.Columns = 4;
            TV.Width = new System.Web.UI.WebControls.Unit("250px");
            
            dtpick.TimePopupButton.Attributes.Add("onclick", string.Format("return CalendarPopup($find('{0}'),'{1}');", dtpick.ClientID, "time"));
        }

        public static void Setup(RadDatePicker dtpick, System.Web.UI.Page thePage)
        {
            // Shadows are turned off on both the picker and its embedded calendar.
            dtpick.EnableShadows = false;
            dtpick.Calendar.EnableShadows = false;

            CommonCssHandler.RegisterCommonCssFile(thePage, "Telerik");
            string SkinDirectory = WebPath.VirtualSkinPath + thePage.Theme + "/Controls/Calendar/Img/";

            // A new CultureInfo with the current culture's name is writable, unlike the current
            // culture itself, which may be read-only; this lets its calendar be set to Gregorian
            // so that cultures whose default calendar differs still pick Gregorian dates.
            System.Globalization.GregorianCalendar gc = new System.Globalization.GregorianCalendar();
            System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name);
            ci.DateTimeFormat.Calendar = gc;
            dtpick.Culture = ci;

            dtpick.DatePopupButton.ImageUrl = SkinDirectory + "calendar.gif";
            dtpick.DatePopupButton.HoverImageUrl = SkinDirectory + "calendar.gif";
            dtpick.Calendar.ShowRowHeaders = false;

            SetupCalendar(dtpick.Calendar, thePage);

            dtpick.EnableEmbeddedBaseStylesheet = false;
            dtpick.EnableEmbeddedSkins = false;
            dtpick.Skin = "EvbeDex";
            dtpick.CssClass = "DatePickerOverride";

            dtpick.DatePopupButton.Attributes.Add("onclick", string.Format("return CalendarPopup($find('{0}'),'{1}');", dtpick.ClientID, "cal"));
        }

        /// <summary>
        /// Also registers the Telerik CSS itself, so it can be called on a standalone calendar as
        /// well as from the Setup overloads.
        /// </summary>
        public static void SetupCalendar(RadCalendar calendar, System.Web.UI.Page thePage)
        {
            calendar.EnableShadows = false;

            string SkinDirectory = WebPath.VirtualSkinPath + thePage.Theme + "/Controls/Calendar/Img/";

            CommonCssHandler.RegisterCommonCssFile(thePage, "Telerik");
            
            calendar.Skin = "EvbeDex";
            calendar.EnableEmbeddedSkins = false;
            calendar.RowHeaderImage = SkinDirectory + "right.gif";
            calendar.ViewSelectorImage = SkinDirectory + "right2.gif";
            // All four navigation texts are set to empty strings, so the links show no text of
            // their own.
            calendar.FastNavigationNextText = "";
            calendar.FastNavigationPrevText = "";
            calendar.NavigationNextText = "";
            calendar.NavigationPrevText = "";
        }
    }
}
