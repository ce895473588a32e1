/*
 * Renders a grid cell for a numeric field, formatted by DataFormatString (a thousands-separated
 * whole number by default). When DashOnZero is set, zero or null values are replaced by
 * DashString.
 */
using System;
using System.Web.UI.WebControls;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
  public class HGNumberColumn : HGDataColumn
  {
        public bool DashOnZero = true;
		
    public HGNumberColumn()
    {
        DataFormatString = "{0:N0}";
        HorizontalAlign = HorizontalAlign.Center;
        DashOnZero = true;
        DashOnEmpty = true;
        NoWrap = true;
    }

    public HGNumberColumn(string DataField, string HeaderText) : this()
    {
        this.DataField = DataField;
        this.HeaderText = HeaderText;
    }
    public HGNumberColumn(string DataField, string HeaderText, string DataFormatString) : this()
    {
        this.DataField = DataField;
        this.HeaderText = HeaderText;
        this.DataFormatString = DataFormatString;
    }

    public override string RenderedString(object dataItem, string gridname, int rowNum)

    {
		
        object val = DataBinder.GetPropertyValue(dataItem, DataField);
        // Formatting happens before the zero test, so the formatted text can be checked as well as
        // the raw value.
        string result = String.Format(DataFormatString, val);
        if( DashOnZero )
        {
            // isZero starts true only for null; each type test below overwrites it when the boxed
            // value is exactly that type, and any other type leaves it false.
            bool isZero = false;
            if( val == null )
                isZero = true;

            if( val is int )
                isZero = (int) val == 0;
            if (val is double || val is float)
                isZero = Convert.ToDouble(val) == 0;
            if (val is decimal)
                isZero = (decimal)val == 0;
            if (val is long)
                isZero = (long)val == 0;
            if (val is ulong || val is ushort || val is uint)
                isZero = Convert.ToUInt64(val) == 0;
            if (val is short)
                isZero = (short)val == 0;
            if (val is byte)
                isZero = (byte)val == 0;

            // This catches values that format to "0" without being zero, e.g. 0.3 under {0:N0},
            // and zeros of types not tested above.
            if( result == "0" )
                isZero = true;

            if( isZero )
                result = DashString;
        }

        return result;
    }

  }
}
