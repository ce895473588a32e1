' Builds an HTML email for a configured report and sends it over SMTP, with chart images embedded
' inline. For each report item it checks the server, builds filter SQL from the user's filters,
' fills the query placeholders and runs the query. It then renders a chart image and an HTML table
' by report type, storing results in a three-column array in item order. That array becomes a
' multipart/related MIME message: the body's img tags point to "cid:" names, and each image part
' carries the matching Content-ID. IsTableDataField limits user filters to fields the item's table
' actually defines.
#Region " Imports "

Imports System.Text
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports SSWeb.Utility
Imports System.Drawing.Imaging
Imports System.Math
Imports RalveLia.Config.AppConfigFile
Imports RalveLia.Config.ConfigSiteReportGroup
Imports RalveLia.Config.ConfigReportGroup
Imports RalveLia.Config.ConfigSiteSettings

#End Region

Namespace SSWeb
Partial Public Class ReportRenderer

#Region " Public Shared Methods "

#Region " Email Reports "

    ''' <summary>
    ''' Generates a single email report
    ''' </summary>
    Public Shared Function generateSingleEmailReport( _
    ByVal serverID As Integer, _
    ByRef report As RalveLia.Config.ConfigReport, _
    ByVal user As RalveLia.Config.ConfigUser, _
    ByVal startDate As String, _
    ByVal endDate As String, _
    ByVal siteID As Integer, _
    ByVal numToShow As Integer, _
    ByVal email1 As String, _
    ByVal email2 As String, _
    ByVal email3 As String, Optional ByVal showCharts As Boolean = True, Optional ByVal msgSubject As String = "") As Boolean

        Dim imageName As String
        Dim thisData As DataTable
        Dim errVal As Boolean
        Dim tableData As String
        Dim row As DataRow
        Dim gRI As RalveLia.Config.ConfigReportItemFilter
        Dim c As RalveLia.Config.ConfigGlobalFilters
        Dim tColumnsToShow As Integer
        ' Global settings supply the fallback From address and SMTP server when the site settings
        ' leave them Nothing or empty.
        Dim s As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings

        ' A table column count below 1 leaves the email with only its header and footer, because
        ' the report blocks are rendered only when this is at least 1.
        tColumnsToShow = report.tableColumns

        Dim rI As New RalveLia.Config.ConfigReportItem
        Dim gI As RalveLia.Config.ConfigReportGraph
        errVal = False

        ' Both license keys are set before any MIME or SMTP object is built or used.
        Abderaware.Net.Mime.MessageBase.LicenseKey = "XXXX-XXXX-XXXX-XXXX"

        Dim smtpClient As New Abderaware.Net.Smtp
        Abderaware.Net.Smtp.LicenseKey = "XXXX-XXXX-XXXX-XXXX"

        Dim siteSettings As RalveLia.Config.ConfigSiteSettings
        ' Site settings come from the user's site, not from siteID, so the From address and SMTP
        ' server follow the user's site even when another site's data is reported.
        siteSettings = RalveLia.Config.ConfigSiteSettings.GetOne(user.SiteID)

        Dim body As New StringBuilder
        Dim filterInits As New StringBuilder
        Dim filtered As Boolean = False
        Dim sTo As String
        ' Empty addresses are skipped, so email1="a", email2="" and email3="c" give "a;c". email1
        ' is always the first entry, even if it is empty.
        sTo = email1
        If email2 <> "" Then
            sTo = sTo & ";" & email2
        End If
        If email3 <> "" Then
            sTo = sTo & ";" & email3
        End If

        Dim numReportItems As Integer = report.reportItems.Length
        ' Row i holds item i's image file name (column 0), its HTML table or message (column 1)
        ' and its display name (column 2). With no report items the first bound is -1, and the
        ' array has no rows.
        Dim allReports(numReportItems - 1, 2) 'Holds path-to-image/html-sql-output/report description
        Dim i As Integer
        ' Items are processed in order, and i advances once per item on both the no-data path and
        ' the normal path, so the array rows line up with report.reportItems.
        For Each rI In report.reportItems
            'Ping the server to determine if we should include this report or not
            Dim ServerIsActive As Boolean
            ServerIsActive = False

            ' The ping is repeated for every item, so a server that stops responding partway
            ' through still aborts the whole report.
            ServerIsActive = ServiceCommunication.PingServer(serverID)
            If Not ServerIsActive Then
                If s.EmailReportsSendErrorEmails Then
                    Gen_Functions.sendErrorEmail("Server Unresponsive", "Server ID: " & serverID & " is unresponsive to pings.", "")
                End If

                ' Throwing here means no email is sent and the method returns no value, so callers
                ' must handle the exception as well as a False result.
                Throw New Exception("Server is unresponsive")
            End If

            ' Filter text is rebuilt for every item so that one item's conditions never carry into
            ' the next item's query.
            filterInits = New StringBuilder
            gI = rI.graphItem
            Dim tableInfo As RalveLia.Config.ConfigReportTable = rI.tableItem
            Dim query As String

            filtered = False
            'Check user filters
            For Each gRI In user.ReportItemFilters
                ' A user filter applies only when it names this report item and its field is a
                ' column of the item's table.
                If gRI.ReportName = rI.reportItemName AndAlso IsTableDataField(tableInfo, gRI.FilterField) Then
                    If Not filtered Then
                        ' Each filter excludes matches through NOT LIKE, and single quotes are
                        ' doubled. Two filters give "(F1 not like 'x') and (F2 not like 'y')", and
                        ' a pattern O'Brien becomes 'O''Brien'.
                        filterInits.Append("(" & gRI.FilterField & " not like '" & Replace(gRI.FilterQuery, "'", "''") & "') ")
                        filtered = True
                    Else
                        filterInits.Append(" and (" & gRI.FilterField & " not like '" & Replace(gRI.FilterQuery, "'", "''") & "') ")
                    End If
                End If
            Next

            'Check global filters
            For Each sRTI As RalveLia.Config.ConfigReportTableItem In tableInfo.tableItems
                ' Global filters apply only to table columns marked isFilter, matched on the exact
                ' data field name. They join the same chain as the user filters, so the "filtered"
                ' flag decides whether " and " is needed.
                If sRTI.isFilter Then
                    For Each c In user.GlobalFilters
                        If c.FilterField = sRTI.datafield Then
                            If Not filtered Then
                                filterInits.Append("(" & c.FilterField & " not like '" & Replace(c.Filter, "'", "''") & "') ")
                                filtered = True
                            Else
                                filterInits.Append(" and (" & c.FilterField & " not like '" & Replace(c.Filter, "'", "''") & "') ")
                            End If
                        End If
                    Next
                End If
            Next

            ' An always-true condition stands in when no filter matched, so the #!FILTERS!#
            ' placeholder still yields a valid condition.
            If filtered = False Then
                filterInits.Append("('1' = '1')")
            End If

            query = rI.query
            ' Dates are parsed with CDate and reformatted by the helper before being quoted. The
            ' raw strings are still used unchanged in the email header line.
            query = query.Replace("#!STARTDATE!#", "'" & EvbeDex.Common.DateTimeHelper.ToString(CDate(startDate)) & "'")
            query = query.Replace("#!ENDDATE!#", "'" & EvbeDex.Common.DateTimeHelper.ToString(CDate(endDate)) & "'")
            query = query.Replace("#!SITEID!#", siteID)

            ' Only "Default" items and items whose type starts with "geographic" (any case) get a
            ' row limit. Every other type gets 0 in #!SELECTNUM!#.
            If rI.reportType = "Default" Or rI.reportType.ToLower.StartsWith("geographic") Then
                query = query.Replace("#!SELECTNUM!#", numToShow)
            Else
                query = query.Replace("#!SELECTNUM!#", 0)
            End If

            ' Filters are substituted last, after the date, site and count placeholders.
            query = query.Replace("#!FILTERS!#", filterInits.ToString)

            'Ok, everything looks okay, now get the data
            Dim site As RalveLia.Config.ConfigSite
            site = RalveLia.Config.ConfigSite.GetOne(siteID)

            Try
                ' The query runs against the server of the site named by siteID, through a cached
                ' execution path.
                thisData = ServiceCommunication.ExecuteQueryWithCache(site.GetServer.IP, query)
            Catch ex As Exception
                Throw ex
            End Try

            ' A Nothing result records a no-data message with no image and skips ranking, charting
            ' and the later Clear call.
            If thisData Is Nothing Then
                allReports(i, 0) = ""
                allReports(i, 1) = "<div class='tiptext'><font size=2>" & rI.reportItemName & " returned no data for the date range.</Font></div>"
                allReports(i, 2) = rI.reportItemName
                i = i + 1
                Continue For
            End If

            ' The Rank column numbers rows 1, 2, 3 and so on in the order the query returned them.
            ' It is added after the query, so it never depends on SQL.
            If rI.tableItem.showRank Then
                Dim rankCol As New DataColumn
                rankCol.ColumnName = "Rank"
                rankCol.ExtendedProperties("Alignment") = "center"
                rankCol.DataType = GetType(Integer)
                thisData.Columns.Add(rankCol)
                Dim cnt As Integer = 1
                For Each row In thisData.Rows
                    row("Rank") = cnt
                    cnt += 1
                Next
            End If

            ' The graph is sized to the item's table dimensions before any chart or map is
            ' rendered.
            gI.graphWidth = rI.tableWidth
            gI.graphHeight = rI.tableHeight

            ' An empty result still gets a row in the array, with a no-data message and no image.
            If thisData.Rows.Count <> 0 Then
                ' The text after the prefix is passed as the map selector, so
                ' "Geographic-Country-X" passes "X". These prefix checks are case-sensitive,
                ' unlike the row-limit check above.
                If rI.reportType.StartsWith("Geographic-Country-") Then
                    If user.ShowCharts Then
                        imageName = generateMap(gI, thisData, True, rI.reportType.Substring("Geographic-Country-".Length), numToShow, True)
                    Else
                        imageName = ""
                    End If

                    tableData = generateDefaultTable(rI, thisData, numToShow, user, False)
                ElseIf rI.reportType.StartsWith("Geographic-Region-") Then
                    If user.ShowCharts Then
                        imageName = generateMap(gI, thisData, True, rI.reportType.Substring("Geographic-Region-".Length), numToShow, True)
                    Else
                        imageName = ""
                    End If

                    tableData = generateDefaultTable(rI, thisData, numToShow, user, False)
                Else
                    ' Charts are drawn only when the user's ShowCharts is set; otherwise the image
                    ' name is empty and the table is still built. Day, Date and Hourly tables pass
                    ' 0 instead of numToShow.
                    Select Case rI.reportType
                        Case "Default"
                            If user.ShowCharts Then
                                imageName = generateDefaultChart(gI, thisData, True, rI.rows, False)
                            Else
                                imageName = ""
                            End If

                            tableData = generateDefaultTable(rI, thisData, numToShow, user, True)
                        Case "Day"
                            If user.ShowCharts Then
                                imageName = generateDayOfWeekChart(gI, thisData, True, False)
                            Else
                                imageName = ""
                            End If
                            tableData = generateDefaultTable(rI, thisData, 0, user, True)
                        Case "Date"
                            If user.ShowCharts Then
                                imageName = generateDateChart(gI, thisData, True, False)
                            Else
                                imageName = ""
                            End If
                            tableData = generateDefaultTable(rI, thisData, 0, user, True)
                        Case "Hourly"
                            If user.ShowCharts Then
                                imageName = generateHourlyChart(gI, thisData, True, False)
                            Else
                                imageName = ""
                            End If
                            tableData = generateDefaultTable(rI, thisData, 0, user, True)
                        Case "Path"
                            If user.ShowCharts Then
                                imageName = generateDefaultChart(gI, thisData, True, rI.rows, False)
                            Else
                                imageName = ""
                            End If
                            tableData = generateDefaultTable(rI, thisData, numToShow, user, True)
                        ' ByEngine and Visitor items never get an image, and ByEngine uses its own
                        ' table builder.
                        Case "ByEngine"
                            imageName = ""
                            tableData = generateByEngineTable(rI, thisData, numToShow, user, True)
                        Case "Month"
                            If user.ShowCharts Then
                                imageName = generateMonthChart(gI, thisData, True, False)
                            Else
                                imageName = ""
                            End If
                            tableData = generateDefaultTable(rI, thisData, numToShow, user, True)
                        Case "Pie"
                            If user.ShowCharts Then
                                ' Pie passes -1 as the row argument where Default and Path pass
                                ' rI.rows.
                                imageName = generateDefaultChart(gI, thisData, True, -1, False)
                            Else
                                imageName = ""
                            End If
                            tableData = generateDefaultTable(rI, thisData, numToShow, user, True)
                        Case "Visitor"
                            imageName = ""
                            tableData = generateDefaultTable(rI, thisData, numToShow, user, True)
                        ' An unrecognised report type produces an empty image name and empty table
                        ' text, so only its title row appears in the email.
                        Case Else
                            imageName = ""
                            tableData = ""
                    End Select
                End If
            Else
                imageName = ""
                tableData = "<div class='tiptext'><font size=2>" & rI.reportItemName & " returned no data for the date range.</Font></div>"
            End If

            ' Only the image file name is stored here. The file is read from the chart images
            ' folder when the message is assembled.
            allReports(i, 0) = imageName 'include image path here
            allReports(i, 1) = tableData 'html/output
            allReports(i, 2) = rI.reportItemName
            i = i + 1
            ' Rows are cleared after each item, so the DataTable disposed in the Finally block
            ' below is already empty.
            thisData.Clear()
        Next
        Dim tmpStr As String
        ' The email is sent only if the first item produced table text. Later items may be empty
        ' without blocking it.
        If numReportItems > 0 AndAlso allReports(0, 1) <> "" Then
            body.Append("<html><head><title>" & report.subReportName & "</title>")

            Dim fileText As String = ""
            Try
                ' The stylesheet is read first from the session's skin path and then from the
                ' default skin folder. Failures are swallowed at each step so that the inline
                ' default below can take over.
                Dim StyleSheetFile As New StreamReader(CStr(HttpContext.Current.Session("SkinPath")) & "Charts/PrintedReportStyles.css")
                fileText = StyleSheetFile.ReadToEnd
                StyleSheetFile.Close()
            Catch
                Try
                    ' A failure here is ignored, leaving fileText empty so that the built-in style
                    ' rules are used instead.
                    Dim StyleSheetFile As New StreamReader(WebSiteConstants.PhysicalAppPath & "Styles/Default/Other/Charts/PrintedReportStyles.css")
                    fileText = StyleSheetFile.ReadToEnd
                    StyleSheetFile.Close()
                Catch
                End Try
            End Try

            ' The CSS is embedded in a STYLE block rather than linked, so the email needs no
            ' external resource for styling.
            If fileText.Length = 0 Then
                fileText = ".tiptext {color:#000000;font-family:Arial;padding-top:10px;}table.datatable {background-color:#E0E0E0;border-style:solid;border-width:1px;border-color:Black;padding: 0px;font-size: xx-small;font-family: Arial;}table.datatablenoborder {background-color:#E0E0E0;border-style:solid;border-width:0px;border-color:Black;padding: 0px;font-size: xx-small;font-family: Arial;}td.datatablealt {background-color:#E8E8E8;}th.datatable {background-color:#000000;color:White;padding:2px;font-weight:bold;font-size: x-small;font-family: Arial;}td.datatablealtheader {background-color:#000000;color:White;padding:2px;font-weight:bold;font-size: x-small;font-family: Arial;}td.innerdatatable {background-color:#686977;color:White;padding:2px;font-weight:normal;font-size: xx-small;font-family: Arial;}.headerlink {font-family: Arial, Helvetica, sans-serif;text-decoration: underline;line-height: normal;font-weight: normal;font-variant: normal;color: #ffffff;}a.headerlink: Hover {font-family: Arial, Helvetica, sans-serif;text-decoration: underline;line-height: normal;font-weight: normal;font-variant: normal;color: red;}"
            End If

            Dim fileStr As String = "" & vbCrLf
            body.Append(fileStr)
            body.Append("<STYLE type='text/css'>")
            body.Append(vbCrLf)
            body.Append(fileText)
            body.Append(vbCrLf)
            body.Append("</STYLE>")
            body.Append(vbCrLf)
            body.Append("</head>" & vbCrLf)
            ' msgSubject is written into the body as HTML, so a "<br>" in it breaks the line here
            ' while the subject line below turns it into " - ".
            body.Append("<body><P align=center><font class='tiptext'>" & msgSubject & "<br>Report Range: " & startDate & " to " & endDate & ".</font>" & vbCrLf)
            body.Append("<BR><table cellspacing=0 cellpadding=0>" & vbCrLf)

            ' Each array row becomes a nested table holding a header with the item name, an
            ' optional inline image and then the table HTML.
            If tColumnsToShow >= 1 Then
                Dim k As Integer
                For k = 0 To UBound(allReports, 1)
                    body.Append("<tr><td>&nbsp;</td></tr>")
                    body.Append("<tr><td width='100%'><table cellspacing=0 cellpadding=0 border=0 class='datatable' width='100%'>")
                    body.Append("<tr><td width='100%'>")
                    body.Append("<table class='datatablealtheader' cellpadding='4' cellSpacing='0' align='center' width='100%'>" & vbCrLf)
                    body.Append("<tr><th align=left class=datatable>" & allReports(k, 2) & "</th></tr>" & vbCrLf)
                    body.Append("</table></td></tr>" & vbCrLf)
                    ' "cid:" plus the file name matches the Content-ID header set on the image
                    ' part below, which lets mail clients resolve the image inside the
                    ' multipart/related message.
                    If allReports(k, 0) <> "" Then
                        body.Append("<tr><td>" & "<img src='" & "cid:" & allReports(k, 0) & "'>" & "</td></tr>")
                    End If
                    body.Append("<tr><td>" & allReports(k, 1) & "</td></tr>")
                    body.Append("</table></td></tr>")
                Next

            End If
            body.Append("</table>")
            body.Append("<table border='0' align='center'><tr><td>")
            body.Append("<font size='1' face='Arial' class='tiptext'>This report generated by:<br>" & CustomPage.ApplicationFriendlyName & "<br>Copyright&copy; 2002-2005 EvbeDex Inc.&#153;<br>All Rights Reserved<br>" & DateTime.Now.ToString("ddd, dd MMM yyyy hh':'mm':'ss tt 'GMT'zzz "))

            body.Append("</font></td></tr></table>")
            body.Append("</P></body></html>")

            ' The text passed here is the fallback shown by clients that cannot render HTML. The
            ' HTML body is the first part added.
            Dim m1 As New Abderaware.Net.Mime.Message("multipart", "related", "This email must be viewed in an HTML capable mail client.")
            Abderaware.Net.Mime.MessageBase.LicenseKey = "XXXX-XXXX-XXXX-XXXX"
            m1.Parts.Add(New Abderaware.Net.Mime.Part("text", "html", body.ToString)) 'Add the body

            ' With no subject given, the subject is built as site name, " - ", then the sub-report
            ' name.
            If msgSubject = "" Then
                Dim tmpSite As RalveLia.Config.ConfigSite
                tmpSite = RalveLia.Config.ConfigSite.GetOne(siteID)

                m1.Subject = tmpSite.Name & " - " & report.subReportName
            Else
                m1.Subject = msgSubject.Replace("<br>", " - ")
            End If

            m1.To = sTo
            ' A site From address is used only when it is neither Nothing nor empty; otherwise the
            ' global From address is used.
            If siteSettings.EmailReportFromAddress Is Nothing Then
                m1.From = s.FromEmailAddress
            Else
                If siteSettings.EmailReportFromAddress <> "" Then
                    m1.From = siteSettings.EmailReportFromAddress
                Else
                    m1.From = s.FromEmailAddress

                End If
            End If

            'Attach all images
            Dim j As Integer
            ' Images are attached in array order, and j also names each part, so row 2's image is
            ' sent as chart2.jpg.
            For j = 0 To UBound(allReports, 1)
                tmpStr = allReports(j, 0)
                If tmpStr <> "" Then
                    ' The file is read in full into a buffer sized to its length. The file name
                    ' comes from the array, so it must still exist in the chart images folder at
                    ' this point.
                    Dim imageFile As New FileStream(WebSiteConstants.PhysicalChartImagesPath & tmpStr, FileMode.Open)
                    Dim buffer(imageFile.Length - 1) As Byte
                    imageFile.Read(buffer, 0, CInt(imageFile.Length))
                    imageFile.Close()

                    Dim imageText As String
                    imageText = System.Convert.ToBase64String(buffer)
                    Dim fragment As StringBuilder
                    fragment = New StringBuilder
                    Dim start, fragmentLength As Integer
                    start = 0
                    'split the text in each image into 76 character lines as specified by the MIME
                    While start < imageText.Length
                        ' Base64 text is split into lines of at most 76 characters, each ended by
                        ' a newline. For example, 200 characters become lines of 76, 76 and 48.
                        fragmentLength = imageText.Length - start
                        If fragmentLength > 76 Then
                            fragmentLength = 76
                        End If
                        fragment.Append(imageText.Substring(start, fragmentLength))
                        fragment.Append(vbNewLine)
                        start = start + fragmentLength
                    End While

                    Dim imageMIME As New Abderaware.Net.Mime.Part("image", "jpeg", fragment.ToString)

                    ' The part is labelled image/jpeg and named with a .jpg extension whatever
                    ' format the chart file was saved in.
                    imageMIME.ContentSubtypeParameters.Add("name", ChrW(34) & "chart" & j.ToString & ".jpg" & ChrW(34))
                    imageMIME.Headers.Add(New Abderaware.Net.Mime.Header("Content-Transfer-Encoding", "base64"))
                    ' The Content-ID wraps the file name in angle brackets, matching the "cid:"
                    ' reference in the body without the brackets.
                    imageMIME.Headers.Add(New Abderaware.Net.Mime.Header("Content-ID", "<" & tmpStr & ">"))
                    imageMIME.Headers.Add(New Abderaware.Net.Mime.Header("Content-Description", tmpStr))
                    imageMIME.Headers.Add(New Abderaware.Net.Mime.Header("Content-Location", tmpStr))
                    m1.Parts.Add(imageMIME)
                End If

            Next

            Try
                ' The site SMTP server is used only when it is neither Nothing nor empty;
                ' otherwise the global default is used. Either way the connection is made on port
                ' 25.
                If siteSettings.SMTPServer Is Nothing Then
                    smtpClient.Connect(s.DefaultSMTPServer, 25, 5)
                Else
                    If siteSettings.SMTPServer = "" Then
                        smtpClient.Connect(s.DefaultSMTPServer, 25, 5)
                    Else
                        smtpClient.Connect(siteSettings.SMTPServer, 25, 5)
                    End If
                End If

                smtpClient.SendMessage(m1, 10)
            Catch ex As Exception
                ' On a failed send, the full MIME text is logged with the exception, and the
                ' method then returns False instead of throwing.
                Utility.Log.Trace("Email report error: " & ex.ToString & vbCrLf & m1.GetMimeText, "SSLog.log", 1, "", -1)
                errVal = True
            Finally
                ' Disconnect runs whether or not the connect or send succeeded. The body buffer is
                ' emptied here as well.
                smtpClient.Disconnect()
                If Not thisData Is Nothing Then
                    thisData.Clear()
                    thisData.Dispose()
                    thisData = Nothing
                End If

                body.Length = 0
            End Try
            ' True is returned only when every item was processed and the send raised no
            ' exception.
            If errVal Then
                Return False
            End If
        Else
            ' This path is reached when there are no report items or the first item produced no
            ' table text.
            Utility.Log.Trace("!!!!!ERROR: Email report for site: " & user.SiteID & " User Name: " & user.UserName & " not sent", "EmailReportExceptions.log", 1, "", -1)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the table exists, has items, and one item's data field exactly equals
    ''' the given field. A Nothing table or item list gives False, so such a filter is never
    ''' applied.
    ''' </summary>
    Private Shared Function IsTableDataField(ByVal tableInfo As RalveLia.Config.ConfigReportTable, ByVal field As String) As Boolean
        If tableInfo Is Nothing OrElse tableInfo.tableItems Is Nothing Then
            Return False
        End If
        For Each item As RalveLia.Config.ConfigReportTableItem In tableInfo.tableItems
            If item.datafield = field Then
                Return True
            End If
        Next
        Return False
    End Function


#End Region

#End Region
End Class
End Namespace
