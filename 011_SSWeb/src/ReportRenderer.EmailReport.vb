Imports System.Text
Imports RalveLia.Config
Imports System.Web
Imports System.IO
Imports Abderaware.Net.Mime
Imports Abderaware.Net
Imports EvbeDex.Common
Imports SSWeb.Utility

Namespace SSWeb
Partial Public Class ReportRenderer

#Region "Email Report"

    ''' <summary>
    ''' Builds and sends one emailed report. For each report item it pings the server, builds a
    ''' filter clause, fills the query placeholders, runs the query and renders a chart and a table.
    ''' It then assembles one HTML page, attaches each chart image as a related MIME part and sends
    ''' the message over SMTP. It returns "OK: Sent Email" or an error string. An unresponsive
    ''' server or a failed query throws instead, so no email is sent.
    ''' </summary>
    Public Overloads Shared Function generateEmailReport(ByVal serverID As Integer, ByRef report As ConfigReport, ByVal user As ConfigUser, ByVal startDate As String, ByVal endDate As String, ByVal siteID As Integer, ByVal numToShow As Integer, ByVal rptInterval As Integer, Optional ByVal showCharts As Boolean = True, Optional ByVal msgSubject As String = "") As String
        Dim g_strReturnVal As String
        Dim chartImage As String
        Dim tableHtml As String
        Dim objData As DataTable
        Dim numCols As Integer
        Dim curItem As RalveLia.Config.ConfigReportItem = New ConfigReportItem
        Dim rptItems() As RalveLia.Config.ConfigReportItem
        Dim configFilter As RalveLia.Config.ConfigReportItemFilter
        Dim exists As Boolean
        Dim filters As ConfigSettings = AppConfigFile.Settings
        ' numCols is only tested for being at least 1, which decides whether any report sections
        ' are written into the body.
        numCols = report.tableColumns
        Dim msg As Abderaware.Net.Smtp
        Dim templateBuilder As New StringBuilder
        Dim userSettings As ConfigSiteSettings
        ' These per-site settings supply the From address and the SMTP server later. Each falls
        ' back to the global setting when it is empty or Nothing.
        userSettings = ConfigSiteSettings.GetOne(user.SiteID)
        Dim bStatsError As Boolean = False

        'configure the license key to allow for sending more the 1 message at a time.
        Abderaware.Net.Mime.MessageBase.LicenseKey = "XXXX-XXXX-XXXX-XXXX"
        ' The SMTP client is created up front but connects only at send time. It is disconnected
        ' in the Finally block whatever the outcome.
        msg = New Abderaware.Net.Smtp
        Abderaware.Net.Smtp.LicenseKey = "XXXX-XXXX-XXXX-XXXX"
        Dim strAdds As String
        ' Addresses are joined with semicolons as a chain. Email2 is looked at only when Email1 is
        ' set, and Email3 only when Email2 is also set. So Email1 "a", Email2 "" and Email3 "c"
        ' gives just "a", and an empty Email1 leaves strAdds unassigned.
        If user.Email1 <> "" Then
            strAdds = user.Email1
            If user.Email2 <> "" Then
                strAdds &= ";" & user.Email2
                If user.Email3 <> "" Then
                    strAdds &= ";" & user.Email3
                End If
            End If
        End If

        'the items
        rptItems = report.reportItems

        ' arrColumns has one row per report item. Slot 0 holds the chart image file name, which
        ' doubles as its content id. Slot 1 holds the table HTML or a no-data message. Slot 2
        ' holds the heading text.
        Dim intIndex As Integer = rptItems.Length
        Dim arrColumns(,) As Object

        'Loop through each report item
        ReDim arrColumns(intIndex - 1, 2)
        ' x is the next row of arrColumns to fill. Both the no-data branch and the rendered branch
        ' advance it, so rows stay in report item order.
        Dim x As Integer = 0

        'check if a server is responsive, abort if timesout
        Dim bServerResponsive As Boolean = False
        For Each curItem In rptItems
            bServerResponsive = False
            ' The server is pinged again before every item. One failure, even midway, optionally
            ' sends an error email and then throws, so nothing already rendered is sent.
            bServerResponsive = ServiceCommunication.PingServer(serverID)
            If bServerResponsive = False Then
                If filters.EmailReportsSendErrorEmails Then
                    Call Gen_Functions.sendErrorEmail("Server Unresponsive", "Server ID: " & serverID & " is unresponsive to pings.", "")
                End If
                Throw New Exception("Server is unresponsive")
            End If
            Dim filterstring As New StringBuilder
            Dim curGraphItem As ConfigReportGraph
            curGraphItem = curItem.graphItem
            Dim curTableItem As ConfigReportTable = curItem.tableItem
            exists = False
            'loop through an add the report item filters (each should only run to the filters in the current item?)
            For Each configFilter In user.ReportItemFilters
                'only add the filter if the name of the item is the same as the filter
                If configFilter.ReportName = curItem.reportItemName Then
                    If exists = False Then
                        filterstring.Append("(" & configFilter.FilterField & " not like '" & configFilter.FilterQuery.Replace("'", "''") & "') ")
                        exists = True
                    Else
                        filterstring.Append(" and (" & configFilter.FilterField & " not like '" & configFilter.FilterQuery.Replace("'", "''") & "') ")
                    End If
                End If
            Next
            Dim configGlobalFilter As RalveLia.Config.ConfigGlobalFilters

            ' Global filters apply only through table items marked isFilter, and only when the
            ' filter field equals the item's datafield. They share the exists flag, so they join
            ' the same " and " chain as the item filters.
            For Each curTableItemTemp As ConfigReportTableItem In curTableItem.tableItems
                If curTableItemTemp.isFilter = True Then
                    For Each configGlobalFilter In user.GlobalFilters
                        'join them based on the IP Address.
                        If configGlobalFilter.FilterField = curTableItemTemp.datafield Then
                            'only add the filter if the name of the item is the same as the filter
                            If exists = False Then
                                filterstring.Append("(" & configGlobalFilter.FilterField & " not like '" & configGlobalFilter.Filter.Replace("'", "''") & "') ")
                                exists = True
                            Else
                                filterstring.Append(" and (" & configGlobalFilter.FilterField & " not like '" & configGlobalFilter.Filter.Replace("'", "''") & "') ")
                            End If
                        End If
                    Next
                End If
            Next
            ' With no filter at all, an always-true condition is inserted so the #!FILTERS!#
            ' placeholder still becomes a valid clause.
            If exists = False Then
                filterstring.Append("('1' = '1')")
            End If
            'Check number of items returned
            If numToShow = 0 Or numToShow > filters.EmailReportsMaxRowsToReturn Then
                numToShow = filters.EmailReportsMaxRowsToReturn
            End If
            'mod the start date if a day of week report and interval is day
            Dim newDateDay As String
            ' For a day-interval report whose name contains "day of week", the start moves six
            ' days earlier. The query then spans the six days before the given start through the
            ' end date.
            If rptInterval = 1 And curItem.reportItemName.ToLower.IndexOf("day of week") > -1 Then
                ' DateAdd returns a Date that is stored in a String here. It is turned back into a
                ' date by CDate when the placeholder is filled.
                newDateDay = DateAdd(DateInterval.Day, -6, Convert.ChangeType(startDate, TypeCode.DateTime))
            End If
            Dim query As String
            query = curItem.query
            'Replace filters with the appropriate items
            If rptInterval = 1 And curItem.reportItemName.ToLower.IndexOf("day of week") > -1 Then
                ' Both dates are formatted by DateTimeHelper and wrapped in single quotes before
                ' they replace the placeholders.
                query = query.Replace("#!STARTDATE!#", "'" & DateTimeHelper.ToString(CDate(newDateDay)) & "'")
            Else
                query = query.Replace("#!STARTDATE!#", "'" & DateTimeHelper.ToString(CDate(startDate)) & "'")
            End If
            query = query.Replace("#!ENDDATE!#", "'" & DateTimeHelper.ToString(CDate(endDate)) & "'")
            ' The site id goes in unquoted. The row limit is numToShow only for Default and
            ' geographic types, and every other type gets 0.
            query = query.Replace("#!SITEID!#", siteID)
            If curItem.reportType = "Default" Or curItem.reportType.ToLower.StartsWith("geographic") Then
                query = query.Replace("#!SELECTNUM!#", numToShow)
            Else
                query = query.Replace("#!SELECTNUM!#", 0)
            End If

            query = query.Replace("#!FILTERS!#", filterstring.ToString())
            'execute the query
            Dim curSite As RalveLia.Config.ConfigSite
            curSite = RalveLia.Config.ConfigSite.GetOne(siteID)
            Try
                ' Any failure here is rethrown, which ends the whole method with no email sent.
                objData = ServiceCommunication.ExecuteQuery(curSite.GetServer.IP, query, 300000)
            Catch ex As System.Exception
                Throw ex
            End Try
            ' A Nothing result still takes a row: an empty image, a no-data message and an empty
            ' heading. That section's header bar is therefore blank.
            If objData Is Nothing Then
                arrColumns(x, 0) = ""
                arrColumns(x, 1) = "<div class='tiptext'>" & "<font size=2>" & curItem.reportItemName & " returned no data for the date range.</Font></div>" & vbNewLine
                arrColumns(x, 2) = ""
                x = x + 1
            Else
                'add rankings
                If curItem.tableItem.showRank = True Then
                    ' The rank column is appended to the query result with numbers starting at 1
                    ' in row order. generateDefaultTable counts ranks on its own and does not read
                    ' this column.
                    Dim RankColumn As New DataColumn
                    Dim curRow As DataRow
                    RankColumn.ColumnName = "Rank"
                    RankColumn.ExtendedProperties("Alignment") = "center"
                    RankColumn.DataType = GetType(Integer)
                    objData.Columns.Add(RankColumn)
                    Dim intRankCtr As Integer = 1
                    For Each curRow In objData.Rows
                        curRow.Item("Rank") = intRankCtr
                        intRankCtr = intRankCtr + 1
                    Next
                End If
                ' The graph copies the table size here, before generateDefaultTable may narrow a
                ' 600x300 table to width 580. This item's chart keeps the configured width.
                curGraphItem.graphWidth = curItem.tableWidth
                curGraphItem.graphHeight = curItem.tableHeight
                If objData.Rows.Count = 0 Then
                    'no data was returned
                    chartImage = ""
                    tableHtml = "<div class='tiptext'>" & "<font size=2>" & curItem.reportItemName & " returned no data for the date range.</Font></div>" & vbNewLine
                    'end of no data found
                Else
                    ' Geographic types pass the text after the prefix to generateMap, and they are
                    ' gated by user.ShowCharts rather than the showCharts parameter. Their tables
                    ' are rendered with the email flag False, so DNS resolution can run for them.
                    ' The other types pass True and skip it.
                    If curItem.reportType.StartsWith("Geographic-Country-") Then
                        If user.ShowCharts Then
                            chartImage = generateMap(curGraphItem, objData, True, curItem.reportType.Substring("Geographic-Country-".Length), numToShow, True)
                        Else
                            chartImage = ""
                        End If
                        tableHtml = generateDefaultTable(curItem, objData, numToShow, user, False)
                    ElseIf curItem.reportType.StartsWith("Geographic-Region-") Then
                        If user.ShowCharts Then
                            chartImage = generateMap(curGraphItem, objData, True, curItem.reportType.Substring("Geographic-Region-".Length), numToShow, True)
                        Else
                            chartImage = ""
                        End If
                        tableHtml = generateDefaultTable(curItem, objData, numToShow, user, False)
                    Else
                        ' Day, Date and Hourly pass 0 for numToShow, so their tables show every
                        ' row whenever the item's rows setting is -1 or 0. Pie charts pass -1 as
                        ' the row count to generateDefaultChart.
                        Select Case curItem.reportType
                            Case "Default"
                                If showCharts = True Then
                                    chartImage = generateDefaultChart(curGraphItem, objData, True, curItem.rows, False)
                                Else
                                    chartImage = ""
                                End If
                                tableHtml = generateDefaultTable(curItem, objData, numToShow, user, True)
                            Case "Day"
                                If showCharts = True Then
                                    chartImage = generateDayOfWeekChart(curGraphItem, objData, True, False)
                                Else
                                    chartImage = ""
                                End If
                                tableHtml = generateDefaultTable(curItem, objData, 0, user, True)
                            Case "Date"
                                If showCharts = True Then
                                    chartImage = generateDateChart(curGraphItem, objData, True, False)
                                Else
                                    chartImage = ""
                                End If
                                tableHtml = generateDefaultTable(curItem, objData, 0, user, True)
                            Case "Hourly"
                                If showCharts = True Then
                                    chartImage = generateHourlyChart(curGraphItem, objData, True, False)
                                Else
                                    chartImage = ""
                                End If
                                tableHtml = generateDefaultTable(curItem, objData, 0, user, True)
                            Case "Path"
                                If showCharts = True Then
                                    chartImage = generateDefaultChart(curGraphItem, objData, True, curItem.rows, False)
                                Else
                                    chartImage = ""
                                End If
                                tableHtml = generateDefaultTable(curItem, objData, numToShow, user, True)
                            Case "ByEngine"
                                ' ByEngine has no chart and uses its own table renderer.
                                chartImage = ""
                                tableHtml = generateByEngineTable(curItem, objData, numToShow, user, True)
                            Case "Month"
                                If showCharts = True Then
                                    chartImage = generateMonthChart(curGraphItem, objData, True, False)
                                Else
                                    chartImage = ""
                                End If
                                tableHtml = generateDefaultTable(curItem, objData, numToShow, user, True)
                            Case "Pie"
                                If showCharts = True Then
                                    chartImage = generateDefaultChart(curGraphItem, objData, True, -1, False)
                                Else
                                    chartImage = ""
                                End If
                                tableHtml = generateDefaultTable(curItem, objData, numToShow, user, True)
                            Case "Visitor"
                                chartImage = ""
                                tableHtml = generateDefaultTable(curItem, objData, numToShow, user, True)
                            ' An unknown type yields an empty chart and table. If it is the first
                            ' item, the check below stops the email.
                            Case Else
                                chartImage = ""
                                tableHtml = ""
                        End Select
                    End If
                End If
                'set the column headers
                arrColumns(x, 0) = chartImage
                arrColumns(x, 1) = tableHtml
                arrColumns(x, 2) = curItem.reportItemName
                x = x + 1
            End If

            ' Only the rows are cleared here; the rendered strings in arrColumns no longer depend
            ' on them. The table reference is overwritten by the next item's query.
            If objData IsNot Nothing Then
                objData.Clear()
            End If
        Next
        ' The email is built only when there is at least one item and the first item produced
        ' table HTML or a no-data message. Otherwise the failure is logged and returned.
        If intIndex > 0 AndAlso arrColumns(0, 1) <> "" Then

            templateBuilder.Append("<html><head><title>" & report.subReportName & "</title>" & vbNewLine)
            Dim styleSheet As String = ""
            Try
                ' The stylesheet is read from the session's skin path. Outside a request, or if
                ' that file is missing, the read throws and the default styles path is tried. If
                ' that also fails, styleSheet stays empty.
                Dim fs As New StreamReader(CStr(HttpContext.Current.Session.Item("SkinPath")) & "Charts/PrintedReportStyles.css")
                styleSheet = fs.ReadToEnd()
                fs.Close()
            Catch
                Try
                    Dim sReader As New StreamReader(WebSiteConstants.PhysicalAppPath & "Styles/Default/Other/Charts/PrintedReportStyles.css")
                    styleSheet = sReader.ReadToEnd()
                    sReader.Close()
                Catch
                End Try
            End Try
            'Add some default settings if none were found in the stylesheet
            If styleSheet.Length = 0 Then
                ' The built-in rules cover the classes that the generated tables use, such as
                ' datatablenoborder, datatablealt and innerdatatable.
                styleSheet = ".tiptext " & _
                    "{color:#000000;" & _
                    "font-family:Arial;" & _
                    "padding-top:10px;}" & _
                    "table.datatable " & _
                    "{background-color:#E0E0E0;" & _
                    "border-style:solid;" & _
                    "border-width:1px;" & _
                    "border-color:Black;" & _
                    "padding: 0px;" & _
                    "font-size: xx-small;" & _
                    "font-family: Arial;}" & _
                    "table.datatablenoborder " & _
                    "{background-color:#E0E0E0;" & _
                    "border-style:solid;" & _
                    "border-width:0px;" & _
                    "border-color:Black;" & _
                    "padding: 0px;" & _
                    "font-size: xx-small;" & _
                    "font-family: Arial;}" & _
                    "td.datatablealt " & _
                    "{background-color:#E8E8E8;}" & _
                    "th.datatable " & _
                    "{background-color:#000000;" & _
                    "color:White;" & _
                    "padding:2px;" & _
                    "font-weight:bold;" & _
                    "font-size: x-small;" & _
                    "font-family: Arial;}" & _
                    "td.datatablealtheader " & _
                    "{background-color:#000000;" & _
                    "color:White;" & _
                    "padding:2px;" & _
                    "font-weight:bold;" & _
                    "font-size: x-small;" & _
                    "font-family: Arial;}" & _
                    "td.innerdatatable " & _
                    "{background-color:#686977;" & _
                    "color:White;" & _
                    "padding:2px;" & _
                    "font-weight:normal;" & _
                    "font-size: xx-small;" & _
                    "font-family: Arial;}" & _
                    ".headerlink " & _
                    "{font-family: Arial, Helvetica, sans-serif;" & _
                    "text-decoration: underline;" & _
                    "line-height: normal;" & _
                    "font-weight: normal;" & _
                    "font-variant: normal;" & _
                    "color: #ffffff;" & _
                    "}" & _
                    "a.headerlink: Hover " & _
                    "{font-family: Arial, Helvetica, sans-serif;" & _
                    "text-decoration: underline;" & _
                    "line-height: normal;" & _
                    "font-weight: normal;" & _
                    "font-variant: normal;" & _
                    "color: red;" & _
                    "}"

            End If
            templateBuilder.Append(vbNewLine)
            templateBuilder.Append("<STYLE type='text/css'>")
            templateBuilder.Append(vbNewLine)
            templateBuilder.Append(styleSheet)
            templateBuilder.Append(vbNewLine)
            templateBuilder.Append("</STYLE>")
            templateBuilder.Append(vbNewLine)


            templateBuilder.Append("</head>" & vbNewLine)

            'Body
            templateBuilder.Append("<body>" & _
                             "<P align=center>" & _
                             "<font class='tiptext'>" & msgSubject & "<br>Report Range: " & startDate & " to " & endDate & ".</font>" & vbNewLine)

            'table
            templateBuilder.Append("<BR><table cellspacing=0 cellpadding=0>" & vbNewLine)

            'must build the table in the correct order
            If numCols >= 1 Then
                ' UBound gives the last index of the first dimension, so every item row is
                ' written. Each section holds a spacer row, a header bar with the item name, the
                ' optional chart and the table HTML.
                For intIdx As Integer = 0 To UBound(arrColumns)
                    ' Add a space between each Table
                    templateBuilder.Append("<tr><td>&nbsp;</td></tr>")

                    templateBuilder.Append("<tr><td width='100%'>" & _
                                        "<table cellspacing=0 cellpadding=0 border=0 class='datatable' width='100%'>")
                    templateBuilder.Append("<tr><td width='100%'>")
                    templateBuilder.Append("<table class='datatablealtheader' cellpadding='4' cellSpacing='0' align='center' width='100%'>" & vbNewLine)
                    templateBuilder.Append("<tr><th align=left class=datatable>" & arrColumns(intIdx, 2) & "</th></tr>" & vbNewLine)
                    templateBuilder.Append("</table></td></tr>" & vbNewLine)
                    If arrColumns(intIdx, 0) <> "" Then
                        ' The cid value must equal the Content-ID set on the image part below,
                        ' which wraps the same file name in angle brackets.
                        templateBuilder.Append("<tr><td><img src='cid:" & arrColumns(intIdx, 0) & "'></td></tr>")
                    End If
                    templateBuilder.Append("<tr><td>" & arrColumns(intIdx, 1) & "</td></tr>")
                    templateBuilder.Append("</table></td></tr>")

                Next
            End If
            templateBuilder.Append("</table>")

            templateBuilder.Append("<table border='0' align='center'><tr><td>")
            templateBuilder.Append("<font size='1' face='Arial' class='tiptext'>This report generated by:<br>" & CustomPage.ApplicationFriendlyName)
            ' The timestamp uses a 12-hour clock with AM/PM, and the local UTC offset follows a
            ' literal "GMT".
            templateBuilder.Append("<br>Copyright&copy; 2002-2005 Example Software Inc.&#153;<br>All Rights Reserved<br>" & Date.Now.ToString("ddd, dd MMM yyyy hh':'mm':'ss tt 'GMT'zzz "))
            templateBuilder.Append("</font></td></tr></table>")

            'Close the body
            templateBuilder.Append("</P>" & _
                            "</body>" & _
                            "</html>")

            ' multipart/related lets the HTML part refer to the attached images by content id. The
            ' third argument is the text shown by clients that cannot render the parts.
            Dim email As New Abderaware.Net.Mime.Message("multipart", "related", "This email must be viewed in an HTML capable mail client.")
            Abderaware.Net.Mime.MessageBase.LicenseKey = "XXXX-XXXX-XXXX-XXXX"
            'Add the html part, but don't reference the Image
            email.Parts.Add(New Abderaware.Net.Mime.Part("text", "html", templateBuilder.ToString()))
            ' With no subject given, the subject becomes "site name - sub-report name". The body
            ' heading above then shows an empty subject line.
            If msgSubject = "" Then
                Dim curSite As RalveLia.Config.ConfigSite
                curSite = RalveLia.Config.ConfigSite.GetOne(siteID)
                email.Subject = curSite.Name & " - " & report.subReportName
            Else
                email.Subject = msgSubject
            End If

            email.To = strAdds
            Log.Trace("Site ID: " & user.SiteID & " User: " & user.UserName & " Report Name(int): " & report.subReportName & " Being sent to: " & email.To, "EmailTracing_Server.log", 1, "", -1)
            ' The site's own From address is used when it is set and non-empty. Otherwise the
            ' global FromEmailAddress is used.
            If userSettings.EmailReportFromAddress IsNot Nothing Then
                If userSettings.EmailReportFromAddress <> "" Then
                    email.From = userSettings.EmailReportFromAddress
                Else
                    email.From = filters.FromEmailAddress
                End If
            Else
                email.From = filters.FromEmailAddress
            End If


            Dim intCtr As Integer
            ' This walks the same arrColumns rows as the body loop. Each non-empty image name
            ' becomes one attached part, so every cid reference has a matching part.
            For intCtr = 0 To UBound(arrColumns)
                'get the image content id
                Dim imageName As String
                imageName = arrColumns(intCtr, 0)
                If imageName <> "" Then
                    'Get the image to do a string from it
                    Dim oMyImage As New FileStream(WebSiteConstants.PhysicalChartImagesPath & imageName, FileMode.Open)
                    ' The buffer is sized to the whole file, and it is filled by a single Read
                    ' call before the stream is closed.
                    Dim oBytes(CInt(oMyImage.Length) - 1) As Byte
                    Dim imageData As String
                    oMyImage.Read(oBytes, 0, CInt(oMyImage.Length))
                    oMyImage.Close()
                    'convert to base64
                    imageData = Convert.ToBase64String(oBytes)
                    'Add chunks of 76 characters in one line 
                    Dim oStringBuilder As StringBuilder = New StringBuilder()
                    Dim offset As Integer = 0
                    ' The base64 text is split into lines of at most 76 characters. For example,
                    ' 200 characters become lines of 76, 76 and 48, each followed by a newline.
                    Do While (offset < imageData.Length)
                        Dim lineLength As Integer = imageData.Length - offset
                        If lineLength > 76 Then
                            lineLength = 76
                        End If
                        oStringBuilder.Append(imageData.Substring(offset, lineLength))
                        oStringBuilder.Append(vbNewLine)
                        offset = offset + lineLength
                    Loop
                    'Add the image to the email
                    Dim imagRef As New Abderaware.Net.Mime.Part("image", "jpeg", oStringBuilder.ToString())
                    ' The part name uses the row index, so the first item's chart is chart0.jpg.
                    ' The Content-ID, description and location all carry the stored file name.
                    imagRef.ContentSubtypeParameters.Add("name", Chr(34) & "chart" & intCtr.ToString & ".jpg" & Chr(34))
                    imagRef.Headers.Add(New Abderaware.Net.Mime.Header("Content-Transfer-Encoding", "base64"))
                    imagRef.Headers.Add(New Abderaware.Net.Mime.Header("Content-ID", "<" & imageName & ">"))
                    imagRef.Headers.Add(New Abderaware.Net.Mime.Header("Content-Description", imageName))
                    imagRef.Headers.Add(New Abderaware.Net.Mime.Header("Content-Location", imageName))
                    email.Parts.Add(imagRef)
                End If
            Next

            ' Send the msg
            Try
                ' The site's SMTP server is used when it is set and non-empty. Otherwise the
                ' global default is used, and port 25 is used in every case.
                If userSettings.SMTPServer IsNot Nothing Then
                    If userSettings.SMTPServer = "" Then
                        msg.Connect(filters.DefaultSMTPServer, 25, 5)
                    Else
                        msg.Connect(userSettings.SMTPServer, 25, 5)
                    End If
                Else
                    msg.Connect(filters.DefaultSMTPServer, 25, 5)
                End If
                msg.SendMessage(email, 10)
                g_strReturnVal = "OK: Sent Email"
            Catch ex As Exception
                Log.Trace("!!!!!ERROR: Email report for site: " & user.SiteID & " User Name: " & user.UserName & " not sent: " & ex.Message, "EmailReportExceptions.log", 1, "", -1)
                g_strReturnVal = "ERROR: Email report for site: " & user.SiteID & " User Name: " & user.UserName & " not sent"
            Finally
                ' Disconnect runs whether or not the connect or send succeeded. The table disposed
                ' here is the one from the last report item.
                msg.Disconnect()
                If objData IsNot Nothing Then
                    objData.Clear()
                    objData.Dispose()
                    objData = Nothing
                End If
                templateBuilder.Length = 0
            End Try
        Else
            ' This path covers a report with no items or with an empty first table, and no message
            ' is built.
            Log.Trace("!!!!!ERROR: Email report for site: " & user.SiteID & " User Name: " & user.UserName & " not sent", "EmailReportExceptions.log", 1, "", -1)
            Return "ERROR: Email report for site: " & user.SiteID & " User Name: " & user.UserName & " not sent"
        End If
        Return g_strReturnVal
    End Function

#End Region

End Class

End Namespace
