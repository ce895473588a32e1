using System;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common.Utilities.Text;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A column of row checkboxes. The bound field is the row id that comes back in the grid's
    /// CheckedRows.
    /// </summary>
    public class HGCheckBoxColumn : HGDataColumn
    {
        public HGCheckBoxColumn(string DataField)
            : base(DataField, String.Empty)
        {
            MinWidth = new Unit(22, UnitType.Pixel);
            MaxWidth = new Unit(22, UnitType.Pixel);
            LockedWidth = true;
            HorizontalAlign = HorizontalAlign.Center;
        }

        public string GetID(object dataItem, string gridname, int rowNum)
        {
            return Convert.ToString(DataBinder.GetPropertyValue(dataItem, DataField));
        }

        /// <summary>
        /// The form field name that the grid reads back on postback. Ids with characters other than
        /// letters, digits, '-' and '_' travel in the _CB64_ form, Base64 with '=', '+' and '/'
        /// mapped to '-', '.' and '~'.
        /// </summary>
        public static string GetFieldName(string gridname, string id)
        {
            foreach (char ch in id)
                if (!char.IsLetterOrDigit(ch) && ch != '-' && ch != '_' || ch > 127)
                    return gridname + "_CB64_" + Convert.ToBase64String(Encoding.UTF8.GetBytes(id)).Replace('=', '-').Replace('+', '.').Replace('/', '~');
            return gridname + "_CB_" + id;
        }

        /// <summary>
        /// A row is selected when its id was checked on the client; such a row tells the grid that
        /// the checks came from a postback.
        /// </summary>
        public bool IsSelected(object dataItem, int rowNum)
        {
            if (HGGrid == null || !HGGrid.CheckedRows.Contains(GetID(dataItem, HGGrid.ClientID, rowNum)))
                return false;
            HGGrid.checkedItemsFromPostBack = true;
            return true;
        }

        /// <summary>
        /// The client script keeps each row's field name, so a row can be selected even when the
        /// column is hidden and renders no checkbox.
        /// </summary>
        public override string RenderedJavascriptPre(string gridname)
        {
            return string.Format("var {0}_Ids = new Array();", gridname);
        }

        public override string RenderedJavascript(object dataItem, string gridname, int rowNum)
        {
            return string.Format("{0}_Ids[{1}] = '{2}';", gridname, rowNum, TextHelper.EscapeString(GetFieldName(gridname, GetID(dataItem, gridname, rowNum))));
        }

        public override string RenderedJavascriptPost(string gridname)
        {
            return string.Format("{0}.AddIdColumn({0}_Ids);", gridname);
        }

        public override string RenderedString(object dataItem, string gridname, int rowNum)
        {
            string name = GetFieldName(gridname, GetID(dataItem, gridname, rowNum));
            return string.Format("<input type=\"checkbox\" name=\"{0}\" id=\"{0}\"{1} />", name, IsSelected(dataItem, rowNum) ? " checked=\"checked\"" : "");
        }
    }
}
