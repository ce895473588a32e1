using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common.Utilities.Text;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Up and down arrows that move a row. A click writes the move into the grid's hidden move
    /// field and clicks TargetClientID (a link that posts back, say inside an update panel), or
    /// submits the form when no target is set; the grid then raises OnMoveItemUp or
    /// OnMoveItemDown with the row's id.
    /// </summary>
    public class HGSortColumn : HGDataColumn
    {
        public string UpImageUrl = String.Empty;
        public string DownImageUrl = String.Empty;
        public string TargetClientID = String.Empty;

        public HGSortColumn(string DataField, string HeaderText)
            : base(DataField, HeaderText)
        {
            HorizontalAlign = HorizontalAlign.Center;
            NoWrap = true;
        }

        public override string RenderedString(object dataItem, string gridname, int rowNum)
        {
            string id = HttpUtility.HtmlAttributeEncode(TextHelper.EscapeString(Convert.ToString(DataBinder.GetPropertyValue(dataItem, DataField))));
            if (string.IsNullOrEmpty(id))
                return DashOnEmpty ? DashString : "";
            const string link = "<a href=\"#\" onclick=\"HGMoveItem('{0}', '{1}', '{2}:{3}'); return false;\"><img src=\"{4}\" alt=\"{2}\" /></a>";
            return string.Format(link, gridname, TargetClientID, "up", id, CleanUrl(UpImageUrl))
                + string.Format(link, gridname, TargetClientID, "down", id, CleanUrl(DownImageUrl));
        }
    }
}
