/*
 * Renders a centered count column that shows an average. Each cell shows the count, or the NA
 * resource string when the row's matching Exists flag is false.
 */
namespace SSWeb.HelperClasses.TableRendering {
    using System;
    using System.Data;
    using System.Web;
    using RalveLia.Config;
    using RalveLia.Data;
    using EvbeDex.Common;

    using SSWeb.HelperClasses.TableRendering;

    public class ColumnCounterWithNA : ColumnBase
    {
        public ColumnCounterWithNA()
        {
            this.Align = ColumnAlignment.Center;
            this.ShowAverage = true;
        }

        public override string GetCellValue(DataRow row, bool encode)
        {
            string strCellValue;

            // HTML encoding runs only when CopyValueAndCheckForSpecialText returns false.
            if(!CopyValueAndCheckForSpecialText(GetCellValue(row).ToString(), out strCellValue))
            {
                if(encode)
                {
                    // Encoding turns line breaks into "&lt;BR&gt;", so they are put back as real
                    // BR tags.
                    strCellValue = HttpUtility.HtmlEncode(strCellValue).Replace("&lt;BR&gt;", "<BR>");
                }
            }
            // Plain-text email and both file exports drop italic tags; only the comma-separated
            // and tab-delimited exports also remove every comma.
            if(this.Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || this.Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || this.Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
            {
                strCellValue = strCellValue.Replace("</i>", "").Replace("<i>", "");
            }
            if(this.Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || this.Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
            {
                strCellValue = strCellValue.Replace(",", "");
            }

            return strCellValue;
        }

        /// <summary>
        /// Needs two columns per counter. For example, ColumnName Visits reads an int from Visits
        /// and a bool from VisitsExists; a value of another type, or DBNull, makes the cast throw.
        /// </summary>
        private string GetCellValue(DataRow row)
        {
            int countValue = (int)row[this.ColumnName];
            bool countValueExists = (bool)row[this.ColumnName + "Exists"];

            if (!countValueExists) return ResourceManager.GetGlobalResourceString("@NA");
            
            return countValue.ToString();
        }
    }
}
