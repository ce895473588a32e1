/*
 * Renders a numeric column as a right-aligned percentage, showing an average row but no total.
 */
using System.Data;

namespace SSWeb.HelperClasses.TableRendering
{
    public class ColumnPercentage : ColumnBase
    {
        public ColumnPercentage()
        {
            Align = ColumnAlignment.Right;
            ShowAverage = true;
            ShowTotal = false;
            CellClasses.Add("numeric");
        }

        public int DecimalsToShow { get; set; }

        public override string GetCellValue(DataRow row, bool encode)
        {
            // The cell must hold a boxed double. Zero or a negative value shows "-". Otherwise,
            // 1234.5 with DecimalsToShow 1 gives "1,234.5%" under an en-US culture.
            var val = (double)row[ColumnName];

            return val <= 0 
                ? "-"
                : val.ToString("n" + DecimalsToShow) + "%";
        }
    }
}
