/*
 * Renders each cell as an anchor built from the row's NavigateUrlField value; an empty value gives
 * the dash or nothing. The link text is that value, HTML-encoded when HtmlEncode is set, or the
 * base column's rendering when DataField is set.
 */
using System;
using System.Web;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A column whose cell is a link. Without a DataField the link text is the URL value itself.
    /// </summary>
    public class HGLinkColumn : HGDataColumn
    {
        public string NavigateUrlField = String.Empty;
        public string NavigateUrlFormatString = "{0}";
        public string NavigateTarget = String.Empty;

        public override string RenderedString(object dataItem, string gridname, int rowNum)
        {
            string value = Convert.ToString(DataBinder.GetPropertyValue(dataItem, NavigateUrlField));
            if (string.IsNullOrEmpty(value))
                return DashOnEmpty ? DashString : "";
            string text = string.IsNullOrEmpty(DataField) ? (HtmlEncode ? HttpUtility.HtmlEncode(value) : value) : base.RenderedString(dataItem, gridname, rowNum);
            // For example, a format "view.aspx?id={0}" and a value "42" give "view.aspx?id=42",
            // which then goes through CleanUrl and attribute encoding.
            string url = CleanUrl(string.Format(NavigateUrlFormatString, value));
            string target = string.IsNullOrEmpty(NavigateTarget) ? "" : " target=\"" + HttpUtility.HtmlAttributeEncode(NavigateTarget) + "\"";
            return string.Format("<a href=\"{0}\"{1}>{2}</a>", HttpUtility.HtmlAttributeEncode(url), target, text);
        }
    }
}
