' Builds server-side chart images for reports with the charting library's web control.
' GetTemplateFilename resolves a template file from the session's skin path or a default folder.
' LoadChartStyle applies fixed styling, then reads that XML template to set chart colours and
' projection and to create styled series, and records each series' index by name in a
' caller-supplied map. generateDefaultChart and generatePieChart each create a control, shrink the
' 600x300 size to 580x200, load the template, fill series from DataTable rows, hand the control to
' SaveChart and return its result. Both dispose the control in Finally.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Web
Imports System.Drawing
Imports RalveLia.Config
Imports EvbeDex.Licensing
Imports EvbeDex.Common
Imports Nevron
Imports Nevron.NChartServer
Imports SSWeb.Utility

Namespace SSWeb
	Partial Public Class ReportRenderer

        ''' <summary>
        ''' Must run before any data points are added, because it clears every series on the chart
        ''' and rebuilds them from the template. htSeriesMap is filled as a side effect: template
        ''' series name to zero-based series index, so callers can find template series again.
        ''' </summary>
        Public Shared Sub LoadChartStyle(ByVal graph As ConfigReportGraph, ByVal chartControl As NChartServerControl, ByVal chart1 As Nevron.NChart.NChart, ByVal htSeriesMap As Hashtable, ByVal filename As String)
            Dim chart As Nevron.NChart.NChart
            Dim chartWidth As Single = 600
            Dim chartHeight As Single = 200

            ' This is only a starting value; the device is set again after the template is read,
            ' based on the final projection.
            chartControl.Settings.RenderDevice = Nevron.GraphicsCore.RenderDevice.GDI

            chartControl.Background.FillEffect.SetSolidColor(Color.FromArgb(224, 224, 224))
            chartControl.Font.Bold = fnt.Bold
            chartControl.Font.Italic = fnt.Italic
            chartControl.Font.Name = fnt.Name
            ' The web control's font takes a FontUnit, so the point size is wrapped in a Unit of
            ' type Point rather than assigned directly.
            chartControl.Font.Size = New FontUnit(New Unit(fnt.SizeInPoints, UnitType.Point))
            chartControl.Font.Underline = fnt.Underline
            chartControl.Font.Strikeout = fnt.Strikeout

            ' A zero-width flat frame replaces the control's default border, so no visible edge is
            ' drawn around the image.
            Dim std_border As New Nevron.Standard.NStandardFrame()
            std_border.Border.Width = 0
            std_border.OuterStyle = Nevron.GraphicsCore.FrameBevelStyle.Flat
            std_border.InnerStyle = Nevron.GraphicsCore.FrameBevelStyle.Flat
            chartControl.Background.StandardFrame = std_border
            chartControl.Settings.EnableAntialiasing = True
            chartControl.Settings.EnableJittering = True
            ' Set up chart legend
            chartControl.Legends(0).Backplane.Shadow.Type = Nevron.GraphicsCore.ShadowType.None

            ' Width 0 removes the horizontal separator lines between legend entries.
            chartControl.Legends(0).Data.HorizontalLinesProps.Width = 0

            ' Set up chart
            chart = chartControl.Charts.GetAt(0)
            ' Lighting and an orthogonal view are defaults; a Projection attribute in the template
            ' can replace the projection later.
            chart.LightModel.EnableLighting = True

            chart.View.SetPredefinedProjection(Nevron.GraphicsCore.PredefinedProjection.Orthogonal)

            ' Back and left walls get zero width, so only the floor remains under the plot.
            chart.Wall(Nevron.NChart.ChartWallType.Back).Width = 0
            chart.Wall(Nevron.NChart.ChartWallType.Left).Width = 0
            chart.LightModel.SetPredefinedScheme(Nevron.GraphicsCore.LightScheme.SimpleThreePoint)

            ' y-axis
            chart.Axis(Nevron.NChart.StandardAxis.Depth).Visible = False
            ' Caps the Y axis at 7 major ticks, whatever the value range.
            chart.Axis(Nevron.NChart.StandardAxis.PrimaryY).NumericScale.MaxTickCount = 7
            ' x-axis
            chart.Axis(Nevron.NChart.StandardAxis.PrimaryX).SetMajorShowAtWall(Nevron.NChart.ChartWallType.Floor, True)

            ' Add data series

            chart.Series.Clear()
            Dim fs As Stream = Nothing
            Dim reader As XmlTextReader = Nothing
            Dim returnValue As String
            Try
                ' FileShare.Read lets other requests read the same template file at the same time.
                ' A missing file throws here, and the exception reaches the caller.
                fs = New BufferedStream(New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read))
                reader = New XmlTextReader(fs)
                ' With no resolver, the reader does not fetch external resources such as DTDs that
                ' the template names.
                reader.XmlResolver = Nothing
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        ' Element names are upper-cased so "Chart", "chart" and "CHART" all match,
                        ' but GetAttribute below is still case-sensitive on attribute names.
                        Dim value As String = reader.Name.ToUpper()
                        Select Case value
                            Case "CHART" 'Set chart properties
                                returnValue = reader.GetAttribute("Width")
                                If returnValue IsNot Nothing Then
                                    ' Integer.Parse throws on a non-numeric value; Finally still
                                    ' closes the reader and stream before the exception
                                    ' propagates.
                                    chartWidth = Integer.Parse(returnValue)
                                End If
                                returnValue = reader.GetAttribute("Height")
                                If returnValue IsNot Nothing Then
                                    chartHeight = Integer.Parse(returnValue)
                                End If
                                returnValue = reader.GetAttribute("BackColor")
                                If returnValue IsNot Nothing Then
                                    chartControl.Background.FillEffect.SetSolidColor(ParseColor(returnValue))
                                End If
                                returnValue = reader.GetAttribute("Projection")
                                If returnValue IsNot Nothing Then
                                    ' Enum.Parse is told to ignore case, so "orthogonal" works,
                                    ' but a name that is not a projection throws
                                    ' ArgumentException.
                                    chart.View.SetPredefinedProjection(CType([Enum].Parse(GetType(Nevron.GraphicsCore.PredefinedProjection), returnValue, True), Nevron.GraphicsCore.PredefinedProjection))

                                End If
                                returnValue = reader.GetAttribute("AxisColor")
                                If returnValue IsNot Nothing Then
                                    ' One AxisColor value colours both the minor and outer tick
                                    ' lines on both the X and Y axes.
                                    chart.Axis(Nevron.NChart.StandardAxis.PrimaryX).MinorTickLine.Color = ParseColor(returnValue)
                                    chart.Axis(Nevron.NChart.StandardAxis.PrimaryX).OuterTickLine.Color = ParseColor(returnValue)
                                    chart.Axis(Nevron.NChart.StandardAxis.PrimaryY).MinorTickLine.Color = ParseColor(returnValue)
                                    chart.Axis(Nevron.NChart.StandardAxis.PrimaryY).OuterTickLine.Color = ParseColor(returnValue)
                                End If
                                returnValue = reader.GetAttribute("FontColor")
                                If returnValue IsNot Nothing Then
                                    chart.Axis(Nevron.NChart.StandardAxis.PrimaryX).Text.FillEffect.SetSolidColor(ParseColor(returnValue))
                                    chart.Axis(Nevron.NChart.StandardAxis.PrimaryY).Text.FillEffect.SetSolidColor(ParseColor(returnValue))
                                End If
                            Case "SERIES" 'add series
                                ' A Series element with no attributes at all is skipped and
                                ' creates no series.
                                If reader.HasAttributes Then
                                    Dim s As Nevron.NChart.NSeries

                                    returnValue = reader.GetAttribute("ChartType")
                                    ' Any ChartType attribute, whatever its value, gives an area
                                    ' series; only its absence gives a bar series.
                                    If returnValue IsNot Nothing Then
                                        s = CType(chart.Series.Add(Nevron.NChart.SeriesType.Area), Nevron.NChart.NSeries)
                                    Else
                                        s = CType(chart.Series.Add(Nevron.NChart.SeriesType.Bar), Nevron.NChart.NSeries)
                                        returnValue = reader.GetAttribute("MultiBarMode")
                                        ' Count is read after the Add, so clustering can apply
                                        ' only to the second and later bar series, never to the
                                        ' first one alone.
                                        If chart.Series.Count > 1 AndAlso returnValue IsNot Nothing AndAlso returnValue.ToLower() = "clustered" Then
                                            CType(s, Nevron.NChart.NBarSeries).MultiBarMode = Nevron.NChart.MultiBarMode.Clustered
                                        End If
                                    End If
                                    ' Index of the series just added, used as the map value; the
                                    ' first template series gets 0.
                                    Dim index As Integer = chart.Series.Count - 1
                                    returnValue = reader.GetAttribute("Name")
                                    If returnValue IsNot Nothing Then
                                        ' Assigning by key overwrites, so a duplicate name keeps
                                        ' the index of the last series with that name.
                                        htSeriesMap(returnValue) = index
                                        s.Name = returnValue
                                    Else
                                        htSeriesMap(DirectCast("Series" & CStr((index + 1)), Object)) = index 'Usually not important to map the names of series because default should handle each item in order when there is no name.  But this is for possible future if we want to have a different number or names of series per graph.
                                        ' Unnamed series get 1-based names: the third series,
                                        ' index 2, becomes "Series3", matching the key
                                        ' generateDefaultChart looks up.
                                        s.Name = "Series" & CStr((index + 1))
                                    End If
                                    returnValue = reader.GetAttribute("Color")
                                    Dim returnValue2 As String = reader.GetAttribute("BackGradientEndColor")
                                    ' A gradient needs both Color and BackGradientEndColor; Color
                                    ' alone gives a solid fill, and with no Color the series keeps
                                    ' the library's default fill.
                                    If returnValue IsNot Nothing And returnValue2 IsNot Nothing Then
                                        s.Appearance.FillMode = Nevron.NChart.AppearanceFillMode.Predefined
                                        Dim fill As New Nevron.Standard.NFillEffect
                                        ' Type names are compared as strings, so only an exact
                                        ' NBarSeries matches, not a subclass.
                                        If s.GetType().ToString() = GetType(Nevron.NChart.NBarSeries).ToString() Then
                                            ' Bars get the gradient in two places: the
                                            ' bar-specific fill and a single predefined appearance
                                            ' fill, replacing any earlier fill effects.
                                            CType(s, Nevron.NChart.NBarSeries).BarFillEffect.SetGradient(Nevron.GraphicsCore.GradientStyle.DiagonalUp, Nevron.GraphicsCore.GradientVariant.Variant1, ParseColor(returnValue), ParseColor(returnValue2))
                                            fill.SetGradient(Nevron.GraphicsCore.GradientStyle.DiagonalUp, Nevron.GraphicsCore.GradientVariant.Variant1, ParseColor(returnValue), ParseColor(returnValue2))
                                            s.Appearance.FillEffects.Clear()
                                            s.Appearance.FillEffects.Add(fill)
                                        ElseIf s.GetType().ToString() = GetType(Nevron.NChart.NAreaSeries).ToString() Then
                                            s.Appearance.FillMode = Nevron.NChart.AppearanceFillMode.Predefined
                                            CType(s, Nevron.NChart.NAreaSeries).AreaFillEffect.SetGradient(Nevron.GraphicsCore.GradientStyle.DiagonalUp, Nevron.GraphicsCore.GradientVariant.Variant1, ParseColor(returnValue), ParseColor(returnValue2))
                                            fill.SetGradient(Nevron.GraphicsCore.GradientStyle.DiagonalUp, Nevron.GraphicsCore.GradientVariant.Variant1, ParseColor(returnValue), ParseColor(returnValue2))
                                            s.Appearance.FillEffects.Clear()
                                            s.Appearance.FillEffects.Add(fill)
                                        Else
                                            ' Series of other types get only the appearance fill.
                                            fill.SetGradient(Nevron.GraphicsCore.GradientStyle.DiagonalUp, Nevron.GraphicsCore.GradientVariant.Variant1, ParseColor(returnValue), ParseColor(returnValue2))
                                            s.Appearance.FillEffects.Clear()
                                            s.Appearance.FillEffects.Add(fill)
                                        End If
                                    ElseIf returnValue IsNot Nothing Then
                                        s.Appearance.FillMode = Nevron.NChart.AppearanceFillMode.Predefined
                                        Dim fill As New Nevron.Standard.NFillEffect
                                        If s.GetType().ToString() = GetType(Nevron.NChart.NBarSeries).ToString() Then
                                            ' Solid-colour path mirroring the gradient branches:
                                            ' bar-specific or area-specific fill plus one
                                            ' appearance fill effect.
                                            CType(s, Nevron.NChart.NBarSeries).BarFillEffect.SetSolidColor(ParseColor(returnValue))
                                            fill.SetSolidColor(ParseColor(returnValue))
                                            s.Appearance.FillEffects.Clear()
                                            s.Appearance.FillEffects.Add(fill)
                                        ElseIf s.GetType().ToString() = GetType(Nevron.NChart.NAreaSeries).ToString() Then
                                            s.Appearance.FillMode = Nevron.NChart.AppearanceFillMode.Predefined
                                            CType(s, Nevron.NChart.NAreaSeries).AreaFillEffect.SetSolidColor(ParseColor(returnValue))
                                            fill.SetSolidColor(ParseColor(returnValue))
                                            s.Appearance.FillEffects.Clear()
                                            s.Appearance.FillEffects.Add(fill)
                                        Else
                                            fill.SetSolidColor(ParseColor(returnValue))
                                            s.Appearance.FillEffects.Clear()
                                            s.Appearance.FillEffects.Add(fill)
                                        End If

                                    End If
                                End If
                        End Select

                    End If
                End While
            Finally
                ' The reader is closed first, then the stream, on both success and failure.
                If reader IsNot Nothing Then reader.Close()
                If fs IsNot Nothing Then fs.Close()
            End Try
            ' The final pixel size comes from the graph configuration.
            chartWidth = graph.graphWidth
            chartHeight = graph.graphHeight
            chartControl.Width = New Unit(chartWidth, UnitType.Pixel)
            chartControl.Height = New Unit(chartHeight, UnitType.Pixel)

            ' Perspective views render with GDI and other projections with OpenGL; each branch
            ' sets its own fixed pixel margins.
            If chart.View.Projection = Nevron.GraphicsCore.ProjectionType.Perspective Then
                chartControl.Settings.RenderDevice = Nevron.GraphicsCore.RenderDevice.GDI
                Dim fPLeft As Double = 100
                Dim fPBottom As Double = 40
                ' Converts a pixel margin into a percentage of the control: 100 px on a 580 px
                ' wide chart gives 100*50/580 ≈ 8.62, and the plot width is 100 − 2×8.62 ≈ 82.76
                ' percent.
                Dim fLeftProc As Double = fPLeft * 50 / chartWidth
                Dim fBottomProc As Double = fPBottom * 50 / chartHeight
                chart.Margins = New RectangleF(CSng(fLeftProc), CSng(fBottomProc), CSng(100 - fLeftProc * 2), CSng(100 - fBottomProc * 2))
            Else
                chartControl.Settings.RenderDevice = Nevron.GraphicsCore.RenderDevice.OpenGL
                Dim fPLeft As Double = 120
                Dim fPBottom As Double = 50
                ' Example for a 580x200 chart: left = 120*50/580 ≈ 10.34 and bottom = 50*50/200 =
                ' 12.5, so the plot area is about 79.31 percent wide and 75 percent high.
                Dim fLeftProc As Double = fPLeft * 50 / chartWidth
                Dim fBottomProc As Double = fPBottom * 50 / chartHeight
                chart.Margins = New RectangleF(CSng(fLeftProc), CSng(fBottomProc), CSng(100 - fLeftProc * 2), CSng(100 - fBottomProc * 2))
            End If
            ' Full margin mode makes the chart use the percentage rectangle computed above.
            chart.MarginMode = Nevron.GraphicsCore.MarginMode.Full

        End Sub

        ''' <summary>
        ''' Declared without a return type, so it returns Object and callers wrap it in CStr. Inside
        ''' a request with a session, the session's SkinPath plus "Charts/" is mapped to a physical
        ''' path. Otherwise, or if anything in that path throws, it falls back to the default styles
        ''' folder under the application path.
        ''' </summary>
        Public Shared Function GetTemplateFilename(ByVal filename As String)
            Try
                If System.Web.HttpContext.Current IsNot Nothing AndAlso System.Web.HttpContext.Current.Session IsNot Nothing Then
                    Return System.Web.HttpContext.Current.Server.MapPath(System.Web.HttpContext.Current.Session("SkinPath") & "Charts/" & filename)
                Else
                    Return WebSiteConstants.PhysicalAppPath & "Styles/Default/Other/Charts/" & filename
                End If
            Catch ex As Exception
                Return WebSiteConstants.PhysicalAppPath & "Styles/Default/Other/Charts/" & filename
            End Try
        End Function
        ''' <summary>
        ''' Builds a chart with one series per graph item and returns whatever SaveChart produces.
        ''' With the default numToShow of -1, at most the first 10 rows are plotted. print is not
        ''' read in this method.
        ''' </summary>
        Public Shared Function generateDefaultChart(ByVal graph As ConfigReportGraph, ByVal tmpDT As DataTable, ByVal email As Boolean, Optional ByVal numToShow As Integer = -1, Optional ByVal print As Boolean = False) As String
            Dim nccs As New Nevron.NChartServer.NChartServerControl
            Try
            nameServicePlaceholders(tmpDT)
            ' The 600x300 size is swapped for 580x200 on the passed-in graph object itself, so the
            ' caller's configuration keeps the smaller size afterwards.
            If graph.graphHeight = 300 And graph.graphWidth = 600 Then
                graph.graphHeight = 200
                graph.graphWidth = 580
            End If
            Dim filename As String = CStr(GetTemplateFilename("ChartTemplateDefault2Item.xml"))
            ' The map is case-insensitive, so the lookup of "Series1" also finds a template series
            ' mapped as "series1".
            Dim htSeriesMap As Hashtable = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()
            Dim htSeriesRow As New Hashtable()

            Dim chart As Nevron.NChart.NChart = nccs.Charts.GetAt(0)
            ' An empty chartTemplate falls back to the two-item default template.
            If graph.chartTemplate <> "" Then
                LoadChartStyle(graph, nccs, chart, htSeriesMap, CStr(GetTemplateFilename(graph.chartTemplate)))
            Else
                LoadChartStyle(graph, nccs, chart, htSeriesMap, filename)
            End If
            Dim g As ConfigReportGraphItem
            Dim seriesCount As Integer = 1
            Dim outputFile As String
            Dim count As Integer = 0
            For Each g In graph.graphItems
                If Not IsDBNull(g.graphItemName) Then
                    ' Looks up template series by position name. Only unnamed template series are
                    ' stored under "SeriesN" keys, so a named template series is not found here
                    ' and a new bar series is added instead.
                    Dim series As Object = (htSeriesMap("Series" & CStr(seriesCount)))
                    If series Is Nothing Then
                        series = chart.Series.Add(Nevron.NChart.SeriesType.Bar)
                    Else
                        ' The map holds the series index, which selects the existing template
                        ' series so its styling is kept.
                        series = chart.Series(CType(series, Integer))
                    End If
                    ' series is typed Object, so these member accesses are late-bound and resolved
                    ' against the actual series type at run time.
                    series.Name = g.yCordField
                    ' Only exact bar series get the box style, zero gap and black one-pixel
                    ' border; area series keep their template look.
                    If series.GetType().ToString = GetType(Nevron.NChart.NBarSeries).ToString Then
                        series.GapPercent = 0
                        series.DepthPercent = 20
                        series.BarBorder.Width = 1
                        series.BarBorder.Color = Color.Black
                        series.BarStyle = Nevron.NChart.BarStyle.Box
                    End If
                    series.Legend.Mode = Nevron.NChart.SeriesLegendMode.Series
                    series.DataLabels.Mode = Nevron.NChart.DataLabelsMode.None
                    If numToShow = -1 Then
                        count = 0
                        ' Stops at the last row or after 10 rows, whichever comes first: a 25-row
                        ' table plots rows 0 to 9.
                        While count <= tmpDT.Rows.Count - 1 And count <= 9
                            series.Add(tmpDT.Rows(count)(g.yCordField), tmpDT.Rows(count)(g.xCordField).ToString)
                            ' Only the first graph item supplies the X-axis category labels; later
                            ' series reuse them, so all items are expected to share the same row
                            ' order.
                            If seriesCount = 1 Then
                                chart.Axis(Nevron.NChart.StandardAxis.PrimaryX).DimensionScale.AutoLabels = False
                                chart.Axis(Nevron.NChart.StandardAxis.PrimaryX).Labels.Add(tmpDT.Rows(count)(g.xCordField).ToString)
                            End If
                            count += 1
                        End While
                    Else
                        ' With numToShow given, rows beyond the table are skipped: 4 rows with
                        ' numToShow 6 plots rows 0 to 3.
                        For count = 0 To numToShow - 1
                            If count <= tmpDT.Rows.Count - 1 Then
                                series.Add(tmpDT.Rows(count)(g.yCordField), tmpDT.Rows(count)(g.xCordField).ToString)
                                If seriesCount = 1 Then
                                    chart.Axis(Nevron.NChart.StandardAxis.PrimaryX).DimensionScale.AutoLabels = False
                                    chart.Axis(Nevron.NChart.StandardAxis.PrimaryX).Labels.Add(tmpDT.Rows(count)(g.xCordField).ToString)
                                End If
                            End If
                        Next
                    End If


                End If
                ' Incremented even for skipped items, so each item keeps its position-based
                ' "SeriesN" key.
                seriesCount += 1
            Next
            ' The control is disposed after SaveChart has produced the output file name, or when an error occurs.
            outputFile = SaveChart(nccs, email)
            Return outputFile
            Finally
                nccs.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Builds a doughnut chart with one pie series per graph item, each row a slice, optionally
        ''' sorted largest first, and returns SaveChart's result. print is not read here.
        ''' </summary>
        Public Shared Function generatePieChart(ByVal graph As ConfigReportGraph, ByVal tmpDT As DataTable, ByVal email As Boolean, Optional ByVal numToShow As Integer = -1, Optional ByVal print As Boolean = False, Optional ByVal sort As Boolean = True) As String
            Dim nccs As New NChartServerControl
            Try
            ' Same in-place size swap as the default chart, changing the caller's graph object.
            If graph.graphHeight = 300 And graph.graphWidth = 600 Then
                graph.graphHeight = 200
                graph.graphWidth = 580
            End If
            Dim filename As String = CStr(GetTemplateFilename("ChartTemplateDefault2Item.xml"))
            Dim htSeriesMap As Hashtable = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()
            Dim htSeriesRow As New Hashtable()

            Dim chart As Nevron.NChart.NChart = nccs.Charts.GetAt(0)
            If graph.chartTemplate <> "" Then
                LoadChartStyle(graph, nccs, chart, htSeriesMap, CStr(GetTemplateFilename(graph.chartTemplate)))
            Else
                LoadChartStyle(graph, nccs, chart, htSeriesMap, filename)
            End If
            Dim g As ConfigReportGraphItem
            Dim seriesCount As Integer = 1
            Dim count As Integer = 0
            Dim outputFile As String
            Dim series As Nevron.NChart.NPieSeries
            ' Removes every series the template created, so slices are added to pie series created
            ' in this loop.
            nccs.Charts.GetAt(0).Series.Clear()
            ' Slice colours cycle through these 8 entries by row index: row 9 uses 9 Mod 8 = 1,
            ' LightSteelBlue.
            Dim defaultColorSet() As Color = {Color.Khaki, Color.LightSteelBlue, Color.Red, Color.Green, Color.Blue, Color.Purple, Color.White, Color.Navy}
            For Each g In graph.graphItems
                If Not IsDBNull(g.graphItemName) Then
                    series = CType(htSeriesMap(0), Nevron.NChart.NPieSeries)
                    If series Is Nothing Then
                        series = CType(chart.Series.Add(Nevron.NChart.SeriesType.Pie), Nevron.NChart.NPieSeries)
                    Else
                        series = CType(chart.Series("Series" & CStr(seriesCount)), Nevron.NChart.NPieSeries)
                    End If
                    series.Name = g.yCordField
                    series.PieStyle = Nevron.NChart.PieStyle.Doughnut

                    ' The legend lists each slice by its label, while the slices themselves show
                    ' percentages.
                    series.Legend.Mode = Nevron.NChart.SeriesLegendMode.DataPoints
                    series.Legend.Format = "<label>"
                    series.DataLabels.Format = "<percent>"
                    series.LabelMode = Nevron.NChart.PieLabelMode.External
                    ' Fill per data point is needed so each slice keeps the colour passed to
                    ' AddPie.
                    series.Appearance.FillMode = Nevron.NChart.AppearanceFillMode.DataPoints
                    series.DataLabels.ArrowLength = 0.25F
                    series.DataLabels.ArrowPointerLength = 0.25F
                    For count = 0 To tmpDT.Rows.Count - 1
                        ' Rows labelled "other" or "others", after trimming and ignoring case, are
                        ' always grey so the catch-all slice stands apart.
                        If (tmpDT.Rows(count)(g.xCordField).ToString().Trim.ToLower = "other") Or (tmpDT.Rows(count)(g.xCordField).ToString().Trim.ToLower = "others") Then
                            ' CDbl throws if the Y value is DBNull or not numeric. The label gets
                            ' a trailing space after trimming.
                            series.AddPie(CDbl(tmpDT.Rows(count)(g.yCordField)), 0, tmpDT.Rows(count)(g.xCordField).ToString.Trim + " ", New Nevron.Standard.NFillEffect(Color.Gray), New Nevron.Standard.NLineProperties)
                        Else
                            series.AddPie(CDbl(tmpDT.Rows(count)(g.yCordField)), 0, tmpDT.Rows(count)(g.xCordField).ToString.Trim + " ", New Nevron.Standard.NFillEffect(defaultColorSet(count Mod defaultColorSet.Length)), New Nevron.Standard.NLineProperties)
                        End If
                    Next
                    If sort Then
                        ' Value and draw-type series are taken together so that sorting moves each
                        ' slice's value and its style as one unit.
                        Dim data As Nevron.NChart.NDataSeriesCollection = series.GetDataSeries(Nevron.NChart.DataSeriesMask.DataValue, Nevron.NChart.DataSeriesMask.SeriesDrawType, False)
                        data.Sort(Nevron.NChart.DataSeriesSortOrder.Descending)
                    End If
                End If

                seriesCount += 1
            Next
            ' After the loop, the pie is set to an isometric view with its own light scheme,
            ' overriding the template projection.
            chart.View.SetPredefinedProjection(Nevron.GraphicsCore.PredefinedProjection.IsometricFrontRight)
            ' Alpha 255 makes the legend background opaque white.
            nccs.Legends(0).Backplane.FillEffect.SetSolidColor(Color.FromArgb(255, 255, 255, 255))
            nccs.Settings.EnableJittering = True
            nccs.Settings.JitteringSteps = 3

            chart.LightModel.EnableLighting = True
            chart.LightModel.SetPredefinedScheme(Nevron.GraphicsCore.LightScheme.Predefined08)
            ' SaveChart renders the control before Finally disposes it.
            outputFile = SaveChart(nccs, email)
            Return outputFile
            Finally
                nccs.Dispose()
            End Try
        End Function

	End Class
End Namespace
