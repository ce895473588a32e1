using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Shows a check mark for a true value and nothing, or the dash, for false or empty.
    /// </summary>
    public class HGBooleanColumn : HGDataColumn
    {
        public string TrueString = "&#10003;";

        public HGBooleanColumn(string DataField, string HeaderText)
            : base(DataField, HeaderText)
        {
            HorizontalAlign = HorizontalAlign.Center;
            NoWrap = true;
        }

        public override string RenderedString(object dataItem, string gridname, int rowNum)
        {
            object val = DataBinder.GetPropertyValue(dataItem, DataField);
            bool isTrue = val is bool ? (bool)val : (val != null && val != DBNull.Value && Convert.ToBoolean(val));
            if (isTrue)
                return TrueString;
            return DashOnEmpty ? DashString : "";
        }
    }
}
