/*
 * Supplies a URL for each row instead of a visible cell: the column is hidden and renders no cell
 * text. Each URL comes from formatting NavigateUrlFormatString with the values of the
 * comma-separated NavigateUrlField properties. GetUrl returns one row's URL. The three
 * RenderedJavascript methods declare a script array named from gridname and UrlName, fill it row
 * by row, and then pass it to the grid's AddUrlColumn.
 */
using System;
using System.Web.UI;
using System.Web;
using System.Collections.Generic;
using System.Threading;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.Text;

namespace EvbeDex.HyperControls
{
    public class HGUrlColumn : HGDataColumn
    {
        public string NavigateUrlField = string.Empty;
        public string NavigateUrlFormatString = "{0}";
        public bool UrlEncode = false;
        public string UrlName = "Urls";
        public int UrlColumnNum = -1;

        public HGUrlColumn()
            : base()
        {
            // Each new column takes the current value of the shared counter, so the first is named
            // "Url0" and the next "Url1", which keeps their script arrays apart.
            UrlName = "Url" + index;
            Interlocked.Increment(ref index);
            Visible = false;
        }

        public HGUrlColumn(string navigateField)
            : this()
        {
            NavigateUrlField = navigateField;
        }

        public HGUrlColumn(string navigateField, string navigateFormatString)
            : this(navigateField)
        {
            NavigateUrlFormatString = navigateFormatString;
        }

        public override string RenderedString(object dataItem, string gridname, int rowNum)
        {
            return "";
        }

        private static long index = 0;

        public string GetUrl(object dataItem, int columnNum)
        {
            UrlColumnNum = columnNum;

            // Names are split on commas without trimming; with fields "Id,Type" and the format
            // "item.aspx?id={0}&t={1}", each value fills its placeholder in order.
            string[] Fields = NavigateUrlField.Split(',');
            List<object> Values = new List<object>();
            foreach (string Field in Fields)
            {
                // With UrlEncode set, each value is turned into a string and URL-encoded, so a
                // null property value throws.
                if (UrlEncode)
                    Values.Add(HttpUtility.UrlEncode(DataBinder.GetPropertyValue(dataItem, Field).ToString()));
                else
                    Values.Add(DataBinder.GetPropertyValue(dataItem, Field));
            }
            string nurl = string.Format(NavigateUrlFormatString, Values.ToArray());
            return nurl;
        }

        public override string RenderedJavascriptPre(string gridname)
        {
            return string.Format("var {0}_{1} = new Array();", gridname, UrlName);
        }

        public override string RenderedJavascript(object dataItem, string gridname, int rowNum)
        {
            string[] Fields = NavigateUrlField.Split(',');
            List<object> Values = new List<object>();
            foreach (string Field in Fields)
            {
                if(UrlEncode)
                    Values.Add(HttpUtility.UrlEncode(DataBinder.GetPropertyValue(dataItem, Field).ToString()));
                else
                    Values.Add(DataBinder.GetPropertyValue(dataItem, Field));
            }
            string nurl = TextHelper.EscapeString(string.Format(NavigateUrlFormatString, Values.ToArray()));
            // For row 3 this emits, for example, grid1_Url0[3] = '...';.
            return string.Format("{0}_{1}[{2}] = '{3}';", gridname, UrlName, rowNum, CleanUrl(nurl));
        }

        public override string RenderedJavascriptPost(string gridname)
        {
            return string.Format("{0}.AddUrlColumn('{1}',{0}_{1});", gridname, UrlName);
        }
    }
}
