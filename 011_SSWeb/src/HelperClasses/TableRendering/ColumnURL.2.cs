/*
 * Renders a report column of page URLs in three ways, chosen by the renderer's delivery format.
 * CSV and tab exports get quoted text with doubled quotes. Plain-text email gets space-padded text
 * sized to ColWidth(). Other formats get an HTML cell. The displayed text swaps in a page alias,
 * keyed by the trimmed, lower-cased path. The cell becomes a link to the raw value, a link built
 * from the site domain, a script link for site owners when no domain is set, or plain text.
 * Special text values skip aliasing, encoding and wrapping.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Data;
using System.Text;
using RalveLia.Config;
using EvbeDex.Common;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.HelperClasses.TableRendering
{
    public class ColumnURL : ColumnBase
    {
        bool CanPopup;
        private string domainUrl;
        /// <summary>
        /// Keys are trimmed and lower-cased both here and in GetCellValue, so "/Home " and "/home"
        /// find the same alias.
        /// </summary>
        private Dictionary<string, string> pathAliasDict = new Dictionary<string, string>();

        public ColumnURL(bool canPopup, PageAlias[] pageAliases, string domainUrl)
        {
            CanPopup = canPopup;
            this.domainUrl = domainUrl;
            
            // Create a lookup table for page alias names
            foreach (PageAlias pageAlias in pageAliases)
            {
                // A repeated page path keeps the alias of the last matching entry.
                string pagePath = pageAlias.page.Trim().ToLowerInvariant();
                pathAliasDict[pagePath] = pageAlias.alias;
            }
        }

        public override void RenderHeader(StringBuilder sb)
        {
            // Export headers are quoted with embedded quotes doubled, and "<br>" is removed.
            if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
                sb.AppendFormat("\"{0}\"", ResourceManager.GetGlobalResourceString(HeaderResourceID).Replace("\"", "\"\"").Replace("<br>", ""));
            else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
            {
                headerValue = ResourceManager.GetGlobalResourceString(HeaderResourceID).Replace("<br>", " ");
                sb.AppendFormat("{0} ", headerValue);
                // Padding fills up to ColWidth() after one separating space. For example, "Page"
                // at width 10 gets 6 more spaces, 11 characters in all.
                for (int i = headerValue.Length; i < ColWidth(); i++)
                    sb.Append(' ');
            }
            else
                sb.AppendFormat("<th class='{0}'>{1}</th>", GetCssString(), ResourceManager.GetGlobalResourceString(HeaderResourceID));
        }
        public override void RenderCell(StringBuilder sb, int rowCounter, DataRow row)
        {
            _rowCounter = rowCounter;
            if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
                sb.AppendFormat("\"{0}\"", GetCellValue(row, false).Replace("\"", "\"\""));
            else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
            {
                // Plain-text cells join "/ " back into "/" before padding.
                string strValue = GetCellValue(row, false).Replace("/ ", "/");
                sb.Append(strValue + " ");
                for (int i = strValue.Length; i < ColWidth(); i++)
                    sb.Append(' ');
            }
            else
            {
                string cellValue = GetCellValue(row,true);
                // The special-text test uses the raw value, not the aliased or encoded display
                // text.
                bool specialText = CheckForSpecialText(val(row).ToString());

                if (CanPopup && !cellValue.StartsWith("/") && !specialText)
                {
                    string url = BuildLinkHref(val(row).ToString());
                    sb.AppendFormat("<td class='{0}'><a href=\"{2}\" target=\"_blank\" class='ReportLink'>{1}</a></td>\r\n", GetCssString(), cellValue, url);
                }
                else if (!specialText && domainUrl.HasValue())
                {
                    string baseDomain = domainUrl.TrimEnd('/');
                    string url = BuildLinkHref(baseDomain + "/" + val(row).ToString().TrimStart('/'));
                    sb.AppendFormat("<td class='{0}'><a href=\"{2}\" target=\"_blank\" class='ReportLink'>{1}</a></td>\r\n", GetCssString(), cellValue, url);
                }
                else if ((Renderer.DeliveryFormat == ReportDeliveryFormat.Web) && Global.CurrentUser.IsSiteOwner)
                {
                    // Site owners viewing on the web get a script link instead of a dead cell, so
                    // they can be told the site URL is not set.
                    sb.AppendFormat("<td class='{0}'><a href=\"#\" onclick='SiteUrlUndefined();' class='ReportLink'>{1}</a></td>\r\n", GetCssString(), cellValue);
                }
                else
                    sb.AppendFormat("<td class='{0}'>{1}</td>\r\n", GetCssString(), cellValue);
            }
        }
        private static string BuildLinkHref(string url)
        {
            if (!url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) &&
                !url.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
                url = "http://" + url;
            // The href is attribute-encoded so that quotes in the URL cannot end the attribute.
            return HttpUtility.HtmlAttributeEncode(url);
        }
        public override string GetCellValue(System.Data.DataRow row, bool encode)
        {
            string strValue;

            // A special value bypasses the alias lookup, the HTML encoding and the 60-character
            // wrapping below.
            bool containsSpecialValue = CopyValueAndCheckForSpecialText(val(row).ToString(), out strValue);
            
            // swap in page alias
            if (!containsSpecialValue)
            {
                string pagePath = strValue.Trim().ToLowerInvariant();
                if (pathAliasDict.ContainsKey(pagePath))
                    strValue = pathAliasDict[pagePath];
            }
            
            if (!containsSpecialValue)
            {
                if (encode)
                    strValue = HttpUtility.HtmlEncode(strValue);
            }
            
            // add wrapper if neccessary
            if (!containsSpecialValue) 
                strValue = GEN_Functions.SplitString(strValue, 60, encode);
            
            // clear out '<i>' characters
            if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || 
                Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || 
                Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
            {
                // Non-HTML formats drop "<i>" tags, which HTML output keeps.
                strValue = strValue.Replace("</i>", "").Replace("<i>", "");
            }
            return strValue;
        }
    }

}
