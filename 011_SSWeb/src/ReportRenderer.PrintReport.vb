Imports RalveLia.Config
Imports EvbeDex.Common
Imports SSWeb.Utility
Imports nsoftware.IPWorks
Imports System.Text
Imports System.IO
Imports System.Drawing.Imaging
Imports Nevron.NChartServer
Imports Nevron.GraphicsCore
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Design
Imports System.Drawing.Printing
Imports System.Web.UI.Adapters
Imports System.Web
Imports System.Web.SessionState

Namespace SSWeb
Partial Public Class ReportRenderer
    ''' <summary>
    ''' Shared by every thread and call, this holds the first encoder GetEncoderInfo matched, and
    ''' once it is set it is returned whatever MIME type is asked for later.
    ''' </summary>
    Private Shared CachedCodecInfo As ImageCodecInfo

    ''' <summary>
    ''' For each report item this builds a filter clause, fills the placeholders in its query, runs
    ''' the query on the site's server and keeps the chart image path, table HTML and item name,
    ''' then lays all items out in report.tableColumns columns as one standalone HTML page with its
    ''' own CSS. The result is an empty string when there are no items or the first item's table
    ''' HTML is empty.
    ''' </summary>
    Public Shared Function generatePrintReport(ByRef report As ConfigReport, ByVal user As ConfigUser, ByVal startDate As String, ByVal endDate As String, ByVal siteID As Integer, ByVal numToShow As Integer) As String
        Dim settings As ConfigSettings = AppConfigFile.Settings
        Dim numCols As Integer = report.tableColumns
        Dim item As New ConfigReportItem
        Dim chartHtml, retStr, tableHtml As String
        Dim result As DataTable
        Dim bFirstFilter As Boolean
        Dim filterItem As ConfigReportItemFilter
        Dim globalFilter As ConfigGlobalFilters
        Dim graph As ConfigReportGraph
        Dim rowcnt As Integer
        Dim table As ConfigReportTable
        Dim column As ConfigReportTableItem
        Dim query As String
        Dim r As DataRow
        Dim dc As DataColumn
        Dim site As ConfigSite
        Dim sb As New StringBuilder
        Dim sbFileContents As New StringBuilder
        Dim sw As StreamReader
        Dim printCSSText As String
        Dim intI As Integer
        Dim arrReportItems As ConfigReportItem() = report.reportItems
        Dim intSizeReportItems As Integer = arrReportItems.Length
        ' There is one row per report item with three slots: 0 holds the chart image source, 1 the
        ' table HTML and 2 the heading. With three items the bounds are 0 to 2 by 0 to 2, and with
        ' none the first bound is -1, so the array is empty.
        Dim arrReportItemContents(intSizeReportItems - 1, 2) As Object
        ' Both the Nothing and the data branch advance this index once, so row i always belongs to
        ' the i-th report item.
        Dim strContentsIndex As Integer = 0

        For Each reportItem As ConfigReportItem In arrReportItems
            ' A fresh builder per item stops one item's filter clauses from leaking into the next
            ' item's query.
            sbFileContents = New StringBuilder()

            graph = reportItem.graphItem
            table = reportItem.tableItem

            ' This flag records whether any clause has been written yet, so only the first clause
            ' goes in without a leading "and".
            bFirstFilter = False
            ' Filters the user saved for this report item are matched by item name, and each
            ' becomes a "not like" exclusion. Single quotes are doubled, so a FilterQuery of
            ' O'Neil is written as 'O''Neil'.
            For Each filterItem In user.ReportItemFilters
                If filterItem.ReportName = reportItem.reportItemName Then
                    If Not bFirstFilter Then
                        sbFileContents.Append("(" & filterItem.FilterField & " not like '" & Replace(filterItem.FilterQuery, "'", "''") & "') ")
                        bFirstFilter = True
                    Else
                        sbFileContents.Append(" and (" & filterItem.FilterField & " not like '" & Replace(filterItem.FilterQuery, "'", "''") & "') ")
                    End If
                End If
            Next filterItem

            ' Global filters count only for table columns flagged isFilter, matched on datafield.
            ' They share bFirstFilter with the item filters, so one item filter and one global
            ' filter give "(a not like 'x')  and (b not like 'y') ".
            For Each column In table.tableItems
                If column.isFilter Then
                    For Each globalFilter In user.GlobalFilters
                        If globalFilter.FilterField = column.datafield Then
                            If Not bFirstFilter Then
                                sbFileContents.Append("(" & globalFilter.FilterField & " not like '" & Replace(globalFilter.Filter, "'", "''") & "') ")
                                bFirstFilter = True
                            Else
                                sbFileContents.Append(" and (" & globalFilter.FilterField & " not like '" & Replace(globalFilter.Filter, "'", "''") & "') ")
                            End If
                        End If
                    Next globalFilter
                End If
            Next column

            ' The always-true clause means #!FILTERS!# is never replaced by an empty string when
            ' the user has no matching filters.
            If Not bFirstFilter Then
                sbFileContents.Append("('1' = '1')")
            End If

            query = reportItem.query
            ' CDate parses the incoming date strings, so a value it cannot read throws here and
            ' ends the whole report. The reformatted date is wrapped in single quotes before
            ' substitution.
            query = query.Replace("#!STARTDATE!#", "'" & DateTimeHelper.ToString(CDate(startDate)) & "'")
            query = query.Replace("#!ENDDATE!#", "'" & DateTimeHelper.ToString(CDate(endDate)) & "'")
            query = query.Replace("#!SITEID!#", siteID)
            ' Only "Default" and types starting with "geographic" in any letter case get numToShow
            ' as the row limit, and every other type gets 0.
            If reportItem.reportType = "Default" Or reportItem.reportType.ToLower.StartsWith("geographic") Then
                query = query.Replace("#!SELECTNUM!#", numToShow)
            Else
                query = query.Replace("#!SELECTNUM!#", 0)
            End If
            query = query.Replace("#!FILTERS!#", sbFileContents.ToString)

            ' The site is looked up again for each item, and its server's IP is where the query is
            ' sent.
            site = ConfigSite.GetOne(siteID)

            'Retrieve result set
            Try
                ' A query failure leaves this method through the rethrow, so no partial page is
                ' produced for the items already rendered.
                result = ServiceCommunication.ExecuteQueryWithCache(site.GetServer.IP, query)
            Catch ex As Exception
                Throw ex
            End Try

            'get result
            If result Is Nothing Then
                'the query did not generate a result
                arrReportItemContents(strContentsIndex, 0) = ""
                ' When there is no result table, the chart and heading slots stay empty and the
                ' message goes in the table slot. That slot is not empty, so this item alone does
                ' not stop the page from being built.
                arrReportItemContents(strContentsIndex, 1) = "<div class='tiptext'><font size=2>" & reportItem.reportItemName & " returned no data for the date range.</Font></div>"
                arrReportItemContents(strContentsIndex, 2) = ""
                strContentsIndex += 1

            Else
                'set the rankings
                If reportItem.tableItem.showRank Then
                    ' Rank is added as the last column and filled 1, 2, 3 and so on in the row
                    ' order the query returned. It is added before rendering, so the table
                    ' generators see it.
                    dc = New DataColumn
                    dc.ColumnName = "Rank"
                    dc.ExtendedProperties("Alignment") = "center"
                    dc.DataType = GetType(Integer)
                    result.Columns.Add(dc)

                    rowcnt = 1
                    For Each r In result.Rows
                        r("Rank") = rowcnt
                        rowcnt += 1
                    Next
                End If

                ' The chart is sized from the item's table width and height, overwriting whatever
                ' the graph settings held.
                graph.graphWidth = reportItem.tableWidth
                graph.graphHeight = reportItem.tableHeight

                'Create the graph or table
                If result.Rows.Count <> 0 Then
                    ' The text after the prefix is passed to generateMap, so
                    ' "Geographic-Country-Europe" passes "Europe". This test is case-sensitive,
                    ' unlike the row-limit test above.
                    If reportItem.reportType.StartsWith("Geographic-Country-") Then
                        If user.ShowCharts Then
                            chartHtml = generateMap(graph, result, False, reportItem.reportType.Substring("Geographic-Country-".Length), numToShow, True)
                        Else
                            chartHtml = ""
                        End If
                        tableHtml = generateDefaultTable(reportItem, result, numToShow, user, False)
                    ElseIf reportItem.reportType.StartsWith("Geographic-Region-") Then
                        If user.ShowCharts Then
                            chartHtml = generateMap(graph, result, False, reportItem.reportType.Substring("Geographic-Region-".Length), numToShow, True)
                        Else
                            chartHtml = ""
                        End If
                        tableHtml = generateDefaultTable(reportItem, result, numToShow, user, False)
                    Else
                        ' Day, Date and Hourly pass 0 rows to the table generator, while the
                        ' others pass numToShow. ByEngine and Visitor never chart, and Pie passes
                        ' -1 as the chart row count. An unknown type leaves both strings empty.
                        Select Case reportItem.reportType
                            Case "Default"
                                If user.ShowCharts Then
                                    chartHtml = generateDefaultChart(graph, result, False, reportItem.rows, True)
                                Else
                                    chartHtml = ""
                                End If
                                tableHtml = generateDefaultTable(reportItem, result, numToShow, user, False)
                            Case "Day"
                                If user.ShowCharts Then
                                    chartHtml = generateDayOfWeekChart(graph, result, False, True)
                                Else
                                    chartHtml = ""
                                End If
                                tableHtml = generateDefaultTable(reportItem, result, 0, user, False)
                            Case "Date"
                                If user.ShowCharts Then
                                    chartHtml = generateDateChart(graph, result, False, True)
                                Else
                                    chartHtml = ""
                                End If
                                tableHtml = generateDefaultTable(reportItem, result, 0, user, False)
                            Case "Hourly"
                                If user.ShowCharts Then
                                    chartHtml = generateHourlyChart(graph, result, False, True)
                                Else
                                    chartHtml = ""
                                End If
                                tableHtml = generateDefaultTable(reportItem, result, 0, user, False)

                            Case "Path"
                                If user.ShowCharts Then
                                    chartHtml = generateDefaultChart(graph, result, False, reportItem.rows, True)
                                Else
                                    chartHtml = ""
                                End If
                                tableHtml = generateDefaultTable(reportItem, result, numToShow, user, False)
                            Case "ByEngine"
                                chartHtml = ""
                                tableHtml = generateByEngineTable(reportItem, result, numToShow, user, False)
                            Case "Month"
                                If user.ShowCharts Then
                                    chartHtml = generateMonthChart(graph, result, False, True)
                                Else
                                    chartHtml = ""
                                End If
                                tableHtml = generateDefaultTable(reportItem, result, numToShow, user, False)
                            Case "Pie"
                                If user.ShowCharts Then
                                    chartHtml = generateDefaultChart(graph, result, False, -1, True)
                                Else
                                    chartHtml = ""
                                End If
                                tableHtml = generateDefaultTable(reportItem, result, numToShow, user, False)
                            Case "Visitor"
                                chartHtml = ""
                                tableHtml = generateDefaultTable(reportItem, result, numToShow, user, False)
                            Case Else
                                chartHtml = ""
                                tableHtml = ""
                        End Select
                    End If
                Else
                    chartHtml = ""
                    ' Zero rows gives the same message as a missing result, but indented and with
                    ' the heading slot still set.
                    tableHtml = "<div class='tiptext'><font size=2>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & reportItem.reportItemName & " returned no data for the date range.</Font></div>"
                End If
                arrReportItemContents(strContentsIndex, 0) = chartHtml
                arrReportItemContents(strContentsIndex, 1) = tableHtml
                arrReportItemContents(strContentsIndex, 2) = reportItem.reportItemName

                strContentsIndex += 1

            End If
            ' Only the rows are cleared here. The variable still points at the last item's table,
            ' which the Finally block disposes.
            If result IsNot Nothing Then
                result.Clear()
            End If
        Next reportItem


        ' The page header uses the user's own site, which can differ from the siteID the queries
        ' ran against.
        site = ConfigSite.GetOne(user.SiteID)

        ' The page depends only on the first item's table slot. If that item had an unrecognised
        ' report type, the method returns an empty string even when later items have content.
        If intSizeReportItems > 0 AndAlso (arrReportItemContents(0, 1) <> "") Then
            sb.Append("<html><head><title>" & report.subReportName & "</title>")
            printCSSText = ""
            'Perform a try catch to see if the user has themes enabled or not.
            'If they do have themes enabled then all of the paths will be different
            Try
                ' This path is built from the session's SkinPath. With no session, no SkinPath or
                ' no file, the read throws and the default style path is tried. If that fails too,
                ' printCSSText stays empty and the built-in styles below are used.
                sw = New StreamReader(CStr(HttpContext.Current.Session("SkinPath") & "Charts/PrintedReportStyles.css"))
                printCSSText = sw.ReadToEnd
                sw.Close()
            Catch
                Try
                    sw = New StreamReader(WebSiteConstants.PhysicalAppPath & "Styles/Default/Other/Charts/PrintedReportStyles.css")
                    printCSSText = sw.ReadToEnd
                    sw.Close()
                Catch
                End Try
            End Try

            If printCSSText.Length = 0 Then
                'Default text if none found in stylesheets...
                printCSSText = ".tiptext {color:#000000;font-family:Arial;padding-top:10px;}" &
                                "table.datatable {background-color:#E0E0E0;border-style:solid;border-width:1px;border-color:Black;padding: 0px;font-size: xx-small;font-family: Arial;}" &
                                "table.datatablenoborder {background-color:#E0E0E0;border-style:solid;border-width:0px;border-color:Black;padding: 0px;font-size: xx-small;font-family: Arial;}" &
                                "td.datatablealt {background-color:#E8E8E8;}" &
                                "th.datatable {background-color:#000000;color:White;padding:2px;font-weight:bold;font-size: x-small;font-family: Arial;}" &
                                "td.datatablealtheader {background-color:#000000;color:White;padding:2px;font-weight:bold;font-size: x-small;font-family: Arial;}" &
                                "td.innerdatatable {background-color:#686977;color:White;padding:2px;font-weight:normal;font-size: xx-small;font-family: Arial;}" &
                                ".headerlink {font-family: Arial, Helvetica, sans-serif;text-decoration: underline;line-height: normal;font-weight: normal;font-variant: normal;color: #ffffff;}" &
                                "a.headerlink: Hover {font-family: Arial, Helvetica, sans-serif;text-decoration: underline;line-height: normal;font-weight: normal;font-variant: normal;color: red;}"
            End If

            'Style sheet stuff
            sb.Append(vbCrLf)
            sb.Append("<STYLE type='text/css'>")
            sb.Append(vbCrLf)
            sb.Append(printCSSText)
            sb.Append(vbCrLf)
            sb.Append("</STYLE>")
            sb.Append(vbCrLf)
            sb.Append("</head>")

            ' The start and end dates are shown exactly as the caller passed them, not in the
            ' format used in the query.
            sb.Append("<body><P align=center><font size=2 class='tiptext'>" & site.Name & "<br>" & report.subReportName & _
                    "<br>" & "Report Range: " & startDate & " to " & endDate & ".</font><br>")
            sb.Append("<table cellspacing=0 cellpadding=0>")

            ' With one column, each item gets its own row after a spacer row. A numCols of zero or
            ' less matches neither branch, so only an empty outer table is written.
            If numCols = 1 Then
                For intI = 0 To UBound(arrReportItemContents, 1)
                    sb.Append("<tr><td>&nbsp;</td></tr>")
                    sb.Append("<tr><td width='100%'>")
                    sb.Append("<table cellspacing=0 cellpadding=0 border=0 class='datatable' width='100%'>")
                    sb.Append("<tr><td width='100%'>")
                    sb.Append("<table class='datatablealtheader' cellpadding='4' cellSpacing='0' align='center' width='100%'>" & vbNewLine)
                    sb.Append("<tr><th align=left class=datatable>" & arrReportItemContents(intI, 2) & "</th></tr>" & vbNewLine)
                    sb.Append("</table></td></tr>" & vbNewLine)
                    ' The image row is written only when the item produced a chart.
                    If arrReportItemContents(intI, 0) <> "" Then
                        sb.Append("<tr><td><img src='" & arrReportItemContents(intI, 0) & "'></td></tr>")
                    End If
                    sb.Append("<tr><td>" & arrReportItemContents(intI, 1) & "</td></tr>")
                    sb.Append("</table></td></tr>")

                Next intI
            ElseIf numCols > 1 Then
                For intI = 0 To UBound(arrReportItemContents, 1)
                    ' A new row opens every numCols items. With numCols = 3 and five items,
                    ' indices 0 and 3 open rows, index 2 closes the first row and index 4 closes
                    ' the second as the last index, which leaves that row two cells wide.
                    If intI Mod numCols = 0 Then
                        sb.Append("<tr><td colspan=" & numCols & ">&nbsp;</td></tr><tr>")
                    End If
                    sb.Append("<td valign='top'>")
                    sb.Append("<table cellspacing=0 cellpadding=0 border=0 class='datatable' width='100%'>")
                    sb.Append("<tr><td width='100%'>")
                    sb.Append("<table class='datatablealtheader' cellpadding='4' cellSpacing='0' align='center' width='100%'>" & vbNewLine)
                    sb.Append("<tr><th align=left class=datatable>" & arrReportItemContents(intI, 2) & "</th></tr>" & vbNewLine)
                    sb.Append("</table></td></tr>" & vbNewLine)
                    If arrReportItemContents(intI, 0) <> "" Then
                        sb.Append("<tr><td><img src='" & arrReportItemContents(intI, 0) & "'></td></tr>")
                    End If
                    sb.Append("<tr><td>" & arrReportItemContents(intI, 1) & "</td></tr>")
                    sb.Append("</table></td>")
                    If intI Mod numCols = numCols - 1 OrElse intI = UBound(arrReportItemContents, 1) Then
                        sb.Append("</tr>")
                    End If
                Next intI
            End If
            sb.Append("</table>")

            sb.Append("<table border='0' align='center'><tr><td><br>")
            sb.Append("<font size='1' face='Arial' class='tiptext'>")
            sb.Append("This report generated by:<br>" & CustomPage.ApplicationFriendlyName)
            sb.Append("<br>Copyright&copy; 2002-2005 EvbeDex Inc.&#153;<br>All Rights Reserved<br>")
            ' The timestamp is server local time in 12-hour form, followed by its UTC offset, such
            ' as +02:00, after the literal GMT.
            sb.Append(Date.Now.ToString("ddd, dd MMM yyyy hh':'mm':'ss tt 'GMT'zzz "))
            sb.Append("</font></td></tr></table>")

            sb.Append("</P></body></html>")

        End If

        ' The return value is computed before the Finally block runs, so disposing the last result
        ' table does not affect the HTML already built.
        Try
            retStr = sb.ToString
            sb.Length = 0
            Return retStr

        Catch e As Exception
        Finally
            If result IsNot Nothing Then
                result.Clear()
                result.Dispose()
                result = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' "r,g,b" gives an opaque color, and "a,r,g,b" takes alpha first, so "128,255,0,0" is
    ''' half-transparent red. Any other count of parts is treated as a color name. A non-numeric
    ''' part makes CInt throw, and FromArgb throws for values outside 0 to 255.
    ''' </summary>
    Private Shared Function ParseColor(ByVal s As String) As Color
        Dim p() As String

        p = s.Split(New Char() {","})
        If p.Length = 4 Then
            Return Color.FromArgb(CInt(p(0)), CInt(p(1)), CInt(p(2)), CInt(p(3)))
        Else
            If p.Length = 3 Then
                Return Color.FromArgb(CInt(p(0)), CInt(p(1)), CInt(p(2)))
            Else
                Return Color.FromName(s)
            End If
        End If
    End Function

    ''' <summary>
    ''' The installed encoders are matched on MIME type, ignoring case, and the first match is
    ''' cached. When nothing matches, Nothing is returned and nothing is cached, so the next call
    ''' searches again.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal mimetype As String) As ImageCodecInfo
        If CachedCodecInfo IsNot Nothing Then
            Return CachedCodecInfo
        End If
        Dim j As Integer
        Dim encoders() As ImageCodecInfo
        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If String.Compare(encoders(j).MimeType, mimetype, True) = 0 Then
                CachedCodecInfo = encoders(j)
                Return encoders(j)
            End If
        Next j
        Return Nothing
    End Function

    ''' <summary>
    ''' Quality goes in as a Long encoder parameter, for which JPEG expects 0 to 100. The file is
    ''' written with whichever encoder GetEncoderInfo returns.
    ''' </summary>
    Private Shared Sub OutputJpegWithQualitySetting(ByVal bmp As Bitmap, ByVal filename As String, ByVal quality As Long)
        Dim params As New EncoderParameters(1)
        params.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, quality)
        Dim codecInfo As ImageCodecInfo = GetEncoderInfo("image/jpeg")
        bmp.Save(filename, codecInfo, params)
    End Sub 'OutputJpegWithQualitySetting

    ''' <summary>
    ''' This renders the chart control into a 24-bit bitmap of the control's pixel size and writes
    ''' it as a JPEG named "chartwsu" plus the GetImageEnding suffix. Email callers get the bare
    ''' file name and others get the virtual URL. GetImageEnding's sweep can delete the file once it
    ''' is 30 minutes old.
    ''' </summary>
    Private Shared Function SaveChart(ByVal chartControl As NChartServerControl, ByVal email As Boolean) As String
        Dim strTmpChartName As String
        Dim serverURL As String
        Dim key As String = GetImageEnding()

        'For the email reports:
        'name of the chartHtml chart file's file name
        strTmpChartName = WebSiteConstants.PhysicalChartImagesPath & "chartwsu" & key & ".jpg"

        ' Create the renderer targeting a Bitmap object
        Dim sb As New StringBuilder
        Dim sw As New StringWriter(sb)
        Dim htw As New HtmlTextWriter(sw)

        'Create bitmap
        Dim bmp As New Bitmap(CInt(chartControl.Width.Value), CInt(chartControl.Height.Value), Imaging.PixelFormat.Format24bppRgb)

        ' Render it to bitmap
        chartControl.ImageExport.RenderToBitmap(bmp)

        'Save bitmap
        Directory.CreateDirectory(WebSiteConstants.PhysicalChartImagesPath)
        ' Creating the folder first means a missing chart directory does not fail the save. This
        ' save uses the default JPEG quality, not the quality setting above.
        bmp.Save(strTmpChartName, Imaging.ImageFormat.Jpeg)

        ' The bitmap is disposed as soon as the file is written, since only the saved file is
        ' needed from here on.
        bmp.Dispose()

        'For most browsers (IE, Netscape, etc)
        'Path return from this function
        If Not email Then serverURL = WebSiteConstants.VirtualChartImagesPath & "chartwsu" & key & ".jpg"

        If email Then
            Return Path.GetFileName(strTmpChartName)
        Else
            Return serverURL
        End If


    End Function

End Class
End Namespace
