' Renders a report map by recoloring a prepared map bitmap according to data totals.
' MapTemplate.xml supplies the data palette and the neutral and ocean colors to paint. A per-map
' config XML, chosen by the part of mapname before the dash, supplies the source image, that
' image's own neutral and ocean colors, and the color each bucket (a region or country code) has
' in the image. Rows are summed per bucket from the column named after the dash, scaled into
' palette indices, and swapped in through a GDI+ remap table. The picture is drawn 580 pixels wide
' with a 20-pixel legend strip below it, saved as a JPEG, and its file name or virtual path is
' returned.
Imports System
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI

Imports System.Data.SqlClient

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports RalveLia.config
Imports SSWeb.Utility

Namespace SSWeb
Partial Public Class ReportRenderer

#Region "Map Tag Functions"
	''' <summary>
	''' Generates a map for this graph
	''' </summary>
	''' <param name="graph">Graph Configuration Object</param>
	''' <param name="tmpDT">Datatable of data</param>
	''' <param name="email">Should the file path be for emails or for web report viewing</param>
	''' <param name="mapname">The type of map</param>
	''' <param name="numToShow">Default Value: -1 (Show all results in graph)</param>
	''' <param name="print">Default Value: False (Print mode)</param>
	''' <returns>String of virtual path to the generated graph</returns>
	Private Shared Function generateMap(ByVal graph As ConfigReportGraph, ByVal tmpDT As DataTable, ByVal email As Boolean, ByVal mapname As String, Optional ByVal numToShow As Int32 = -1, Optional ByVal print As Boolean = False) As String

		' iDataColors holds the template palette, with index 0 for buckets whose total is zero.
		' iColors holds the lower bound of each palette band for the legend. Both arrays are sized
		' from the template's Color table, which must exist.
		Dim TemplateDS As DataSet
		Dim TemplateDT As DataTable
		Dim TemplateRow As DataRow
		Dim iColors As Int32()
		Dim iDataColors As Color()
		' Transparent means not configured; the neutral and ocean remaps are added further down
		' only when the template replaces these defaults.
		Dim iColorNeutral As Color = Color.Transparent
		Dim iColorOcean As Color = Color.Transparent
		Dim iColorNormal As Color = Color.Transparent
		Dim iColorOceanChrt As Color = Color.Transparent

		Try
			TemplateDS = New DataSet("MapTemplate")
			TemplateDS.ReadXml(GetTemplateFilename("MapTemplate.xml"))

			TemplateDT = TemplateDS.Tables("NeutralColor")
			If Not TemplateDT Is Nothing AndAlso TemplateDT.Rows.Count > 0 Then
				TemplateRow = TemplateDT.Rows(0)
				' Only the first row of each single-color table is read; a missing or empty table
				' leaves the color Transparent.
				iColorNeutral = Color.FromArgb(TemplateRow("Red"), TemplateRow("Green"), TemplateRow("Blue"))
			End If

			TemplateDT = TemplateDS.Tables("OceanColor")
			If Not TemplateDT Is Nothing AndAlso TemplateDT.Rows.Count > 0 Then
				TemplateRow = TemplateDT.Rows(0)
				iColorOcean = Color.FromArgb(TemplateRow("Red"), TemplateRow("Green"), TemplateRow("Blue"))
			End If

			TemplateDT = TemplateDS.Tables("Color")

			' Load colors that represent data values into arrays
			ReDim iDataColors(TemplateDT.Rows.Count - 1)
			ReDim iColors(TemplateDT.Rows.Count - 1)

			Dim cCounter As Int32 = 0
			For Each TemplateRow In TemplateDT.Rows
				iDataColors(cCounter) = Color.FromArgb(TemplateRow("Red"), TemplateRow("Green"), TemplateRow("Blue"))
				cCounter = cCounter + 1
			Next
		Finally
			If Not TemplateDT Is Nothing Then TemplateDT.Dispose()
			If Not TemplateDS Is Nothing Then TemplateDS.Dispose()
			TemplateDT = Nothing
			TemplateDS = Nothing
		End Try

		Dim htmlOut As String = ""

		Dim bucketColors As New Hashtable
		Dim htColorResults As New Hashtable
		Dim htMapResults As New Hashtable
		Dim sConfigFile As String = ""
		Dim iFound As Boolean = False
		' mapname must have the form Prefix-Column, e.g. US-Visits: the prefix selects
		' Maps/USConfig.xml and the suffix names the tmpDT column to total. A name without a dash
		' makes Split(...)(1) throw.
		Dim sDataItem As String = mapname.Split("-")(1)


		sConfigFile = WebSiteConstants.PhysicalConfigPath & "Maps" & IO.Path.DirectorySeparatorChar & mapname.Split("-")(0) & "Config.xml"
		' Only US and Canada maps (compared upper-cased) match RegionCode as well as CountryCode
		' against buckets.
		If mapname.Split("-")(0).ToUpper = "CANADA" Or mapname.Split("-")(0).ToUpper = "US" Then
			iFound = True
		End If

		Dim ConfigDS As DataSet
		Dim ConfigDT As DataTable
		Dim sFile As String = Nothing

		' Grab Config Settings for this map
		Try
			If Not sConfigFile = "" Then
				ConfigDS = New DataSet("Config")
				ConfigDS.ReadXml(sConfigFile)

				' These are the colors used inside the source image; they become the old colors of
				' the remap, and the template colors above replace them.
				ConfigDT = ConfigDS.Tables("NeutralColor")
				If Not ConfigDT Is Nothing AndAlso ConfigDT.Rows.Count > 0 Then
					iColorNormal = Color.FromArgb(ConfigDT.Rows(0)("Red"), ConfigDT.Rows(0)("Green"), ConfigDT.Rows(0)("Blue"))
				End If

				ConfigDT = ConfigDS.Tables("OceanColor")
				If Not ConfigDT Is Nothing AndAlso ConfigDT.Rows.Count > 0 Then
					iColorOceanChrt = Color.FromArgb(ConfigDT.Rows(0)("Red"), ConfigDT.Rows(0)("Green"), ConfigDT.Rows(0)("Blue"))
				End If

				ConfigDT = ConfigDS.Tables("Image")
				If Not ConfigDT Is Nothing AndAlso ConfigDT.Rows.Count > 0 Then
					sFile = WebSiteConstants.PhysicalConfigPath & "Maps" & IO.Path.DirectorySeparatorChar & ConfigDT.Rows(0)("File")
				End If

				' Every bucket starts at 0L, so buckets with no matching rows still get palette
				' index 0 and a remap entry. BucketID is stored as written, while lookups use
				' upper-cased codes, so only upper-case IDs collect totals.
				ConfigDT = ConfigDS.Tables("ColorMap")
				If Not ConfigDT Is Nothing Then
					Dim ConfigRow As DataRow
					For Each ConfigRow In ConfigDT.Rows
						htColorResults(ConfigRow("BucketID").ToString) = 0L
						bucketColors(ConfigRow("BucketID").ToString) = Color.FromArgb(Integer.Parse(ConfigRow("Red").ToString), Integer.Parse(ConfigRow("Green").ToString), Integer.Parse(ConfigRow("Blue").ToString))
					Next
				End If

			End If
		Finally
			If Not ConfigDT Is Nothing Then ConfigDT.Dispose()
			If Not ConfigDS Is Nothing Then ConfigDS.Dispose()
			ConfigDT = Nothing
			ConfigDS = Nothing
		End Try


		Dim sDistrict As String
		Dim sCountry As String
		Dim drRow As DataRow
		For Each drRow In tmpDT.Rows
			sDistrict = "--"
			sCountry = "--|--"

			' For US and Canada a row can add its value to two buckets, one keyed by RegionCode
			' and one by CountryCode. Codes with no configured bucket are ignored.
			If iFound Then
				sCountry = drRow("RegionCode")
				sDistrict = drRow("CountryCode")

				If htColorResults.ContainsKey(sCountry.ToUpper) Then
					Dim tmpResult = htColorResults(sCountry.ToUpper)
					Dim totalResults As Int64
					If tmpResult Is Nothing Then
						totalResults = 0
					Else
						totalResults = tmpResult
					End If
					totalResults = totalResults + drRow(sDataItem)

					htColorResults(sCountry.ToUpper) = totalResults

				End If

				If htColorResults.ContainsKey(sDistrict.ToUpper) Then
					Dim tmpResult = htColorResults(sDistrict.ToUpper)
					Dim totalResults As Int64
					If tmpResult Is Nothing Then
						totalResults = 0
					Else
						totalResults = tmpResult
					End If
					totalResults = totalResults + drRow(sDataItem)

					htColorResults(sDistrict.ToUpper) = totalResults

				End If

			Else
				sDistrict = drRow("CountryCode")
				If htColorResults.ContainsKey(sDistrict.ToUpper) Then
					Dim tmpResult = htColorResults(sDistrict.ToUpper)
					Dim totalResults As Int64
					If tmpResult Is Nothing Then
						totalResults = 0
					Else
						totalResults = tmpResult
					End If
					totalResults = totalResults + drRow(sDataItem)

					htColorResults(sDistrict.ToUpper) = totalResults
				End If

			End If
		Next

		' Holds one value per bucket, with no de-duplication. It is sorted ascending, so the last
		' element is the largest total.
		Dim distinctValues As New ArrayList(htColorResults.Count)

		Dim de As DictionaryEntry
		For Each de In htColorResults
			distinctValues.Add(Long.Parse(de.Value.ToString))
		Next

		distinctValues.Sort()

		' After this block MinResult holds the largest total and MaxResult the lower bound of the
		' scale. The bound is 0 unless numToShow limits the scale to the top numToShow buckets.
		' Example: totals 0,5,40,90,100 with numToShow 3 start at index 2, so MaxResult is 40; a
		' zero there is replaced by the first non-zero value after it. With no buckets the values
		' stay at 1 and 0.
		Dim MinResult As Long = 1
		Dim MaxResult As Long = 0

		Dim c As Int32
		Dim NumColorBreaks As Int32

		' Search through distinct values in order to find max, min or the highest numresults
		If distinctValues.Count > 0 Then
			If distinctValues.Count > numToShow And numToShow > 0 Then
				MaxResult = distinctValues(distinctValues.Count - numToShow)
				' Find Max
				For c = distinctValues.Count - numToShow To distinctValues.Count - 1
					If (MaxResult = 0) Then
						MaxResult = distinctValues(c)
					End If
				Next
			Else
				MaxResult = 0
			End If
			MinResult = distinctValues(distinctValues.Count - 1)
		End If

		' Slot 0 is the zero color. Slot n starts at MaxResult + (MinResult -
		' MaxResult)(n-1)/(palette size - 1). Example: MaxResult 0, MinResult 100 and five colors
		' give 0, 0, 25, 50, 75.
		For NumColorBreaks = 0 To iColors.Length - 1
			If (NumColorBreaks = 0) Then
				iColors(NumColorBreaks) = (0)
			Else
				iColors(NumColorBreaks) = (CInt(MaxResult + CDbl(((MinResult - MaxResult) * (NumColorBreaks - 1))) / (iDataColors.Length - 1)))
			End If
		Next

		' A zero total maps to index 0. Any other total maps to floor((value - MaxResult)(size -
		' 1)/(range + 1)) + 1, clamped to 1..size-1. With the example above, 100 gives
		' floor(400/101)+1 = 4, 30 gives 2 and 1 gives 1; totals below MaxResult land in 1.
		For Each de In htColorResults
			If de.Value = 0 Then
				htMapResults(de.Key) = (0)
			Else

				Dim iBreakNum As Integer = Math.Floor(CDbl(((de.Value - MaxResult) * (iDataColors.Length - 1)) / ((MinResult - MaxResult) + 1)))

				If (iBreakNum + 1) < 1 Then
					htMapResults(de.Key) = (1)
				ElseIf (iBreakNum + 1) >= iDataColors.Length Then
					htMapResults(de.Key) = iDataColors.Length - 1
				Else
					htMapResults(de.Key) = (iBreakNum + 1)
				End If
			End If
		Next

		Dim mapstream As Bitmap = Nothing
		Dim comStream As Bitmap = Nothing
		Dim g As Graphics = Nothing
		Dim ia As New ImageAttributes()
		Dim rnd As New Random()
		Dim filename As String

		Try

			mapstream = Bitmap.FromFile(sFile)

			Dim ColorIndexCt As Int32 = 0
			If Not iColorNeutral.ToArgb = Color.Transparent.ToArgb Then
				ColorIndexCt += 1
			End If
			If Not iColorOcean.ToArgb = Color.Transparent.ToArgb Then
				ColorIndexCt += 1
			End If

			' The table has one entry per bucket, plus one each for neutral and ocean when the
			' template sets them. If it ends up empty, no remap is applied.
			Dim recolormap(bucketColors.Count - 1 + ColorIndexCt) As ColorMap
			Dim co As DictionaryEntry

			Dim cnt As Int32 = 0

			For Each co In bucketColors
				recolormap(cnt) = New ColorMap
				recolormap(cnt).OldColor = co.Value
				' Each bucket's image color is replaced by the palette color chosen from its
				' total. Entries are independent, so Hashtable order does not matter.
				recolormap(cnt).NewColor = iDataColors(htMapResults(co.Key))
				cnt += 1
			Next

			If Not iColorNeutral.ToArgb = Color.Transparent.ToArgb Then
				recolormap(cnt) = New ColorMap
				recolormap(cnt).OldColor = iColorNormal
				recolormap(cnt).NewColor = iColorNeutral
				cnt += 1
			End If

			If Not iColorOcean.ToArgb = Color.Transparent.ToArgb Then
				recolormap(cnt) = New ColorMap
				recolormap(cnt).OldColor = iColorOceanChrt
				recolormap(cnt).NewColor = iColorOcean
				cnt += 1
			End If

			If recolormap.Length > 0 Then
				ia.SetRemapTable(recolormap)
			End If

			' The source is fitted into 580x500 keeping its aspect ratio, then the width is forced
			' to 580, so only the height follows the fit. Example: 1000x500 gives 580x290;
			' 500x1000 gives height 500 and is stretched to 580 wide.
			Dim imageWidth As Integer = 580
			Dim imageHeight As Integer = 500

			Dim imageWidthRatio As Double = imageWidth / mapstream.Width
			Dim imageHeightRatio As Double = imageHeight / mapstream.Height

			Dim newWidth As Integer
			Dim newHeight As Integer

			If imageWidthRatio < imageHeightRatio Then
				newWidth = CInt(mapstream.Width * imageWidthRatio)
				newHeight = CInt(mapstream.Height * imageWidthRatio)
			Else
				newWidth = CInt(mapstream.Width * imageHeightRatio)
				newHeight = CInt(mapstream.Height * imageHeightRatio)
			End If

			newWidth = 580
			filename = System.Guid.NewGuid.ToString() & ".jpg"
			' The 20 extra pixels below the map hold the legend strip, which is filled white next.
			comStream = New Bitmap(newWidth, newHeight + 20)

			g = Graphics.FromImage(comStream)
			g.InterpolationMode = InterpolationMode.HighQualityBicubic

			' Drawing through ia applies the remap while the whole source is scaled into the top
			' area.
			g.DrawImage(mapstream, New Rectangle(0, 0, newWidth, newHeight), 0, 0, mapstream.Width, mapstream.Height, GraphicsUnit.Pixel, ia)

			Using whiteBrush As New SolidBrush(Color.White)
				g.FillRectangle(whiteBrush, 0, newHeight, newWidth, 20)
			End Using

			Dim c1 As Int32 = 0
			Dim iColor As Color

			' One swatch per palette color, spaced evenly across the width inside 10-pixel
			' margins, with its label 20 pixels to the right.
			For Each iColor In iDataColors

				Using swatchBrush As New SolidBrush(iColor), swatchPen As New Pen(Color.Black)
					g.FillRectangle(swatchBrush, 10 + CInt(((newWidth - 20) * c1) / iDataColors.Length), newHeight + 5, 15, 10)
					g.DrawRectangle(swatchPen, 10 + CInt(((newWidth - 20) * c1) / iDataColors.Length), newHeight + 5, 15, 10)
				End Using
				Dim ext As String = ""
				' The first swatch is the zero color, so its label is just 0, with a unit only for
				' bandwidth.
				If c1 = 0 Then
					If sDataItem.ToLower = "bandwidth" Then
						If MinResult >= 100000000 Then
							ext = " GB"
						ElseIf MinResult >= 100000 Then
							ext = " MB"
						Else
							ext = " KB"
						End If
					End If
					Dim startNum As Integer = ((MinResult - MaxResult + 1) * c1) / iDataColors.Length
					Dim endNum As Integer = ((MinResult - MaxResult + 1) * (c1 + 1)) / iDataColors.Length - 1
					Using labelFont As New Font("arial", 10, GraphicsUnit.Pixel), labelBrush As New SolidBrush(Color.Black)
						g.DrawString("0" & ext, labelFont, labelBrush, 10 + CInt(((newWidth - 20) * c1) / iDataColors.Length) + 20, newHeight + 5)
					End Using
				Else
					Dim startNum As Integer
					Dim endNum As Integer

					' Bands after the first start one above the previous bound so labels do not
					' overlap. The last band ends at the largest total.
					If c1 = 1 Then
						startNum = iColors(c1)
					Else
						startNum = iColors(c1) + 1
					End If

					If c1 = iDataColors.Length - 1 Then
						endNum = MinResult
					Else
						endNum = iColors(c1 + 1)
					End If

					' Labels scale with the largest total: divide by 1,000,000 at 100,000,000 or
					' more, and by 1,000 at 100,000 or more. E.g. a band from 25,000,000 to
					' 50,000,000 reads 25 - 50 M. Assigning the quotient to Integer rounds it.
					If MinResult >= 100000000 Then
						If sDataItem.ToLower = "bandwidth" Then
							ext = " GB"
						Else
							ext = " M"
						End If
						startNum = startNum / 1000000
						endNum = endNum / 1000000
					ElseIf MinResult >= 100000 Then
						If sDataItem.ToLower = "bandwidth" Then
							ext = " MB"
						Else
							ext = " K"
						End If
						startNum = startNum / 1000
						endNum = endNum / 1000
					Else
						If sDataItem.ToLower = "bandwidth" Then
							ext = " kb"
						End If
					End If

					Using labelFont As New Font("arial", 10, GraphicsUnit.Pixel), labelBrush As New SolidBrush(Color.Black)
						g.DrawString(String.Format("{0:N0} - {1:N0}{2}", startNum, endNum, ext), labelFont, labelBrush, 10 + CInt(((newWidth - 20) * c1) / iDataColors.Length) + 20, newHeight + 5)
					End Using
				End If
				c1 += 1

			Next

			' A new GUID name gives each call its own file; 70 is the JPEG quality passed to the
			' helper.
			OutputJpegWithQualitySetting(comStream, WebSiteConstants.PhysicalChartImagesPath & filename, 70)

		Finally
			If Not g Is Nothing Then g.Dispose()
			If Not mapstream Is Nothing Then mapstream.Dispose()
			If Not comStream Is Nothing Then comStream.Dispose()
			ia.Dispose()
		End Try

		' Email callers get the bare file name; web callers get it prefixed with the virtual
		' chart-images path.
		If email Then Return filename
		Return WebSiteConstants.VirtualChartImagesPath & filename
	End Function
#End Region

End Class

End Namespace
