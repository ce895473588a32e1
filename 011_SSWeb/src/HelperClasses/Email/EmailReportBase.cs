/*
 * Builds one report email and sends it over SMTP. The caller fills the public fields (addresses,
 * subject, message, format, report request, renderer, account) and then calls DoSend(). DoSend()
 * asks ReportDataHandler for the generated reports in the chosen format. It appends each report's
 * rendered HTML to an HTML body and records chart, PDF or CSV file paths in a map keyed by content
 * ID. The plain-text body gets only the header and footer. Send tries the site's SMTP settings and
 * falls back to the global ones. PrepareMessage turns the bodies and the map into a MailMessage,
 * and the static DoSend overload delivers it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Mail;
using System.Net.Mime;
using System.Reflection;
using System.Text;
using System.Web;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common.Licensing.Models;
using EvbeDex.Common.Logging;
using EvbeDex.Web;
using SSWeb.Common.HttpHandlers;
using SSWeb.Common.HttpHandlers.JsonObjects;
using SSWeb.Common.HttpHandlers.ReportGenerators;
using SSWeb.HelperClasses.Licensing;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Skinning;

namespace SSWeb.HelperClasses.Email {
    public class EmailReportBase {
        /// <summary>
        /// Reset to false at the start of each DoSend(); while it is false, the plain-text header
        /// includes the single date-range line.
        /// </summary>
        bool _isMultipleDateRanges;

        /// <summary>
        /// Recipients may be separated by ';' or ','. A blank or whitespace-only CC adds no CC
        /// recipients.
        /// </summary>
        public string CcAddress = "";
        /// <summary>
        /// Optional note placed above the report. Blank or whitespace-only text is left out of both
        /// headers. It must not be null, because the header trims it.
        /// </summary>
        public string Message = "";
        /// <summary>
        /// When not empty, the plain-text header adds a question line and an interactive file name
        /// line.
        /// </summary>
        public string Question = "";
        /// <summary>
        /// Copied onto Renderer.ShowCharts at the start of DoSend().
        /// </summary>
        public bool ShowCharts = true;
        /// <summary>
        /// An empty value is filled with the report title by DoSend(). A whitespace-only value
        /// reaching PrepareMessage becomes "[No Subject]".
        /// </summary>
        public string Subject = "";

        /// <summary>
        /// A non-null account with a nonzero SiteID lets Send try that site's SMTP settings. Its
        /// SiteName also appears in the plain-text header, and a null account leaves that value
        /// blank.
        /// </summary>
        public Authentication ActiveAccount;

        public string ToAddress = "";

        public ConfigSite CurrentSite { get; set; }
        public ConfigUser CurrentUser { get; set; }
        /// <summary>
        /// Pdf and Csv add a generated file as an attachment. PlainText sends only the text body,
        /// with no HTML view and no files.
        /// </summary>
        public ConfigScheduledReport.EmailFormats EmailFormat;
        public ReportRequestInfo ReportRequestData;
        /// <summary>
        /// Must be set before DoSend(), which writes ShowCharts onto it.
        /// </summary>
        public ReportRendererBase Renderer { get; set; }

        string GetStyleContents() {
            try {
                // Reads Reports.css from the active theme's CSS/Reporting folder under the skin
                // path. Any failure is logged and an empty string is returned, so the email still
                // goes out unstyled.
                return File.ReadAllText(Path.Combine(WebPath.PhysicalSkinPath, SkinHelper.GetTheme(), "CSS", "Reporting", "Reports.css"));
            } catch (Exception ex) {
                Log.EmailReports.AddException(ex);
            }
            return "";
        }

        /// <summary>
        /// The two forms differ. HTML carries only the stylesheet and the message paragraph, while
        /// text carries the message, title, site, date range and question lines.
        /// </summary>
        string GetEmailHeader(string title, string message, bool isHtml) {
            var sb = new StringBuilder();
            if (isHtml) {
                var styleContents = GetStyleContents();
                sb.AppendFormat("<style>\r\n{0}\r\n</style>\r\n", styleContents);
                if (message.Trim().Length > 0) {
                    // Encoding comes before the CRLF replacement, so the added <br> tags stay
                    // markup while characters from the message are escaped; e.g. "a<b\r\nc"
                    // becomes "a&lt;b<br>c".
                    sb.AppendFormat("<p>{0}</p>", HttpUtility.HtmlEncode(message).Replace("\r\n", "<br>"));
                }
            } else {
                if (message.Trim().Length > 0) {
                    sb.AppendFormat("{0} \r\n \r\n------------------------------------------------------------ \r\n", message);
                }

                sb.AppendFormat("{0} \r\n", title);
                // The site, date and question lines need the report settings. Without them, only
                // the message, title and trailing blank line are written.
                if (ReportRequestData.TheReportSettings != null) {
                    // Placeholders are swapped relative to the argument order so the label ({1})
                    // is printed before the value ({0}).
                    sb.AppendFormat("{1}: {0} \r\n", ActiveAccount?.SiteName, GlobalStrings.SiteName);
                    if (_isMultipleDateRanges == false) {
                        // The value is the DateRangeValue format filled with the start and stop
                        // dates in short-date form.
                        sb.AppendFormat("{1}: {0} \r\n", string.Format(GlobalStrings.DateRangeValue, ReportRequestData.TheReportSettings.StartDate.ToShortDateString(), ReportRequestData.TheReportSettings.StopDate.ToShortDateString()), GlobalStrings.DateRange);
                    }

                    if (Question != "") {
                        sb.AppendFormat("{1}: {0}\r\n", Question, GlobalStrings.Question);
                        sb.AppendFormat("{1}: {0}\r\n", ReportRequestData.TheReportSettings.InteractiveFileName, GlobalStrings.FileName);
                    }
                }

                sb.Append(" \r\n");
            }

            return sb.ToString();
        }

        string GetEmailFooter(bool isHtml) {
            string productName;
            // Any edition other than Enterprise or Professional gets the free product name.
            switch (LicensingHelper.Edition) {
                case EditionType.Enterprise:
                    productName = GlobalStrings.ProductName_Enterprise;
                    break;
                case EditionType.Professional:
                    productName = GlobalStrings.ProductName_Professional;
                    break;
                default:
                    productName = GlobalStrings.ProductName_Free;
                    break;
            }

            string version = Assembly.GetExecutingAssembly().GetName().Version.ToString(3);
            if (isHtml) {
                // The timestamp is local time with day and month names, a 12-hour clock and AM/PM,
                // then the literal GMT followed by the local UTC offset such as +02:00.
                return "<br/><table border='0' align='center'><tr><td>"
                       + $"<font size='1' face='Arial' class='tiptext'>{productName} {version}<br>"
                       + $"&copy; {DateTime.Now.Year} Example Software Inc.<br>"
                       + $"{DateTime.Now:ddd, dd MMM yyyy hh':'mm':'ss tt 'GMT'zzz}"
                       + "</font></td></tr></table>";
            }

            return "\r\n------------------------------------------------------------ \r\n"
                   + $"{productName} {version} \r\n"
                   + $"(c) {DateTime.Now.Year} Example Software Inc.\r\n"
                   + $"{DateTime.Now:ddd, dd MMM yyyy hh':'mm':'ss tt 'GMT'zzz}";
        }

        /// <summary>
        /// Returns true only if one SMTP attempt delivered. Exceptions from report generation,
        /// which sits outside the per-report try blocks, reach the caller.
        /// </summary>
        public bool DoSend() {
            _isMultipleDateRanges = false;
            Renderer.ShowCharts = ShowCharts;
            string htmlReport;
            string textReport;
            string reportTitle;
            try {
                // Any failure in the title lookup falls back to the fixed "Generic Report" title
                // instead of stopping the send.
                reportTitle = ReportHelper.GetReportTitle(ReportRequestData.ReportType, ReportRequestData.TheReportSettings.ReportItemId, CurrentUser);
            } catch {
                reportTitle = "Generic Report";
            }

            // Only an empty Subject is replaced, and the replacement stays in the field for later
            // calls.
            if (Subject == "") {
                Subject = reportTitle;
            }

            var htmlBody = new StringBuilder();
            var textBody = new StringBuilder();
            // There may need to be more than 1 image, so we need a Dictionary to keep the name/paths in
            var imgAttachments = new Dictionary<string, string>();

            // The HTML header goes first, so the report fragments appended in the loop follow the
            // stylesheet and the message.
            htmlBody.Append(GetEmailHeader(reportTitle, Message, true));
            // Custom reports are generated from the report id and site alone. Other types pass the
            // full stored settings, including the date range.
            if (ReportRequestData.ReportType == ReportTypes.Custom) {
                // A null CurrentSite becomes siteID -1, the same value the other branch uses for
                // all sites.
                var reportInputs = new ReportInputs { ReportType = ReportInputs.ReportTypes.CustomReport, ReportId = ReportRequestData.TheReportSettings.ReportItemId, siteID = CurrentSite != null ? CurrentSite.ID : -1 };

                EmailReportGenerator.GeneratedEmailReport generatedReports;

                // Any format other than Pdf or Csv, plain text included, uses the basic generator.
                switch (EmailFormat) {
                    case ConfigScheduledReport.EmailFormats.Pdf:
                        generatedReports = ReportDataHandler.GenerateEmailReportWithPdf(reportInputs, CurrentUser);
                        break;
                    case ConfigScheduledReport.EmailFormats.Csv:
                        generatedReports = ReportDataHandler.GenerateEmailReportWithCsv(reportInputs, CurrentUser);
                        break;
                    default:
                        generatedReports = ReportDataHandler.GenerateEmailReport(reportInputs, CurrentUser);
                        break;
                }

                // Dictionary.Add throws when a content ID is already in the map. The catch then
                // writes NoReport in place of that chart and the loop continues with the next
                // report.
                foreach (var report in generatedReports.CompletedEmailReports) {
                    try {
                        htmlReport = report.ChartRenderedHtml;

                        // Reports add nothing to the text body, so this stays empty and appending
                        // it changes nothing.
                        textReport = "";

                        if (!report.ChartCidReference.IsNullOrEmpty()) {
                            imgAttachments.Add(report.ChartCidReference, report.ChartFilePath);

                        }

                        htmlBody.Append(htmlReport);
                        htmlBody.Append(textReport);
                    } catch {
                        // There was a problem, but the report will still go
                        htmlReport = GlobalStrings.NoReport;
                        textReport = GlobalStrings.NoReport;
                        htmlBody.Append(htmlReport);
                        htmlBody.Append(textReport);
                    }
                }

                // The generated PDF is keyed by its content ID. PrepareMessage makes it a file
                // attachment only if that key ends in .pdf.
                if (EmailFormat == ConfigScheduledReport.EmailFormats.Pdf) {
                    imgAttachments.Add(generatedReports.TempPdfFileCidRef, generatedReports.TempPdfFilePath);
                }

                // Same for the CSV: it becomes a file attachment only if its content ID ends in
                // .csv.
                if (EmailFormat == ConfigScheduledReport.EmailFormats.Csv) {
                    imgAttachments.Add(generatedReports.TempCsvFileCidRef, generatedReports.TempCsvFilePath);
                }

                htmlBody.Append(GetEmailFooter(true));
                // The text body is only the header and footer. Report content reaches recipients
                // through the HTML view and the attachments.
                textBody.Append(GetEmailHeader(reportTitle, Message, false));
                textBody.Append(GetEmailFooter(false));
            } else {
                // Every stored setting is passed; ChartYVals is joined with commas, so values a
                // and b become "a,b".
                var reportInputs = new ReportInputs {
                    OutputFormat = "email",
                    DateStart = ReportRequestData.TheReportSettings.StartDate,
                    DateEnd = ReportRequestData.TheReportSettings.StopDate,
                    ReportType = ReportInputs.ReportTypes.ReportItem,
                    ReportId = ReportRequestData.TheReportSettings.ReportItemId,
                    requestID = 1,
                    orderBy = ReportRequestData.TheReportSettings.OrderBy,
                    groupBy = ReportRequestData.TheReportSettings.GroupBy,
                    collection = ReportRequestData.TheReportSettings.SeoCollectionGuid,
                    file = ReportRequestData.TheReportSettings.InteractiveFileName,
                    rows = ReportRequestData.TheReportSettings.MaxRows,
                    competitorId = ReportRequestData.TheReportSettings.CompetitorId,
                    keywordId = ReportRequestData.TheReportSettings.KeywordId,
                    chartyvalues = string.Join(",", ReportRequestData.TheReportSettings.ChartYVals),
                    chartType = ReportRequestData.TheReportSettings.ChartType,
                    spiderFilter = ReportRequestData.TheReportSettings.SpiderFilter,
                    filterSet = ReportRequestData.TheReportSettings.FilterSetName,
                    seoEngineId = ReportRequestData.TheReportSettings.SeoSearchEngineId
                };
                // With a site, both its name and id are passed; without one, siteID -1 requests
                // all sites.
                if (CurrentSite != null) {
                    reportInputs.siteName = CurrentSite.Name;
                    reportInputs.siteID = CurrentSite.ID;
                } else {
                    reportInputs.siteID = -1; //// All Sites
                }

                EmailReportGenerator.GeneratedEmailReport generatedReports;
                if (EmailFormat == ConfigScheduledReport.EmailFormats.Pdf) {
                    generatedReports = ReportDataHandler.GenerateEmailReportWithPdf(reportInputs, CurrentUser);
                } else if (EmailFormat == ConfigScheduledReport.EmailFormats.Csv) {
                    generatedReports = ReportDataHandler.GenerateEmailReportWithCsv(reportInputs, CurrentUser);
                } else {
                    generatedReports = ReportDataHandler.GenerateEmailReport(reportInputs, CurrentUser);
                }

                // Same per-report handling as the custom branch: chart HTML into the body, chart
                // files into the map, NoReport on failure.
                foreach (var report in generatedReports.CompletedEmailReports) {
                    try {
                        htmlReport = report.ChartRenderedHtml;

                        textReport = "";

                        if (!report.ChartCidReference.IsNullOrEmpty()) {
                            imgAttachments.Add(report.ChartCidReference, report.ChartFilePath);
                        }

                        htmlBody.Append(htmlReport);
                        htmlBody.Append(textReport);
                    } catch {
                        // There was a problem, but the report will still go
                        htmlReport = GlobalStrings.NoReport;
                        textReport = GlobalStrings.NoReport;
                        htmlBody.Append(htmlReport);
                        htmlBody.Append(textReport);
                    }
                }

                if (EmailFormat == ConfigScheduledReport.EmailFormats.Pdf) {
                    imgAttachments.Add(generatedReports.TempPdfFileCidRef, generatedReports.TempPdfFilePath);
                }

                if (EmailFormat == ConfigScheduledReport.EmailFormats.Csv) {
                    imgAttachments.Add(generatedReports.TempCsvFileCidRef, generatedReports.TempCsvFilePath);
                }

                htmlBody.Append(GetEmailFooter(true));
                textBody.Append(GetEmailHeader(reportTitle, Message, false));
                textBody.Append(GetEmailFooter(false));
            }

            // Send receives raw bodies instead of a prepared message because it may build the
            // message twice, once per SMTP route.
            return Send(htmlBody.ToString(), textBody.ToString(), imgAttachments);
        }

        /// <summary>
        /// Tries the site route first and the global route when the site route was skipped or
        /// failed. Returns false if neither route is configured or every attempt fails.
        /// </summary>
        bool Send(string htmlbody, string textbody, Dictionary<string, string> cidAttachments) {
            ConfigSettings configSettings = AppConfigFile.Settings;
            bool success = false;

            // Setup SMTP server
            if (ActiveAccount != null && ActiveAccount.SiteID != 0) // Site-specific account information
            {
                ConfigSiteSettings siteSettings = ConfigSiteSettings.GetOne(ActiveAccount.SiteID);
                // The site route needs the global AllowSiteSmtpOverride flag, a site SMTP server
                // and a non-blank from address. Without any of them, success stays false and the
                // global route runs.
                if (AppConfigFile.Settings.AllowSiteSmtpOverride && string.IsNullOrEmpty(siteSettings.SMTPServer) == false && string.IsNullOrWhiteSpace(siteSettings.EmailReportFromAddress) == false) {
                    MailMessage msg = PrepareMessage(siteSettings.EmailReportFromAddress, htmlbody, textbody, cidAttachments);
                    Log.EmailReports.Add("Message Prepared about to send.");
                    success = DoSend(siteSettings.SMTPServer, msg, siteSettings.SmtpAuthUsername, siteSettings.SmtpAuthPassword, siteSettings.EnableSmtpAuth, siteSettings.EnableSmtpSsl, siteSettings.SmtpPort);
                }
            }

            // Not a site-specific or unable to send a site-specific account information, using a global one
            if (!success && !string.IsNullOrEmpty(configSettings.DefaultSMTPServer) && !string.IsNullOrWhiteSpace(configSettings.FromEmailAddress)) {
                // The fallback uses the global server, from address, auth, TLS and port settings.
                MailMessage msg = PrepareMessage(configSettings.FromEmailAddress, htmlbody, textbody, cidAttachments);
                Log.EmailReports.Add("Message Prepared about to send.");
                success = DoSend(configSettings.DefaultSMTPServer, msg, configSettings.SmtpAuthUsername, configSettings.SmtpAuthPassword, configSettings.EnableSmtpAuth, configSettings.EnableSmtpSsl, configSettings.SmtpPort);
            }

            return success;
        }

        /// <summary>
        /// The MIME type comes from the content ID's extension, matched case-insensitively. .gif,
        /// .png and .css get their own types and anything else gets image/jpeg, so "chart.PNG" gets
        /// image/png. The resource's ContentId is that same key.
        /// </summary>
        static LinkedResource GetInlineAttachment(string filePath, string imageName, string tmpImgStr) {
            string mimeType = "image/jpeg";
            if (imageName.EndsWith(".gif", StringComparison.OrdinalIgnoreCase)) {
                mimeType = "image/gif";
            } else if (imageName.EndsWith(".png", StringComparison.OrdinalIgnoreCase)) {
                mimeType = "image/png";
            } else if (imageName.EndsWith(".css", StringComparison.OrdinalIgnoreCase)) {
                mimeType = "text/css";
            }

            var lr = new LinkedResource(filePath, mimeType);
            lr.TransferEncoding = TransferEncoding.Base64;
            lr.ContentId = imageName;

            return lr;
        }

        /// <summary>
        /// Builds an octet-stream attachment whose disposition carries the file's name, size and
        /// created, modified and accessed times taken from the file system.
        /// </summary>
        static Attachment GetAttachemntInfo(string imageName) {
            var attachment = new Attachment(imageName, "application/octet-stream");
            var disposition = attachment.ContentDisposition;
            disposition.CreationDate = File.GetCreationTime(imageName);
            disposition.ModificationDate = File.GetLastWriteTime(imageName);
            disposition.ReadDate = File.GetLastAccessTime(imageName);
            disposition.FileName = Path.GetFileName(imageName);
            disposition.Size = new FileInfo(imageName).Length;
            disposition.DispositionType = DispositionTypeNames.Attachment;

            return attachment;
        }

        /// <summary>
        /// The text body becomes the main Body. For any format except PlainText, the HTML is added
        /// as a Base64 alternate view and each map entry becomes either a file attachment or a
        /// linked resource of that view.
        /// </summary>
        MailMessage PrepareMessage(string from, string htmlbody, string textbody, Dictionary<string, string> imageMappingsLocalToCid) {
            // MailMessage reads address lists separated by commas, so "first;second" becomes
            // "first,second". The fields themselves are rewritten, so a second call sees the
            // converted text.
            ToAddress = ToAddress.Replace(';', ',');
            CcAddress = CcAddress.Replace(';', ',');
            var msg = new MailMessage(from, ToAddress) {
                Subject = string.IsNullOrWhiteSpace(Subject) ? "[No Subject]" : Subject,
                Body = textbody,
                BodyEncoding = Encoding.UTF8,
                SubjectEncoding = Encoding.UTF8,
                HeadersEncoding = Encoding.UTF8
            };

            if (!string.IsNullOrWhiteSpace(CcAddress)) {
                msg.CC.Add(CcAddress);
            }

            if (EmailFormat != ConfigScheduledReport.EmailFormats.PlainText) {
                var htmlAlternateView = AlternateView.CreateAlternateViewFromString(htmlbody, Encoding.UTF8, "text/html");
                htmlAlternateView.TransferEncoding = System.Net.Mime.TransferEncoding.Base64;
                msg.AlternateViews.Add(htmlAlternateView);
                foreach (var keyValuePair in imageMappingsLocalToCid) {
                    // Only keys ending in .csv or .pdf (case-sensitive) become file attachments,
                    // built from the path in the value. Every other key is embedded as an inline
                    // resource.
                    if (keyValuePair.Key.EndsWith(".csv") || keyValuePair.Key.EndsWith(".pdf")) {
                        msg.Attachments.Add(GetAttachemntInfo(keyValuePair.Value));
                    } else {
                        htmlAlternateView.LinkedResources.Add(GetInlineAttachment(keyValuePair.Value, keyValuePair.Key, keyValuePair.Key));
                    }
                }
            }

            return msg;
        }

        /// <summary>
        /// Returns true once SmtpClient.Send returns. Any exception, from port parsing to delivery,
        /// is logged with the recipients and gives false.
        /// </summary>
        static bool DoSend(string smtpServer, MailMessage msg, string smtpAuthName, string smtpAuthPassword, bool enableSmtpAuth, bool enableTls, int port) {
            bool success = false;
            using (var mailClient = new SmtpClient()) {
                try {
                    Log.EmailReports.Add("In DoSend.");
                    // "host:2525" takes host and port from the string and ignores the port
                    // argument. A plain host uses the argument only when it is positive, otherwise
                    // SmtpClient's default port. A non-numeric port makes int.Parse throw into the
                    // catch below.
                    var serverInfo = smtpServer.Split(':');
                    mailClient.Host = serverInfo[0];
                    if (serverInfo.Length == 2) {
                        mailClient.Port = int.Parse(serverInfo[1]);
                    } else {
                        if (port > 0) {
                            mailClient.Port = port;
                        }
                    }
                    mailClient.Timeout = 30000; // 30 seconds
                    mailClient.EnableSsl = enableTls;
                    mailClient.DeliveryMethod = SmtpDeliveryMethod.Network;
                    if (enableSmtpAuth) {
                        // Credentials are set only when auth is enabled and both name and password
                        // are non-empty; otherwise the client's default credential settings stand.
                        if (smtpAuthName.Length > 0 && smtpAuthPassword.Length > 0) {
                            mailClient.UseDefaultCredentials = false;
                            mailClient.Credentials = new NetworkCredential(smtpAuthName, smtpAuthPassword);
                        }
                    }

                    Log.EmailReports.Add("Sending msg: " + msg);
                    mailClient.Send(msg);
                    success = true;
                } catch (Exception ex) {
                    Log.EmailReports.Add("Email report error to " + msg.To + ": " + ex, LogLevels.Error);
                    Log.EmailReports.AddException(ex);
                }
            }

            return success;
        }
    }
}
