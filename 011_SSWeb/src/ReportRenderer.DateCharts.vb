' Four shared functions turn a DataTable into a Nevron bar chart and return the name that
' SaveChart gives back, one function each for day of week, hour, month and date on the X axis.
' Each one creates a server chart control and shrinks a 300 by 600 graph to 200 by 580. It then
' loads a template into the chart and a case-insensitive style table, and builds one series per
' graph item from that table or by adding a new bar series. Each row becomes a point, and the
' first item's rows also supply the X-axis labels. The functions differ only in how many rows they
' read and how the X value is parsed and formatted.
Imports Nevron.NChart
Imports Nevron.NChartServer
Imports RalveLia.Config

Namespace SSWeb
Partial Public Class ReportRenderer

#Region " Functions "


    '****************************************************************
    '****************************************************************
    '******* Functions
    '****************************************************************
    '****************************************************************       

    Public Shared Function generateDayOfWeekChart(ByVal graph As ConfigReportGraph, _
                                                    ByVal tmpDT As DataTable, _
                                                    ByVal email As Boolean, Optional ByVal print As Boolean = False) As String
        '******************************************
        ' Create the chart
        '******************************************
        Dim Chart As NChart
        ' A fresh control per call. The Finally block disposes it whether the chart is saved or an
        ' exception escapes.
        Dim ChartControl As New NChartServerControl
        ' This template is used unless the graph names its own in chartTemplate.
        Dim defaultFile As String = GetTemplateFilename("ChartTemplateDayOfWeek2Item.xml")
        Dim graphItem As ConfigReportGraphItem
        ' Filled by LoadChartStyle. Keys are looked up as "Series1", "Series2" and so on, and the
        ' case-insensitive table lets "series1" match as well.
        Dim colors As Hashtable

        ' One-based position of the current graph item. It names the style key and marks the first
        ' item as the one that writes axis labels.
        Dim seriesCnt As Integer = 1
        Dim filename As String
        Dim j As Integer = 0

        'Get the style
        colors = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()

        Dim existingSeries As New Hashtable

        Try
        'Set the width if height and width are at defaults
        If graph.graphHeight = 300 And graph.graphWidth = 600 Then
            ' Only the exact pair 300 high and 600 wide is replaced. A graph at 300 by 500, for
            ' instance, keeps its size. And here evaluates both comparisons, which is harmless for
            ' plain integers.
            graph.graphHeight = 200
            graph.graphWidth = 580
        End If

        ' The chart at index 0 of the control is the one styled, filled and saved.
        Chart = ChartControl.Charts.GetAt(0)

        ' A Nothing chartTemplate compares equal to "" in Visual Basic string comparison, so it
        ' also falls back to the default file.
        If graph.chartTemplate <> "" Then
            LoadChartStyle(graph, ChartControl, Chart, colors, GetTemplateFilename(graph.chartTemplate))
        Else
            LoadChartStyle(graph, ChartControl, Chart, colors, defaultFile)
        End If

        ' Items whose graphItemName is DBNull are skipped, but seriesCnt still advances for them.
        ' As a result, the item in the third position always looks up "Series3".
        For Each graphItem In graph.graphItems
            If (Not IsDBNull(graphItem.graphItemName)) Then
                'Changed to check for existing series
                Dim reportSeries = colors("Series" & CStr(seriesCnt))
                ' With no style entry for this position, a new bar series is added. Otherwise the
                ' stored value is used as an index into Chart.Series to reuse a series the
                ' template already defined. reportSeries is an Object, so these member calls are
                ' late-bound.
                If reportSeries Is Nothing Then
                    reportSeries = Chart.Series.Add(SeriesType.Bar)
                Else
                    reportSeries = Chart.Series(reportSeries)
                End If

                ' The Y column name becomes the series name, and the legend shows it.
                reportSeries.Name = graphItem.yCordField
                ' Comparing type names matches only NBarSeries itself. A template series of
                ' another type keeps its own gap, depth, border and style.
                If reportSeries.GetType().ToString() = GetType(Nevron.NChart.NBarSeries).ToString() Then
                    reportSeries.GapPercent = 0
                    reportSeries.DepthPercent = 20
                    reportSeries.BarBorder.Width = 1
                    reportSeries.BarBorder.Color = Drawing.Color.Black
                    reportSeries.BarStyle = BarStyle.Bar

                End If

                reportSeries.Legend.Mode = SeriesLegendMode.SeriesName
                reportSeries.DataLabels.Mode = DataLabelsMode.None

                ' Reads rows 0 to 6, or fewer when the table is shorter, and
                ' any extra rows are ignored.
                For j = 0 To Math.Min(6, tmpDT.Rows.Count - 1)
                    ' Each point takes its value from the Y column and its label from the X
                    ' column's text. With an empty table the upper bound is Math.Min(6, -1) = -1,
                    ' so no points are added and the chart is saved without data.
                    CType(reportSeries, NSeries).Add(tmpDT.Rows(j).Item(graphItem.yCordField), tmpDT.Rows(j).Item(graphItem.xCordField).ToString())

                    ' Only the series in position 1 writes axis labels, one per row, in the same
                    ' order as its points. Turning AutoLabels off makes the axis show these texts
                    ' instead of generated ones.
                    If seriesCnt = 1 Then
                        Chart.Axis(StandardAxis.PrimaryX).DimensionScale.AutoLabels = False
                        Chart.Axis(StandardAxis.PrimaryX).Labels.Add(tmpDT.Rows(j).Item(graphItem.xCordField).ToString())
                    End If
                Next
            End If

            ' Runs for every graph item, including skipped ones, so style keys follow list
            ' position and not the count of series built.
            seriesCnt = seriesCnt + 1
        Next

        'Save the chart
        filename = SaveChart(ChartControl, email)
        ' Disposed after SaveChart has written the image, or when an error occurs.
        Finally
        ChartControl.Dispose()
        End Try

        ' Reached only when no exception escaped the Try block. A failure in LoadChartStyle, the
        ' row loop or SaveChart propagates to the caller after the control is disposed.
        Return filename
    End Function

    '============================================  
    '  generateHourlyChart
    ' Purpose:  Creates an hourly chart
    '============================================ 
    Public Shared Function generateHourlyChart(ByVal graph As ConfigReportGraph, _
                                                            ByVal tmpDT As DataTable, _
                                                            ByVal email As Boolean, Optional ByVal print As Boolean = False) As String
        '******************************************
        ' Create the chart
        '******************************************
        Dim Chart As NChart
        ' The hourly chart follows the same sequence as the day-of-week chart but reads every row
        ' of the table.
        Dim ChartControl As New NChartServerControl
        Dim defaultFile As String = GetTemplateFilename("ChartTemplateDayOfWeek2Item.xml")
        Dim graphItem As ConfigReportGraphItem
        Dim colors As Hashtable

        Dim seriesCnt As Integer = 1
        Dim filename As String
        Dim j As Integer = 0

        'Get the style
        colors = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()

        Dim existingSeries As New Hashtable

        Try
        'Set the width if height and width are at defaults
        If graph.graphHeight = 300 And graph.graphWidth = 600 Then
            graph.graphHeight = 200
            graph.graphWidth = 580
        End If

        Chart = ChartControl.Charts.GetAt(0)

        If graph.chartTemplate <> "" Then
            LoadChartStyle(graph, ChartControl, Chart, colors, GetTemplateFilename(graph.chartTemplate))
        Else
            LoadChartStyle(graph, ChartControl, Chart, colors, defaultFile)
        End If

        For Each graphItem In graph.graphItems
            If (Not IsDBNull(graphItem.graphItemName)) Then
                'Changed to check for existing series
                Dim reportSeries = colors("Series" & CStr(seriesCnt))
                If reportSeries Is Nothing Then
                    reportSeries = Chart.Series.Add(SeriesType.Bar)
                Else
                    reportSeries = Chart.Series(reportSeries)
                End If

                reportSeries.Name = graphItem.yCordField
                If reportSeries.GetType().ToString() = GetType(Nevron.NChart.NBarSeries).ToString() Then
                    reportSeries.GapPercent = 0
                    reportSeries.DepthPercent = 20
                    reportSeries.BarBorder.Width = 1
                    reportSeries.BarBorder.Color = Drawing.Color.Black
                    reportSeries.BarStyle = BarStyle.Bar
                End If

                reportSeries.Legend.Mode = SeriesLegendMode.SeriesName
                reportSeries.DataLabels.Mode = DataLabelsMode.None

                ' No row cap here. A 24-row table gives 24 points, and an empty table gives none.
                For j = 0 To tmpDT.Rows.Count - 1
                    Dim hour As DateTime

                    ' The X cell's text is parsed with the current culture's rules. Text that does
                    ' not parse throws a FormatException, which ends the chart after disposal.
                    hour = DateTime.Parse(tmpDT.Rows(j).Item(graphItem.xCordField).ToString())
                    ' Points and labels show only the time part, in the culture's short time
                    ' format, so the date part of the parsed value is dropped.
                    CType(reportSeries, NSeries).Add(tmpDT.Rows(j).Item(graphItem.yCordField), hour.ToShortTimeString())

                    ' The label interval is CInt(rows / 6) with banker's rounding. For example, 24
                    ' rows give 4, 9 rows give 1.5 rounded to 2, 15 rows give 2.5 rounded to 2,
                    ' and 3 rows give 0.5 rounded to 0.
                    If seriesCnt = 1 Then
                        Chart.Axis(StandardAxis.PrimaryX).DimensionScale.AutoLabels = False

                        'NB.
                        'Need to set the NumberOfDataPointsBetweenLabels if not 2 in order to see all labels
                        Chart.Axis(StandardAxis.PrimaryX).DimensionScale.NumberOfDataPointsBetweenLabels = CInt(tmpDT.Rows.Count / 6)

                        ' The axis label text is the same string given to the point, so labels
                        ' line up with bars.
                        Chart.Axis(StandardAxis.PrimaryX).Labels.Add(hour.ToShortTimeString())

                    End If
                Next
            End If

            ' Advances for every graph item, keeping style key numbering tied to list position.
            seriesCnt = seriesCnt + 1
        Next

        'Save the chart
        filename = SaveChart(ChartControl, email)
        Finally
        ' Disposal happens here for every outcome, after SaveChart has produced its output or
        ' after an exception.
        ChartControl.Dispose()
        End Try

        Return filename
    End Function

    '============================================  
    '  generateMonthChart
    ' Purpose:  Creates a monthly chart
    '============================================ 
    Public Shared Function generateMonthChart(ByVal graph As ConfigReportGraph, _
                                                            ByVal tmpDT As DataTable, _
                                                            ByVal email As Boolean, Optional ByVal print As Boolean = False) As String
        '******************************************
        ' Create the chart
        '******************************************
        Dim Chart As NChart
        ' The monthly chart shares the template, sizing and series setup with the other three
        ' functions.
        Dim ChartControl As New NChartServerControl
        Dim defaultFile As String = GetTemplateFilename("ChartTemplateDayOfWeek2Item.xml")
        Dim graphItem As ConfigReportGraphItem
        Dim colors As Hashtable

        Dim seriesCnt As Integer = 1
        Dim filename As String
        Dim j As Integer = 0

        'Get the style
        colors = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()
        Dim existingSeries As New Hashtable

        Try
        'Set the width if height and width are at defaults
        If graph.graphHeight = 300 And graph.graphWidth = 600 Then
            graph.graphHeight = 200
            graph.graphWidth = 580
        End If

        Chart = ChartControl.Charts.GetAt(0)

        If graph.chartTemplate <> "" Then
            LoadChartStyle(graph, ChartControl, Chart, colors, GetTemplateFilename(graph.chartTemplate))
        Else
            LoadChartStyle(graph, ChartControl, Chart, colors, defaultFile)
        End If

        For Each graphItem In graph.graphItems
            If (Not IsDBNull(graphItem.graphItemName)) Then
                'Changed to check for existing series
                Dim reportSeries = colors("Series" & CStr(seriesCnt))
                If reportSeries Is Nothing Then
                    reportSeries = Chart.Series.Add(SeriesType.Bar)
                Else
                    reportSeries = Chart.Series(reportSeries)
                End If

                reportSeries.Name = graphItem.yCordField
                If reportSeries.GetType().ToString() = GetType(Nevron.NChart.NBarSeries).ToString() Then
                    reportSeries.GapPercent = 0
                    reportSeries.DepthPercent = 20
                    reportSeries.BarBorder.Width = 1
                    reportSeries.BarBorder.Color = Drawing.Color.Black
                    reportSeries.BarStyle = BarStyle.Bar
                End If

                reportSeries.Legend.Mode = SeriesLegendMode.SeriesName
                reportSeries.DataLabels.Mode = DataLabelsMode.None

                ' Every row is read, with no cap on their number.
                For j = 0 To tmpDT.Rows.Count - 1
                    ' The X cell is used as text exactly as stored, with no parsing. Row order in
                    ' the table is therefore the order of bars and labels.
                    CType(reportSeries, NSeries).Add(tmpDT.Rows(j).Item(graphItem.yCordField), tmpDT.Rows(j).Item(graphItem.xCordField).ToString())

                    If seriesCnt = 1 Then
                        ' Set once per row of the first series. The value does not change between
                        ' rows, because the label interval below depends only on the row count.
                        Chart.Axis(StandardAxis.PrimaryX).DimensionScale.AutoLabels = False

                        'NB.
                        'Need to set the NumberOfDataPointsBetweenLabels if not 2 in order to see all labels
                        Chart.Axis(StandardAxis.PrimaryX).DimensionScale.NumberOfDataPointsBetweenLabels = CInt(tmpDT.Rows.Count / 6)

                        ' The label uses the same ToString of the X cell as the point above, so
                        ' the two stay identical.
                        Chart.Axis(StandardAxis.PrimaryX).Labels.Add(tmpDT.Rows(j).Item(graphItem.xCordField).ToString())
                    End If



                Next
            End If

            ' Counts skipped items too, so "SeriesN" keys match item positions.
            seriesCnt = seriesCnt + 1
        Next

        'Save the chart
        filename = SaveChart(ChartControl, email)
        Finally
        ChartControl.Dispose()
        End Try

        Return filename
    End Function

    '============================================  
    '  generateDateChart
    ' Purpose:  Creates a daily chart
    '============================================ 
    Public Shared Function generateDateChart(ByVal graph As ConfigReportGraph, _
                                                            ByVal tmpDT As DataTable, _
                                                            ByVal email As Boolean, Optional ByVal print As Boolean = False) As String
        '******************************************
        ' Create the chart
        '******************************************
        Dim Chart As NChart
        ' Same steps as generateDayOfWeekChart over all rows. Each x value is a date shown as
        ' month/day.
        Dim ChartControl As New NChartServerControl
        ' The date chart uses the same default template as the other three functions.
        Dim defaultFile As String = GetTemplateFilename("ChartTemplateDayOfWeek2Item.xml")
        Dim graphItem As ConfigReportGraphItem
        Dim colors As Hashtable

        Dim seriesCnt As Integer = 1
        Dim filename As String
        Dim j As Integer = 0

        'Get the style
        colors = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()
        Dim existingSeries As New Hashtable

        Try
        'Set the width if height and width are at defaults
        If graph.graphHeight = 300 And graph.graphWidth = 600 Then
            graph.graphHeight = 200
            graph.graphWidth = 580
        End If

        Chart = ChartControl.Charts.GetAt(0)

        If graph.chartTemplate <> "" Then
            LoadChartStyle(graph, ChartControl, Chart, colors, GetTemplateFilename(graph.chartTemplate))
        Else
            LoadChartStyle(graph, ChartControl, Chart, colors, defaultFile)
        End If

        For Each graphItem In graph.graphItems
            If (Not IsDBNull(graphItem.graphItemName)) Then
                'Changed to check for existing series
                Dim reportSeries = colors("Series" & CStr(seriesCnt))
                If reportSeries Is Nothing Then
                    reportSeries = Chart.Series.Add(SeriesType.Bar)
                Else
                    reportSeries = Chart.Series(reportSeries)
                End If


                reportSeries.Name = graphItem.yCordField
                If reportSeries.GetType().ToString() = GetType(Nevron.NChart.NBarSeries).ToString() Then
                    reportSeries.GapPercent = 0
                    reportSeries.DepthPercent = 20
                    reportSeries.BarBorder.Width = 1
                    reportSeries.BarBorder.Color = Drawing.Color.Black
                    reportSeries.BarStyle = BarStyle.Bar
                End If

                reportSeries.Legend.Mode = SeriesLegendMode.SeriesName
                reportSeries.DataLabels.Mode = DataLabelsMode.None

                ' Covers the whole table. An empty table leaves the chart without points or custom
                ' labels.
                For j = 0 To tmpDT.Rows.Count - 1
                    Dim xValue As DateTime
                    ' The service gives each day as a UTC file time.
                    xValue = DateTime.FromFileTimeUtc(tmpDT.Rows(j).Item(graphItem.xCordField))
                    ' In "M/d" the month and day have no leading zeros, and "/" is replaced by the
                    ' current culture's date separator. A cell that cannot convert to a Long
                    ' throws before a point is added.
                    CType(reportSeries, NSeries).Add(tmpDT.Rows(j).Item(graphItem.yCordField), xValue.ToString("M/d"))

                    ' Only the first item's rows set the axis text, and later series draw against
                    ' those same labels.
                    If seriesCnt = 1 Then
                        Chart.Axis(StandardAxis.PrimaryX).DimensionScale.AutoLabels = False

                        'NB.
                        'Need to set the NumberOfDataPointsBetweenLabels if not 2 in order to see all labels
                        Chart.Axis(StandardAxis.PrimaryX).DimensionScale.NumberOfDataPointsBetweenLabels = CInt(tmpDT.Rows.Count / 6)

                        ' The same month/day string as the point label, so each bar and its axis
                        ' label match.
                        Chart.Axis(StandardAxis.PrimaryX).Labels.Add(xValue.ToString("M/d"))
                    End If
                Next
            End If

            seriesCnt = seriesCnt + 1
        Next

        'Save the chart
        filename = SaveChart(ChartControl, email)
        Finally
        ' The control is released here on success or failure, and SaveChart has run by then if no
        ' error occurred.
        ChartControl.Dispose()
        End Try

        ' The filename is returned only after a successful save. Callers never see a partial
        ' result because any exception propagates past this line.
        Return filename
    End Function

#End Region

End Class
End Namespace
