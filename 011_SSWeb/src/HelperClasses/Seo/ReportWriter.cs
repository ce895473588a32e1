/*
 * Collects rows of string values for a titled report and renders them as nested HTML tables or as
 * quoted delimited text. The constructor fixes the headers and per-column settings. AddRow keeps
 * only rows with one value per header. GetHtml writes the title block, the opening tables, a
 * header row, striped body rows and the closing markup. GetExportText writes the same headers and
 * rows as quoted fields.
 */
namespace SSWeb.HelperClasses.Seo
{
    using System.Collections.Generic;
    using System.Text;
    using System.Web;

    public class ReportWriter
    {
        /// <summary>
        /// {0} receives the HTML-encoded title.
        /// </summary>
        private const string ReportHeaderHtml = "<table cellpadding='0' cellspacing='0' id='Main'><tr><td class='ReportTitleCell' colspan='100'>" +
                                                "<table cellpadding='0' cellspacing='0' class='ReportTitleTable'><tr><td class='ReportTitleTDLeft'>" +
                                                "<span class='ReportTitle'>{0}</span></td></tr></table></td></tr></table>";

        /// <summary>
        /// Holds no braces, so AppendFormat outputs it unchanged. A brace added here or in
        /// ReportEndHtml would need escaping.
        /// </summary>
        private const string ReportBeginHtml = "<table cellspacing='0' cellpadding='0' border='0' width='100%'><tr><td colspan='4' align='center' class='ReportCell'>" +
                                               "<table width='100%' class='fullw' border='0' cellpadding='0' cellspacing='0'><tr><td><table class='ReportTable' cellpadding='0' cellspacing='0' align='center' width='100%'>";

        private const string ReportEndHtml = "</table></td></tr></table></td></tr></table>&nbsp;<br />";

        /// <summary>
        /// These defaults are replaced by the constructor arguments as given.
        /// </summary>
        private readonly string[] _columnHeaders = new string[0];
        private readonly ReportColumnSettings[] _columnSettings = new ReportColumnSettings[0];
        private readonly List<string[]> _rowList = new List<string[]>();
        private readonly string _title = "";

        public ReportWriter(string title, string[] columnHeaders, ReportColumnSettings[] columnSettings)
        {
            _title = title;
            _columnHeaders = columnHeaders;
            _columnSettings = columnSettings;
        }

        public void AddRow(string[] rowValues)
        {
            // A row of the wrong length is dropped without notice, so every stored row matches the
            // header count.
            if (rowValues.Length == _columnHeaders.Length)
                _rowList.Add(rowValues);
        }

        public string GetHtml()
        {
            var sb = new StringBuilder();
            sb.AppendFormat(ReportHeaderHtml, HttpUtility.HtmlEncode(_title));
            sb.AppendFormat(ReportBeginHtml);
            WriteColumnHeaders(sb);
            for (int i = 0; i < _rowList.Count; i++)
                WriteRow(sb, _rowList[i], i);
            sb.AppendFormat(ReportEndHtml);
            return sb.ToString();
        }

        private void WriteColumnHeaders(StringBuilder sb)
        {
            // If the header and settings counts differ, no header row is written. WriteRow then
            // skips every stored row as well, so the table body is empty.
            if (_columnHeaders.Length != _columnSettings.Length)
                return;

            sb.Append("<tr>");
            for (int i = 0; i < _columnHeaders.Length; i++)
            {
                string alignStr = GetAlignmentAttrText(_columnSettings[i].Alignment);
                string styleInfo = "";
                // The first cell gets "lc" and the last "rc". A single column gets only "lc"
                // because index 0 is checked first.
                if (i == 0)
                    styleInfo = "class=\"lc\"";
                else if (i == _columnHeaders.Length - 1)
                    styleInfo = "class=\"rc\"";

                sb.AppendFormat("<th {0}", alignStr);
                if (styleInfo.Length > 0)
                    sb.AppendFormat(" {0}", styleInfo);
                sb.AppendFormat(">{0}</th>", HttpUtility.HtmlEncode(_columnHeaders[i]));
            }
            sb.Append("</tr>");
        }

        private void WriteRow(StringBuilder sb, string[] rowData, int rowIndex)
        {
            if (rowData.Length != _columnSettings.Length)
                return;

            sb.Append("<tr");
            // Odd indexes (the second, fourth, … rows) get the "alt" class, and row 0 is plain.
            if ((rowIndex % 2) == 1)
                sb.Append(" class=\"alt\"");
            sb.Append(">");

            for (int i = 0; i < _columnHeaders.Length; i++)
            {
                // When a column's HtmlEncode is false, its values are written into the HTML as
                // they are.
                bool htmlEncode = _columnSettings[i].HtmlEncode;
                string alignStr = GetAlignmentAttrText(_columnSettings[i].Alignment);
                string styleInfo = "";
                if (i == 0)
                    styleInfo = "class=\"lc\"";
                else if (i == _columnHeaders.Length - 1)
                    styleInfo = "class=\"rc\"";

                sb.AppendFormat("<td {0}", alignStr);
                if (styleInfo.Length > 0)
                    sb.AppendFormat(" {0}", styleInfo);
                sb.AppendFormat(">{0}</td>", htmlEncode ? HttpUtility.HtmlEncode(rowData[i]) : rowData[i]);
            }
            sb.Append("</tr>");
        }

        private static string GetAlignmentAttrText(ReportColumnHorizontalAlignment horizAlignment)
        {
            // Any alignment other than Right or Center renders as left.
            switch (horizAlignment)
            {
                case ReportColumnHorizontalAlignment.Right:
                    return "align=\"right\"";
                case ReportColumnHorizontalAlignment.Center:
                    return "align=\"center\"";
                default:
                    return "align=\"left\"";
            }
        }

        /// <summary>
        /// Every field is wrapped in quotes. Quotes inside values are doubled.
        /// </summary>
        public string GetExportText(char separator)
        {
            // Fields are separated by the given character and each line ends with CRLF. Null
            // values become "". Example: with ',' the value a"b is written as "a""b". The header
            // line is written even when there are no rows.
            var sb = new StringBuilder();
            for (int i = 0; i < _columnHeaders.Length; i++)
            {
                if (i > 0)
                    sb.Append(separator);
                sb.AppendFormat("\"{0}\"", (_columnHeaders[i] ?? "").Replace("\"", "\"\""));
            }
            sb.Append("\r\n");

            foreach (string[] tmpRow in _rowList)
            {
                // Each row is written with its own length, which AddRow has already made equal to
                // the header count.
                for (int i = 0; i < tmpRow.Length; i++)
                {
                    if (i > 0)
                        sb.Append(separator);
                    sb.AppendFormat("\"{0}\"", (tmpRow[i] ?? "").Replace("\"", "\"\""));
                }
                sb.Append("\r\n");
            }
            return sb.ToString();
        }
    }
}
