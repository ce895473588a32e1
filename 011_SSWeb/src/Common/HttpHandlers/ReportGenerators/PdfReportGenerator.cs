/*
 * Builds a PDF from a ReportHandlerResult with MigraDocCore, then either streams it to the HTTP
 * response as a download or saves it under App_Data/Temp and returns the path. GeneratePdfDocument
 * is the shared path. It sets the library's static image source and defines the styles. It then
 * adds a cover section, followed by one section per report item with its own header, chart image,
 * data table and footer. Both public entry points render the document with PdfDocumentRenderer and
 * save it. They differ only in where the bytes go and in how failures are reported.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Web;
using MigraDocCore.DocumentObjectModel;
using MigraDocCore.DocumentObjectModel.Tables;
using MigraDocCore.Rendering;
using MigraDocCore.DocumentObjectModel.MigraDoc.DocumentObjectModel.Shapes;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using SSWeb.Common.HttpHandlers.JsonObjects;
using SSWeb.HelperClasses;

namespace SSWeb.Common.HttpHandlers.ReportGenerators
{
    /// <summary>
    /// The class keeps no instance state; apart from the RenderReport override every member is
    /// static, and the four readonly colors are shared by the styles, the cover and the tables of
    /// every document.
    /// </summary>
    public class PdfReportGenerator : ReportGeneratorBase
    {
        /// <summary>
        /// BlueColor
        /// </summary>
        static readonly Color BlueColor = new Color(0, 130, 200);

        /// <summary>
        /// TextColor
        /// </summary>
        static readonly Color TextColor = new Color(0x22, 0x22, 0x22);

        /// <summary>
        /// BorderColor
        /// </summary>
        static readonly Color BorderColor = new Color(153, 153, 153);

        /// <summary>
        /// HeadingTextColor
        /// </summary>
        static readonly Color HeadingTextColor = new Color(102, 102, 102);


        /// <summary>
        /// GeneratePdfDocument
        /// </summary>
        /// <param name="generatedReport"></param>
        /// <returns></returns>
        private static Document GeneratePdfDocument(ReportHandlerResult generatedReport)
        {
            // Any exception while building is logged and turns into an empty Document, so errors
            // from this method never reach its callers. This includes First() on an empty
            // ReportItems list in the date fallback below.
            try
            {
                // Create a MigraDoc document; images are read through ImageSharp
                if (ImageSource.ImageSourceImpl == null)
                    ImageSource.ImageSourceImpl = new PdfSharpCore.Utils.ImageSharpImageSource<SixLabors.ImageSharp.PixelFormats.Rgba32>();
                // Subject joins the application name, the report label and today's date in the
                // current culture's short date pattern.
                var document = new Document
                {
                    Info =
                    {
                        Author = "EvbeDex Inc.",
                        Subject = string.Format("{0} {1} - {2}",
                            CustomPage.ApplicationFriendlyName,
                            GlobalStrings.Report,
                            DateTime.Now.ToString("d")),
                        Title = generatedReport.Title
                    }
                };

                // A missing site gives an empty name, so the cover still adds its subtitle
                // paragraph, just with no text.
                var site = ConfigSite.GetOne(generatedReport.InputParameters.siteID);
                var siteName = site == null ? "" : site.Name;
                // Styles must be defined before any section refers to them; passing false for
                // multidoc keeps Heading2 to Heading4 at outline levels 2 to 4.
                PdfDefineStyles(document, false);
                // When either requested date is unset, the cover takes its range from the first
                // report item's dateBegin and dateEnd strings instead.
                if (generatedReport.InputParameters.DateStart == DateTime.MinValue ||
                    generatedReport.InputParameters.DateEnd == DateTime.MinValue)
                {
                    DateTime beginDate;
                    DateTime endDate;
                    // A failed TryParse leaves MinValue in the out variable, which makes
                    // PdfDefineCover leave out the date line.
                    DateTime.TryParse(generatedReport.ReportItems.First().Properties.dateBegin, out beginDate);
                    DateTime.TryParse(generatedReport.ReportItems.First().Properties.dateEnd, out endDate);
                    PdfDefineCover(document, generatedReport.Title, siteName, beginDate, endDate);
                }
                else
                {
                    PdfDefineCover(document,
                        generatedReport.Title,
                        siteName,
                        generatedReport.InputParameters.DateStart,
                        generatedReport.InputParameters.DateEnd);
                }
                // pageCounter counts report items, not physical pages. With three items the
                // footers get positions 1, 2 and 3 out of 3, however many pages each item spans,
                // and the cover section is not counted.
                var pageCounter = 1;
                foreach (var reportItem in generatedReport.ReportItems)
                {
                    // New section per report
                    var section = document.AddSection();

                    // Header, content and footer all belong to this item's section, so every item
                    // carries its own title header and its own numbered footer.
                    DefineHeaders(section, generatedReport.Title);
                    AddReportItem(section, reportItem);
                    DefineFooters(section, pageCounter, generatedReport.ReportItems.Count);
                    pageCounter++;
                }

                // Return completed document
                return document;
            }
            catch (Exception ex)
            {
                // The logged exception is the only trace of the failure; callers go on to render
                // and deliver the blank Document they get back.
                RalveLia.Config.Utility.Logging.Log.SSWeb.AddException(ex);
                return new Document();
            }
        }

        /// <summary>
        /// RenderReport
        /// </summary>
        /// <param name="context"></param>
        /// <param name="generatedReport"></param>
        public override void RenderReport(HttpContext context, ReportHandlerResult generatedReport)
        {
            // The PDF is rendered completely into memory first, so Content-Length can be set from
            // the finished byte count before anything is written.
            try
            {
                // Build errors never arrive at this catch because GeneratePdfDocument handles its
                // own; this try covers rendering, saving and writing the response.
                var document = GeneratePdfDocument(generatedReport);

                // Generate the pdf in the stream
                using (var stream = new MemoryStream())
                {
                    // Render it to a PDF document
                    var renderer = new PdfDocumentRenderer(true)
                    {
                        Document = document
                    };
                    // The true argument selects the renderer's Unicode mode; RenderDocument lays
                    // out the pages and has to run before PdfDocument is saved.
                    renderer.RenderDocument();

                    // Save the document...
                    renderer.PdfDocument.Save(stream, false);

                    // Clean and add pdf to the response object
                    context.Response.Clear();
                    // The response is cleared above so only the PDF bytes are sent; the attachment
                    // disposition makes browsers download the file as report.pdf rather than show
                    // it inline.
                    context.Response.ContentType = "application/pdf";
                    context.Response.AddHeader("Content-Disposition", "attachment; filename=report.pdf");
                    // The invariant culture keeps the length a plain digit string whatever the
                    // thread culture is.
                    context.Response.AddHeader("content-length",
                        stream.Length.ToString(CultureInfo.InvariantCulture));
                    // ToArray copies the whole buffer into one array, and Flush sends it to the
                    // client at once.
                    context.Response.BinaryWrite(stream.ToArray());
                    context.Response.Flush();
                    stream.Close();
                }
            }
            catch (Exception err)
            {
                // On failure the exception is logged and the client gets a server error without it.
                RalveLia.Config.Utility.Logging.Log.SSWeb.AddException(err);
                context.Response.ContentType = "text/plain";
                context.Response.StatusCode = 500;
            }
        }

        /// <summary>
        /// Constructs a fully rendered PDF document from the passed in report
        /// and saves it to a temp file on disk
        /// </summary>
        /// <param name="generatedReport">the report to write to temp file as a PDF</param>
        /// <returns>the path to the temp PDF</returns>
        public static string RenderReportToTempFile(ReportHandlerResult generatedReport)
        {
            // Unlike RenderReport, failures here are not logged: any exception while building,
            // rendering or saving yields null, so callers must check the returned path for null.
            try
            {
                var document = GeneratePdfDocument(generatedReport);

                // Render it to a PDF document
                var renderer = new PdfDocumentRenderer(true) {Document = document};
                renderer.RenderDocument();

                // Save the document...
                var tempPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp", Guid.NewGuid().ToString("n") + ".pdf");
                // The file name is a fresh GUID in "n" form, 32 hex digits without hyphens, so
                // concurrent reports get separate files; this method leaves the file on disk and
                // never deletes it.
                renderer.PdfDocument.Save(tempPath);
                return tempPath;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// DefineHeaders
        /// </summary>
        /// <param name="section"></param>
        /// <param name="documentationTitle"></param>
        private static void DefineHeaders(Section section, string documentationTitle)
        {
            // The leading tab moves the title to the right-aligned 16cm tab stop that
            // PdfDefineStyles puts on the Header style, placing the title at the right edge.
            var header = new HeaderFooter();
            var paragraph = header.AddParagraph();
            // 10pt overrides the 12pt inherited from Normal for the header line only.
            paragraph.Format.Font.Size = "10pt";
            paragraph.AddText("\t" + documentationTitle);
            section.Headers.Primary = header;
        }

        /// <summary>
        /// DefineFooters
        /// </summary>
        /// <param name="section"></param>
        /// <param name="pageCount"></param>
        /// <param name="totalPages"></param>
        private static void DefineFooters(Section section, int pageCount, int totalPages)
        {
            // The footer is one centered paragraph holding two lines: the paging text, then the
            // generation time.
            var footer = new HeaderFooter();
            var paragraph = footer.AddParagraph();

            paragraph.Format.Alignment = ParagraphAlignment.Center;
            paragraph.Format.Font.Size = "10pt";
            // Paging is the Page label followed by LimitRange filled with the item position and
            // the item count, e.g. 2 and 5 for the second of five report items.
            var paging = string.Format("{0} {1}",
                GlobalStrings.Page,
                string.Format(GlobalStrings.LimitRange, pageCount, totalPages));
            // The timestamp uses a 12-hour clock with AM/PM designator and UTC offset; it is taken
            // each time this runs, so every section records its own moment.
            var showGenerationdate = string.Format("{0}: {1}",
                GlobalStrings.DateGenerated,
                DateTime.Now.ToString("yyyy MMM dd - hh:mm:ss tt zzz"));
            // The two parts are joined with CRLF into a single text run.
            var footertext = string.Format("{0}\r\n{1}", paging, showGenerationdate);
            paragraph.AddText(footertext);
            section.Footers.Primary = footer;
        }

        /// <summary>
        /// PdfDefineStyles
        /// </summary>
        /// <param name="document"></param>
        /// <param name="multidoc"></param>
        private static void PdfDefineStyles(Document document, bool multidoc)
        {
            // Pdf Styles are NOT web styles! They are font, paragraph formats

            // Get the predefined style Normal.
            var style = document.Styles["Normal"];

            // Because all styles are derived from Normal, the next line changes the 
            // font of the whole document. Or, more exactly, it changes the font of
            // all styles and paragraphs that do not redefine the font.
            style.Font.Name = "Times New Roman";
            // Normal is the base of every style, so these settings reach everything that does not
            // override them, including the P, PRE and LI styles created below.
            style.Font.Size = "12pt";
            style.Font.Color = TextColor;

            // Heading1 to Heading9 are predefined styles with an outline level. An outline level
            // other than OutlineLevel.BodyText automatically creates the outline (or bookmarks) 
            // in PDF.

            style = document.Styles["Heading1"];
            // Heading1 to Heading5 differ in size, color and underline. All of them keep with the
            // next paragraph so a heading is not left alone at a page bottom, and none forces a
            // page break.
            style.Font.Size = 20;
            style.Font.Bold = true;
            style.Font.Underline = MigraDocCore.DocumentObjectModel.Underline.Single;
            style.Font.Color = BlueColor;
            style.ParagraphFormat.SpaceBefore = 12;
            style.ParagraphFormat.SpaceAfter = 18;
            style.ParagraphFormat.KeepWithNext = true;
            style.ParagraphFormat.PageBreakBefore = false;
            style.ParagraphFormat.OutlineLevel = OutlineLevel.Level1;

            style = document.Styles["Heading2"];
            style.Font.Size = 18;
            style.Font.Bold = true;
            style.Font.Color = BlueColor;
            style.Font.Underline = MigraDocCore.DocumentObjectModel.Underline.None;
            style.ParagraphFormat.SpaceBefore = 12;
            style.ParagraphFormat.SpaceAfter = 12;
            style.ParagraphFormat.KeepWithNext = true;
            style.ParagraphFormat.PageBreakBefore = false;
            // With multidoc true, Heading2 to Heading4 all drop to outline level 1 so their
            // bookmarks sit at the top level; GeneratePdfDocument passes false.
            style.ParagraphFormat.OutlineLevel = multidoc ? OutlineLevel.Level1 : OutlineLevel.Level2;

            style = document.Styles["Heading3"];
            style.Font.Size = 14;
            style.Font.Bold = true;
            style.Font.Color = BlueColor;
            style.Font.Underline = MigraDocCore.DocumentObjectModel.Underline.None;
            style.ParagraphFormat.SpaceBefore = 12;
            style.ParagraphFormat.SpaceAfter = 9;
            style.ParagraphFormat.KeepWithNext = true;
            style.ParagraphFormat.PageBreakBefore = false;
            style.ParagraphFormat.OutlineLevel = multidoc ? OutlineLevel.Level1 : OutlineLevel.Level3;

            style = document.Styles["Heading4"];
            style.Font.Size = 12;
            style.Font.Bold = true;
            style.Font.Italic = false;
            style.Font.Underline = MigraDocCore.DocumentObjectModel.Underline.Single;
            style.Font.Color = TextColor;
            style.ParagraphFormat.SpaceBefore = 12;
            style.ParagraphFormat.SpaceAfter = 9;
            style.ParagraphFormat.KeepWithNext = true;
            style.ParagraphFormat.PageBreakBefore = false;
            style.ParagraphFormat.OutlineLevel = multidoc ? OutlineLevel.Level1 : OutlineLevel.Level4;

            style = document.Styles["Heading5"];
            style.Font.Size = 10;
            style.Font.Bold = true;
            style.Font.Color = TextColor;
            style.Font.Underline = MigraDocCore.DocumentObjectModel.Underline.None;
            style.ParagraphFormat.SpaceBefore = 12;
            style.ParagraphFormat.SpaceAfter = 9;
            style.ParagraphFormat.KeepWithNext = true;
            style.ParagraphFormat.PageBreakBefore = false;
            // Heading5 stays at outline level 1 whatever multidoc is.
            style.ParagraphFormat.OutlineLevel = OutlineLevel.Level1;

            // Create a new style called P based on style Normal
            style = document.Styles.AddStyle("P", "Normal");
            // P is the 11pt body style with 1.5 line spacing; PRE and LI below derive from P, so
            // changes here carry over to them.
            style.Font.Size = "11pt";
            style.ParagraphFormat.SpaceBefore = 9;
            style.ParagraphFormat.SpaceAfter = 9;
            style.ParagraphFormat.LineSpacingRule = LineSpacingRule.OnePtFive;

            // Create a new style called PRE based on style P
            style = document.Styles.AddStyle("PRE", "P");
            style.Font.Size = "10pt";
            // PRE keeps P's spacing but switches to a monospaced font at 10pt.
            style.Font.Name = "Courier New";

            // Create a new style called LI based on style P
            style = document.Styles.AddStyle("LI", "P");
            // LI is P indented by 1cm.
            style.ParagraphFormat.LeftIndent = "1cm";

            // Add tab stops to the predefined Header and Footer styles
            style = document.Styles["Header"];
            // This 16cm right tab stop is the target of the leading tab that DefineHeaders writes.
            style.ParagraphFormat.AddTabStop("16cm", TabAlignment.Right);

            style = document.Styles["Footer"];
            // The Footer style also gets a centered 8cm tab stop; DefineFooters centers its
            // paragraph by alignment instead.
            style.ParagraphFormat.AddTabStop("8cm", TabAlignment.Center);

        }

        /// <summary>
        /// PdfDefineCover
        /// </summary>
        /// <param name="document"></param>
        /// <param name="reportTitle"></param>
        /// <param name="reportSubtitle"></param>
        /// <param name="dtStart"></param>
        /// <param name="dtEnd"></param>
        private static void PdfDefineCover(Document document, string reportTitle, string reportSubtitle, DateTime dtStart, DateTime dtEnd)
        {
            // The cover is the first section, added before any report item section, so it has its
            // own footer and takes no part in the item numbering.
            var section = document.AddSection();

            var ralveLiaLogo = section.AddParagraph();
            ralveLiaLogo.Format.Alignment = ParagraphAlignment.Right;
            // 5cm of space after the logo paragraph pushes the title block well down the page,
            // whether or not the logo is found.
            ralveLiaLogo.Format.SpaceAfter = "5cm";
            // A web root without the skin images gets a cover without the logo.
            var logoPath = Path.Combine(WebPath.PhysicalAppPath, "Skin", "Default", "Images", "Misc", "ralvelia-logo-large.png");
            if (File.Exists(logoPath))
                ralveLiaLogo.AddImage(ImageSource.FromFile(logoPath)).Width = "6cm";

            // Every paragraph from here down gets the same blue left border at the same distance,
            // so the stack draws one continuous vertical bar. The 5pt single-space paragraphs act
            // as spacers that keep the bar unbroken between text blocks.
            var vline = section.AddParagraph();
            vline.Format.Borders.Left.Width = 2;
            vline.Format.Borders.Left.Color = BlueColor;
            vline.Format.Borders.Left.Style = BorderStyle.Single;
            vline.Format.Borders.DistanceFromLeft = 8;
            vline.Format.Font.Size = "5pt";
            vline.AddText(" ");

            var reportTitlePar = section.AddParagraph();
            reportTitlePar.Format.Borders.Left.Width = 2;
            reportTitlePar.Format.Borders.Left.Color = BlueColor;
            reportTitlePar.Format.Borders.Left.Style = BorderStyle.Single;
            reportTitlePar.Format.Borders.DistanceFromLeft = 8;
            // The right indent makes the large 35pt title wrap 2cm before the right margin.
            reportTitlePar.Format.RightIndent = "2cm";
            reportTitlePar.Format.Font.Size = "35pt";
            reportTitlePar.Format.Font.Color = BlueColor;
            reportTitlePar.AddText(reportTitle);

            vline = section.AddParagraph();
            vline.Format.Borders.Left.Width = 2;
            vline.Format.Borders.Left.Color = BlueColor;
            vline.Format.Borders.Left.Style = BorderStyle.Single;
            vline.Format.Borders.DistanceFromLeft = 8;
            vline.Format.Font.Size = "5pt";
            vline.AddText(" ");

            var reportSubtitlePar = section.AddParagraph();
            reportSubtitlePar.Format.Borders.Left.Width = 2;
            reportSubtitlePar.Format.Borders.Left.Color = BlueColor;
            reportSubtitlePar.Format.Borders.Left.Style = BorderStyle.Single;
            reportSubtitlePar.Format.Borders.DistanceFromLeft = 8;
            reportSubtitlePar.Format.Font.Size = "13pt";
            reportSubtitlePar.AddText(reportSubtitle);

            vline = section.AddParagraph();
            vline.Format.Borders.Left.Width = 2;
            vline.Format.Borders.Left.Color = BlueColor;
            vline.Format.Borders.Left.Style = BorderStyle.Single;
            vline.Format.Borders.DistanceFromLeft = 8;
            vline.Format.Font.Size = "5pt";
            vline.AddText(" ");

            // The date line and its spacer appear only when both dates are set; a MinValue in
            // either, including one left by a failed parse upstream, drops them.
            if (dtStart != DateTime.MinValue && dtEnd != DateTime.MinValue)
            {
                var reportDateSubtitlePar = section.AddParagraph();
                reportDateSubtitlePar.Format.Borders.Left.Width = 2;
                reportDateSubtitlePar.Format.Borders.Left.Color = BlueColor;
                reportDateSubtitlePar.Format.Borders.Left.Style = BorderStyle.Single;
                reportDateSubtitlePar.Format.Borders.DistanceFromLeft = 8;
                reportDateSubtitlePar.Format.Font.Size = "13pt";
                // The time of day is stripped and each date is printed in the current culture's
                // short date pattern.
                reportDateSubtitlePar.AddText(string.Format("{0} - {1}", dtStart.Date.ToString("d"), dtEnd.Date.ToString("d")));

                vline = section.AddParagraph();
                vline.Format.Borders.Left.Width = 2;
                vline.Format.Borders.Left.Color = BlueColor;
                vline.Format.Borders.Left.Style = BorderStyle.Single;
                vline.Format.Borders.DistanceFromLeft = 8;
                vline.Format.Font.Size = "5pt";
                vline.AddText(" ");
            }

            // The cover gets its own footer, separate from the paging footers of the report item
            // sections.
            var footer = new HeaderFooter();
            var paragraph = footer.AddParagraph();


            paragraph.Format.SpaceAfter = "1cm";
            paragraph.Format.LineSpacingRule = LineSpacingRule.OnePtFive;
            paragraph.Format.Font.Size = "10pt";

            var footertext = string.Format("{1}\r\n{0}",
                HttpUtility.HtmlDecode(ResourceManager.CopyrightHtml),
                string.Format(GlobalStrings.PdfReportFooter,
                    ProductNameAndVersion.GetRenderedString(3, false, true)));
            paragraph.AddText(footertext);
            section.Footers.Primary = footer;
        }

        /// <summary>
        /// AddReportItem
        /// </summary>
        /// <param name="section"></param>
        /// <param name="reportItem"></param>
        private static void AddReportItem(Section section, ReportHandlerResult.ReportItem reportItem)
        {
            // Create a Title paragraph
            var paragraph = new Paragraph
            {
                Style = "Heading2",
                Format =
                {
                    OutlineLevel = OutlineLevel.Level2,
                    KeepWithNext = true
                }
            };
            // Each item opens with its report name as a Heading2 paragraph at outline level 2,
            // giving one bookmark per item.
            paragraph.AddText(reportItem.Properties.reportName);
            section.Add(paragraph);

            var dtStart = DateTime.MinValue;
            // TryParse assigns MinValue itself on failure, so an unparsable or missing dateBegin
            // ends up as MinValue either way.
            DateTime.TryParse(reportItem.Properties.dateBegin, out dtStart);
            var dtEnd = DateTime.MinValue;
            DateTime.TryParse(reportItem.Properties.dateEnd, out dtEnd);

            // The date line is shown only when both dates parse; its negative 4mm SpaceBefore
            // pulls it up toward the heading, which has 12pt of space after.
            if (dtStart != DateTime.MinValue && dtEnd != DateTime.MinValue)
            {
                var datesParagraph = new Paragraph
                {
                    Format =
                    {
                        SpaceBefore = "-4mm"
                    }
                };
                datesParagraph.AddText(string.Format("{0} - {1}",
                    dtStart.Date.ToString("d"),
                    dtEnd.Date.ToString("d")));
                section.Add(datesParagraph);
            }

            // Create image of report chart
            var image = RenderChartFile(reportItem, 2000, 3.5f);
            if (image != null)
            {
                var imgParagraph = section.AddParagraph();
                var graphImage = imgParagraph.AddImage(ImageSource.FromFile(image));
                // 16cm matches the total table width below, so chart and table line up.
                graphImage.Width = "16cm";
            }

            // Create table of report data
            var totalWeight = 0.0;
            // A copy of the column list is taken so that inserting the rank column never changes
            // reportItem.Columns.
            var columnPropertyList = reportItem.Columns.ToList();

            // The rank column has an empty label and sits at index 0, so with ShowRank on, every
            // later index into columnPropertyList is shifted by one.
            if (reportItem.Table.ShowRank)
            {
                columnPropertyList.Insert(0,
                    new ReportDataColumnProperties {id = "RANKCOLUMN", label = "", showInTable = true});
            }
            // Width weights are summed over shown columns only: rank counts 1, number or date 2,
            // anything else 6.
            foreach (var colProp in columnPropertyList)
            {
                if (colProp.showInTable)
                {
                    if (colProp.id == "RANKCOLUMN")
                    {
                        totalWeight++;
                    }
                    else if (colProp.type == ReportDataColumnProperties.ColumnTypes.number ||
                             colProp.type == ReportDataColumnProperties.ColumnTypes.date)
                    {
                        totalWeight += 2;
                    }
                    else
                    {
                        totalWeight += 6;
                    }
                }
            }


            var table = new Table
            {
                Borders =
                {
                    Width = 0.1,
                    Color = BorderColor
                }
            };

            var curColIdx = 0;
            foreach (var colProp in columnPropertyList)
            {
                if (colProp.showInTable)
                {
                    Column column;
                    if (colProp.id == "RANKCOLUMN")
                    {
                        // Each width is weight × 16cm / totalWeight, so the shown columns add up
                        // to 16cm. Example: rank, two number columns and one text column give
                        // weight 11, so the widths are 1.45cm, 2.91cm, 2.91cm and 8.73cm.
                        column = table.AddColumn(new Unit((16/totalWeight), UnitType.Centimeter));
                    }
                    else if (colProp.type == ReportDataColumnProperties.ColumnTypes.number ||
                             colProp.type == ReportDataColumnProperties.ColumnTypes.date)
                    {
                        column = table.AddColumn(new Unit((32/totalWeight), UnitType.Centimeter));
                    }
                    else
                    {
                        column = table.AddColumn(new Unit((96/totalWeight), UnitType.Centimeter));
                    }
                    if (columnPropertyList[curColIdx].type == ReportDataColumnProperties.ColumnTypes.number)
                    {
                        column.Format.Alignment = ParagraphAlignment.Right;
                    }
                    // Every column gets the same small padding and 10pt font, and its cells take
                    // these settings from the column.
                    column.Format.SpaceBefore = new Unit(0.1, UnitType.Centimeter);
                    column.Format.SpaceAfter = new Unit(0.1, UnitType.Centimeter);
                    column.Format.LeftIndent = new Unit(0.05, UnitType.Centimeter);
                    column.Format.RightIndent = new Unit(0.05, UnitType.Centimeter);
                    column.Format.Font.Size = "10pt";
                    curColIdx++;
                }
            }
            curColIdx = 0;
            // The first row holds the column labels in bold gray.
            var row = table.AddRow();
            foreach (var colProp in columnPropertyList)
            {
                if (colProp.showInTable)
                {
                    var cell = row.Cells[curColIdx];
                    cell.Format.Font.Color = HeadingTextColor;
                    cell.Format.Font.Bold = true;
                    // All borders are first set to opaque white (an ARGB value), then the bottom
                    // one to gray, so the header row shows just a line beneath the labels.
                    cell.Borders.Color = new Color(0xFFFFFFFF);
                    cell.Borders.Bottom.Color = BorderColor;
                    cell.AddParagraph(colProp.label);
                    curColIdx++;
                }
            }
            // startRow numbers data rows from 1 for the rank column.
            var startRow = 1;
            foreach (var reportDataRow in reportItem.Rows)
            {
                row = table.AddRow();
                // Each cell shows FormattedValue when it is present and RawValue otherwise; "<br>"
                // markers become CRLF.
                var rawColumns = reportDataRow.DataPoints.Select(p => p.FormattedValue ?? p.RawValue).ToList();
                curColIdx = 0;
                var rawColumnIdx = 0;
                // With rank on, both cursors start at 1. Cell 0 holds the rank number, and
                // rawColumnIdx skips the rank entry at index 0, so data point n maps to
                // columnPropertyList[n + 1].
                if (reportItem.Table.ShowRank)
                {
                    row.Cells[0].AddParagraph(startRow.ToString(CultureInfo.InvariantCulture));
                    curColIdx++;
                    rawColumnIdx++;
                }
                foreach (var colData in rawColumns)
                {
                    var colProp = columnPropertyList[rawColumnIdx];
                    var decodedValue = colData.ReplaceInvariant("<br>", "\r\n");
                    // rawColumnIdx advances for every data point but curColIdx only for shown
                    // ones, so hidden columns are skipped and cells stay packed to the left.
                    // Example: with points A, B and C and B hidden, the row cells hold A and C.
                    if (colProp.showInTable)
                    {
                        row.Cells[curColIdx].AddParagraph(decodedValue);
                        curColIdx++;
                    }
                    rawColumnIdx++;
                }
                startRow++;
            }
            // Footer rows follow the data rows in the same table, with blue text.
            foreach (var reportDataRow in reportItem.Footers)
            {
                row = table.AddRow();
                row.Format.Font.Color = BlueColor;
                var rawColumns = reportDataRow.DataPoints.Select(p => p.FormattedValue ?? p.RawValue).ToList();
                curColIdx = 0;
                // When the row carries override text, it replaces the first data point's value.
                if (reportDataRow.RowTextOverride.HasValue())
                {
                    // override the original footer row text with the prepared one
                    rawColumns[0] = reportDataRow.RowTextOverride;
                }
                var rawColumnIdx = 0;
                foreach (var colData in rawColumns)
                {
                    var colProp = columnPropertyList[rawColumnIdx];
                    // Footer values also get a space before each slash, e.g. "10/20" becomes "10
                    // /20".
                    var decodedValue = colData.ReplaceInvariant("<br>", "\r\n").Replace("/", " /");
                    // With rank on, the first footer value goes into cell 0, merged with the cell
                    // to its right so it spans the rank column and the first data column. The
                    // cursors then move on to the first real column's properties.
                    if (reportItem.Table.ShowRank && curColIdx==0)
                    {
                        var cell = row.Cells[curColIdx];
                        cell.MergeRight = 1;
                        cell.AddParagraph(decodedValue);
                        curColIdx++;
                        rawColumnIdx++;
                        colProp = columnPropertyList[rawColumnIdx];
                    }
                    if (colProp.showInTable)
                    {
                        row.Cells[curColIdx].AddParagraph(decodedValue);
                        curColIdx++;
                    }
                    rawColumnIdx++;
                }
            }

            // The table is added last, after the heading, date line and chart, closing this item's
            // section.
            section.Add(table);
        }
    }
}
