using System;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Gives each row the CSS class held in the bound field, in place of the "alt" striping. Set
    /// it as the grid's RowClassColumn; it renders no cell.
    /// </summary>
    public class HGRowClassOverrideColumn : HGDataColumn
    {
        public HGRowClassOverrideColumn(string DataField)
            : base(DataField, String.Empty)
        {
            Visible = false;
        }

        public string ClassName(object dataItem, string gridname, int rowNum)
        {
            return Convert.ToString(DataBinder.GetPropertyValue(dataItem, DataField));
        }
    }
}
