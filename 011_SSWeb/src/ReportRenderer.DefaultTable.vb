' Renders a report's query result as an HTML table fragment. generateDefaultTable first passes the
' source table through nameServicePlaceholders. It then builds a row-less DataTable whose columns
' carry layout settings in ExtendedProperties: alignment, caption, width, totals, resolving and
' link style. Calculated columns are added to the source table so their expressions are evaluated
' per row. It can resolve one column's values through the shared DNS cacher and computes column
' totals. It then walks the source rows, choosing a formatting branch per column, and returns one
' table row that wraps a nested header, body and totals table.
Imports System.Windows.Forms
Imports System.Web
Imports System.Math
Imports EvbeDex.WebControls
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.Odbc
Imports RalveLia.Config
Imports System.Data.OleDb

Namespace SSWeb
Partial Public Class ReportRenderer
    ''' <summary>
    ''' Names the statistics service's placeholder ids (no referrer, no user agent, unknown browser
    ''' or platform, spiders) in the text columns of a query result.
    ''' </summary>
    Private Shared Sub nameServicePlaceholders(ByVal tmpDT As DataTable)
        ' Rows form the outer loop and columns the inner loop, so every cell of the caller's table
        ' is visited once and rewritten in place.
        For Each tmpRow As DataRow In tmpDT.Rows
            For Each tmpCol As DataColumn In tmpDT.Columns
                ' Only String columns without an Expression are touched, since expression columns
                ' hold computed values that cannot be assigned.
                If tmpCol.DataType Is GetType(String) AndAlso tmpCol.Expression = "" Then
                    ' Convert.ToString turns DBNull into an empty string, so null cells match no
                    ' case and stay unchanged, as does any value not listed.
                    Select Case Convert.ToString(tmpRow(tmpCol))
                        Case "21C077A7A4A14016825A775187E5D0D0" : tmpRow(tmpCol) = "No Referrer"
                        ' Two different ids map to the same label.
                        Case "49DF74070B8A4afc9BDEDFF2A48E5451", "BC64A5A6276440f6AF7830FA776D157C" : tmpRow(tmpCol) = "No User Agent"
                        Case "32AAA9623EC348afB5AF8ECE5B7D452D" : tmpRow(tmpCol) = "Unknown"
                        Case "41406E01F8614e7eB2AE456551D96204" : tmpRow(tmpCol) = "Spiders"
                    End Select
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty string when tmpDT is Nothing. Otherwise it changes its inputs: rptItem may
    ''' get a narrower width, table items get a default alignment, tmpDT gets calculated columns and
    ''' renamed placeholders. numToShow only matters when the item's row count is -1, and email =
    ''' True skips DNS resolving.
    ''' </summary>
    Private Shared Function generateDefaultTable(ByVal rptItem As ConfigReportItem, ByVal tmpDT As DataTable, ByVal numToShow As Integer, ByVal user As ConfigUser, Optional ByVal email As Boolean = False) As String
        Dim rptTable As ConfigReportTable = rptItem.tableItem
        Dim showRank As Boolean = rptTable.showRank
        Dim tmpTableItem As ConfigReportTableItem
        Dim tmpTableItems() As ConfigReportTableItem = rptTable.tableItems

        Dim fullOutput As New StringBuilder()
        Dim newDT As New DataTable("ReportTable")
        Dim counterValue As Integer = 0

        Dim configSet As ConfigSettings
        configSet = AppConfigFile.Settings

        Dim resolveIPs As Boolean = False
        Dim addTotals As Boolean = False
        Dim totals As New ArrayList
        Dim totalsHash As New Hashtable
        Dim resolveIPList As New Hashtable
        Dim resolvedIPList As Hashtable = Nothing
        Dim columnToResolve As String = Nothing

        ' A 600 by 300 item is narrowed to 580 wide, and the new width is written back into
        ' rptItem, so it persists on that object.
        If rptItem.tableHeight = 300 And rptItem.tableWidth = 600 Then
            rptItem.tableWidth = 580
        End If

        ' A row setting of -1 defers to numToShow, and 0 means every row. For example, rows = -1
        ' with numToShow = 10 shows 10 rows; if numToShow is also 0, the next check widens it to
        ' tmpDT.Rows.Count.
        Dim rowsToShow As Integer = rptItem.rows
        If rowsToShow = -1 Then
            rowsToShow = numToShow
        End If
        If rowsToShow = 0 AndAlso Not tmpDT Is Nothing Then
            rowsToShow = tmpDT.Rows.Count
        End If

        Dim places As Integer = 0

        Dim counter As Integer = 0
        Dim totalColumns As Integer = 0

        ' rptCols runs parallel to newDT.Columns by index: entry i names the source column read
        ' for output column i. The rank column gets an empty entry so the indexes stay aligned.
        Dim rptCols As New ArrayList
        If showRank Then
            rptCols.Add("")
            Dim newColumn As DataColumn
            newColumn = New DataColumn
            newColumn.ColumnName = "Rank"
            newColumn.ExtendedProperties("Alignment") = "center"
            newColumn.ExtendedProperties("FriendlyName") = "Rank"
            newColumn.ExtendedProperties("Clickable") = ""
            newDT.Columns.Add(newColumn)
            totalColumns += 1
        End If
        For Each tmpTableItem In tmpTableItems
            ' The default alignment is stored on the shared table items themselves, not on a copy.
            If tmpTableItem.align = "" Then tmpTableItem.align = "center"
        Next

        Dim calcCounter As Integer = 1
        ' The rank column may already be set up here, but nothing is rendered when there is no
        ' data.
        If tmpDT Is Nothing Then Return ""
        nameServicePlaceholders(tmpDT)

        For Each tmpTableItem In tmpTableItems
            Dim newColumn As New DataColumn
            newColumn.ColumnName = tmpTableItem.datafield
            newColumn.ExtendedProperties("Alignment") = tmpTableItem.align
            newColumn.ExtendedProperties("FriendlyName") = tmpTableItem.tableColumnName
            newColumn.ExtendedProperties("Width") = tmpTableItem.size
            newColumn.ExtendedProperties("canResolve") = tmpTableItem.canResolve
            newColumn.ExtendedProperties("doTotal") = tmpTableItem.doTotal
            newColumn.ExtendedProperties("Clickable") = tmpTableItem.Clickable
            If tmpTableItem.canResolve Then
                resolveIPs = True
                columnToResolve = tmpTableItem.datafield
            End If


            ' A plain column takes its type from the source column of the same name, so each
            ' datafield must exist in tmpDT.
            If tmpTableItem.expression = "" Then
                rptCols.Add(tmpTableItem.datafield)
                newColumn.DataType = tmpDT.Columns(tmpTableItem.datafield).DataType
                counter += 1
                totalColumns += 1
            Else
                ' Calculated columns are named CalculatedCol1, CalculatedCol2 and so on in item
                ' order. tmpDT must not already hold those names, because DataColumnCollection.Add
                ' rejects duplicates. A "Month" caption makes the column a String, and any other
                ' expression gives a Double.
                Dim newColumnName As String = "CalculatedCol" & calcCounter
                calcCounter += 1

                rptCols.Add(newColumnName)
                If tmpTableItem.tableColumnName = "Month" Then
                    newColumn.DataType = GetType(System.String)
                Else
                    newColumn.DataType = GetType(System.Double)
                End If
                newColumn.Expression = tmpTableItem.expression
                newColumn.ColumnName = newColumnName

                ' add the calculated column to our working table but not to our output table
                Dim tmpColumn As New DataColumn
                ' The copy in tmpDT is what evaluates the expression for each source row. The
                ' newDT column only supplies the type and settings that pick the rendering branch
                ' below.
                tmpColumn.DataType = newColumn.DataType
                tmpColumn.Expression = newColumn.Expression
                tmpColumn.ColumnName = newColumn.ColumnName
                tmpColumn.ExtendedProperties("Clickable") = ""
                tmpColumn.ExtendedProperties("Alignment") = newColumn.ExtendedProperties("Alignment")
                tmpColumn.ExtendedProperties("FriendlyName") = newColumn.ExtendedProperties("FriendlyName")
                tmpColumn.ExtendedProperties("Width") = newColumn.ExtendedProperties("Width")
                tmpColumn.ExtendedProperties("canResolve") = newColumn.ExtendedProperties("canResolve")
                tmpDT.Columns.Add(tmpColumn)

            End If
            ' Totals are keyed by the output column name. That name equals the tmpDT name for
            ' plain columns and for calculated ones, so the totals lookup can find both.
            If tmpTableItem.doTotal Then
                addTotals = True
                totals.Add(newColumn.ColumnName)
            End If
            newDT.Columns.Add(newColumn)
        Next
        Dim origColumns As Integer = counter

        Dim totalCols As Integer = newDT.Columns.Count

        If email = False Then
            ' Resolving needs a non-email render, at least one canResolve item and a user who
            ' allows it. If several items can resolve, columnToResolve holds the last one.
            If resolveIPs = True And user.ResolveIPs = True Then
                Dim counter2 As Integer = 0
                Dim numOfIPToResolve As Object

                ' The setting becomes the last row index to collect. A setting of 50 collects rows
                ' 0 to 49, capped by the row count through the Exit For. A setting of -1 yields
                ' -2, which means all rows. A setting of 0 yields -1, so nothing is collected.
                numOfIPToResolve = configSet.DefaultNumberOfIPToResolve - 1
                If numOfIPToResolve = -2 Then
                    numOfIPToResolve = tmpDT.Rows.Count - 1
                End If
                For counter2 = 0 To CInt(numOfIPToResolve)
                    If counter2 >= tmpDT.Rows.Count Then
                        Exit For
                    End If
                    ' Keying by the value itself collapses duplicate addresses into a single
                    ' lookup.
                    resolveIPList(tmpDT.Rows(counter2)(columnToResolve)) = tmpDT.Rows(counter2)(columnToResolve)
                Next
                Utility.Log.Trace("------------ Starting DNS Resolving for Site: " & user.SiteID & " User: " & user.UserName & " Report: " & rptItem.reportItemName, "DNSResolving.log", 1, "", -1)
                ' The returned Hashtable is later indexed by the original cell value to find the
                ' resolved name.
                resolvedIPList = [Global].dnsCacher.ResolveList(resolveIPList, columnToResolve)
                Utility.Log.Trace("************ Finished DNS Resolving for Site: " & user.SiteID & " User: " & user.UserName & " Report: " & rptItem.reportItemName, "DNSResolving.log", 1, "", -1)
            End If
        End If

        If addTotals = True Then

            For Each tempTotal As String In totals
                Dim temphash As DictionaryEntry
                temphash.Key = tempTotal
                ' Each total is computed from the whole tmpDT passed in, not just the rows that
                ' will be shown.
                temphash.Value = Gen_Functions.totalColumns(tmpDT, tempTotal)
                totalsHash.Add(temphash.Key, temphash.Value)
            Next
        End If

        fullOutput.Append("<tr><td>" & vbCrLf)
        fullOutput.Append("<table class='datatablenoborder' cellpadding='0' cellSpacing='0' align='center' width='" & rptItem.tableWidth & "'>" & vbCrLf)

        fullOutput.Append("<tr>" & vbCrLf)
        Dim tmpCol As DataColumn
        Dim cnt As Integer = 0
        For Each tmpCol In newDT.Columns
            If tmpCol.ColumnName = "Rank" Then
                fullOutput.Append("<td class='innerdatatable' align='center' width='15'>&nbsp;" & tmpCol.ExtendedProperties("FriendlyName") & "&nbsp;</td>" & vbCrLf)
            Else
                ' cnt indexes the table items separately from the column index, because the rank
                ' column has no table item. An empty size omits the width attribute.
                Dim tmpSize As String = rptItem.tableItem.tableItems(cnt).size
                If tmpSize <> "" Then tmpSize = "width='" & tmpSize & "'"
                ' Placeholder {0} receives the width attribute or nothing, and {1} receives the
                ' alignment.
                fullOutput.AppendFormat("<td class='innerdatatable' align='{1}' {0}>&nbsp;" & tmpCol.ExtendedProperties("FriendlyName") & "&nbsp;</td>", tmpSize, tmpCol.ExtendedProperties("Alignment"))
                fullOutput.Append(vbCrLf)
                cnt += 1
            End If
        Next
        fullOutput.Append("</tr>" & vbCrLf)

        Dim tmpRow As DataRow
        Dim rowColor As String
        counterValue = 1
        counter = 1
        rowColor = ""

        For Each tmpRow In tmpDT.Rows
            ' Rows past rowsToShow are still iterated but emit nothing. counter starts at 1, so
            ' rowsToShow = 10 renders the first ten rows.
            If rowsToShow >= counter Then
                fullOutput.Append("<tr valign=top>" & vbCrLf)
                ' The class toggles before each row, so rows 1, 3, 5 and so on get datatablealt
                ' and the others get no class.
                If rowColor = "" Then
                    rowColor = " class='datatablealt'"
                Else
                    rowColor = ""
                End If
                Dim colCounter As Integer = 0
                For colCounter = 0 To newDT.Columns.Count - 1
                    ' The rank cell shows a running count of rendered rows, starting at 1.
                    If colCounter = 0 And showRank Then
                        fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>" & counterValue & "&nbsp;</td>" & vbCrLf)
                        counterValue = counterValue + 1
                    Else
                        ' An Expression on the output column marks a calculated column. Its value
                        ' is read from the tmpDT copy of the same name.
                        If newDT.Columns(colCounter).Expression <> "" Then
                            If newDT.Columns(colCounter).DataType Is GetType(String) Then
                                fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>&nbsp;" & HttpUtility.HtmlEncode(Convert.ToString(tmpRow(newDT.Columns(colCounter).ColumnName))) & "&nbsp;</td>" & vbCrLf)
                            ElseIf Not IsDBNull(tmpRow(newDT.Columns(colCounter).ColumnName)) Then
                                ' A NaN result renders as a dash and a null renders as 0.0. Other
                                ' values use N1 with one decimal, so 1234.56 shows as 1,234.6
                                ' under a culture that groups with commas.
                                If tmpRow(newDT.Columns(colCounter).ColumnName).ToString = "NaN" Then
                                    fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>-&nbsp;</td>" & vbCrLf)
                                Else
                                    Dim tmpDouble As Double = CDbl(tmpRow(newDT.Columns(colCounter).ColumnName))
                                    fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>" & tmpDouble.ToString("N1") & "&nbsp;</td>" & vbCrLf)
                                End If
                            Else
                                Dim tmpDouble As Double = 0
                                fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>" & tmpDouble.ToString("N1") & "&nbsp;</td>" & vbCrLf)
                            End If
                        ElseIf rptCols(colCounter) = "Hour" Then
                            ' This reads the source row by name and shows only the time part.
                            Dim tmpDate As Date = tmpRow(rptCols(colCounter))
                            ' The assignment to Date needs the cell to convert to a date,
                            ' otherwise the conversion throws.
                            fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>&nbsp;" & tmpDate.ToShortTimeString & "&nbsp;</td>" & vbCrLf)
                        ElseIf rptCols(colCounter) = "Day" Then
                            ' The service gives the day as a UTC file time.
                            fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>&nbsp;" & DateTime.FromFileTimeUtc(tmpRow.Item("Day")).ToShortDateString & "&nbsp;</td>" & vbCrLf)
                        ElseIf rptCols(colCounter) = "Month" Then
                            ' The Month value is written exactly as stored, with no number
                            ' formatting.
                            fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>&nbsp;" & tmpRow.Item(rptCols(colCounter)) & "&nbsp;</td>" & vbCrLf)
                        ElseIf (newDT.Columns(colCounter).DataType.ToString = GetType(Decimal).ToString) Then
                            Dim tmpDouble As Decimal
                            ' Decimals show one decimal place, for example 12.345 as 12.3.
                            tmpDouble = CDec(tmpRow.Item(rptCols(colCounter)))
                            fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>&nbsp;" & tmpDouble.ToString("N1") & "&nbsp;</td>" & vbCrLf)

                        ElseIf (newDT.Columns(colCounter).DataType.ToString = GetType(Integer).ToString) Then
                            Dim tmpInt As Integer
                            tmpInt = CInt(tmpRow.Item(rptCols(colCounter)))
                            ' Integers get group separators and no decimals, for example 12345 as
                            ' 12,345.
                            fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>&nbsp;" & tmpInt.ToString("N0") & "&nbsp;</td>" & vbCrLf)
                        ElseIf (newDT.Columns(colCounter).DataType.ToString = GetType(Int64).ToString) Then
                            Dim tmpInt As Int64
                            tmpInt = CLng(tmpRow.Item(rptCols(colCounter)))
                            fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>&nbsp;" & tmpInt.ToString("N0") & "&nbsp;</td>" & vbCrLf)
                        ElseIf (newDT.Columns(colCounter).DataType.ToString = GetType(Double).ToString) Then
                            Dim tmpInt As Double
                            tmpInt = CDbl(tmpRow.Item(rptCols(colCounter)))
                            ' Doubles also use N0, so fractions are rounded away, for example 2.6
                            ' shows as 3.
                            fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>&nbsp;" & tmpInt.ToString("N0") & "&nbsp;</td>" & vbCrLf)
                        Else
                            Dim tmpDisplay As String = ""
                            Dim tmpMax As Integer
                            ' With a width set, the text is wrapped by splitString at width
                            ' divided by StandardFontSize. A width of 200 and a font size of 8
                            ' give 25 characters.
                            If newDT.Columns(colCounter).ExtendedProperties("Width") <> "" Then
                                tmpMax = CInt(newDT.Columns(colCounter).ExtendedProperties("Width") / configSet.StandardFontSize)
                                ' The resolved name is used only in the column chosen for
                                ' resolving, and only when resolving actually ran for this render.
                                If newDT.Columns(colCounter).ColumnName = columnToResolve AndAlso resolveIPs AndAlso user.ResolveIPs AndAlso Not email Then
                                    ' Values that were outside the collected rows, or that the
                                    ' cacher did not return, fall back to the raw cell value.
                                    If resolvedIPList(tmpRow(columnToResolve)) <> Nothing Then
                                        tmpDisplay = splitString(HttpUtility.HtmlEncode(Convert.ToString(resolvedIPList(tmpRow(columnToResolve)))), tmpMax)
                                    Else
                                        tmpDisplay = splitString(HttpUtility.HtmlEncode(Convert.ToString(tmpRow(rptCols(colCounter)))), tmpMax)
                                    End If
                                ElseIf rptItem.reportItemName.ToLower = "top paths" Then
                                    tmpDisplay = splitString(HttpUtility.HtmlEncode(Convert.ToString(tmpRow(rptCols(colCounter)))), tmpMax)
                                ElseIf colCounter = 0 Then
                                    tmpDisplay = splitString(HttpUtility.HtmlEncode(HttpUtility.UrlDecode(Convert.ToString(tmpRow(rptCols(colCounter))))), tmpMax)

                                Else
                                    tmpDisplay = splitString(HttpUtility.HtmlEncode(HttpUtility.UrlDecode(Convert.ToString(tmpRow(rptCols(colCounter))))), tmpMax)
                                End If
                                ' A column marked FULL becomes a link, unless its displayed text
                                ' is the No Referrer label set by nameServicePlaceholders.
                                If newDT.Columns(colCounter).ExtendedProperties("Clickable").ToString.ToUpper = "FULL" AndAlso Not tmpDisplay.ToUpper = "NO REFERRER" Then

                                    If tmpDisplay.ToUpper.StartsWith("HTTP://") OrElse tmpDisplay.ToUpper.StartsWith("HTTPS://") Then
                                        tmpDisplay = "&nbsp;<a href=""" & HttpUtility.HtmlEncode(Convert.ToString(tmpRow(rptCols(colCounter)))) & """ target=""_blank"">" & tmpDisplay & "</a>&nbsp;"
                                    Else
                                        tmpDisplay = "&nbsp;<a href=""http://" & HttpUtility.HtmlEncode(Convert.ToString(tmpRow(rptCols(colCounter)))) & """ target=""_blank"">" & tmpDisplay & "</a>&nbsp;"
                                    End If

                                Else
                                    tmpDisplay = "&nbsp;" & tmpDisplay & "&nbsp;"
                                End If


                                fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>" & tmpDisplay & "</td>" & vbCrLf)
                            Else
                                ' Without a width, the value is HTML-encoded with no wrapping or
                                ' URL decoding.
                                tmpDisplay = "&nbsp;" & HttpUtility.HtmlEncode(Convert.ToString(tmpRow(rptCols(colCounter)))) & "&nbsp;"
                                fullOutput.Append("<td " & rowColor & " align='" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & "'>" & tmpDisplay & "</td>" & vbCrLf)
                            End If


                        End If
                    End If
                Next
                fullOutput.Append("</tr>" & vbCrLf)
                counter = counter + 1
            End If
        Next

        ' The totals row leaves the rank cell blank and labels the first non-total column
        ' "Total(s)". Every later non-total column shows N/A.
        If addTotals = True Then
            Dim alreadyFound As Boolean = False
            fullOutput.Append("<tr>" & vbCrLf)
            For colCounter As Integer = 0 To newDT.Columns.Count - 1
                If colCounter = 0 And showRank Then
                    fullOutput.Append("<td class='innerdatatable'>&nbsp;</td>" & vbCrLf)
                Else
                    If newDT.Columns(colCounter).ExtendedProperties("doTotal") = True Then
                        Dim tmpTotal As Double
                        fullOutput.Append("<td class='innerdatatable' align=" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & ">")
                        ' The total is converted to Double before formatting with group separators.
                        tmpTotal = CDbl(totalsHash(newDT.Columns(colCounter).ColumnName))
                        ' The format gives group separators and up to two decimals, for example
                        ' 1234.5 shows as 1,234.5 and 10 as 10.
                        fullOutput.Append(tmpTotal.ToString("#,##0.##") & "</td>" & vbCrLf)
                    Else
                        If Not alreadyFound Then
                            fullOutput.Append("<td class='innerdatatable' align='left'>&nbsp;Total(s)</td>" & vbCrLf)
                            alreadyFound = True
                        Else
                            fullOutput.Append("<td class='innerdatatable' align=" & newDT.Columns(colCounter).ExtendedProperties("Alignment") & ">N/A</td>" & vbCrLf)
                        End If
                    End If
                End If
            Next
            fullOutput.Append("</tr>" & vbCrLf)
        End If

        fullOutput.Append("</table></td></tr>" & vbCrLf)
        ' newDT only ever held column definitions and no rows, so it can be disposed once
        ' rendering is done.
        If Not newDT Is Nothing Then newDT.Dispose() : newDT = Nothing

        If Not resolvedIPList Is Nothing Then resolvedIPList.Clear()
        If Not resolveIPList Is Nothing Then resolveIPList.Clear()

        Dim results As String = fullOutput.ToString()
        fullOutput.Length = 0

        Return results
    End Function

End Class
End Namespace
