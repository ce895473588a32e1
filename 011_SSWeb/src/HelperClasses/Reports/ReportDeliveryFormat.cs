namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// What kind of format is this report presented on?
    /// </summary>
    public enum ReportDeliveryFormat
    {
        /// <summary>
        /// Online site as a webpage
        /// </summary>
        Web,
        /// <summary>
        /// HTML email (default for email notifications)
        /// </summary>
        EmailHtml,
        /// <summary>
        /// Plain text, if no HTML allowed over e-mail or if preferred
        /// </summary>
        EmailPlainText,
        /// <summary>
        /// Comma separated values
        /// </summary>
        ExportCommaSeparated,
        /// <summary>
        /// Tab delimited text
        /// </summary>
        ExportTabDelimited
    }
}
