/*
 * Per-column display settings for ReportWriter: alignment, and whether cell text is HTML-encoded,
 * which is on by default.
 */
namespace SSWeb.HelperClasses.Seo
{
    public class ReportColumnSettings
    {
        public ReportColumnHorizontalAlignment Alignment;
        public bool HtmlEncode = true;
    }
}
