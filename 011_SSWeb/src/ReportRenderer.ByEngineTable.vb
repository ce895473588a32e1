' Renders a report as HTML by splitting its rows by search engine name and writing one table per
' engine, in sorted engine order. The column layout comes from the report's table items. Each item
' becomes a column of a working DataTable that carries alignment, header text, width and total
' flags. Items with an expression also get a computed column added to the source table, so that
' each source row yields their values. Each engine's block holds a header row, its first rows up
' to the row limit and, when any item asks for a total, a totals row. The result is a run of table
' rows meant to sit inside an outer table.
Imports RalveLia.Config
Imports System.Text
Imports Nevron.GraphicsCore
Imports System.Web

Namespace SSWeb
Partial Public Class ReportRenderer


#Region " generateByEngineTable "

    ''' <summary>
    ''' Returns an empty string when tmpDT is Nothing. numToShow is used only when the report's rows
    ''' setting is -1. The caller's tmpDT and the report's table items are changed in place:
    ''' calculated columns are added and blank alignments are filled.
    ''' </summary>
    Private Shared Function generateByEngineTable(ByVal rptItem As ConfigReportItem, ByVal tmpDT As System.Data.DataTable, ByVal numToShow As Integer, ByVal user As ConfigUser, Optional ByVal email As Boolean = False) As String
        Dim tableItem As ConfigReportTable = rptItem.tableItem
        Dim bShowRank As Boolean = tableItem.showRank

        Dim items() As ConfigReportTableItem = tableItem.tableItems
        Dim item As ConfigReportTableItem

        Dim sb As New System.Text.StringBuilder
        Dim reportCols As New ArrayList
        Dim sortedList As New System.Collections.SortedList
        Dim dt As New System.Data.DataTable("ReportTable")
        Dim settings As ConfigSettings = AppConfigFile.Settings
        Dim dc As System.Data.DataColumn
        Dim bDoTotal As Boolean = False
        Dim totalCols As New ArrayList
        ' A 600 by 300 table is narrowed to 580 on the report item itself, so later uses of
        ' rptItem see the change. Each engine table is then drawn 10 narrower, here 570.
        If rptItem.tableHeight = 300 And rptItem.tableWidth = 600 Then
            rptItem.tableWidth = 580
        End If

        Dim helpLink As String
        If Not email Then
            helpLink = "Javascript:BringUpHelp('" & CustomPage.HelpString & "?page=" & Replace(rptItem.reportItemName, " ", "%20") & "')"
        Else
            helpLink = CustomPage.HelpString & "?page=" & Replace(rptItem.reportItemName, " ", "%20")
        End If

        ' A rows value of -1 means use numToShow, and 0 means show every row.
        Dim rowsToShow As Integer = rptItem.rows
        If rowsToShow = -1 Then rowsToShow = numToShow
        If tmpDT Is Nothing Then
            Return ""
        End If
        ' 0 becomes the full row count of tmpDT, which no engine's subset can exceed, so every row
        ' is written.
        If rowsToShow = 0 Then
            rowsToShow = tmpDT.Rows.Count
        End If

        Dim actualColCount As Integer, searchEngineString As String
        ' The IndexOf test is case-sensitive. A name containing "Key" labels each engine heading
        ' Keywords, while any other name, including one with "key" in lower case, gives Phrases.
        If rptItem.reportItemName.IndexOf("Key") > -1 Then
            searchEngineString = "Keywords"
        Else
            searchEngineString = "Phrases"
        End If

        Dim searchEngine As String
        Dim totalNonCalculatedCols As Integer

        Dim dr As System.Data.DataRow
        Dim tmpDR As System.Data.DataRow()

        Dim totals As Hashtable
        Dim totalsEntry As DictionaryEntry

        Dim rowCount As Integer = 0
        Dim colCount As Integer = 0
        Dim actualRowCount As Integer = 0

        ' The SortedList keys give the distinct engine names in sorted order, and that order sets
        ' the order of the engine tables. A DBNull engine name would fail the conversion to
        ' String.
        For Each dr In tmpDT.Rows
            searchEngine = dr("SearchEngineName")
            If Not sortedList.Contains(searchEngine) Then
                sortedList.Add(searchEngine, searchEngine)
            End If
        Next

        ' The rank column puts an empty placeholder into reportCols, so that reportCols,
        ' dt.Columns and the later index colCount stay aligned position by position.
        If bShowRank Then
            reportCols.Add("")
            dc = New System.Data.DataColumn()
            dc.ColumnName = "Rank"
            dc.ExtendedProperties.Item("Alignment") = "center"
            dc.ExtendedProperties.Item("FriendlyName") = "Rank"
            dt.Columns.Add(dc)
            rowCount += 1
        End If
        ' Items with no alignment default to center. The default is written back onto the config
        ' item.
        For Each item In items
            If item.align = "" Then item.align = "center"
        Next

        Dim itemCount As Integer = 1

        If tmpDT Is Nothing Then
            Return ""
        End If

        For Each item In items
            dc = New System.Data.DataColumn()
            dc.ColumnName = item.datafield
            dc.ExtendedProperties.Item("Alignment") = item.align

            dc.ExtendedProperties.Item("FriendlyName") = item.tableColumnName
            dc.ExtendedProperties("Width") = item.size
            dc.ExtendedProperties("doTotal") = item.doTotal
            ' Plain items copy the source column's type, so tmpDT must contain a column named by
            ' datafield. If it doesn't, Columns returns Nothing and reading DataType throws.
            If item.expression = "" Then
                reportCols.Add(item.datafield)
                dc.DataType = tmpDT.Columns(item.datafield).DataType
                colCount += 1
                rowCount += 1
            Else
                ' Calculated columns are numbered among calculated items only, so the items plain,
                ' calc, calc give CalculatedCol1 and CalculatedCol2. A twin column is added to
                ' tmpDT so the expression is evaluated against the source rows, while dt's copy
                ' only carries the type and header data used in rendering. tmpDT keeps these
                ' columns after return, and Add throws if a column of that name is already there.
                Dim calculatedColName As String = "CalculatedCol" & itemCount
                itemCount += 1
                reportCols.Add(calculatedColName)

                ' A calculated item headed Month is treated as text, and every other calculated
                ' item is treated as a Double.
                If item.tableColumnName = "Month" Then
                    dc.DataType = GetType(String)
                Else
                    dc.DataType = GetType(Double)
                End If
                dc.Expression = item.expression
                dc.ColumnName = calculatedColName

                Dim newCol As New System.Data.DataColumn
                newCol.DataType = dc.DataType
                newCol.Expression = dc.Expression
                newCol.ColumnName = dc.ColumnName
                newCol.ExtendedProperties.Item("Alignment") = dc.ExtendedProperties("Alignment")
                newCol.ExtendedProperties.Item("FriendlyName") = dc.ExtendedProperties("FriendlyName")
                tmpDT.Columns.Add(newCol)
            End If
            ' For a calculated item the total is keyed by its CalculatedColN name, which matches
            ' the column added to tmpDT that the totals are read from.
            If item.doTotal Then
                bDoTotal = True
                totalCols.Add(dc.ColumnName)
            End If
            dt.Columns.Add(dc)

        Next


        For Each searchEngine In sortedList.Keys
            ' Single quotes are doubled for the Select filter, so an engine named O'Neil becomes
            ' 'O''Neil'.
            tmpDR = tmpDT.Select("SearchEngineName='" & Replace(searchEngine, "'", "''") & "'")
            totalNonCalculatedCols = colCount
            actualColCount = dt.Columns.Count

            ' Totals are recomputed for each engine from that engine's rows only, and they are
            ' keyed by column name.
            If bDoTotal Then
                totals = New Hashtable
                For Each col As String In totalCols
                    totalsEntry.Key = col
                    totalsEntry.Value = totalColumns(tmpDR, col)
                    totals.Add(totalsEntry.Key, totalsEntry.Value)
                Next
            End If

            sb.Append("<tr><td class='innerdatatable' height=5></td></tr>" & vbCrLf)
            sb.Append("<tr><td class='innerdatatable'>" & vbCrLf)
            sb.Append("<table class='datatable' cellpadding='0' cellSpacing='0' align='center' width='" & CStr(rptItem.tableWidth - 10) & "'>" & vbCrLf)
            sb.Append("<tr><td colspan=3 class='datatablealtheader'>&nbsp;&nbsp;" & HttpUtility.HtmlEncode(searchEngine) & " - " & searchEngineString & "</td></tr>" & vbCrLf)
            sb.Append("<tr>" & vbCrLf)
            ' colCount now indexes tableItems and advances only on non-rank columns. With rank
            ' shown, the second dt column still reads the size of item 0.
            colCount = 0

            For Each dc In dt.Columns
                If dc.ColumnName = "Rank" Then
                    sb.Append("<td class='innerdatatable' align='center' width='15'>" & dc.ExtendedProperties("FriendlyName") & "&nbsp;</td>" & vbCrLf)
                Else
                    Dim width As String
                    width = rptItem.tableItem.tableItems(colCount).size
                    ' An empty size leaves the {0} slot blank, so no width attribute is written.
                    If width <> "" Then
                        width = "width='" & width & "'"
                    End If
                    sb.AppendFormat("<td class='innerdatatable' align='{1}' {0}>" & dc.ExtendedProperties("FriendlyName") & "&nbsp;</td>", width, dc.ExtendedProperties("Alignment"))
                    sb.Append(vbCrLf)
                    colCount += 1
                End If
            Next

            sb.Append("</tr>" & vbCrLf)
            ' Rank numbering and the row limit restart for each engine. Rows past rowsToShow are
            ' still looped over but not written.
            actualRowCount = 1
            rowCount = 1
            Dim rowClass As String = ""
            For Each dr In tmpDR
                If rowsToShow >= rowCount Then
                    sb.Append("<tr valign=top>" & vbCrLf)
                    ' Shading alternates starting with the shaded class, so the first, third and
                    ' later odd rows get datatablealt.
                    If rowClass = "" Then rowClass = " class='datatablealt'" Else rowClass = ""
                    ' Each cell takes the first case that matches: rank, calculated, Hour, Month,
                    ' then by type Decimal, Integer, Long or Double, then text with a width, and
                    ' otherwise plain text.
                    For colCount = 0 To actualColCount - 1
                        If (colCount = 0 And bShowRank) Then
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & actualRowCount & "&nbsp;</td>" & vbCrLf)
                            actualRowCount += 1
                        ElseIf (dt.Columns(colCount).Expression <> "") Then
                            If dt.Columns(colCount).DataType Is GetType(String) Then
                                sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & HttpUtility.HtmlEncode(Convert.ToString(dr.Item(reportCols(colCount)))) & "&nbsp;</td>" & vbCrLf)
                            ElseIf (Not IsDBNull(dr.Item(reportCols(colCount)))) Then
                                If dr.Item(reportCols(colCount)).ToString() = "NaN" Then
                                    sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>-&nbsp;</td>" & vbCrLf)
                                Else
                                    Dim number As Double = dr.Item(reportCols(colCount))
                                    sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & number.ToString("N1") & "&nbsp;</td>" & vbCrLf)
                                End If
                            Else
                                Dim num As Double = 0
                                sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & num.ToString("N1") & "&nbsp;</td>" & vbCrLf)
                            End If
                        ElseIf reportCols(colCount) = "Hour" Then
                            ' Hour values go through CDate and are shown as a short time, without
                            ' the date.
                            Dim hourObj As DateTime = CDate(dr.Item(reportCols(colCount)))
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & hourObj.ToShortTimeString() & "&nbsp;</td>" & vbCrLf)
                        ElseIf reportCols(colCount) = "Month" Then
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & HttpUtility.HtmlEncode(Convert.ToString(dr.Item(reportCols(colCount)))) & "&nbsp;</td>" & vbCrLf)

                        ElseIf dt.Columns(colCount).DataType.ToString() = GetType(Decimal).ToString() Then
                            Dim num As Decimal = dr.Item(reportCols(colCount))
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & num.ToString("N1") & "&nbsp;</td>" & vbCrLf)
                        ElseIf dt.Columns(colCount).DataType.ToString() = GetType(Integer).ToString() Then
                            Dim num As Integer = dr.Item(reportCols(colCount))
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & num.ToString("N0") & "&nbsp;</td>" & vbCrLf)
                        ElseIf dt.Columns(colCount).DataType.ToString() = GetType(Long).ToString() Then
                            Dim num As Long = dr.Item(reportCols(colCount))
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & num.ToString("N0") & "&nbsp;</td>" & vbCrLf)
                        ElseIf dt.Columns(colCount).DataType.ToString() = GetType(Double).ToString() Then
                            Dim num As Double = dr.Item(reportCols(colCount))
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & num.ToString("N0") & "&nbsp;</td>" & vbCrLf)
                        ElseIf dt.Columns(colCount).ExtendedProperties("Width") <> "" Then
                            ' Text columns with a width get a character count equal to the width
                            ' divided by StandardFontSize, so 200 / 10 gives 20. That count is
                            ' passed to splitString along with the value, which is first
                            ' URL-decoded and then HTML-encoded.
                            Dim num As Integer = (dt.Columns(colCount).ExtendedProperties("Width") / settings.StandardFontSize)
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & splitString(HttpUtility.HtmlEncode(HttpUtility.UrlDecode(Convert.ToString(dr.Item(reportCols(colCount))))), num) & "&nbsp;</td>" & vbCrLf)
                        Else
                            sb.Append("<td " & rowClass & " align='" & dt.Columns(colCount).ExtendedProperties("Alignment") & "'>" & HttpUtility.HtmlEncode(Convert.ToString(dr.Item(reportCols(colCount)))) & "&nbsp;</td>" & vbCrLf)
                        End If
                    Next
                    sb.Append("</tr>" & vbCrLf)
                    ' rowCount advances only for written rows, so it stops at rowsToShow + 1 while
                    ' the remaining rows are skipped.
                    rowCount += 1
                End If
            Next

            ' In the totals row the rank cell is blank and each totalled column shows its sum. The
            ' first column without a total carries the label, and the later ones show N/A.
            If bDoTotal Then
                Dim bNAFound As Boolean = False
                sb.Append("<tr>" & vbCrLf)
                For colCount = 0 To actualColCount - 1
                    If (colCount = 0 And bShowRank) Then
                        sb.Append("<td class='innerdatatable'>&nbsp;</td>" & vbCrLf)
                    ElseIf dt.Columns(colCount).ExtendedProperties("doTotal") = True Then
                        ' The total is held as a Double, so a fractional total keeps its decimals.
                        Dim num As Double = totals(dt.Columns(colCount).ColumnName)
                        ' With the "#,##0.##" format, 1234.5 prints 1,234.5 and 1234 prints 1,234
                        ' with no decimals.
                        sb.Append("<td class='innerdatatable' align=" & dt.Columns(colCount).ExtendedProperties("Alignment") & ">" & num.ToString("#,##0.##") & "</td>" & vbCrLf)
                    Else
                        If Not bNAFound Then
                            sb.Append("<td class='innerdatatable' align='left'>Total(s)</td>" & vbCrLf)
                            bNAFound = True
                        Else
                            sb.Append("<td class='innerdatatable' align=" & dt.Columns(colCount).ExtendedProperties("Alignment") & ">N/A</td>" & vbCrLf)
                        End If
                    End If
                Next
                sb.Append("</tr>" & vbCrLf)
            End If
            sb.Append("</table></td></tr>" & vbCrLf)
        Next

        ' Only the working table is cleared and disposed. tmpDT stays with the caller, including
        ' the columns added above.
        If dt IsNot Nothing Then
            dt.Clear()
            dt.Dispose()
            dt = Nothing
        End If

        ' One spacer row is added after the last engine block. Each block opens with its own
        ' spacer, so every pair of engine tables is separated by one.
        Dim strReturn As String = sb.ToString & "<tr><td class='innerdatatable' height=5></td></tr>"
        sb.Length = 0
        Return strReturn

    End Function

#End Region


End Class
End Namespace
