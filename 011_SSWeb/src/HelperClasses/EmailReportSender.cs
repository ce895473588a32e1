/*
 * Builds a report e-mail with an HTML body and a plain-text body and sends it over SMTP. The
 * caller sets the public fields (request data, format, page, account, addresses) and calls DoSend,
 * which renders the body through a ReportRenderer, wraps it in a header and footer, and hands both
 * strings to Send. Report types are rendered from query results: they are either fetched by
 * request id, reused from the earlier render in the same send, or produced by starting a retrieval
 * and polling until it finishes. Other requests are routed by the requestor string to SEO
 * suggestion tables. Send assembles the MIME message, attaches each image the renderer mapped to a
 * content id, and connects to the site's SMTP server or, when none is set, the global one.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Text;
using System.IO;
using Abderaware.Net;
using Abderaware.Net.Mime;
using System.Web.Configuration;
using System.Drawing;
using System.Xml.Serialization;
using System.Threading;

using RalveLia.Data;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using RalveLia.Config;

namespace SSWeb.HelperClasses
{
    using Seo;
    /// <summary>
    /// The public fields are inputs set before DoSend; the private renderer, date-range flag and
    /// cached results are working state that DoSend resets at the start of each call.
    /// </summary>
    public class EmailReportSender
    {
        // variables must be set by caller
        public ReportRequestInfo reportRequestData;
        /// <summary>
        /// Only the HTML value makes DoSend render an HTML body and makes Send build a message with
        /// an HTML part; any other value yields a text-only body.
        /// </summary>
        public ConfigScheduledReport.EmailFormats EmailFormat;
        public Page page;
        public Authentication ActiveAccount;
        /// <summary>
        /// Used only to sort the SEO suggestion rows before they are written.
        /// </summary>
        public ConfigSeoSettings siteSeoSettings;

        // renders the report contents
        private ReportRenderer renderer;
        /// <summary>
        /// Makes the plain-text header print '[multiple]' instead of the start and stop dates;
        /// DoSend resets it to false.
        /// </summary>
        private bool IsMultipleDateRanges;

        // results of a query run during this send, reused when requestGuid is "synchronous"
        private QueryDataReturn[] synchronousResults;

        // variables caller can optionally set
        private RalveLia.Config.ConfigUser _currentUser = null;
        /// <summary>
        /// On first read, falls back to Global.CurrentUser when the caller set nothing, and setting
        /// null makes the next read fall back again.
        /// </summary>
        public RalveLia.Config.ConfigUser CurrentUser
        {
            get
            {
                if (this._currentUser == null)
                {
                    this._currentUser = Global.CurrentUser;
                }
                return _currentUser;
            }
            set { _currentUser = value; }
        }
        private ConfigSite _currentSite = null;
        /// <summary>
        /// Loaded on first read from CurrentUser's site id, so it follows whichever user is set at
        /// that moment. A null lookup result is looked up again on the next read.
        /// </summary>
        public ConfigSite CurrentSite
        {
            get
            {
                if (this._currentSite == null)
                {
                    this._currentSite = ConfigSite.GetOne(CurrentUser.SiteID);
                }
                return _currentSite;
            }
            set { _currentSite = value; }
        }

        /// <summary>
        /// Empty CC and BCC values are left off the message, and an empty Subject is replaced by
        /// the report title in DoSend.
        /// </summary>
        public string ToAddress = "";
        public string CCAddress = "";
        public string BCCAddress = "";
        public string Subject = "";
        public string Message = "";
        /// <summary>
        /// A non-empty Question adds the interactive file name and the question line to the
        /// plain-text header.
        /// </summary>
        public string Question = "";
        public bool ShowCharts = true;
        /// <summary>
        /// When non-empty, it picks the title. For report types that RenderReportContents does not
        /// list, it also picks the body, matched case-insensitively.
        /// </summary>
        public string requestor = "";

        public EmailReportSender(Page page)
        {
            this.page = page;
        }

        /// <summary>
        /// The HTML body is rendered first, and only for the HTML format; the text body is rendered
        /// next. Both go through the same renderer, with DeliveryFormat switched between them. A
        /// render failure in either format is replaced by the no-report resource string instead of
        /// ending the send.
        /// </summary>
        public void DoSend()
        {
            this.IsMultipleDateRanges = false;
            this.synchronousResults = null;

            this.renderer = new ReportRenderer(this.page, this.CurrentUser, this.CurrentSite);

            Utility.Log.Trace("    -- Loading filter sets", "EmailReports_detailed.log", -100, "Debugging");

            this.renderer.forceStandardCharts = true;
            this.renderer.ShowCharts = this.ShowCharts;

            string htmlMessageBody = "";
            string textMessageBody = "";

            Utility.Log.Trace("    -- Rendering Report", "EmailReports_detailed.log", -10, "Debugging");

            if (this.EmailFormat == ConfigScheduledReport.EmailFormats.HTML)
            {
                // HTML Format
                this.renderer.DeliveryFormat = ReportDeliveryFormat.EmailHtml;
                try
                {
                    htmlMessageBody = this.RenderReportContents();
                }
                catch
                {
                    htmlMessageBody = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@NoReport");
                }
            }
            // TEXT Format
            this.renderer.DeliveryFormat = ReportDeliveryFormat.EmailPlainText;
            try
            {
                textMessageBody = this.RenderReportContents();
            }
            catch
            {
                textMessageBody = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@NoReport");
            }
            Utility.Log.Trace("    -- Generating email HTML and TEXT parts", "EmailReports_detailed.log", -10, "Debugging");

            // The title is computed once and used as the default subject and in both headers.
            string reportTitle = this.GetReportTitle();
            if (this.Subject == "")
                this.Subject = reportTitle;

            // build HTML version
            StringBuilder HTMLEmail = new StringBuilder();
            HTMLEmail.Append(this.GetEmailHeader(reportTitle, this.Message, true));
            HTMLEmail.Append(htmlMessageBody);
            HTMLEmail.Append(this.GetEmailFooter(true));

            // build TEXT version
            StringBuilder textEmail = new StringBuilder();
            textEmail.Append(this.GetEmailHeader(reportTitle, this.Message, false));
            textEmail.Append(textMessageBody);
            textEmail.Append(this.GetEmailFooter(false));

            Utility.Log.Trace("    -- Spooling email", "EmailReports_detailed.log", -10, "Debugging");

            this.Send(HTMLEmail.ToString(), textEmail.ToString());
        }

        /// <summary>
        /// Five report types take the query-result path; any other type is handled by requestor.
        /// </summary>
        private string RenderReportContents()
        {
            switch (this.reportRequestData.type)
            {
                case ReportTypes.ReportItem:
                case ReportTypes.Favorite:
                case ReportTypes.Custom:
                case ReportTypes.Standard:
                case ReportTypes.Interactive:
                    return this.GetReportBody();
                default:
                    return this.GetNonReportBody();
            }
        }

        private string GetNonReportBody()
        {
            // Lowercasing makes 'SeoKeywordSuggestions' match the first case; an unknown requestor
            // returns an empty body.
            switch (this.requestor.ToLowerInvariant())
            {
                case ("seokeywordsuggestions"):
                    return this.GetSeoKeywordSuggestionsBody();

                case ("seocompetitorsuggestions"):
                    return this.GetSeoCompetitorSuggestionsBody();

                default:
                    return "";
            }
        }

        private string GetSeoCompetitorSuggestionsBody()
        {
            string title = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@ReportItem_SeoSuggestedCompetitors");
            string[] headings = new string[]{
                EvbeDex.Common.ResourceManager.GetGlobalResourceString("@SuggestedCompetitor"),
                EvbeDex.Common.ResourceManager.GetGlobalResourceString("@Url"),
                EvbeDex.Common.ResourceManager.GetGlobalResourceString("@Score")
            };

            // There is one settings entry per heading, in the same order as the headings; the
            // score column is written without HTML encoding.
            ReportColumnSettings[] columnSettings = new ReportColumnSettings[]
            {
                new ReportColumnSettings()
                {
                    horizontalAlignment= ReportColumnHorizontalAlignment.Left,
                    htmlEncode = true
                },
                new ReportColumnSettings()
                {
                    horizontalAlignment= ReportColumnHorizontalAlignment.Left,
                    htmlEncode = true
                },
                new ReportColumnSettings()
                {
                    horizontalAlignment= ReportColumnHorizontalAlignment.Center,
                    htmlEncode = false
                }
            };

            ReportWriter writer = new ReportWriter(title, headings, columnSettings);
            // Rows are read through SeoHelper and sorted with the site SEO settings, and the table
            // gets one row per item in sorted order.
            SeoSuggestedCompetitorSessionItem[] competitors = SeoHelper.GetSeoSuggestedCompetitorSessionData();
            competitors = SeoHelper.SortSuggestedCompetitors(competitors, this.siteSeoSettings);

            foreach (SeoSuggestedCompetitorSessionItem competitor in competitors)
            {
                string[] values = new string[]{
                    competitor.Name,
                    competitor.Url,
                    competitor.Score.ToString()
                };

                writer.AddRow(values);
            }

            return writer.GetHtml();

        }

        private string GetSeoKeywordSuggestionsBody()
        {
            string title = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@ReportItem_SeoSuggestedKeywords");
            string[] headings = new string[]{
                EvbeDex.Common.ResourceManager.GetGlobalResourceString("@SuggestedKeyword"),
                EvbeDex.Common.ResourceManager.GetGlobalResourceString("@Keyword"),
                EvbeDex.Common.ResourceManager.GetGlobalResourceString("@SearchCount")
            };

            ReportColumnSettings[] columnSettings = new ReportColumnSettings[]
            {
                new ReportColumnSettings()
                {
                    horizontalAlignment= ReportColumnHorizontalAlignment.Left,
                    htmlEncode = true
                },
                new ReportColumnSettings()
                {
                    horizontalAlignment= ReportColumnHorizontalAlignment.Center,
                    htmlEncode = true
                },
                new ReportColumnSettings()
                {
                    horizontalAlignment= ReportColumnHorizontalAlignment.Center,
                    htmlEncode = false
                }
            };

            ReportWriter writer = new ReportWriter(title, headings, columnSettings);
            SeoSuggestedKeywordSessionItem[] keywords = SeoHelper.GetSeoSuggestedKeywordSessionData();
            keywords = SeoHelper.SortSuggestedKeywords(keywords, this.siteSeoSettings);

            foreach (SeoSuggestedKeywordSessionItem keyword in keywords)
            {
                // Values follow the heading order: suggested keyword, keyword text, then search
                // count text.
                string[] values = new string[]{
                    keyword.Keyword,
                    keyword.IsKeywordText,
                    keyword.SearchCountText
                };

                writer.AddRow(values);
            }

            return writer.GetHtml();

        }

        /// <summary>
        /// A non-empty requestor decides the title even for report types. An unknown requestor
        /// gives an empty title, which leaves Subject empty, so Send falls back to '[No Subject]'.
        /// </summary>
        private string GetReportTitle()
        {
            if (requestor.HasValue())
            {
                switch (this.requestor.ToLowerInvariant())
                {
                    case ("seokeywordsuggestions"):
                        return EvbeDex.Common.ResourceManager.GetGlobalResourceString("@ReportItem_SeoSuggestedKeywords");

                    case ("seocompetitorsuggestions"):
                        return EvbeDex.Common.ResourceManager.GetGlobalResourceString("@ReportItem_SeoSuggestedCompetitors");

                    default:
                        return "";
                }
            }
            else
            {
                // With no requestor, the title is looked up from the report type and item id for
                // the current user.
                string itemId = this.reportRequestData.reportSettings.reportItemId;
                return ReportHelper.GetReportTitle(this.reportRequestData.type, itemId, CurrentUser);
            }
        }

        /// <summary>
        /// The HTML header opens the html and body tags and inlines the report stylesheet, and
        /// GetEmailFooter closes both tags. The caller's message is HTML encoded and its CRLF
        /// breaks become br tags, so 'Hi\r\nAll' becomes 'Hi&lt;br&gt;All'. The text header adds
        /// site, file, dates and question only when reportSettings is present.
        /// </summary>
        private string GetEmailHeader(string Title, string message, bool isHTML)
        {
            StringBuilder sb = new StringBuilder();

            if (isHTML == true)
            {
                // Do HTML formatted message
                sb.AppendFormat("<html><head><title>{0}</title>\r\n", HttpUtility.HtmlEncode(Title));
                sb.Append("</head>\r\n");
                sb.AppendFormat("<body>");
                sb.AppendFormat("\r\n<style>\r\n{0}\r\n</style>\r\n", this.GetStyleContents());

                if (message.Trim().Length > 0)
                { sb.AppendFormat("<p>{0}</p><hr>", HttpUtility.HtmlEncode(message).Replace("\r\n", "<br>")); }

            }
            else
            {
                // Do TEXT formatted message
                sb.AppendFormat("{0} \r\n", Title);
                if (this.reportRequestData.reportSettings != null)
                {
                    sb.AppendFormat("Site Name: {0} \r\n", ActiveAccount.SiteName);
                    if (this.Question != "")
                    { sb.AppendFormat("File: {0}\r\n", this.reportRequestData.reportSettings.InteractiveFileName); }
                    // The single-range line prints the start and stop dates in the server's short
                    // date format.
                    if (IsMultipleDateRanges == true)
                    { sb.AppendFormat("Date Range: [multiple] \r\n"); }
                    else
                    { sb.AppendFormat("Date Range: {0} to {1} \r\n", this.reportRequestData.reportSettings.startDate.ToShortDateString(), this.reportRequestData.reportSettings.stopDate.ToShortDateString()); }
                    if (this.Question != "")
                    { sb.AppendFormat("Question: {0}\r\n", this.Question); }
                    else
                    { sb.AppendFormat("\r\n"); }
                }
            }

            return sb.ToString();
        }
        /// <summary>
        /// Reads Reports.css from the current theme's Reporting folder. Any read failure returns an
        /// empty string, so the e-mail goes out without styles, and the finally block closes the
        /// reader in both cases.
        /// </summary>
        private string GetStyleContents()
        {
            string cssContents = "";
            System.IO.StreamReader cssStream = null;
            try
            {
                cssStream = new StreamReader(EvbeDex.Web.WebPath.PhysicalAppPath + "App_Themes\\" + SkinHelper.GetTheme() + "\\CSS\\Reporting\\Reports.css");
                cssContents = cssStream.ReadToEnd();
            }
            catch { }
            finally
            {
                if (cssStream != null)
                {
                    cssStream.Close();
                }
                cssStream = null;
            }
            return cssContents;
        }

        private string GetEmailFooter(bool isHTML)
        {
            StringBuilder sb = new StringBuilder();
            // Any edition other than Enterprise is labelled Professional.
            string editionName = Licensing.LicensingHelper.Edition == EvbeDex.Common.Licensing.Models.EditionType.Enterprise ? "Enterprise Edition" : "Professional Edition";
            if (isHTML == true)
            {
                // The placeholders are {0} version, {1} time stamp, {2} current year and {3}
                // edition name, in the order of the AppendFormat arguments below. The trailing td,
                // tr and table tags close the table that is opened next.
                const string promoteOnFooter = "<font size='1' face='Arial' class='tiptext'>This report generated by RalveLia {3} {0}<br>Copyright&copy; 2002-{2} Example Corp.  All Rights Reserved<br>{1}</font></td></tr></table>";

                sb.Append("<table border='0' align='center'><tr><td>");

                sb.AppendFormat(promoteOnFooter, CustomStatsPage.ApplicationVersion, 
                    System.DateTime.Now.ToString("ddd, dd MMM yyyy hh':'mm':'ss tt 'GMT'zzz "), 
                    DateTime.Now.Year, 
                    editionName);

                // Closes the html and body tags opened by GetEmailHeader.
                sb.Append("</body></html>");
            }
            else
            {
                sb.Append("\r\n------------------------------------------------------------ \r\n");
                sb.AppendFormat("This report generated by RalveLia {0} {1} \r\n", 
                    editionName, 
                    CustomStatsPage.ApplicationVersion);

                sb.AppendFormat("Copyright (c) 2002-{0} Example Corp.  All Rights Reserved\r\n ", 
                    DateTime.Now.Year);

                sb.Append(System.DateTime.Now.ToString("ddd, dd MMM yyyy hh':'mm':'ss tt 'GMT'zzz "));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Chooses where the results come from by requestGuid. When the id is 'synchronous' and
        /// cached results exist, they are reused, so the text render of a send does not run the
        /// query a second time. Any other non-empty id is fetched from the service. An empty id
        /// starts a new retrieval, caches its results and marks the request 'synchronous'.
        /// </summary>
        private string GetReportBody()
        {
            // Setting this flag also turns on the step traces that Send writes.
            renderer.SaveToEmailReportLog = true;

            StringBuilder reportBodySB = new StringBuilder();
            QueryDataReturn[] results;
            if (this.reportRequestData.requestGuid == "synchronous" && this.synchronousResults != null)
            {
                results = this.synchronousResults;
            }
            else if (this.reportRequestData.requestGuid.HasValue())
            {
                results = ServiceCommunication.GetReportRequestResults(CurrentUser.SiteID, this.reportRequestData.requestGuid);
            }
            else
            {
                results = DoReportRetrieval(this.CurrentUser.SiteID, this.reportRequestData);
                this.synchronousResults = results;
                // This changes the caller's request object, so after the send its requestGuid is
                // no longer empty.
                this.reportRequestData.requestGuid = "synchronous";
            }
            renderer.WriteReportResults(reportBodySB, results, reportRequestData);
            return reportBodySB.ToString();
        }

        /// <summary>
        /// Generates one query per entry in multiReportSettings and starts them all as one request.
        /// It then polls the status: first after 500 ms, then once a second while Processing, and
        /// stops after 10 minutes. Only a Completed state fetches results; a timeout or any other
        /// state returns an empty array.
        /// </summary>
        private QueryDataReturn[] DoReportRetrieval(int siteId, ReportRequestInfo reportRequestData)
        {
            ReportSettings[] reportsSettings = reportRequestData.multiReportSettings;
            string[] queryTexts = new string[reportsSettings.Length];
            string[][] otherValues = new string[reportsSettings.Length][];
            int i;
            ReportRenderItem renderItem;
            ReportQueryGenerator queryGenerator;
            for (i = 0; i < reportsSettings.Length; i++)
            {
                // The query text and other values are stored at the same index i, so each query
                // stays paired with its own values for the service call.
                renderItem = new ReportRenderItem(renderer, reportsSettings[i]);
                queryGenerator = new ReportQueryGenerator(renderItem, siteId, CurrentUser.UserName);
                queryGenerator.GenerateQuery();

                queryTexts[i] = queryGenerator.QueryText;
                otherValues[i] = queryGenerator.OtherValues;
            }

            string requestGuid = ServiceCommunication.BeginReportDataRetrieval(siteId, queryTexts, otherValues);
            //Set up basic timeout info
            const int stopMinutes = 10;
            DateTime processStart = DateTime.Now;
            //Watch status until the request finishes or it hits the stop minutes threshold
            System.Threading.Thread.Sleep(500);
            ReportRequestStatus syncProcessingState = ServiceCommunication.GetReportRequestStatus(siteId, requestGuid);
            while (syncProcessingState.processingState == ReportRequestProcessingState.Processing)
            {
                if ((DateTime.Now - processStart).TotalMinutes >= stopMinutes)
                {
                    //break once the stop minutes threshold has passed
                    break;
                }
                //Sleep for a second and check again
                System.Threading.Thread.Sleep(1000);
                syncProcessingState = ServiceCommunication.GetReportRequestStatus(siteId, requestGuid);
            } //While processing

            QueryDataReturn[] results = new QueryDataReturn[] { }; //By default return an empty array
            if (syncProcessingState.processingState == ReportRequestProcessingState.Completed)
            {
                //Completed, return the result
                results = ServiceCommunication.GetReportRequestResults(siteId, requestGuid);
            }

            return results;
        }


        /// <summary>
        /// Reads the whole file, base64-encodes it, and splits the text into lines of at most 76
        /// characters, each ending in CRLF; 200 characters become lines of 76, 76 and 48. The media
        /// type is image/jpeg unless the name ends in .gif, .png or .css, compared
        /// case-insensitively. tmpImgStr becomes the Content-ID in angle brackets, so HTML that
        /// refers to cid:tmpImgStr resolves to this inline part.
        /// </summary>
        public Part GetImagePart(string filePath, string imageName, string tmpImgStr)
        {
            string data = "";
            using (var fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                byte[] fileBytes = new byte[fileStream.Length];
                fileStream.Read(fileBytes, 0, (int)fileStream.Length);
                data = Convert.ToBase64String(fileBytes);
            }
            StringBuilder formattedData = new StringBuilder();
            int cntr = 0;
            int len;
            while (cntr < data.Length)
            {
                len = data.Length - cntr;
                if (len > 76)
                    len = 76;
                formattedData.Append(data.Substring(cntr, len));
                formattedData.Append("\r\n");
                cntr += len;
            }

            string mediaType = "image";
            string mediaSubType = "jpeg";
            if (imageName.ToLower(System.Globalization.CultureInfo.InvariantCulture).EndsWith(".gif"))
                mediaSubType = "gif";
            else if (imageName.ToLower(System.Globalization.CultureInfo.InvariantCulture).EndsWith(".png"))
                mediaSubType = "png";
            else if (imageName.ToLower(System.Globalization.CultureInfo.InvariantCulture).EndsWith(".css"))
            {
                mediaType = "text";
                mediaSubType = "css";
            }

            Part part = new Part(mediaType, mediaSubType, formattedData.ToString());
            part.ContentSubtypeParameters.Add("name", "\"" + imageName + "\"");
            part.Headers.Add(new Header("Content-Transfer-Encoding", "base64"));
            part.Headers.Add(new Header("Content-ID", "<" + tmpImgStr + ">"));
            part.Headers.Add(new Header("Content-Description", tmpImgStr));
            part.Headers.Add(new Header("Content-Disposition", "inline"));

            return part;
        }

        /// <summary>
        /// Builds the MIME message for the chosen format, sets its headers and adds the image
        /// parts. It then transmits through the site's SMTP server when the site's SMTPServer is
        /// non-empty, and otherwise through the global DefaultSMTPServer. A transmit exception is
        /// logged with the recipient and not rethrown, and the finally block disconnects in both
        /// cases.
        /// </summary>
        public void Send(string htmlbody, string textbody)
        {
            // Step traces are written only when the renderer's SaveToEmailReportLog flag is set,
            // which GetReportBody does for report types.
            if (renderer.SaveToEmailReportLog)
            { Utility.Log.Trace("      -- Function entry", "EmailReports_detailed.log", -100, "Debugging"); }

            // Licensing key
            MessageBase.LicenseKey = "YOUR-LICENSE-KEY";
            Abderaware.Net.Smtp.LicenseKey = "YOUR-LICENSE-KEY";

            ConfigSettings globalSettings = AppConfigFile.Settings;
            ConfigSiteSettings siteSettings = ConfigSiteSettings.GetOne(ActiveAccount.SiteID);

            Smtp smtp = new Smtp();
            Message messagex = null;

            // create message body
            if (renderer.SaveToEmailReportLog)
            { Utility.Log.Trace("      -- Setup Message Parts", "EmailReports_detailed.log", -100, "Debugging"); }
            // In the HTML format the message is multipart/related, with the HTML part first and
            // the plain-text part second. The text format is multipart only when charts are shown,
            // so that images can be attached; otherwise it is a single text/plain message.
            if (this.EmailFormat == ConfigScheduledReport.EmailFormats.HTML)
            {
                // HTML Format
                messagex = new Message("multipart", "related", "This email must be viewed in an HTML capable mail client.");
                messagex.Parts.Add(new Part("text", "html", htmlbody));
                messagex.Parts.Add(new Part("text", "plain", textbody));
            }
            else
            {
                // TEXT Format                    
                if (this.ShowCharts == true)
                {
                    messagex = new Message("multipart", "related", "This is a multipart message with image attachments");
                    messagex.Parts.Add(new Part("text", "plain", textbody));
                }
                else
                { messagex = new Message("text", "plain", textbody); }
            }

            // create message headers
            if (renderer.SaveToEmailReportLog)
            { Utility.Log.Trace("      -- Setup Message Headers", "EmailReports_detailed.log", -100, "Debugging"); }
            if (Subject.Trim().Length > 0)
            { messagex.Subject = Subject; }
            else
            { messagex.Subject = "[No Subject]"; }
            messagex.To = ToAddress;

            if (CCAddress.Trim().Length > 0)
            { messagex.CC = CCAddress; }

            if (BCCAddress.Trim().Length > 0)
            { messagex.BCC = BCCAddress; }

            // The site's from address is used when it is non-empty; otherwise the global from
            // address is used.
            if (siteSettings.EmailReportFromAddress == null || siteSettings.EmailReportFromAddress.Length == 0)
                messagex.From = globalSettings.FromEmailAddress;
            else
                messagex.From = siteSettings.EmailReportFromAddress;


            // insert image attachment parts
            if (renderer.SaveToEmailReportLog)
            { Utility.Log.Trace("      -- Getting Image Parts", "EmailReports_detailed.log", -100, "Debugging"); }

            // Images are attached in the HTML format or when charts are shown. Each renderer
            // mapping value starts with 'cid:', which Substring(4) strips, so 'cid:chart1' gives
            // the content id 'chart1'.
            if (this.EmailFormat == ConfigScheduledReport.EmailFormats.HTML || this.ShowCharts == true)
            {
                foreach (string imagePath in renderer.ImageMappingsLocalToCID.Keys)
                {
                    Part imagePart = GetImagePart(imagePath, Path.GetFileName(imagePath), ((string)renderer.ImageMappingsLocalToCID[imagePath]).Substring(4)); // Substring to remove 'cid:' prefix
                    messagex.Parts.Add(imagePart);
                }
            }

            // transmit message
            try
            {
                // The port is parsed as in the admin test: exactly one colon gives host and port,
                // and otherwise the whole value is the host on port 25. Credentials are set only
                // when authentication is enabled and both name and password are non-empty.
                if (siteSettings.SMTPServer != null && siteSettings.SMTPServer.Length > 0)
                {
                    // site specific SMTP server
                    if (this.renderer.SaveToEmailReportLog)
                    { Utility.Log.Trace("        -- Logging into " + siteSettings.SMTPServer, "EmailReports_detailed.log", -100, "Debugging"); }

                    if (siteSettings.EnableSmtpAuth && siteSettings.SmtpAuthUsername.Length > 0 && siteSettings.SmtpAuthPassword.Length > 0)
                    {
                        smtp.AuthenticationType = Smtp.AuthenticationTypes.LoginUsingAuthLogin;
                        smtp.LogonName = siteSettings.SmtpAuthUsername;
                        smtp.LogonPassword = siteSettings.SmtpAuthPassword;
                    }

                    string[] siteServers = siteSettings.SMTPServer.Split(new char[] { ':' });
                    if (siteServers.Length == 2)
                    { smtp.Connect(siteServers[0], int.Parse(siteServers[1]), 5); }
                    else
                    { smtp.Connect(siteSettings.SMTPServer, 25, 5); }
                }
                else
                {
                    // global SMTP server
                    if (this.renderer.SaveToEmailReportLog)
                    { Utility.Log.Trace("        -- Logging into " + globalSettings.DefaultSMTPServer, "EmailReports_detailed.log", -100, "Debugging"); }

                    if (globalSettings.EnableSmtpAuth && globalSettings.SmtpAuthUsername.Length > 0 && globalSettings.SmtpAuthPassword.Length > 0)
                    {
                        smtp.AuthenticationType = Smtp.AuthenticationTypes.LoginUsingAuthLogin;
                        smtp.LogonName = globalSettings.SmtpAuthUsername;
                        smtp.LogonPassword = globalSettings.SmtpAuthPassword;
                    }

                    // The global server value follows the same host, port and credential rules as
                    // the site server above.
                    string[] servers = globalSettings.DefaultSMTPServer.Split(new char[] { ':' });
                    if (servers.Length == 2)
                    { smtp.Connect(servers[0], int.Parse(servers[1]), 5); }
                    else
                    { smtp.Connect(globalSettings.DefaultSMTPServer, 25, 5); }
                }

                if (this.renderer.SaveToEmailReportLog)
                { Utility.Log.Trace("        -- transmitting", "EmailReports_detailed.log", -100, "Debugging"); }

                smtp.SendMessage(messagex, 10);
            }
            catch (Exception ex)
            {
                Utility.Log.Trace(ex.ToString(), "EmailReports_detailed.log", -10, "Debugging");
                // The second trace, which has no file name, records the recipient together with
                // the error, in addition to the detailed log.
                Utility.Log.Trace("Email report error to " + messagex.To + ": " + ex.ToString());
            }
            finally
            {
                smtp.Disconnect();

                if (this.renderer.SaveToEmailReportLog)
                { Utility.Log.Trace("        -- exiting doSend function", "EmailReports_detailed.log", -100, "Debugging"); }
            }
        }
    }
}
