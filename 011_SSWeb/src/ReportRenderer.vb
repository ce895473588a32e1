Imports Microsoft.VisualBasic
Imports System.Text
Imports System.IO
Imports System.Web
Imports EvbeDex.Common
Imports RalveLia.Config
Imports Nevron.NChartServer
Imports EvbeDex.Licensing

Namespace SSWeb
Partial Public Class ReportRenderer
#Region " Fields "

#Region " Shared "
    ''' <summary>
    ''' A string instance used only as a lock target; because the field is Shared, one instance is
    ''' seen by every caller in the process.
    ''' </summary>
    Shared SaveChartLocker As Object = "SaveChartLocker"
    ''' <summary>
    ''' A single Arial 8.25-point font created once and shared by all callers instead of being built
    ''' per request.
    ''' </summary>
    Public Shared fnt As New System.Drawing.Font("arial", 8.25)
#End Region

    ''' <summary>
    ''' Process-wide counters, kept across requests for the life of the application domain; anything
    ''' that increments them from concurrent requests should serialize on FileCounterLocker.
    ''' </summary>
    Public Shared ImageID As Integer = 0
    Public Shared FileCounter As Integer = 0
    Public Shared FileCounterLocker As Object = ""

#End Region

#Region " Methods "
    ''' <summary>
    ''' Builds the HTML for a whole report. Each report item's query has its placeholders filled in,
    ''' runs against the site's server, and is turned into an optional chart image URL plus table
    ''' HTML. The items are then laid out in one or two columns. The user supplies the exclusion
    ''' filters and the ShowCharts flag.
    ''' </summary>
    Public Shared Function generateReport(ByRef report As ConfigReport, ByVal startDate As String, ByVal endDate As String, ByVal siteID As Integer, ByVal numToShow As Integer, ByVal user As ConfigUser) As String
        ' Chooses the layout near the end: 1 gives a single column, 2 or more gives paired
        ' columns, and 0 or a negative value matches neither branch, so the method returns an
        ' empty string.
        Dim numOfCols As Integer = report.tableColumns

        Dim dr As DataRow
        Dim addFilter As Boolean
        Dim SWGraph As ConfigReportGraph
        Dim currentRank As Integer

        Dim returnValue As String
        Dim tempDataTable As DataTable

        Dim tableItem As New ConfigReportItem
        Dim item As String
        Dim DataTableArray(,) As Object
        Dim numItems As Integer = 0

        Dim sb As New StringBuilder
        Dim sb2 As New StringBuilder
        Dim reportItems As ConfigReportItem()

        Dim chartdata As String
        Dim tabledata As String

        reportItems = report.reportItems
        Dim numReports As Integer = reportItems.Length
        ' One row per report item. Column 0 holds the chart image URL or "", column 1 the table
        ' HTML, and column 2 the opening header table HTML, which the layout step closes with
        ' "</table>". With no report items the array has no rows and the result is empty.
        ReDim DataTableArray(numReports - 1, 2)
        Dim index As Integer = 0

        For Each tableItem In reportItems
            Dim tempTable As ConfigReportItem = tableItem
            ' A fresh builder for each item, so one item's filter clauses never carry into the
            ' next item's query.
            sb2 = New StringBuilder
            SWGraph = tempTable.graphItem
            Dim TableOption As ConfigReportTable = tempTable.tableItem
            addFilter = False

            ' Per-item filters whose ReportName matches this item become "(field not like
            ' 'pattern')" clauses joined by " and ". addFilter marks that the first clause exists.
            ' Single quotes in the pattern are doubled to stay inside the SQL literal, e.g.
            ' O'Brien% becomes 'O''Brien%'.
            For Each Filter As ConfigReportItemFilter In user.ReportItemFilters
                If Filter.ReportName = tempTable.reportItemName Then
                    If Not addFilter Then
                        sb2.Append("(" & Filter.FilterField & " not like '" & Replace(Filter.FilterQuery, "'", "''") & "') ")
                        addFilter = True
                    Else
                        sb2.Append(" and (" & Filter.FilterField & " not like '" & Replace(Filter.FilterQuery, "'", "''") & "') ")
                    End If
                End If
            Next

            ' Global filters apply only to table columns flagged isFilter whose datafield equals
            ' the filter's field. If two such columns share a datafield, the same clause is
            ' appended twice.
            For Each itemOption As ConfigReportTableItem In TableOption.tableItems

                If itemOption.isFilter Then
                    For Each filter As ConfigGlobalFilters In user.GlobalFilters
                        If filter.FilterField = itemOption.datafield Then
                            If Not addFilter Then
                                sb2.Append("(" & filter.FilterField & " not like '" & Replace(filter.Filter, "'", "''") & "') ")
                                addFilter = True
                            Else
                                sb2.Append(" and (" & filter.FilterField & " not like '" & Replace(filter.Filter, "'", "''") & "') ")
                            End If
                        End If
                    Next
                End If
            Next

            ' With no clauses at all, an always-true condition is used so the text around the
            ' #!FILTERS!# placeholder still receives a complete boolean expression.
            If Not addFilter Then
                sb2.Append("('1' = '1')")
            End If

            item = tempTable.query
            ' CDate parses the incoming date string and throws on text it cannot parse. The value
            ' is then formatted by DateTimeHelper and wrapped in single quotes.
            item = item.Replace("#!STARTDATE!#", "'" & DateTimeHelper.ToString(CDate(startDate)) & "'")
            item = item.Replace("#!ENDDATE!#", "'" & DateTimeHelper.ToString(CDate(endDate)) & "'")
            item = item.Replace("#!SITEID!#", siteID)

            ' Only "Default" (case-sensitive) and types starting with "geographic"
            ' (case-insensitive) get numToShow as the row limit; every other type gets 0. The same
            ' rule is repeated at the print and email links below.
            If tempTable.reportType = "Default" Or tempTable.reportType.ToLower.StartsWith("geographic") Then
                item = item.Replace("#!SELECTNUM!#", numToShow)
            Else
                item = item.Replace("#!SELECTNUM!#", 0)
            End If
            item = item.Replace("#!FILTERS!#", sb2.ToString)

            ' The site is looked up for every item, and the query runs against that site's server
            ' IP through the cached path. Any failure is replaced by a generic exception, so the
            ' original error is not passed on to the caller.
            Dim tempSite As ConfigSite = ConfigSite.GetOne(siteID)
            Try
                tempDataTable = ServiceCommunication.ExecuteQueryWithCache(tempSite.GetServer.IP, item)
            Catch ex As Exception
                Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
            End Try

            ' No table at all means the item shows only a "no data" message and no chart. Column 2
            ' gets a bare "<table>" so the layout's closing "</table>" still balances.
            If tempDataTable Is Nothing Then
                DataTableArray(index, 0) = ""
                DataTableArray(index, 1) = "<div class='tiptext'><font size=2>" & tempTable.reportItemName & " returned no data for the date range.</font></div>"
                DataTableArray(index, 2) = "<table>"
                index += 1
            Else

                ' Appends a Rank column after the existing columns and numbers the rows 1, 2, 3…
                ' in the order the query returned them. The "center" alignment is stored as an
                ' extended property on the column.
                If tempTable.tableItem.showRank Then
                    Dim newColumn As New DataColumn

                    newColumn.ColumnName = "Rank"
                    newColumn.ExtendedProperties("Alignment") = "center"
                    newColumn.DataType = GetType(System.Int32)
                    tempDataTable.Columns.Add(newColumn)
                    currentRank = 1
                    For Each dr In tempDataTable.Rows
                        dr("Rank") = currentRank
                        currentRank += 1
                    Next
                End If

                ' The chart is sized to the item's table width and height before any chart
                ' generator runs.
                SWGraph.graphWidth = tempTable.tableWidth
                SWGraph.graphHeight = tempTable.tableHeight

                ' Zero rows gets the same treatment as no table: a message, no chart, and an
                ' unclosed "<table>" header. The link header below is built only for items that
                ' have rows.
                If tempDataTable.Rows.Count = 0 Then
                    ' no rows for the date range
                    chartdata = ""
                    tabledata = "<div class='tiptext'><font size=2>" & tempTable.reportItemName & " returned no data for the date range.</Font></div>"
                    DataTableArray(index, 2) = "<table>"
                Else

                    ' Country is tested before Region, and both tests are case-sensitive. The
                    ' remainder of the type after the prefix is passed as the map name, e.g.
                    ' "Geographic-Country-Europe" passes "Europe".
                    If tempTable.reportType.StartsWith("Geographic-Country-") Then
                        ' A map!
                        If user.ShowCharts Then
                            chartdata = generateMap(SWGraph, tempDataTable, False, tempTable.reportType.Substring("Geographic-Country-".Length), numToShow, False)
                        Else
                            chartdata = ""
                        End If
                        tabledata = generateDefaultTable(tempTable, tempDataTable, numToShow, user, False)
                    ElseIf tempTable.reportType.StartsWith("Geographic-Region-") Then
                        If user.ShowCharts Then
                            chartdata = generateMap(SWGraph, tempDataTable, False, tempTable.reportType.Substring("Geographic-Region-".Length), numToShow, False)
                        Else
                            chartdata = ""
                        End If
                        tabledata = generateDefaultTable(tempTable, tempDataTable, numToShow, user, False)
                    Else
                        ' Every chart call is skipped when ShowCharts is off. Day, Date and Hourly
                        ' tables pass 0 instead of numToShow. Pie charts pass -1 rows. ByEngine
                        ' and Visitor never chart. An unknown type yields an empty chart and table
                        ' but still receives the header and links.
                        Select Case tempTable.reportType

                            Case "Default"
                                If user.ShowCharts Then
                                    chartdata = generateDefaultChart(SWGraph, tempDataTable, False, tempTable.rows, False)
                                Else
                                    chartdata = ""
                                End If
                                tabledata = generateDefaultTable(tempTable, tempDataTable, numToShow, user, False)

                            Case "Day"
                                If user.ShowCharts Then
                                    chartdata = generateDayOfWeekChart(SWGraph, tempDataTable, False, False)
                                Else
                                    chartdata = ""
                                End If
                                tabledata = generateDefaultTable(tempTable, tempDataTable, 0, user, False)

                            Case "Date"
                                If user.ShowCharts Then
                                    chartdata = generateDateChart(SWGraph, tempDataTable, False, False)
                                Else
                                    chartdata = ""
                                End If
                                tabledata = generateDefaultTable(tempTable, tempDataTable, 0, user, False)

                            Case "Hourly"
                                If user.ShowCharts Then
                                    chartdata = generateHourlyChart(SWGraph, tempDataTable, False, False)
                                Else
                                    chartdata = ""
                                End If
                                tabledata = generateDefaultTable(tempTable, tempDataTable, 0, user, False)

                            Case "Path"
                                ' For paths, we don't need to worry about keeping other paths out of the graph
                                If user.ShowCharts Then
                                    chartdata = generateDefaultChart(SWGraph, tempDataTable, False, tempTable.rows, False)
                                Else
                                    chartdata = ""
                                End If
                                tabledata = generateDefaultTable(tempTable, tempDataTable, numToShow, user, False)

                            Case "ByEngine"
                                chartdata = ""
                                tabledata = generateByEngineTable(tempTable, tempDataTable, numToShow, user, False)

                            Case "Month"
                                If user.ShowCharts Then
                                    chartdata = generateMonthChart(SWGraph, tempDataTable, False, False)
                                Else
                                    chartdata = ""
                                End If
                                tabledata = generateDefaultTable(tempTable, tempDataTable, numToShow, user, False)

                            Case "Pie"
                                If user.ShowCharts Then
                                    chartdata = generateDefaultChart(SWGraph, tempDataTable, False, -1, False)
                                Else
                                    chartdata = ""
                                End If
                                tabledata = generateDefaultTable(tempTable, tempDataTable, numToShow, user, False)

                            Case "Visitor"
                                chartdata = ""
                                tabledata = generateDefaultTable(tempTable, tempDataTable, numToShow, user, False)

                            Case Else
                                chartdata = ""
                                tabledata = ""

                        End Select
                    End If

                    Dim BadHelp As Boolean = False
                    Dim helpString As String

                    If Not BadHelp Then
                        ' The help link calls the page's BringUpHelp script. Spaces in the item
                        ' name become %20, and no other characters are encoded.
                        helpString = "Javascript:BringUpHelp('" & CustomPage.HelpString & "?page=" & Replace(tempTable.reportItemName, " ", "%20") & "')"
                    Else
                        helpString = CustomPage.HelpString & "?page=" & Replace(tempTable.reportItemName, " ", "%20")
                    End If

                    Dim URLSB As New StringBuilder
                    ' Opens the outer datatable that wraps this item. It stays open here; the
                    ' layout step adds the chart and table rows and then closes it.
                    URLSB.Append("<table class='datatable' cellpadding='0' cellSpacing='0' align='center' width='" & tempTable.tableWidth & "'>" & vbCrLf)
                    URLSB.Append("<tr><td>")

                    ' The header table
                    URLSB.Append("<table class='datatablealtheader' cellpadding='3' cellSpacing='0' align='center' width='100%'>" & vbCrLf)
                    URLSB.Append("<tr><th align=left class=datatable>" & tempTable.reportItemName & "</th>" & vbCrLf)

                    ' The links table
                    URLSB.Append("<td class='datatablealtheader' align='right' nowrap>")

                    Dim tempNumToShow As Integer
                    If tempTable.reportType = "Default" Or tempTable.reportType.ToLower.StartsWith("geographic") Then
                        tempNumToShow = numToShow
                    Else
                        tempNumToShow = 0
                    End If

                    ' The print link repeats the report name, custom type, URL-encoded dates and
                    ' row limit so the print page can rebuild the same report in a new window.
                    ' Icons come from the session's ImagePath, so this needs a live HttpContext.
                    URLSB.Append("<A href=""frmPrintReport.aspx?ReportName=" & report.subReportName & "&ReportType=" & report.custom & "&StartDate=" & HttpUtility.UrlEncode(startDate) & "&EndDate=" & HttpUtility.UrlEncode(endDate) & "&NumToShow=" & tempNumToShow & """ target=""_new""><img alt=""Print this report"" border=0 align=absmiddle src=""" & HttpContext.Current.Session("ImagePath") & "PrintIconNoBG.gif""></A>")
                    ' The email link is offered only when the license functionality is Enterprise.
                    If Licensing.Functionality = FunctionalityKeyType.Enterprise Then
                        URLSB.Append("&nbsp;<a border=0 href='#' onClick=""BringUpEmailWindow('frmEmailThisReport.aspx?ReportName=" & report.subReportName & "&ReportType=" & report.custom & "&StartDate=" & HttpUtility.UrlEncode(startDate) & "&EndDate=" & HttpUtility.UrlEncode(endDate) & "&NumToShow=" & tempNumToShow & "')"" name='emailReport'><img alt=""Email this report"" border=0 align=absmiddle src=""" & HttpContext.Current.Session("ImagePath") & "EmailIconNoBG.gif""></A>")
                    End If
                    URLSB.Append("&nbsp;<A class='headerlink' HREF=" & helpString & "><img alt=""What is this report item?"" border=0 align=absmiddle src=""" & HttpContext.Current.Session("ImagePath") & "HelpIconNoBG.gif""></A>")
                    URLSB.Append("</td></tr>" & vbCrLf)

                    URLSB.Append("</table></td></tr>" & vbCrLf)
                    DataTableArray(index, 2) = URLSB.ToString

                End If

                ' Both branches above set chartdata and tabledata, so each row always receives
                ' this item's values.
                DataTableArray(index, 0) = chartdata
                DataTableArray(index, 1) = tabledata
                index += 1
            End If

            ' Empties the rows once the HTML has been built, before the next item runs its query.
            If tempDataTable IsNot Nothing Then
                tempDataTable.Clear()
            End If
        Next

        If numOfCols = 1 Then
            ' One column 

            For i As Integer = 0 To UBound(DataTableArray)

                ' Header table first, then the chart row only when an image URL exists, then the
                ' table row, and finally the closing tag for the header's outer table.
                sb.Append(DataTableArray(i, 2))
                If DataTableArray(i, 0) <> "" Then
                    sb.Append("<tr><td align=center><img src='" & DataTableArray(i, 0) & "'></td></tr>")
                End If
                sb.Append("<tr><td align=center>" & DataTableArray(i, 1) & "<br></td></tr>")
                sb.Append("</table>")

            Next

        ElseIf numOfCols >= 2 Then
            ' Two columns

            numItems = report.reportItems.Length

            ' Pairs item i with item i+1 inside item i's header table; the partner item's header
            ' and links (column 2) are never written. For example, with 5 items, i=0 pairs 0 with
            ' 1, i=2 pairs 2 with 3, and i=4 has no partner because Length - i = 1.
            For i As Integer = 0 To report.reportItems.Length - 1 Step 2
                ' First column
                sb.Append(DataTableArray(i, 2))

                If report.reportItems.Length - i <> 1 Then
                    sb.Append("<tr><td align='center'>" & IIf(DataTableArray(i, 0) <> "", "<img src='" & DataTableArray(i, 0) & "'>", "") & "<BR></td><td align='center'>" & IIf(DataTableArray(i + 1, 0) <> "", "<img src='" & DataTableArray(i + 1, 0) & "'>", "") & "<BR></td></tr>")
                    ' Second column

                    sb.Append("<tr><td align='center' valign='top'>" & DataTableArray(i, 1) & "<BR></td><td align='center' valign='top'>" & DataTableArray(i + 1, 1) & "<BR></td></tr>")
                Else
                    ' This handles when we have an odd number of reports. We'll put the single one on its own row.
                    sb.Append("<tr><td align='center' valign='top' colspan=2>" & IIf(DataTableArray(i, 0) <> "", "<img src='" & DataTableArray(i, 0) & "'>", "") & "<BR></td></tr>")
                    ' An unpaired last item spans both columns for its chart and its table.
                    sb.Append("<tr><td align='center' valign='top' colspan=2>" & DataTableArray(i, 1) & "<BR></td></tr>")
                End If


                ' Closes the header table opened for item i, which in the paired case also holds
                ' item i+1.
                sb.Append("</table>")

            Next

        End If

        ' Only the last item's table is still referenced here; earlier tables were cleared inside
        ' the loop.
        If tempDataTable IsNot Nothing Then
            tempDataTable.Clear()
            tempDataTable.Dispose()
            tempDataTable = Nothing
        End If

        returnValue = sb.ToString
        ' The result string is taken first, then the builder is emptied.
        sb.Length = 0

        Return returnValue
    End Function


#End Region

End Class
End Namespace
