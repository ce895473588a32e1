/*
 * Renders several data fields of one item as numbered div lines stacked in a single grid cell,
 * under one combined header. The constructor joins the header items' texts into HeaderText and
 * keeps the items in HeaderItems. RenderedString emits one div per entry of _dataFieldArray, or
 * defers to the base when DataFields is empty.
 */
using System;
using System.Text;
using System.Web;
using System.Web.UI;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.Text;

namespace EvbeDex.HyperControls
{
    public class HGMultiLineData : HGMultipleDataColumn
    {
        /// <summary>
        /// The header for one line: the one-argument constructor makes it unsortable, and the
        /// three-argument one uses the ascending sort as the default.
        /// </summary>
        public class HGMultiHeaderItem
        {
            public string HeaderText = null;
            public string SortAsc = null;
            public string SortDesc = null;
            public string SortDefault = null;
            public bool Sortable = true;
            public HGMultiHeaderItem(string headerText)
            {
                HeaderText = headerText;
                Sortable = false;
            }
            public HGMultiHeaderItem(string headerText, string sortAsc, string sortDesc)
            {
                HeaderText = headerText;
                SortAsc = sortAsc;
                SortDesc = sortDesc;
                SortDefault = sortAsc;
            }
            public HGMultiHeaderItem(string headerText, string sortAsc, string sortDesc, string sortDefault)
            {
                HeaderText = headerText;
                SortAsc = sortAsc;
                SortDesc = sortDesc;
                SortDefault = sortDefault;
            }
        }
        public HGMultiHeaderItem[] HeaderItems = null;
        public bool ShowMultipleHeaderItems = true;
        public bool HideOverflow = false;

        private HGMultiLineData() : base() { }

        public HGMultiLineData(string DataField, HGMultiHeaderItem[] headers)
            : this()
        {
            SortingEnabled = true;
            DataFields = DataField;
            StringBuilder headersString = new StringBuilder();
            foreach (HGMultiHeaderItem headerItem in headers)
                headersString.Append(headerItem.HeaderText + " / ");
            // Each text gets " / " appended, then spaces and slashes are trimmed from both ends,
            // so "Name" and "Email" give "Name / Email".
            HeaderText = headersString.ToString().Trim(' ', '/');
            HeaderItems = headers;
        }

        public override string RenderedString(object dataItem, string gridname, int rowNum)
        {
            string retVal = string.Empty;
            if (!string.IsNullOrEmpty(DataFields))
            {
                StringBuilder sb = new StringBuilder();
			    int i = 0;
                string dataField, data;
			    foreach (string df in _dataFieldArray)
				{
				    dataField = df;
					// Concatenating with "" turns a null property value into an empty string;
					// encoding runs first, so InsertWBRsIntoHtml receives the encoded text.
					data = "" + DataBinder.GetPropertyValue(dataItem, dataField);
                    if (HtmlEncode)
                        data = HttpUtility.HtmlEncode(data);
                    if (InsertWBRs)
                        data = TextHelper.InsertWBRsIntoHtml(data, 4);
                    // Class numbers start at 1, so the second field with HideOverflow set gets
                    // class="line2 shrink".
                    sb.AppendFormat("<div class=\"line{1}{2}\">{0}</div>", data, (i + 1), (HideOverflow ? " shrink" : ""));
					i++;
				}
			    return sb.ToString();
            }
            else
                return base.RenderedString(dataItem, gridname, rowNum);
        }
    }
}
