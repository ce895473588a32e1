/*
 * Renders a grid cell for a date field. It reads DataField from the row's data item and treats
 * DBNull as null. If TimeZone is set it converts the value from UTC through that time zone;
 * otherwise a non-zero MinutesToAdjustTimeFromUTC shifts it by that many minutes. The result is
 * formatted with DataFormatString. When DashOnZero is set, null, MinValue and MaxValue come out as
 * DashString. The constructors set short-date, centered, no-wrap defaults before any caller values
 * are applied.
 */
using System;
using System.Web.UI.WebControls;
using System.Web.UI;
using EvbeDex.Common.Utilities.TimeZone;

namespace EvbeDex.HyperControls
{
  public class HGDateTimeColumn : HGDataColumn
  {
    /// <summary>
    /// When true, a missing date or the MinValue/MaxValue sentinels render as DashString instead of
    /// formatted text.
    /// </summary>
    public bool DashOnZero = true;

        /// <summary>
        /// Adjust the dates on this column by +/- this many minutes
        /// </summary>
    public int MinutesToAdjustTimeFromUTC = 0;

        /// <summary>
        /// If set, the dates' time will be corrected to this timezone before being output
        /// </summary>
    public EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo TimeZone = null;

    public HGDateTimeColumn()
    {
        DataFormatString = "{0:d}";
        HorizontalAlign = HorizontalAlign.Center;
        DashOnZero = true;
        DashOnEmpty = true;
        NoWrap = true;
    }

    public HGDateTimeColumn(string DataField, string HeaderText) : this()
    {
        this.DataField = DataField;
        this.HeaderText = HeaderText;
    }
    public HGDateTimeColumn(string DataField, string HeaderText, bool useServerTimeZone) : this()
    {
        this.DataField = DataField;
        this.HeaderText = HeaderText;
        if( useServerTimeZone )
            TimeZone = TimeZoneImporter.GetCurrentTimeZone();
    }

    public override string RenderedString(object dataItem, string gridname, int rowNum)
    {
        object val = DataBinder.GetPropertyValue(dataItem, DataField);
        if (val == DBNull.Value)
            val = null;

        // The cast throws unless the field holds a DateTime or null, so DataField must name a
        // DateTime or nullable DateTime value.
        DateTime? dt = (DateTime?)val;
        
        if (val == null && DashOnZero)
            return DashString;
	      // Sentinels are never shifted, so MinValue with an offset of -300 cannot run out of
	      // range; TimeZone wins when both adjustments are set.
	      if (dt != null && ((DateTime)dt) != DateTime.MinValue && ((DateTime)dt) != DateTime.MaxValue && (MinutesToAdjustTimeFromUTC != 0 || TimeZone != null))
        {
                    if( TimeZone != null )
                        dt = TimeZone.ConvertFromUtc((DateTime)dt);
                    else
		                dt = ((DateTime)dt).AddMinutes(MinutesToAdjustTimeFromUTC);
        }
        // A null dt formats as an empty string; the DashOnZero block below decides whether it
        // becomes a dash.
        string result = String.Format(DataFormatString, dt);
        if (DashOnZero)
        {
            if (dt == null || (DateTime)dt == DateTime.MinValue || (DateTime)dt == DateTime.MaxValue)
                result = DashString;
        }

        return result;
    }
    }
}
