/*
 * Describes one HyperGrid column as a set of public fields: width limits, visibility, header and
 * footer text, the bound field and its format, empty-value dash, CSS and sort orders.
 * RenderedString builds a cell's text from a data item. The JavaScript hooks return empty strings
 * here and are virtual so subclasses can emit script. The EnableSorting overloads and AutoSort
 * fill the three sort-order strings and the SortingEnabled flag. CleanUrl resolves "~/" paths for
 * subclasses that render links.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.Text;
using System.Web.Compilation;
using System.Web.UI.HtmlControls;

namespace EvbeDex.HyperControls
{
    public class HGDataColumn
    {
        public HyperGrid HGGrid = null;
        [Obsolete("Replace with MinWidth and MaxWidth")]
        public System.Web.UI.WebControls.Unit DesiredWidth = new Unit(100.0d, UnitType.Pixel);
        public System.Web.UI.WebControls.Unit MinWidth = new Unit(100.0d, UnitType.Pixel);
        public System.Web.UI.WebControls.Unit MaxWidth = new Unit(0d, UnitType.Pixel);
        public bool LockedWidth = false;
        public bool Visible = true;
        public bool HtmlEncode = false;

        public string HeaderText = String.Empty;
        public string FooterText = String.Empty;

        public string DataField = String.Empty;
        public string DataFormatString = null;
        public bool DashOnEmpty = false;
        public string DashString = "-";

        public string CssClass = String.Empty;

        public bool NoWrap = false;

        public bool SortingEnabled = false;
        public bool InsertWBRs = false;
        public string SortOrderAsc = String.Empty;
        public string SortOrderDesc = String.Empty;
        public string SortOrderDefault = String.Empty;

        public HorizontalAlign HorizontalAlign = HorizontalAlign.NotSet;

        //#### Constructors ############################
        public HGDataColumn() { }
        public HGDataColumn(String DataField, String HeaderText)
            : this()
        {
            this.DataField = DataField;
            this.HeaderText = HeaderText;
        }

        /// <summary>
        /// Uses the data field for all three orders: DataField "Name" gives asc "Name", desc "Name
        /// desc" and default "Name".
        /// </summary>
        public void EnableSorting()
        {
            EnableSorting(DataField, DataField + " desc", DataField);
        }

        //#### Methods ############################
        public void EnableSorting(string asc, string desc)
        {
            // The first click sorts ascending.
            EnableSorting(asc, desc, asc);
        }

        public void EnableSorting(string asc, string desc, string defaultOnFirstClick)
        {
            SortingEnabled = true;
            SortOrderAsc = asc;
            SortOrderDesc = desc;
            SortOrderDefault = defaultOnFirstClick;
            // Passing empty strings for both asc and desc turns sorting off, even though the flag
            // was just set.
            if(string.IsNullOrEmpty(asc) && string.IsNullOrEmpty(desc))
                SortingEnabled = false;
        }

        public string AutoSort
        {
            set
            {
                // Write-only shortcut: "Date" sets asc "Date", desc "Date desc" and default
                // "Date". Null or empty only clears the flag and leaves the old orders in place.
                if (string.IsNullOrEmpty(value))
                    SortingEnabled = false;
                else
                {
                    SortingEnabled = true;
                    SortOrderAsc = value;
                    SortOrderDesc = value + " desc";
                    SortOrderDefault = SortOrderAsc;
                }
            }
        }

        public virtual string RenderedJavascriptPre(string gridname)
        {
            return "";
        }

        public virtual string RenderedJavascriptPost(string gridname)
        {
            return "";
        }

        public virtual string RenderedString(object dataItem, string gridname, int rowNum)
        {
            string ret = String.Empty;
            if (!string.IsNullOrEmpty(DataField))
                ret = DataBinder.GetPropertyValue(dataItem, DataField, DataFormatString);
            // Order matters. The dash is chosen before encoding so it gets escaped too, and word
            // breaks are inserted last so their tags are not HTML-encoded.
            if (DashOnEmpty && string.IsNullOrEmpty(ret)) ret = DashString;
            if (HtmlEncode) ret = HttpUtility.HtmlEncode(ret);
            if (InsertWBRs) ret = TextHelper.InsertWBRsIntoHtml(ret, 30);
            return ret;
        }

        public virtual string RenderedJavascript(object dataItem, string gridname, int rowNum)
        {
            return "";
        }

        protected string CleanUrl(string NavigateUrl)
        {
            NavigateUrl = NavigateUrl ?? string.Empty;
            // Only app-relative URLs are rewritten. With application path "/app", "~/x.aspx"
            // becomes "/app/x.aspx" and a bare "~/" becomes "/app/". Any exception while reading
            // the request leaves the URL as it was.
            if (NavigateUrl.StartsWith("~/") && HttpContext.Current != null)
            {
                try
                {
                    string s = HttpContext.Current.Request.ApplicationPath;
                    if (!s.StartsWith("/"))
                        s = "/" + s;
                    if (!s.EndsWith("/"))
                        s += "/";
                    if (NavigateUrl.Length == 2)
                        NavigateUrl = s;
                    else
                        NavigateUrl = s + NavigateUrl.Substring(2);
                }
                catch
                {
                }
            }
            return NavigateUrl;
        }
    }
}
