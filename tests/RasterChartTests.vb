' One test a job of RasterChart, through its public members as a caller uses them.
' The charts in charts/ were made with shared/tools/mkchart.py:
'   harbour.KAP KAP 80 60 48.06 -123.06 0.0005 0.00075 10000 4 HARBOUR
'   coast/coast.NOS NOS 60 45 48.089 -123.12 0.002 0.003 40000 10 COAST
Public Class RasterChartTests
    ''' <summary>
    ''' The chart files are expected beside the test binaries, in a charts folder with a coast
    ''' subfolder.
    ''' </summary>
    Private Shared ReadOnly Charts As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "charts")
    Private Shared ReadOnly Harbour As String = Path.Combine(Charts, "harbour.KAP")
    Private Shared ReadOnly Coast As String = Path.Combine(Charts, "coast", "coast.NOS")
    ''' <summary>
    ''' Colours are kept as ARGB integers because Color equality also compares names, while GetPixel
    ''' returns unnamed colours.
    ''' </summary>
    Private Shared ReadOnly Blue As Integer = Color.FromArgb(0, 0, 200).ToArgb()
    Private Shared ReadOnly Red As Integer = Color.FromArgb(200, 0, 0).ToArgb()
    Private Shared ReadOnly White As Integer = Color.White.ToArgb()

    ' The harbour chart with one piece of its text replaced, written to a temporary file.
    Private Shared Function HarbourWith(find As String, replacement As String) As String
        ' Code page 28591 maps each byte to one character and back, so the binary raster after the
        ' header survives the text Replace byte for byte.
        Dim latin = Text.Encoding.GetEncoding(28591)
        ' Every call overwrites the same temporary file, so only the latest variant exists at any
        ' time.
        Dim fileName = Path.Combine(Path.GetTempPath(), "RasterChartTests.KAP")
        File.WriteAllBytes(fileName, latin.GetBytes(latin.GetString(File.ReadAllBytes(Harbour)).Replace(find, replacement)))
        Return fileName
    End Function

    ' The colour mkchart.py gives the pixel: blue stripes in the top half, a red box below.
    Private Shared Function Painted(x As Integer, y As Integer, w As Integer, h As Integer) As Integer
        ' For the 80 by 60 harbour chart, this is red for 26 <= x < 53 and 30 <= y < 58. Above row
        ' 30 it is blue where x \ 5 is even, so columns 0 to 4 are blue and 5 to 9 white.
        If w \ 3 <= x And x < 2 * w \ 3 And h \ 2 <= y And y < h - 2 Then Return Red
        If (x \ 5) Mod 2 = 0 And y < h \ 2 Then Return Blue
        Return White
    End Function

    Private Shared Function RowHas(bitmap As Bitmap, y As Integer, argb As Integer) As Boolean
        For x As Integer = 0 To bitmap.Width - 1
            If bitmap.GetPixel(x, y).ToArgb() = argb Then Return True
        Next x
        Return False
    End Function

    <Fact>
    Public Sub ReadHeaderKapFillsTheChartAndNamesABadLine()
        Dim chart As New RasterChart
        Dim lines As New List(Of String)
        ' Fields that ReadHeader fills stay readable after Close, which is why the assertions come
        ' after it.
        Assert.True(chart.ReadHeader(Harbour, lines))
        chart.Close()
        Assert.Contains("IFM/2", lines)
        Assert.Equal("HARBOUR", chart.m_Name)
        Assert.Equal(80, chart.m_Width)
        Assert.Equal(60, chart.m_Height)
        Assert.Equal(10000.0F, chart.m_Scale)
        Assert.Equal("MERCATOR", chart.m_Projection)
        Assert.Equal("METERS", chart.m_Depth)
        Assert.Equal(254, chart.m_Resolution)
        Assert.Equal(4, chart.m_Reference.Count)
        Assert.Equal(80, chart.m_Reference(3).X)
        Assert.Equal(-123.0, chart.m_Reference(3).Lon)
        Assert.Equal(4, chart.m_Polygon.Count)
        Assert.Equal(48.03, chart.m_Polygon(2).Lat)
        Assert.Equal(48.0595, chart.m_LatMax, 6)
        Assert.Equal(48.03, chart.m_LatMin, 6)
        Assert.Equal(-123.05925, chart.m_LonMin, 6)
        Assert.Equal(-123.0, chart.m_LonMax, 6)
        ' Near-zero residuals show that the fit reproduces the chart's four reference points
        ' almost exactly.
        Assert.InRange(chart.m_RefRmsX + chart.m_RefRmsY, 0, 0.001)
        Assert.InRange(chart.m_RefRmsLat + chart.m_RefRmsLon, 0, 0.000001)

        ' Turning the RA line into a BSB line with width 0 makes ReadHeader fail, and m_Error
        ' quotes the offending line; Nothing is accepted in place of the line list.
        Assert.False(chart.ReadHeader(HarbourWith("    RA=80,60,DU=254", "BSB/RA=0,40"), Nothing))
        chart.Close()
        Assert.Contains("BSB/RA=0,40", chart.m_Error)

        ' A header cut before its end.
        Dim cut = Path.Combine(Path.GetTempPath(), "RasterChartTests.KAP")
        ' A single header line with no end marker: reading runs off the file, and the error
        ' mentions EOF.
        File.WriteAllText(cut, "BSB/NA=CUT,RA=80,60" & vbCrLf)
        Assert.False(chart.ReadHeader(cut, Nothing))
        chart.Close()
        Assert.Contains("EOF", chart.m_Error)
    End Sub

    <Fact>
    Public Sub ReadHeaderNosNeedsItsGeoFile()
        Dim chart As New RasterChart
        Dim lines As New List(Of String)
        Assert.True(chart.ReadHeader(Coast, lines))
        chart.Close()
        Assert.Contains("IFM/2", lines)
        ' The Point10 line comes from the GEO file, so for NOS charts the returned lines include
        ' its contents, and the ten reference points come from there too.
        Assert.Contains("Point10=-123.084 48.071 9 12", lines)
        Assert.Equal("COAST", chart.m_Name)
        Assert.Equal(60, chart.m_Width)
        Assert.Equal(45, chart.m_Height)
        Assert.Equal(40000.0F, chart.m_Scale)
        Assert.Equal(10, chart.m_Reference.Count)
        Assert.Equal(4, chart.m_Polygon.Count)

        Dim alone = Path.Combine(Path.GetTempPath(), "RasterChartTests.NOS")
        File.Copy(Coast, alone, True)
        ' The copy has no GEO file beside it, so ReadHeader fails.
        Assert.False(chart.ReadHeader(alone, Nothing))
        chart.Close()

        ' A blank header line is passed over; a header cut before its end is an error.
        Dim latin = Text.Encoding.GetEncoding(28591)
        ' A folder of its own keeps the copied GEO file next to the copied NOS, matched by
        ' extension as the GEO lookup needs.
        Dim copy = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "RasterChartTests")).FullName, "coast.NOS")
        File.Copy(Path.ChangeExtension(Coast, "GEO"), Path.ChangeExtension(copy, "GEO"), True)
        Dim header = latin.GetString(File.ReadAllBytes(Coast))
        ' Putting a line break before IFM/2 makes an empty header line.
        File.WriteAllBytes(copy, latin.GetBytes(header.Replace("IFM/2", vbCrLf & "IFM/2")))
        Assert.True(chart.ReadHeader(copy, Nothing))
        chart.Close()
        File.WriteAllBytes(copy, latin.GetBytes(header.Substring(0, header.IndexOf("IFM/2"))))
        Assert.False(chart.ReadHeader(copy, Nothing))
        chart.Close()
        Assert.Contains("EOF", chart.m_Error)
    End Sub

    <Fact>
    Public Sub ReadDataDrawsTheRunsAndChecksTheDepth()
        Dim chart As New RasterChart
        Assert.True(chart.ReadHeader(Harbour, Nothing))
        Assert.True(chart.ReadData())
        chart.Close()
        ' Every one of the 4800 pixels must equal the colour that Painted predicts.
        For y As Integer = 0 To 59
            For x As Integer = 0 To 79
                Assert.Equal(Painted(x, y, 80, 60), chart.m_Bitmap.GetPixel(x, y).ToArgb())
            Next x
        Next y

        ' A header declaring IFM/3 still reads, but ReadData refuses the pixel depth and names it
        ' in m_Error.
        Assert.True(chart.ReadHeader(HarbourWith("IFM/2", "IFM/3"), Nothing))
        Assert.False(chart.ReadData())
        chart.Close()
        Assert.Contains("PixelDepth", chart.m_Error)
    End Sub

    ''' <summary>
    ''' Each reference point is mapped both ways. The Double overload of GetXY must agree to two
    ''' decimals, the Integer overload exactly, and GetLatLon to six decimals.
    ''' </summary>
    Private Shared Sub AssertMapsReferences(chart As RasterChart)
        Dim x, y, lat, lon As Double
        Dim ix, iy As Integer
        For Each reference In chart.m_Reference
            Assert.True(chart.GetXY(reference.Lat, reference.Lon, x, y))
            Assert.Equal(reference.X, x, 2)
            Assert.Equal(reference.Y, y, 2)
            Assert.True(chart.GetXY(reference.Lat, reference.Lon, ix, iy))
            Assert.Equal(reference.X, ix)
            Assert.Equal(reference.Y, iy)
            Assert.True(chart.GetLatLon(reference.X, reference.Y, lat, lon))
            Assert.Equal(reference.Lat, lat, 6)
            Assert.Equal(reference.Lon, lon, 6)
        Next reference
    End Sub

    <Fact>
    Public Sub CoordinatesFollowTheFitOrTheHeaderPolynomials()
        Dim chart As New RasterChart
        Assert.True(chart.ReadHeader(Harbour, Nothing))
        chart.Close()
        AssertMapsReferences(chart)
        ' Indices 0 and 1 give the values above for the harbour chart, and index 2 gives zero.
        Assert.Equal(546338.6, chart.GetScaleComputed(0), 0)
        Assert.Equal(550203.5, chart.GetScaleComputed(1), 0)
        Assert.Equal(0.0, chart.GetScaleComputed(2))
        Assert.Equal(1 & ", " & CSng(0.9994274415873435), chart.GetProjectionComputed())

        Assert.True(chart.ReadHeader(Coast, Nothing))
        chart.Close()
        AssertMapsReferences(chart)

        ' Lines given in the header win over the reference points.
        Assert.True(chart.ReadHeader(HarbourWith("IFM/2", "IFM/2" & vbCrLf _
            & "PWX/1,-120,0.001,0" & vbCrLf & "PWY/1,50,0,-0.001" & vbCrLf _
            & "WPX/1,120000,1000,0" & vbCrLf & "WPY/1,50000,0,-1000"), Nothing))
        chart.Close()
        Dim x, y, lat, lon As Double
        ' Tracing the given lines: lon = -120 + 0.001*100 = -119.9, lat = 50 - 0.001*200 = 49.8, x
        ' = 120000 + 1000*(-119.9) = 100 and y = 50000 - 1000*49.8 = 200. So each line is a
        ' constant plus one coefficient per input.
        Assert.True(chart.GetLatLon(100, 200, lat, lon))
        Assert.Equal(49.8, lat, 9)
        Assert.Equal(-119.9, lon, 9)
        Assert.True(chart.GetXY(49.8, -119.9, x, y))
        Assert.Equal(100, x, 6)
        Assert.Equal(200, y, 6)
    End Sub

    <Fact>
    Public Sub OpenChartsListsTheFolderAndItsSubfolders()
        Dim chart As New RasterChart
        Dim list As New List(Of String)
        ' Both the top folder and the coast subfolder are searched, and the list gets each chart's
        ' path plus a Name= line.
        Assert.True(chart.OpenCharts(Charts, list))
        Assert.Equal(2, chart.GetChartsCount())
        Assert.Contains(Harbour, list)
        Assert.Contains(Coast, list)
        Assert.Contains("Name=HARBOUR", list)
        Assert.Contains("Name=COAST", list)
        ' CloseCharts empties the chart list, so the count drops back to zero.
        chart.CloseCharts()
        Assert.Equal(0, chart.GetChartsCount())
    End Sub

    <Fact>
    Public Sub RegionShowsTheMostDetailedChart()
        Dim chart As New RasterChart
        Dim change As Boolean
        Dim view As New Bitmap(40, 30)
        Assert.True(chart.OpenCharts(Charts, Nothing))
        ' Latitude 48.01 lies below the harbour chart's 48.03 minimum, so only the coast chart
        ' covers it. A position no chart covers fails with the message checked next.
        Assert.True(chart.RegionSet(48.01, -123.03, 0.8, 40, 30, False, change))
        Assert.Equal("COAST", chart.m_Name)
        Assert.False(chart.RegionSet(10, 10, 0.8, 40, 30, False, change))
        Assert.Equal("No Charts for Region", chart.m_Error)

        ' Both charts cover 48.045, and the harbour chart with scale 10000 is chosen over the
        ' 40000 coast chart; switching charts sets change.
        Assert.True(chart.RegionSet(48.045, -123.03, 0.8, 40, 30, False, change))
        Assert.Equal("HARBOUR", chart.m_Name)
        Assert.True(change)
        Assert.True(chart.ReadData())
        ' Drawing from the loaded bitmap and drawing from the file must give the same pixels, with
        ' red in the lower middle and blue stripes along the top row.
        Assert.True(chart.RegionGetFromBitmap(view))
        Assert.Equal(Red, view.GetPixel(20, 22).ToArgb())
        Assert.True(chart.RegionGetFromFile(view))
        Assert.Equal(Red, view.GetPixel(20, 22).ToArgb())
        Assert.True(RowHas(view, 0, Blue))

        ' Repeating the same region reports no change unless the sixth argument forces one.
        Assert.True(chart.RegionSet(48.045, -123.03, 0.8, 40, 30, False, change))
        Assert.False(change)
        Assert.True(chart.RegionSet(48.045, -123.03, 0.8, 40, 30, True, change))
        Assert.True(change)
        Assert.True(chart.RegionGetFromFile(view))
        Assert.Equal(Red, view.GetPixel(20, 22).ToArgb())
        Assert.True(RowHas(view, 0, Blue))
        Dim lat1, lon1, lat2, lon2 As Double
        Assert.True(chart.RegionGetLatLon(0, 0, lat1, lon1))
        Assert.True(chart.RegionGetLatLon(39, 29, lat2, lon2))
        ' The top edge lies range/60 degrees north of the centre (0.8/60 ≈ 0.0133°), and the
        ' corners average back to the centre within three decimals.
        Assert.Equal(48.045 + 0.8 / 60, lat1, 3)
        Assert.Equal(48.045, (lat1 + lat2) / 2, 3)
        Assert.Equal(-123.03, (lon1 + lon2) / 2, 3)

        ' A view that reaches past the chart's top and bottom: white there, the chart between.
        Dim wide As New Bitmap(20, 15)
        ' With range 1.0 the view's top is about 48.0617, above the chart's 48.0595 top, so row 0
        ' falls outside the chart.
        Assert.True(chart.RegionSet(48.045, -123.03, 1.0, 20, 15, True, change))
        Assert.True(chart.RegionGetFromFile(wide))
        chart.Close()
        Assert.False(RowHas(wide, 0, Blue))
        Assert.True(RowHas(wide, 2, Blue))
        Assert.True(RowHas(wide, 11, Red))
    End Sub

    ' Writes the bitmap with the header lines, reads the file back and compares the pixels.
    Private Shared Function AssertRoundTrip(lines As List(Of String), bitmap As Bitmap) As String
        ' The harbour header supplies the writer's georeferencing and fields, then the test's own
        ' bitmap replaces the pixels.
        Dim fileName = Path.Combine(Path.GetTempPath(), "RasterChartTests.KAP")
        Dim writer As New RasterChart
        Assert.True(writer.ReadHeader(Harbour, Nothing))
        writer.Close()
        writer.m_Bitmap = bitmap
        Assert.True(writer.OpenWrite(fileName))
        Assert.True(writer.WriteHeaderKap(lines.ToArray()))
        ' Writing runs on a task with a 20 second limit, so an encoder that never ends fails the
        ' test instead of hanging it.
        Dim writing = Threading.Tasks.Task.Run(AddressOf writer.WriteDataKap)
        Assert.True(writing.Wait(20000), "WriteDataKap does not end")
        Assert.True(writing.Result)
        Assert.True(writer.CloseWrite())

        Dim reader As New RasterChart
        Assert.True(reader.ReadHeader(fileName, Nothing))
        Assert.True(reader.ReadData())
        reader.Close()
        For y As Integer = 0 To bitmap.Height - 1
            For x As Integer = 0 To bitmap.Width - 1
                ' Asserting only on a mismatch reports the first differing pixel without asserting
                ' once per pixel.
                If bitmap.GetPixel(x, y) <> reader.m_Bitmap.GetPixel(x, y) Then
                    Assert.Equal(bitmap.GetPixel(x, y), reader.m_Bitmap.GetPixel(x, y))
                End If
            Next x
        Next y
        Return fileName
    End Function

    <Fact>
    Public Sub WriteKapReadsBackToTheSamePixels()
        Dim chart As New RasterChart
        Dim lines As New List(Of String)
        Assert.True(chart.ReadHeader(Harbour, lines))
        Assert.True(chart.ReadData())
        chart.Close()
        ' The row index at the end of the written file serves a view.
        Dim change As Boolean
        Dim view As New Bitmap(40, 30)
        Assert.True(chart.ReadHeader(AssertRoundTrip(lines, chart.m_Bitmap), Nothing))
        Assert.True(chart.RegionSet(48.045, -123.03, 0.8, 40, 30, False, change))
        Assert.True(chart.RegionGetFromFile(view))
        chart.Close()
        Assert.Equal(Red, view.GetPixel(20, 22).ToArgb())

        ' Row numbers past 8192, and a run whose length reaches 16384.
        Dim colours() As Color = {Color.White, Color.FromArgb(0, 0, 200), Color.FromArgb(200, 0, 0)}
        ' Colour (x + y) Mod 3 makes every pixel differ from its neighbour, so each run has length
        ' 1 while the 8200 rows pass row number 8192.
        Dim tall As New Bitmap(3, 8200)
        For y As Integer = 0 To tall.Height - 1
            For x As Integer = 0 To tall.Width - 1
                tall.SetPixel(x, y, colours((x + y) Mod 3))
            Next x
        Next y
        AssertRoundTrip(lines.ConvertAll(Function(l) l.Replace("RA=80,60", "RA=3,8200")), tall)
        ' A single row of one colour gives one run of 16500 pixels, longer than 16384.
        Dim wide As New Bitmap(16500, 1)
        Using graphics = Drawing.Graphics.FromImage(wide)
            graphics.Clear(colours(1))
        End Using
        AssertRoundTrip(lines.ConvertAll(Function(l) l.Replace("RA=80,60", "RA=16500,1")), wide)
    End Sub

    <Fact>
    Public Sub GeneratedHeaderLinesReadBackToTheSameMapping()
        Dim chart As New RasterChart
        Assert.True(chart.ReadHeader(Coast, Nothing))
        chart.Close()
        ' The three generated sections together give the reference points, the polynomial lines
        ' and the polygon, as header text.
        Dim text = chart.GenerateHeaderReference() & chart.GenerateHeaderPolynomial() & chart.GenerateHeaderPolygon()
        Assert.Contains("REF/10,12,9,48.071,-123.084" & vbCrLf, text)
        Assert.Contains("PWX/2,", text)
        Assert.Contains("PLY/4,47.999,-123.117" & vbCrLf, text)

        Dim fileName = Path.Combine(Path.GetTempPath(), "RasterChartTests.KAP")
        ' A minimal header built from just these lines, closed by the characters 26 and 0 that end
        ' a header, must reproduce the mapping.
        File.WriteAllText(fileName, "BSB/NA=COPY,RA=60,45,DU=254" & vbCrLf & "IFM/2" & vbCrLf & text & ChrW(26) & ChrW(0))
        Dim copy As New RasterChart
        Assert.True(copy.ReadHeader(fileName, Nothing))
        copy.Close()
        Assert.Equal(10, copy.m_Reference.Count)
        Assert.Equal(4, copy.m_Polygon.Count)
        Dim lat1, lon1, lat2, lon2, x1, y1, x2, y2 As Double
        ' An arbitrary pixel and position are mapped through both charts; the results must match
        ' to nine and six decimals.
        chart.GetLatLon(7, 33, lat1, lon1)
        copy.GetLatLon(7, 33, lat2, lon2)
        Assert.Equal(lat1, lat2, 9)
        Assert.Equal(lon1, lon2, 9)
        chart.GetXY(48.05, -123.0, x1, y1)
        copy.GetXY(48.05, -123.0, x2, y2)
        Assert.Equal(x1, x2, 6)
        Assert.Equal(y1, y2, 6)
    End Sub

    ' Clicks the Open or OK button of the dialog that is showing.
    Private Shared Sub Answer(sender As Object, e As EventArgs)
        ' The timer ticks on the UI thread while the modal dialog runs its message loop. It is
        ' stopped before the click so each Start answers exactly one dialog.
        For Each form As Form In Application.OpenForms
            Dim button = FindButton(form)
            If button IsNot Nothing Then
                CType(sender, Timer).Stop()
                button.PerformClick()
                Return
            End If
        Next form
    End Sub

    Private Shared Function FindButton(parent As Control) As Button
        For Each child As Control In parent.Controls
            ' Removing "&" matches a label such as "&Open", whose ampersand marks a keyboard
            ' shortcut.
            If TypeOf child Is Button AndAlso (child.Text.Replace("&", "") = "Open" Or child.Text = "OK") Then Return child
            Dim found = FindButton(child)
            If found IsNot Nothing Then Return found
        Next child
        Return Nothing
    End Function

    <Fact>
    Public Sub DialogsAnswerWithTheChosenName()
        Dim chart As New RasterChart
        Using timer As New Timer With {.Interval = 300}
            AddHandler timer.Tick, AddressOf Answer
            Dim fileName = Harbour
            timer.Start()
            ' The file name goes in preset to the harbour path and must come back unchanged after
            ' the button is clicked.
            Assert.Equal(DialogResult.OK, chart.OpenFileDialog(fileName))
            Assert.Equal(Harbour, fileName)

            Dim folder = Charts
            ' The timer stopped itself when it answered the first dialog, so it is started again
            ' for the folder dialog.
            timer.Start()
            Assert.Equal(DialogResult.OK, chart.OpenDirectoyDialog(folder))
            Assert.Equal(Charts, folder)
        End Using
    End Sub
End Class
