/*
 * A table column that shows site-tuning type codes as readable text. RenderCell writes a quoted
 * CSV field for export, plain text for plain-text email, or an HTML cell otherwise. For all three
 * it takes its text from GetCellValue, which looks up a global resource named "~SiteTuning_" plus
 * the cell value and falls back to the raw value.
 */
using System;
using System.Text;
using System.Data;

using RalveLia.Data;

namespace SSWeb.HelperClasses.TableRendering
{
    public class ColumnTuningTypes : ColumnBase
    {
        public ColumnTuningTypes()
        {
            MinWidth = 25;
        }

        public override void RenderCell(System.Text.StringBuilder sb, int rowCounter, System.Data.DataRow row)
        {
            this.RowCounter = rowCounter;
            if (this.IsExportFormat)
            {
                // Export doubles embedded quotes and drops <br>, so a"b is written as "a""b".
                sb.AppendFormat("\"{0}\"", this.GetCellValue(row, false).Replace("\"", "\"\"").Replace("<br>", ""));
            }
            else if (Renderer.DeliveryFormat == SSWeb.HelperClasses.Reports.ReportDeliveryFormat.EmailPlainText)
            {
                // Plain-text email turns each <br> into a space.
                string val = this.GetCellValue(row, false).Replace("<br>", " ");
                sb.Append(val);
            }
            else
            {
                sb.AppendFormat("<td class='{0}'>{1}</td>\r\n", this.GetCssString(), this.GetCellValue(row, true));
            }
        }

        public override string GetCellValue(System.Data.DataRow row, bool encode)
        {
            string text;
            // The resource is looked up only when CopyValueAndCheckForSpecialText returns false;
            // value X uses key "~SiteTuning_X", and only this lookup result is HTML-encoded.
            if (!CopyValueAndCheckForSpecialText(this.val(row).ToString(), out text))
            {
                text = EvbeDex.Common.ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent("~SiteTuning_" + this.val(row).ToString());                
                if (encode)
                {
                    text = System.Web.HttpUtility.HtmlEncode(text);
                }
            }

            // A missing or empty resource falls back to the raw, unencoded cell value.
            if (string.IsNullOrEmpty(text))
            {
                text = this.val(row).ToString();
            }

            // Italic tags are removed for plain-text email and export.
            if (Renderer.DeliveryFormat == SSWeb.HelperClasses.Reports.ReportDeliveryFormat.EmailPlainText || this.IsExportFormat)
            {
                text = text.Replace("</i>", "").Replace("<i>", "");
            }
            return text;
        }
    }
}
