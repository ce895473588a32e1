/*
 * Binds grid rows on the server into a SuperHyperData object, serializes it into the client
 * constructor script, and keeps the checked row uids across posts. OnInit reads the posted checked
 * uids, the visible row and any pending range. OnLoad expands the range through GetUidsFunc.
 * PerformDataBinding builds one SuperHyperRow per item, and DoMultiRender writes the shell and the
 * hidden fields that the next post returns. _actualCheckedRows is shared with the base's
 * _CheckedRows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;
using System.Web.Script.Serialization;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.Text;

namespace EvbeDex.HyperControls
{
    public delegate SuperHyperGrid GetGridDelegate(SuperHyperGrid HG, bool IsCallback, string sessionKey);
    public delegate object GetDataDelegate(out int virtualCount, out uint lastUid, string sessionKey, int startRow, int endRow);
    /// <summary>
    /// Takes the two end uids of a shift-click range, or two nulls with all set, and returns the
    /// uids that OnLoad marks as checked.
    /// </summary>
    public delegate List<string> GetUidsDelegate(string start, string end, bool all);
    public enum SuperHyperColumnType
    {
        Text,
    }

    /// <summary>
    /// A HyperGrid whose rows are drawn in the browser from SuperHyperData. The page binds the rows
    /// around VisibleRow; the client fetches the others from WebService (the full name of the
    /// script proxy method, or "null" when every row is bound at once) as the user scrolls. The
    /// checked rows travel in a hidden field, so rows never loaded on the client can stay checked.
    /// </summary>
    public class SuperHyperGrid : HyperGrid
    {
        /// <summary>
        /// Kept in order, with no empty or repeated uids when filled through AddChecked; the
        /// constructor points the base's _CheckedRows at this same list.
        /// </summary>
        public List<string> _actualCheckedRows = new List<string>();
        public GetUidsDelegate GetUidsFunc = null;
        public string SessionKey = string.Empty;
        /// <summary>
        /// This is sent to the client inside quotes, so the default arrives as the string 'null'
        /// and not as a script null.
        /// </summary>
        public string WebService = "null";
        public string WebServiceKey = string.Empty;
        public string dirtyKey = string.Empty;
        public string EmptyPreviewUrl = string.Empty;
        public bool ShowHeader = true;
        /// <summary>
        /// The row number of the first bound item; PerformDataBinding numbers the remaining items
        /// from it.
        /// </summary>
        public int StartRow = 0;
        public int TotalRows = 0;
        /// <summary>
        /// The first row the user could see, posted back by the client.
        /// </summary>
        public int VisibleRow = 0;
        public SuperHyperData Data = new SuperHyperData();
        /// <summary>
        /// Carries the posted range from OnInit to OnLoad, where GetUidsFunc is available.
        /// </summary>
        private string postedRange = null;

        public SuperHyperGrid()
        {
            _CheckedRows = _actualCheckedRows;
        }

        public void ClearInternalCheckedRows()
        {
            _actualCheckedRows.Clear();
        }

        private void AddChecked(string uid)
        {
            if (!string.IsNullOrEmpty(uid) && !_actualCheckedRows.Contains(uid))
                _actualCheckedRows.Add(uid);
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            // Read before the page's Load, which picks the rows to bind from VisibleRow.
            if (!Page.IsPostBack)
                return;
            string posted = Page.Request.Form[ClientID + "_Checked"];
            // DoMultiRender URL-encodes the uids, so a uid that holds a comma, such as "a,b" sent
            // as "a%2Cb", survives the split.
            if (!string.IsNullOrEmpty(posted))
                foreach (string uid in posted.Split(','))
                    AddChecked(HttpUtility.UrlDecode(uid));
            // A missing or non-numeric value leaves VisibleRow at 0.
            int.TryParse(Page.Request.Form[ClientID + "_Visible"], out VisibleRow);
            postedRange = Page.Request.Form[ClientID + "_Range"];
        }

        protected override void OnLoad(EventArgs e)
        {
            // A shift-click range ("start,end", URL-encoded uids) or "all" from the check-all box
            // is expanded here, once the page has set GetUidsFunc.
            if (!string.IsNullOrEmpty(postedRange) && GetUidsFunc != null)
            {
                bool all = postedRange == "all";
                string[] ends = postedRange.Split(',');
                // "all" calls GetUidsFunc(null, null, true); "u1,u9" calls it with "u1" and "u9";
                // a lone "u1" passes null as the end. Without GetUidsFunc the range is dropped.
                foreach (string uid in GetUidsFunc(all ? null : HttpUtility.UrlDecode(ends[0]), all || ends.Length < 2 ? null : HttpUtility.UrlDecode(ends[1]), all))
                    AddChecked(uid);
            }
            base.OnLoad(e);
            // Set again after base.OnLoad so the base's _CheckedRows refers to this list, whatever
            // the base load assigned.
            _CheckedRows = _actualCheckedRows;
        }

        protected override void PerformDataBinding(IEnumerable retrievedData)
        {
            base.PerformDataBinding(retrievedData);
            List<SuperHyperRow> rows = new List<SuperHyperRow>();
            // With StartRow at 100, the items get row numbers 100, 101, 102 and so on.
            if (retrievedData != null)
                foreach (object o in retrievedData)
                    rows.Add(GenerateRow(o, StartRow + rows.Count));
            Data.rows = rows.ToArray();
            // This is a copy taken at binding time, so uids checked later are not in Data.
            Data.checkedRows = _actualCheckedRows.ToArray();
            Data.totalRows = TotalRows;
            Data.dirtyKey = dirtyKey;
        }

        private SuperHyperRow GenerateRow(object dataItem, int rowNumber)
        {
            SuperHyperRow row = new SuperHyperRow();
            row.rowNumber = rowNumber;
            // Without a checkbox column, the row number doubles as the uid, for example "100".
            row.uid = CheckBoxColumn != null ? CheckBoxColumn.GetID(dataItem, ClientID, rowNumber) : rowNumber.ToString();
            row.n = FlagsColumn != null && FlagsColumn.IsNew(dataItem, ClientID, rowNumber);
            row.d = FlagsColumn != null && FlagsColumn.IsDeleted(dataItem, ClientID, rowNumber);
            List<SuperHyperColumn> cols = new List<SuperHyperColumn>();
            List<string> urls = new List<string>();
            foreach (HGDataColumn c in Columns)
            {
                // URL columns are collected in column order whatever their Visible flag, so
                // urls.Count is the index that UrlIndex later reports. Other columns add a cell
                // only when they are visible.
                if (c is HGUrlColumn)
                    urls.Add(((HGUrlColumn)c).GetUrl(dataItem, urls.Count));
                else if (c.Visible)
                    cols.Add(new SuperHyperColumn { v = c.RenderedString(dataItem, ClientID, rowNumber), c = columnClasses[c] });
            }
            row.columns = cols.ToArray();
            row.urls = urls.ToArray();
            return row;
        }

        /// <summary>
        /// The index of a URL column among the URL columns, as in SuperHyperRow.urls.
        /// </summary>
        private int UrlIndex(HGUrlColumn column)
        {
            // With the columns Text, UrlA, Text, UrlB, UrlB gives 1; a column not in Columns,
            // including null, gives -1, which the client receives unchanged.
            int i = 0;
            foreach (HGDataColumn c in Columns)
            {
                if (c == column)
                    return i;
                if (c is HGUrlColumn)
                    i++;
            }
            return -1;
        }

        protected override string GenerateJavascriptConstructor()
        {
            // Callback names go in as bare identifiers, as in HyperGrid; "null" means none.
            string json = new JavaScriptSerializer().Serialize(Data).Replace("</", "<\\/");
            // Doubled braces are literal braces in the output; the serialized Data is passed as
            // the last constructor argument.
            return string.Format("{0} = new SuperHyperGrid('{0}', {{ws: '{1}', key: '{2}', sessionKey: '{3}', previewUrl: {4}, doubleClickUrl: {5}, previewCallback: {6}, doubleClickCallback: {7}, deleteKeyCallback: {8}, emptyPreviewUrl: '{9}', autoSelect: {10}, visibleRow: {11}}}, {12});",
                ClientID, TextHelper.EscapeString(WebService), TextHelper.EscapeString(WebServiceKey), TextHelper.EscapeString(SessionKey),
                UrlIndex(PreviewUrlColumn), UrlIndex(DoubleClickUrlColumn),
                string.IsNullOrEmpty(PreviewPaneCallback) ? "null" : PreviewPaneCallback,
                string.IsNullOrEmpty(DoubleClickCallback) ? "null" : DoubleClickCallback,
                string.IsNullOrEmpty(DeleteKeyCallback) ? "null" : DeleteKeyCallback,
                TextHelper.EscapeString(EmptyPreviewUrl), UseAutoSelect.ToString().ToLowerInvariant(), VisibleRow, json);
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            ClientScriptProxy.Current.RegisterClientScriptResource(this, typeof(HyperGrid), "EvbeDex.HyperControls.SuperHyperGrid.js");
        }

        protected override void DoMultiRender(MultiRenderer mr)
        {
            mr.Write("<div class=\"{0}Wrapper SuperHyperGrid\" id=\"{1}\">", CssClass, ClientID);
            // The header is drawn only when rows were bound. The body stays empty for the client
            // script to fill, or shows NoItemsText when there are no rows.
            if (ShowHeader && Data.rows != null && Data.rows.Length > 0)
            {
                mr.Write("<table class=\"{0}\" id=\"{1}_Header\">", CssClass, ClientID);
                RenderHeader(mr);
                mr.Write("</table>");
            }
            mr.Write("<div class=\"SHGScroll\" id=\"{0}_Scroll\" style=\"overflow: auto\"><div id=\"{0}_Body\">", ClientID);
            if (Data.rows == null || Data.rows.Length == 0)
                mr.Write("<table class=\"{0}\"><tr><td class=\"NoItems\">{1}</td></tr></table>", CssClass, NoItemsText);
            mr.Write("</div></div>");
            mr.Write("<div class=\"SHGLabel\" id=\"{0}_Label\"></div>", ClientID);
            List<string> encoded = new List<string>();
            foreach (string uid in _actualCheckedRows)
                encoded.Add(HttpUtility.UrlEncode(uid));
            // The uids are URL-encoded, joined by commas and then attribute-encoded; OnInit
            // reverses this on the next post.
            mr.Write("<input type=\"hidden\" name=\"{0}_Checked\" id=\"{0}_Checked\" value=\"{1}\" />", ClientID, HttpUtility.HtmlAttributeEncode(string.Join(",", encoded.ToArray())));
            mr.Write("<input type=\"hidden\" name=\"{0}_Visible\" id=\"{0}_Visible\" value=\"{1}\" />", ClientID, VisibleRow);
            // This field is always rendered empty, so a range is applied only on the post that
            // sets it.
            mr.Write("<input type=\"hidden\" name=\"{0}_Range\" id=\"{0}_Range\" value=\"\" />", ClientID);
            mr.Write("</div>");
        }
    }
}
