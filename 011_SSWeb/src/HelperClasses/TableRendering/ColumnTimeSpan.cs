/*
 * Renders a column of second counts as a right-aligned duration, or as a plain integer for export.
 */
using System;
using System.Data;

namespace SSWeb.HelperClasses.TableRendering
{
    public class ColumnTimeSpan : ColumnBase
    {
        public bool EnableNA;

        public ColumnTimeSpan(bool enableNA)
        {
            Align = ColumnAlignment.Right;
            EnableNA = enableNA;
            CellClasses.Add("numeric");
        }
        
        public override string GetCellValue(DataRow row, bool encode)
        {
            // With EnableNA set, a boolean companion column named ColumnName plus "Exists" decides
            // whether to show the NA string instead.
            if (EnableNA && !(bool) row[ColumnName + "Exists"])
                return GlobalStrings.NA;

            // Convert.ToInt32 turns the value into whole seconds, so 3725 becomes a TimeSpan of 1
            // hour, 2 minutes and 5 seconds before formatting.
            var total = Convert.ToInt32(val(row));

            return IsExportFormat
                ? total.ToInvariantString()
                : new TimeSpan(0, 0, total).ToDurationString(true, false, true);
        }
    }
}
