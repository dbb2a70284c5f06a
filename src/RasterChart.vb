''' <summary>
''' Loads raster chart files whose text header (KAP, or NOS plus a companion GEO file) gives the
''' image size, palette, reference points and optional polynomials, and whose body holds
''' run-length-encoded pixel rows followed by a row index. ReadHeader resets all georeferencing
''' state, opens the stream, parses the header, and then fits or adopts the polynomials that
''' GetLatLon and GetXY evaluate in both directions. From there, either ReadData decodes the whole
''' image into m_Bitmap, or RegionSet computes a pixel window around a position. RegionGetFromBitmap
''' or RegionGetFromFile then scales that window into a caller's bitmap; the file variant seeks
''' single rows through the index. OpenCharts catalogs a directory tree so that RegionSet can switch
''' to the covering chart with the lowest Scale value. The Write methods encode m_Bitmap back into
''' the same row format.
''' </summary>
Public Class RasterChart
    ''' <summary>
    ''' One catalog entry per chart, filled by OpenCharts from a successful header read. RegionSet
    ''' tests a position against its lat/lon bounds and compares Scale to choose which File to open.
    ''' </summary>
    Private Structure m_ChartInfo
        Dim File As String
        Dim Height As Integer
        Dim LatMax As Double
        Dim LatMin As Double
        Dim LonMin As Double
        Dim LonMax As Double
        Dim Name As String
        Dim Scale As Single
        Dim Width As Integer
    End Structure

    ''' <summary>
    ''' One polygon vertex, taken from a KAP PLY/ line or a GEO Vertex line. The vertices are only
    ''' stored here and written back out by GenerateHeaderPolygon.
    ''' </summary>
    Public Class m_PolygonData
        Public Lat As Double
        Public Lon As Double
    End Class
    ''' <summary>
    ''' Ties a pixel position (X, Y) to a geographic position (Lat, Lon). These pairs are the input
    ''' to the least-squares fits in ReadHeaderLatLon3/5 and to the round-trip RMS check in
    ''' ReadHeaderLatLon.
    ''' </summary>
    Public Class m_ReferenceData
        Public Lat As Double
        Public Lon As Double
        Public X As Integer
        Public Y As Integer
    End Class

    ''' <summary>
    ''' Holds the fully decoded chart after ReadData. RegionGetFromBitmap copies from it, and
    ''' WriteDataKap encodes it. It stays Nothing until ReadData runs.
    ''' </summary>
    Public m_Bitmap As Drawing.Bitmap = Nothing
    Private m_ChartInfoList As New List(Of m_ChartInfo)
    Private m_ChartType As String
    Public m_Depth As String
    Public m_Error As String
    ''' <summary>
    ''' Gates GetLatLon and GetXY, which refuse to work and set an error while this is False.
    ''' ReadHeader clears it, and only ReadHeaderLatLon sets it once the coefficients exist.
    ''' </summary>
    Private m_HeaderOk As Boolean = False
    Public m_Height As Integer
    ''' <summary>
    ''' Drawing surface and pen used by ReadDataChart and ReadDataRegion. ReadData and
    ''' RegionGetFromFile create them for their target bitmap and dispose them before returning, so
    ''' the row decoders must only be called from inside those two methods.
    ''' </summary>
    Private m_Graphics As Drawing.Graphics
    Public m_LatMax As Double
    Public m_LatMin As Double
    ''' <summary>
    ''' Each coefficient family (Lat and Lon from pixel x,y; X and Y from lat,lon) has a flag that
    ''' is True when the header supplied the polynomial. When a flag is set, the fit for that family
    ''' is skipped. Suffixes give the powers of each term, so m_LatX2Y1 multiplies x^2*y.
    ''' </summary>
    Public m_LatPolynomials As Boolean
    Private m_Lat0 As Double
    Private m_LatX1 As Double
    Private m_LatX2 As Double
    Private m_LatY1 As Double
    Private m_LatY2 As Double
    Private m_LatX1Y1 As Double
    Private m_LatX3 As Double
    Private m_LatX2Y1 As Double
    Private m_LatX1Y2 As Double
    Private m_LatY3 As Double
    Public m_LonMax As Double
    Public m_LonMin As Double
    ''' <summary>
    ''' Longitude shift from the CPH/ header line. GetLatLon and GetXY both subtract it from
    ''' non-negative longitudes and add it to negative ones. With an offset of 180, lon 10 becomes
    ''' -170 and -170 becomes 10, so the same rule maps back and forth.
    ''' </summary>
    Public m_LonOffset As Double
    Public m_LonPolynomials As Boolean
    Private m_Lon0 As Double
    Private m_LonX1 As Double
    Private m_LonX2 As Double
    Private m_LonY1 As Double
    Private m_LonY2 As Double
    Private m_LonX1Y1 As Double
    Private m_LonX3 As Double
    Private m_LonX2Y1 As Double
    Private m_LonX1Y2 As Double
    Private m_LonY3 As Double
    Public m_Name As String
    Private m_Pen As Drawing.Pen
    ''' <summary>
    ''' Palette indexed by the colour number from RGB/ lines. m_PixelColorArgb holds the same
    ''' colours as ARGB integers so they can be compared when writing and AND-merged when
    ''' downsampling.
    ''' </summary>
    Private m_PixelColor(128) As Drawing.Color
    Private m_PixelColorArgb(128) As Integer
    ''' <summary>
    ''' m_PixelCount is 2^depth, set from IFM/. It bounds the palette search in PixelColorArgbIndex.
    ''' m_PixelDepth is the number of high bits of a run byte that carry the colour index.
    ''' </summary>
    Private m_PixelCount As Integer
    Private m_PixelDepth As Integer
    ''' <summary>
    ''' Both tables are indexed by pixel depth d: shift is 2^(7-d) and mask is shift-1. A run byte's
    ''' low 7 bits split into colour index = (byte And 127) \ shift and count bits = byte And mask,
    ''' and bit 7 flags continuation bytes. At depth 4, byte 53 gives index 53\8 = 6 and count 53
    ''' And 7 = 5, which is a run of 6 pixels.
    ''' </summary>
    Private m_PixelMask() As Integer = New Integer() {127, 63, 31, 15, 7, 3, 1, 0}
    Private m_PixelShift() As Integer = New Integer() {128, 64, 32, 16, 8, 4, 2, 1}
    Public m_Polygon As New List(Of m_PolygonData)
    Public m_Projection As String
    Public m_Reference As New List(Of m_ReferenceData)
    ''' <summary>
    ''' Root-mean-square residuals from ReadHeaderLatLon, found by converting each reference point
    ''' through the fitted polynomials and comparing the result with its stored partner value.
    ''' </summary>
    Public m_RefRmsLat As Single
    Public m_RefRmsLon As Single
    Public m_RefRmsX As Single
    Public m_RefRmsY As Single
    ''' <summary>
    ''' The region window is in chart pixel coordinates (Min/Max inclusive), set by RegionSet.
    ''' Width, height and range record the last request so that RegionSet can report whether the
    ''' caller must redraw. m_RegionOk gates RegionGetLatLon and is cleared by Close.
    ''' </summary>
    Private m_RegionHeight As Integer
    Private m_RegionOk As Boolean = False
    Private m_RegionRange As Single
    Private m_RegionResolutionHigh As Boolean = False
    Private m_RegionWidth As Integer
    Private m_RegionXMax As Integer
    Private m_RegionXMin As Integer
    Private m_RegionYMax As Integer
    Private m_RegionYMin As Integer
    Public m_Resolution As Integer
    Public m_Scale As Single
    ''' <summary>
    ''' One stream serves both reading and writing. Close and CloseWrite set it back to Nothing.
    ''' RegionSet compares its Name with a catalog path to decide whether the chart already open can
    ''' be reused.
    ''' </summary>
    Private m_Stream As IO.FileStream = Nothing
    Public m_Width As Integer
    Public m_XPolynomials As Boolean
    Private m_X0 As Double
    Private m_XLat1 As Double
    Private m_XLat2 As Double
    Private m_XLon1 As Double
    Private m_XLon2 As Double
    Private m_XLat1Lon1 As Double
    Private m_XLat3 As Double
    Private m_XLat2Lon1 As Double
    Private m_XLat1Lon2 As Double
    Private m_XLon3 As Double
    Public m_YPolynomials As Boolean
    Private m_Y0 As Double
    Private m_YLat1 As Double
    Private m_YLat2 As Double
    Private m_YLon1 As Double
    Private m_YLon2 As Double
    Private m_YLat1Lon1 As Double
    Private m_YLat3 As Double
    Private m_YLat2Lon1 As Double
    Private m_YLat1Lon2 As Double
    Private m_YLon3 As Double

    ''' <summary>
    ''' Opens the chart file for reading into m_Stream. Failures are reported through m_Error and a
    ''' False result instead of being thrown.
    ''' </summary>
    Public Function OpenRead(ByVal fileName As String) As Boolean
        Try
            m_Stream = New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
        Catch ex As Exception
            SetError("OpenRead Error " & ex.Message)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Clears every coefficient and flag before parsing. This matters because the fits only
    ''' overwrite families whose flag is False, and a degree-1 or degree-2 PWX/PWY line leaves the
    ''' higher terms untouched, so values from a previous chart would otherwise leak in. headerList
    ''' may be Nothing; when given, the raw header lines are appended to it. On success the stream
    ''' is left open just past the header, where ReadData expects to start.
    ''' </summary>
    Public Function ReadHeader(ByVal fileName As String, _
                               ByRef headerList As List(Of String)) _
                               As Boolean

        m_HeaderOk = False
        m_RegionOk = False
        m_Polygon.Clear()
        m_Reference.Clear()
        m_LonOffset = 0
        m_LatPolynomials = False
        m_Lat0 = 0
        m_LatX1 = 0
        m_LatY1 = 0
        m_LatX2 = 0
        m_LatY2 = 0
        m_LatX1Y1 = 0
        m_LatX3 = 0
        m_LatX2Y1 = 0
        m_LatX1Y2 = 0
        m_LatY3 = 0
        m_LonPolynomials = False
        m_Lon0 = 0
        m_LonX1 = 0
        m_LonY1 = 0
        m_LonX2 = 0
        m_LonY2 = 0
        m_LonX1Y1 = 0
        m_LonX3 = 0
        m_LonX2Y1 = 0
        m_LonX1Y2 = 0
        m_LonY3 = 0
        m_XPolynomials = False
        m_X0 = 0
        m_XLat1 = 0
        m_XLon1 = 0
        m_XLat2 = 0
        m_XLon2 = 0
        m_XLat1Lon1 = 0
        m_XLat3 = 0
        m_XLat2Lon1 = 0
        m_XLat1Lon2 = 0
        m_XLon3 = 0
        m_YPolynomials = False
        m_Y0 = 0
        m_YLat1 = 0
        m_YLon1 = 0
        m_YLat2 = 0
        m_YLon2 = 0
        m_YLat1Lon1 = 0
        m_YLat3 = 0
        m_YLat2Lon1 = 0
        m_YLat1Lon2 = 0
        m_YLon3 = 0

        ' Releases any stream still open from a previous chart before m_Stream is replaced.
        Close()
        If OpenRead(fileName) Then
            ' The chart type is the last three characters of the path, compared in upper case, so
            ' "chart.kap" selects the KAP branch.
            m_ChartType = fileName.Substring(fileName.Length - 3)
            Select Case m_ChartType.ToUpper
                Case "KAP"
                    If ReadHeaderKap(headerList) Then
                        If ReadHeaderLatLon() Then
                            Return True
                        End If
                    End If
                Case "NOS"
                    If ReadHeaderNos(headerList) Then
                        ' NOS reference points, name and scale come from a sibling file: the same
                        ' path with the last three characters replaced, so "X.NOS" reads "X.GEO".
                        If ReadHeaderGeo(fileName.Substring(0, fileName.Length - 3) & "GEO", headerList) Then
                            If ReadHeaderLatLon() Then
                                Return True
                            End If
                        End If
                    End If
                Case Else
                    ' Sets m_Error directly, so this message does not carry the "RasterChart, "
                    ' prefix that SetError adds.
                    m_Error = "None known chart type, " & m_ChartType
                    Return False
            End Select
        End If

        ' Reached when the open or one of the parse steps failed; that step has already set
        ' m_Error. The stream stays open until the next Close.
        Return False
    End Function

    ''' <summary>
    ''' Every error message goes through here or straight into m_Error. Callers read m_Error after a
    ''' False result.
    ''' </summary>
    Private Sub SetError(ByVal message As String)
        m_Error = "RasterChart, " & message
    End Sub
    ''' <summary>
    ''' Decodes the entire image into a new bitmap sized from the header. The stream must sit right
    ''' after the header terminator, as ReadHeader leaves it, because ReadDataChart starts with the
    ''' depth byte. The graphics and pen are disposed whether decoding succeeded or not, and the
    ''' function result carries ReadDataChart's outcome.
    ''' </summary>
    Public Function ReadData() As Boolean
        m_Bitmap = New Drawing.Bitmap(m_Width, m_Height)
        m_Graphics = Drawing.Graphics.FromImage(m_Bitmap)
        m_Pen = New Drawing.Pen(Drawing.Color.Black)
        ReadData = ReadDataChart()
        m_Graphics.Dispose()
        m_Pen.Dispose()
    End Function
    ''' <summary>
    ''' Sets up a pixel window centred on lat/lon that extends range minutes of latitude north and
    ''' south, shaped to the width:height of the caller's output. changeRequired tells the caller
    ''' whether the window, size or resolution mode differs from the previous call.
    ''' </summary>
    Public Function RegionSet(ByVal lat As Double, ByVal lon As Double, ByVal range As Single, ByVal width As Integer, _
                              ByVal height As Integer, ByVal resolutionHigh As Boolean, _
                              ByRef changeRequired As Boolean) _
                              As Boolean

        ' Catalog search applies only after OpenCharts; with an empty catalog, the chart already
        ' loaded is used as it is.
        If m_ChartInfoList.Count > 0 Then
            Dim chartInfo As m_ChartInfo
            Dim chartIndex As Integer = -1

            For j As Integer = 0 To m_ChartInfoList.Count - 1
                chartInfo = m_ChartInfoList(j)
                ' Bounds are tested with strict inequalities, so a point exactly on a chart edge
                ' does not match it. Among the matching charts, the lowest Scale value wins, and
                ' on a tie the earlier catalog entry is kept.
                If lat > chartInfo.LatMin And lat < chartInfo.LatMax _
                        And lon > chartInfo.LonMin And lon < chartInfo.LonMax Then
                    If chartIndex = -1 Then
                        chartIndex = j
                    ElseIf chartInfo.Scale < m_ChartInfoList.Item(chartIndex).Scale Then
                        chartIndex = j
                    End If
                End If
            Next j
            If chartIndex = -1 Then
                m_Error = "No Charts for Region"
                Return False
            End If
            chartInfo = m_ChartInfoList(chartIndex)

            Dim newChart As Boolean
            newChart = True
            ' When the chosen chart is already open, its header state is reused without rereading.
            ' Otherwise the old stream is closed and ReadHeader loads the new chart, replacing
            ' every coefficient.
            If Not IsNothing(m_Stream) Then
                If m_Stream.Name = chartInfo.File Then
                    newChart = False
                Else
                    Close()
                End If
            End If

            If newChart Then
                If Not ReadHeader(chartInfo.File, Nothing) Then
                    Return False
                End If
            End If
        End If

        Dim sx As Integer
        Dim sy As Integer
        ' sx, sy is the centre pixel, rounded through the Integer overload of GetXY.
        If Not GetXY(lat, lon, sx, sy) Then
            Return False
        End If

        ' A change of output size or range always forces a redraw and adopts the new resolution
        ' mode. If those are unchanged, only a switch of resolution mode forces one.
        If m_RegionHeight <> height _
                Or m_RegionRange <> range _
                Or m_RegionWidth <> width Then
            m_RegionHeight = height
            m_RegionRange = range
            m_RegionWidth = width
            changeRequired = True
            m_RegionResolutionHigh = resolutionHigh
        ElseIf resolutionHigh = m_RegionResolutionHigh Then
            changeRequired = False
        Else
            changeRequired = True
            m_RegionResolutionHigh = resolutionHigh
        End If

        ' The old window is saved so that any shift of its edges can also set changeRequired
        ' below.
        Dim saveRegionXMax As Integer = m_RegionXMax
        Dim saveRegionXMin As Integer = m_RegionXMin
        Dim saveRegionYMax As Integer = m_RegionYMax
        Dim saveRegionYMin As Integer = m_RegionYMin

        ' range is in minutes, so range / 60 degrees north of the centre gives the top row: range
        ' 30 moves 0.5 degrees north. Only the top edge is computed; the other edges are mirrored
        ' from it.
        If Not GetXY(lat + range / 60, lon, m_RegionXMin, m_RegionYMin) Then
            Return False
        End If

        ' The vertical half-height dy is mirrored below the centre, and the horizontal half-width
        ' is dy scaled by the output aspect. With sy=1000, top 800, and a 640x480 output, dy=200,
        ' dx=200*1.333 rounds to 267, giving columns sx-267..sx+267 and rows 800..1200.
        Dim dy As Integer = sy - m_RegionYMin
        m_RegionYMax = sy + dy
        Dim dx As Integer = dy * (width / height)
        m_RegionXMin = sx - dx
        m_RegionXMax = sx + dx
        If saveRegionXMax <> m_RegionXMax _
                    Or saveRegionXMin <> m_RegionXMin _
                    Or saveRegionYMin <> m_RegionYMin _
                    Or saveRegionYMax <> m_RegionYMax Then
            changeRequired = True
        End If

        ' The request is rejected only when the window lies wholly off the chart. Partial overlap
        ' is accepted, and the readers skip rows and columns outside the image.
        If m_RegionXMin > m_Width _
                    Or m_RegionXMax < 0 _
                    Or m_RegionYMin > m_Height _
                    Or m_RegionYMax < 0 Then
            SetError("Region Outside of Chart")
            Return False
        End If

        m_RegionOk = True
        Return True
    End Function
    ''' <summary>
    ''' Scales the current region out of the fully decoded m_Bitmap onto the whole of the caller's
    ''' bitmap, so ReadData must have run. The source rectangle adds 1 to each span because the
    ''' region edges are inclusive. The target is cleared to white first.
    ''' </summary>
    Public Function RegionGetFromBitmap(ByRef bitmap As Drawing.Bitmap) As Boolean
        If IsNothing(m_Bitmap) Then
            SetError("Chart Bitmap Not Defined")
            Return False
        End If

        Dim srcRect As New Drawing.Rectangle
        srcRect.Height = m_RegionYMax - m_RegionYMin + 1
        srcRect.Width = m_RegionXMax - m_RegionXMin + 1
        srcRect.X = m_RegionXMin
        srcRect.Y = m_RegionYMin

        Dim destRect As New Drawing.Rectangle
        destRect.Height = bitmap.Height
        destRect.Width = bitmap.Width
        destRect.X = 0
        destRect.Y = 0

        Dim graphics As Drawing.Graphics
        graphics = Drawing.Graphics.FromImage(bitmap)
        graphics.Clear(Drawing.Color.White)
        graphics.DrawImage(m_Bitmap, destRect, srcRect, Drawing.GraphicsUnit.Pixel)
        graphics.Dispose()

        Return True
    End Function
    ''' <summary>
    ''' Renders the current region straight from the file, one chart row at a time through the row
    ''' index, without decoding the whole chart. Source rows outside the image are skipped and stay
    ''' white.
    ''' </summary>
    Public Function RegionGetFromFile(ByRef bitmap As Drawing.Bitmap) As Boolean
        Dim x As Integer, y As Integer, yRow As Integer, yRowFound As Integer
        Dim pixels() As Integer

        ' ReadDataRegion draws through m_Graphics and m_Pen, so both are bound to the target
        ' bitmap here. Every exit path disposes both of them along with the local graphics.
        m_Graphics = Drawing.Graphics.FromImage(bitmap)
        m_Pen = New Drawing.Pen(Drawing.Color.Black)
        Dim graphics As Drawing.Graphics = Drawing.Graphics.FromImage(bitmap)
        graphics.Clear(Drawing.Color.White)

        ' When high resolution is requested and the window has more rows than the output, every
        ' source row is read. The source rows that land on one output row are AND-merged into the
        ' pixels buffer, which starts as white, so a black pixel in any merged row stays black.
        If m_RegionResolutionHigh And m_RegionYMax - m_RegionYMin > bitmap.Height Then
            ReDim pixels(bitmap.Width)
            Dim color As Drawing.Color = Drawing.Color.White
            For x = 0 To bitmap.Width - 1
                pixels(x) = color.ToArgb()
            Next x
            yRowFound = 0
            For yRow = m_RegionYMin To m_RegionYMax
                ' Maps a source row to an output row, rounding on assignment. With rows 0..999 and
                ' a 100-row bitmap, source row 500 gives 500*99/999 = 49.55, so output row 50.
                y = (yRow - m_RegionYMin) * (bitmap.Height - 1) / (m_RegionYMax - m_RegionYMin)
                If yRow >= 0 And yRow < m_Height Then
                    ' When the output row advances, the merged buffer is written to the previous
                    ' output row and reset to white. The loop after this one writes the last row.
                    If y <> yRowFound Then
                        For x = 0 To bitmap.Width - 1
                            bitmap.SetPixel(x, yRowFound, Drawing.Color.FromArgb(pixels(x)))
                        Next x
                        color = Drawing.Color.White
                        For x = 0 To bitmap.Width - 1
                            pixels(x) = color.ToArgb()
                        Next x
                    End If
                    If ReadDataRegion(y, yRow, bitmap, True, pixels) Then
                        yRowFound = y
                    Else
                        graphics.Dispose()
                        m_Graphics.Dispose()
                        m_Pen.Dispose()
                        Return False
                    End If
                End If
            Next yRow
            For x = 0 To bitmap.Width - 1
                bitmap.SetPixel(x, yRowFound, Drawing.Color.FromArgb(pixels(x)))
            Next x
        Else
            ' Otherwise each output row takes the nearest source row. Setting yRowFound one above
            ' the window guarantees that the first row is read. When consecutive output rows map
            ' to the same source row, the previous output row is copied instead of decoding the
            ' row again.
            yRowFound = m_RegionYMin - 1
            For y = 0 To bitmap.Height - 1
                ' For a 240-row window drawn into 480 rows, each source row appears about twice,
                ' and the second use comes from the copy branch.
                yRow = m_RegionYMin + y * (m_RegionYMax - m_RegionYMin) / (bitmap.Height - 1)
                If yRow >= 0 And yRow < m_Height Then
                    If yRow = yRowFound Then
                        For x = 0 To bitmap.Width - 1
                            bitmap.SetPixel(x, y, bitmap.GetPixel(x, y - 1))
                        Next x
                    ElseIf ReadDataRegion(y, yRow, bitmap, False, Nothing) Then
                        yRowFound = yRow
                    Else
                        graphics.Dispose()
                        m_Graphics.Dispose()
                        m_Pen.Dispose()
                        Return False
                    End If
                End If
            Next y
        End If

        graphics.Dispose()
        m_Graphics.Dispose()
        m_Pen.Dispose()
        Return True
    End Function
    ''' <summary>
    ''' Decodes source row yRow (0-based) and scales its runs horizontally into output row y. With
    ''' setPixels, colours are AND-merged into the pixels buffer; otherwise they are drawn straight
    ''' onto the bitmap. It returns True early once a run passes the right edge.
    ''' </summary>
    Private Function ReadDataRegion(ByVal y As Integer, ByVal yRow As Integer, _
                                    ByRef bitmap As Drawing.Bitmap, _
                                    ByVal setPixels As Boolean, _
                                    ByRef pixels() As Integer) As Boolean
        Dim pixelColor As Integer
        Dim b(4) As Integer
        Dim x, xEnd, xStart, i, indexRef, pixelCount, pixelIndex, row As Integer
        Dim xOrigin As Double
        Dim xScale As Double

        ' x below is the 1-based column of a run's last pixel, so subtracting XMin+1 gives its
        ' 0-based offset from the window's left edge, and xScale maps the window span onto the
        ' bitmap width. With XMin=100, XMax=199 and a 50-pixel bitmap, xScale is 49/99, so a run
        ' ending at x=110 has xEnd = 9*0.495, which rounds to 4.
        xOrigin = m_RegionXMin + 1
        xScale = (bitmap.Width - 1) / (m_RegionXMax - m_RegionXMin)

        ' The last four bytes of the file hold the big-endian offset of the row index, and entry
        ' yRow of that index holds the offset of the row. Bytes 0,0,1,2 read as 258.
        m_Stream.Seek(-4, IO.SeekOrigin.End)
        For i = 0 To 3
            b(i) = m_Stream.ReadByte()
        Next i
        indexRef = b(0) * 16777216 + b(1) * 65536 + b(2) * 256 + b(3)
        m_Stream.Seek(indexRef + 4 * yRow, IO.SeekOrigin.Begin)
        For i = 0 To 3
            b(i) = m_Stream.ReadByte()
        Next i
        indexRef = b(0) * 16777216 + b(1) * 65536 + b(2) * 256 + b(3)
        m_Stream.Seek(indexRef, IO.SeekOrigin.Begin)
        ' The row number is stored 7 bits per byte, most significant first, with the high bit
        ' marking that another byte follows: 0x81 0x05 reads as 1*128+5 = 133. Stored rows are
        ' 1-based.
        pixelColor = m_Stream.ReadByte()
        row = pixelColor And 127
        While pixelColor >= 128
            pixelColor = m_Stream.ReadByte()
            row = 128 * row + (pixelColor And 127)
        End While
        If row <> yRow + 1 Then
            SetError("Region Error - Row does not match, " _
                     & "Data=" & row & ", Row=" & (yRow + 1))
            Return False
        End If

        x = 0
        ' Runs continue until a zero byte ends the row, or until a run leaves the window on the
        ' right.
        While m_Stream.Length > 0
            pixelColor = m_Stream.ReadByte()
            If pixelColor = 0 Then
                Exit While
            End If
            pixelIndex = (pixelColor And 127) \ m_PixelShift(m_PixelDepth)
            pixelCount = pixelColor And m_PixelMask(m_PixelDepth)
            While pixelColor >= 128
                pixelColor = m_Stream.ReadByte()
                pixelCount = 128 * pixelCount + (pixelColor And 127)
            End While
            pixelCount += 1
            x += pixelCount

            ' x counts the pixels consumed so far in the row, so it may equal m_Width but never go
            ' past it.
            If x > m_Width Then
                SetError("Region Error - Column bigger than width, " _
                        & "Row=" & row & ", Col=" & x _
                        & ", Height=" & m_Height & ", Width=" & m_Width)
                Return False
            End If

            xEnd = (x - xOrigin) * xScale
            xStart = (x - pixelCount - xOrigin) * xScale
            ' A run that shrinks to a single output column sets only that column. Reaching the
            ' right edge means every later run is also off-screen, so the row is finished.
            If xEnd = xStart Then
                xStart = (x - xOrigin) * xScale
                If xStart >= 0 Then
                    If xStart < bitmap.Width Then
                        If setPixels Then
                            pixels(xStart) = pixels(xStart) And m_PixelColorArgb(pixelIndex)
                        Else
                            bitmap.SetPixel(xStart, y, m_PixelColor(pixelIndex))
                        End If
                    Else
                        Return True
                    End If
                End If
            Else
                ' Wider runs are clipped on the left, and runs that end left of the window draw
                ' nothing. A run that crosses the right edge is filled up to the edge and ends the
                ' row.
                If xStart < 0 Then xStart = 0
                If xEnd >= 0 Then
                    If xStart < bitmap.Width Then
                        If xEnd >= bitmap.Width Then
                            If setPixels Then
                                For pixelCount = xStart To bitmap.Width - 1
                                    pixels(pixelCount) = pixels(pixelCount) And m_PixelColorArgb(pixelIndex)
                                Next pixelCount
                            Else
                                m_Pen.Color = m_PixelColor(pixelIndex)
                                m_Graphics.DrawLine(m_Pen, xStart, y, bitmap.Width - 1, y)
                            End If
                            Return True
                        Else
                            If setPixels Then
                                For pixelCount = xStart To xEnd
                                    pixels(pixelCount) = pixels(pixelCount) And m_PixelColorArgb(pixelIndex)
                                Next pixelCount
                            Else
                                m_Pen.Color = m_PixelColor(pixelIndex)
                                m_Graphics.DrawLine(m_Pen, xStart, y, xEnd, y)
                            End If
                        End If
                    Else
                        Return True
                    End If
                End If
            End If
        End While

        Return True
    End Function
    ''' <summary>
    ''' Needs at least two reference points. With up to seven it fits linear planes (constant, x,
    ''' y); with more it fits the five-term form without a cross term. After the fit it measures the
    ''' round-trip RMS residuals and derives the chart's lat/lon bounds.
    ''' </summary>
    Public Function ReadHeaderLatLon() As Boolean
        Dim lat As Double
        Dim lon As Double
        Dim lonError As Double
        Dim x As Double
        Dim y As Double
        Dim latErrorSum As Double
        Dim lonErrorSum As Double
        Dim xErrorSum As Double
        Dim yErrorSum As Double
        Dim count As Integer = m_Reference.Count

        If count < 2 Then
            SetError("Header Error - REF/ - Lat/Lon Min/Max")
            Return False
        End If

        If count <= 7 Then
            If Not ReadHeaderLatLon3() Then
                Return False
            End If
        ElseIf Not ReadHeaderLatLon5() Then
            Return False
        End If

        ' Set before the residual loop because GetLatLon and GetXY refuse to evaluate while it is
        ' False.
        m_HeaderOk = True
        latErrorSum = 0
        lonErrorSum = 0
        xErrorSum = 0
        yErrorSum = 0
        For Each reference In m_Reference
            GetLatLon(reference.X, reference.Y, lat, lon)
            ' x and y are Double here, so the Double overload is chosen and the pixel residuals
            ' are not rounded.
            GetXY(reference.Lat, reference.Lon, x, y)

            ' The longitude residual is folded into -180..180. A reference at 179.9 that computes
            ' as -179.9 gives 359.8, which becomes -0.2 instead of a huge error.
            lonError = reference.Lon - lon
            If lonError > 180 Then
                lonError = lonError - 360
            End If
            If lonError < -180 Then
                lonError = lonError + 360
            End If

            latErrorSum += (reference.Lat - lat) ^ 2
            lonErrorSum += lonError ^ 2
            xErrorSum += (reference.X - x) ^ 2
            yErrorSum += (reference.Y - y) ^ 2
        Next reference

        ' Each RMS is the square root of the mean squared residual over all reference points.
        m_RefRmsLat = Math.Sqrt(latErrorSum / m_Reference.Count)
        m_RefRmsLon = Math.Sqrt(lonErrorSum / m_Reference.Count)
        m_RefRmsX = Math.Sqrt(xErrorSum / m_Reference.Count)
        m_RefRmsY = Math.Sqrt(yErrorSum / m_Reference.Count)

        ' Pixel (1,1) is taken as the corner with LatMax and LonMin, and (Width, Height) as the
        ' corner with LatMin and LonMax. OpenCharts stores these bounds in the catalog, and
        ' GetScaleComputed uses them.
        GetLatLon(1, 1, m_LatMax, m_LonMin)
        GetLatLon(m_Width, m_Height, m_LatMin, m_LonMax)

        Return True
    End Function
    ''' <summary>
    ''' Least-squares plane fit. The sums build the 3x3 normal equations, stored column-major in
    ''' A(1..9), with the right-hand side in B(1..3). SIMQ overwrites both, so A is rebuilt before
    ''' every solve. Families supplied by the header are left as they are.
    ''' </summary>
    Private Function ReadHeaderLatLon3() As Boolean
        Dim singular As Integer
        Dim A() As Double
        Dim B() As Double
        Dim sumLat As Double
        Dim sumLat2 As Double
        Dim sumLatLon As Double
        Dim sumLatX As Double
        Dim sumLatY As Double
        Dim sumLon As Double
        Dim sumLon2 As Double
        Dim sumLonX As Double
        Dim sumLonY As Double
        Dim count As Double
        Dim sumX As Double
        Dim sumX2 As Double
        Dim sumXY As Double
        Dim sumY As Double
        Dim sumY2 As Double

        sumLat = 0
        sumLat2 = 0
        sumLatLon = 0
        sumLatX = 0
        sumLatY = 0
        sumLon = 0
        sumLon2 = 0
        sumLonX = 0
        sumLonY = 0
        count = 0
        sumX = 0
        sumX2 = 0
        sumXY = 0
        sumY = 0
        sumY2 = 0
        For Each reference In m_Reference
            sumLat += reference.Lat
            sumLat2 += reference.Lat ^ 2
            sumLatLon += reference.Lat * reference.Lon
            sumLatX += reference.Lat * reference.X
            sumLatY += reference.Lat * reference.Y
            sumLon += reference.Lon
            sumLon2 += reference.Lon ^ 2
            sumLonX += reference.Lon * reference.X
            sumLonY += reference.Lon * reference.Y
            count += 1
            sumX += reference.X
            sumX2 += reference.X ^ 2
            sumXY += reference.X * reference.Y
            sumY += reference.Y
            sumY2 += reference.Y ^ 2
        Next reference

        ReDim A(9)
        ReDim B(3)

        If Not m_LatPolynomials Then
            ' Latitude as c0 + c1*x + c2*y: after the solve, B(1..3) holds c0, c1, c2 in the row
            ' order that ReadHeaderLatLon3Set uses.
            ReadHeaderLatLon3Set(A, count, sumX, sumXY, sumX2, sumY, sumY2)
            B(0) = 0
            B(1) = sumLat
            B(2) = sumLatX
            B(3) = sumLatY
            SIMQ(A, B, 3, singular)
            If singular = 0 Then
                m_Lat0 = B(1)
                m_LatX1 = B(2)
                m_LatY1 = B(3)
                m_LatX2 = 0
                m_LatY2 = 0
                m_LatX1Y1 = 0
            Else
                SetError("LMSF3 Lat Error")
                Return False
            End If
        End If

        If Not m_LonPolynomials Then
            ReadHeaderLatLon3Set(A, count, sumX, sumXY, sumX2, sumY, sumY2)
            B(1) = sumLon
            B(2) = sumLonX
            B(3) = sumLonY
            SIMQ(A, B, 3, singular)
            If singular = 0 Then
                m_Lon0 = B(1)
                m_LonX1 = B(2)
                m_LonY1 = B(3)
                m_LonX2 = 0
                m_LonY2 = 0
                m_LonX1Y1 = 0
            Else
                SetError("LMSF3 Lon Error")
                Return False
            End If
        End If

        ' The inverse direction fits pixel X from lat and lon, so the same matrix builder is fed
        ' the lat/lon sums in place of the x/y sums.
        If Not m_XPolynomials Then
            ReadHeaderLatLon3Set(A, count, sumLat, sumLatLon, sumLat2, sumLon, sumLon2)
            B(1) = sumX
            B(2) = sumLatX
            B(3) = sumLonX
            SIMQ(A, B, 3, singular)
            If singular = 0 Then
                m_X0 = B(1)
                m_XLat1 = B(2)
                m_XLon1 = B(3)
                m_XLat2 = 0
                m_XLon2 = 0
                m_XLat1Lon1 = 0
            Else
                SetError("LMSF3 X Error")
                Return False
            End If
        End If

        If Not m_YPolynomials Then
            ReadHeaderLatLon3Set(A, count, sumLat, sumLatLon, sumLat2, sumLon, sumLon2)
            B(1) = sumY
            B(2) = sumLatY
            B(3) = sumLonY
            SIMQ(A, B, 3, singular)
            If singular = 0 Then
                m_Y0 = B(1)
                m_YLat1 = B(2)
                m_YLon1 = B(3)
                m_YLat2 = 0
                m_YLon2 = 0
                m_YLat1Lon1 = 0
            Else
                SetError("LMSF3 Y Error")
                Return False
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Five-term fit (constant, x, x^2, y, y^2) used when there are more than seven references. The
    ''' 5x5 normal matrix goes into A(1..25). The cross term is set to zero, and the cubic
    ''' coefficients are not assigned here.
    ''' </summary>
    Private Function ReadHeaderLatLon5() As Boolean
        Dim singular As Integer
        Dim A() As Double
        Dim B() As Double
        Dim sumLat As Double
        Dim sumLatLon As Double
        Dim sumLatLon2 As Double
        Dim sumLatX As Double
        Dim sumLatX2 As Double
        Dim sumLatY As Double
        Dim sumLatY2 As Double
        Dim sumLat2 As Double
        Dim sumLat2Lon As Double
        Dim sumLat2Lon2 As Double
        Dim sumLat2X As Double
        Dim sumLat2Y As Double
        Dim sumLat3 As Double
        Dim sumLat4 As Double
        Dim sumLon As Double
        Dim sumLonX As Double
        Dim sumLonX2 As Double
        Dim sumLonY As Double
        Dim sumLonY2 As Double
        Dim sumLon2 As Double
        Dim sumLon2X As Double
        Dim sumLon2Y As Double
        Dim sumLon3 As Double
        Dim sumLon4 As Double
        Dim count As Double
        Dim sumX As Double
        Dim sumXY As Double
        Dim sumXY2 As Double
        Dim sumX2 As Double
        Dim sumX2Y As Double
        Dim sumX2Y2 As Double
        Dim sumX3 As Double
        Dim sumX4 As Double
        Dim sumY As Double
        Dim sumY2 As Double
        Dim sumY3 As Double
        Dim sumY4 As Double

        sumLat = 0
        sumLatLon = 0
        sumLatLon2 = 0
        sumLatX = 0
        sumLatX2 = 0
        sumLatY = 0
        sumLatY2 = 0
        sumLat2 = 0
        sumLat2Lon = 0
        sumLat2Lon2 = 0
        sumLat2X = 0
        sumLat2Y = 0
        sumLat3 = 0
        sumLat4 = 0
        sumLon = 0
        sumLonX = 0
        sumLonX2 = 0
        sumLonY = 0
        sumLonY2 = 0
        sumLon2 = 0
        sumLon2X = 0
        sumLon2Y = 0
        sumLon3 = 0
        sumLon4 = 0
        count = 0
        sumX = 0
        sumXY = 0
        sumXY2 = 0
        sumX2 = 0
        sumX2Y = 0
        sumX2Y2 = 0
        sumX3 = 0
        sumX4 = 0
        sumY = 0
        sumY2 = 0
        sumY3 = 0
        sumY4 = 0
        For Each reference In m_Reference
            sumLat += reference.Lat
            sumLatLon += reference.Lat * reference.Lon
            sumLatLon2 += reference.Lat * reference.Lon ^ 2
            sumLatX += reference.Lat * reference.X
            sumLatX2 += reference.Lat * reference.X ^ 2
            sumLatY += reference.Lat * reference.Y
            sumLatY2 += reference.Lat * reference.Y ^ 2

            sumLat2 += reference.Lat ^ 2
            sumLat2Lon += reference.Lat ^ 2 * reference.Lon
            sumLat2Lon2 += reference.Lat ^ 2 * reference.Lon ^ 2
            sumLat2X += reference.Lat ^ 2 * reference.X
            sumLat2Y += reference.Lat ^ 2 * reference.Y
            sumLat3 += reference.Lat ^ 3
            sumLat4 += reference.Lat ^ 4

            sumLon += reference.Lon
            sumLonX += reference.Lon * reference.X
            sumLonX2 += reference.Lon * reference.X ^ 2
            sumLonY += reference.Lon * reference.Y
            sumLonY2 += reference.Lon * reference.Y ^ 2

            sumLon2 += reference.Lon ^ 2
            sumLon2X += reference.Lon ^ 2 * reference.X
            sumLon2Y += reference.Lon ^ 2 * reference.Y
            sumLon3 += reference.Lon ^ 3
            sumLon4 += reference.Lon ^ 4

            count += 1
            sumX += reference.X
            sumXY += reference.X * reference.Y
            sumXY2 += reference.X * reference.Y ^ 2

            sumX2 += reference.X ^ 2
            sumX2Y += reference.X ^ 2 * reference.Y
            sumX2Y2 += reference.X ^ 2 * reference.Y ^ 2
            sumX3 += reference.X ^ 3
            sumX4 += reference.X ^ 4

            sumY += reference.Y
            sumY2 += reference.Y ^ 2
            sumY3 += reference.Y ^ 3
            sumY4 += reference.Y ^ 4
        Next reference

        ReDim A(25)
        ReDim B(5)

        If Not m_LatPolynomials Then
            ReadHeaderLatLon5Set(A, count, sumX, sumXY, sumXY2, sumX2, sumX2Y, _
                                    sumX2Y2, sumX3, sumX4, sumY, sumY2, sumY3, sumY4)
            B(1) = sumLat
            B(2) = sumLatX
            B(3) = sumLatX2
            B(4) = sumLatY
            B(5) = sumLatY2
            ' After the solve, B(1..5) holds the coefficients for 1, x, x^2, y, y^2, in the row
            ' order of ReadHeaderLatLon5Set.
            SIMQ(A, B, 5, singular)
            If singular = 0 Then
                m_Lat0 = B(1)
                m_LatX1 = B(2)
                m_LatX2 = B(3)
                m_LatY1 = B(4)
                m_LatY2 = B(5)
                m_LatX1Y1 = 0
            Else
                SetError("LMSF5 Lat Error")
                Return False
            End If
        End If

        If Not m_LonPolynomials Then
            ReadHeaderLatLon5Set(A, count, sumX, sumXY, sumXY2, sumX2, sumX2Y, _
                                    sumX2Y2, sumX3, sumX4, sumY, sumY2, sumY3, sumY4)
            B(1) = sumLon
            B(2) = sumLonX
            B(3) = sumLonX2
            B(4) = sumLonY
            B(5) = sumLonY2
            SIMQ(A, B, 5, singular)
            If singular = 0 Then
                m_Lon0 = B(1)
                m_LonX1 = B(2)
                m_LonX2 = B(3)
                m_LonY1 = B(4)
                m_LonY2 = B(5)
                m_LonX1Y1 = 0
            Else
                SetError("LMSF5 Lon Error")
                Return False
            End If
        End If

        ' For the inverse fit, lat plays the role of x and lon the role of y, so B(2..5) pair with
        ' lat, lat^2, lon and lon^2.
        If Not m_XPolynomials Then
            ReadHeaderLatLon5Set(A, count, sumLat, sumLatLon, sumLatLon2, sumLat2, sumLat2Lon, _
                                    sumLat2Lon2, sumLat3, sumLat4, sumLon, sumLon2, sumLon3, sumLon4)
            B(1) = sumX
            B(2) = sumLatX
            B(3) = sumLat2X
            B(4) = sumLonX
            B(5) = sumLon2X
            SIMQ(A, B, 5, singular)
            If singular = 0 Then
                m_X0 = B(1)
                m_XLat1 = B(2)
                m_XLat2 = B(3)
                m_XLon1 = B(4)
                m_XLon2 = B(5)
                m_XLat1Lon1 = 0
            Else
                SetError("LMSF5 X Error")
                Return False
            End If
        End If

        If Not m_YPolynomials Then
            ReadHeaderLatLon5Set(A, count, sumLat, sumLatLon, sumLatLon2, sumLat2, sumLat2Lon, _
                                    sumLat2Lon2, sumLat3, sumLat4, sumLon, sumLon2, sumLon3, sumLon4)
            B(1) = sumY
            B(2) = sumLatY
            B(3) = sumLat2Y
            B(4) = sumLonY
            B(5) = sumLon2Y
            SIMQ(A, B, 5, singular)
            If singular = 0 Then
                m_Y0 = B(1)
                m_YLat1 = B(2)
                m_YLat2 = B(3)
                m_YLon1 = B(4)
                m_YLon2 = B(5)
                m_YLat1Lon1 = 0
            Else
                SetError("LMSF5 Y Error")
                Return False
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Releases the read stream and invalidates the region, since the region belongs to the chart
    ''' that was open. The catalog and header values stay as they are.
    ''' </summary>
    Public Sub Close()
        If Not IsNothing(m_Stream) Then
            m_Stream.Close()
            m_Stream.Dispose()
            m_Stream = Nothing
        End If

        m_RegionOk = False
    End Sub
    ''' <summary>
    ''' Empties the catalog, after which RegionSet no longer switches charts and uses whatever chart
    ''' is loaded.
    ''' </summary>
    Public Sub CloseCharts()
        m_ChartInfoList.Clear()
    End Sub
    ''' <summary>
    ''' Reads header bytes until Ctrl-Z (0x1A) followed by a zero byte, which leaves the stream on
    ''' the depth byte that ReadDataChart expects. Carriage returns are dropped, and each line feed
    ''' ends a line. Lines are parsed only after the whole header is read, because continuation
    ''' lines must first be joined.
    ''' </summary>
    Public Function ReadHeaderKap(ByRef headerList As List(Of String)) As Boolean
        Dim b As Integer
        Dim k As Integer
        Dim lines As New List(Of String)
        Dim sb1 As New System.Text.StringBuilder
        Dim str1 As String = ""

        While m_Stream.Length > 0
            b = m_Stream.ReadByte()
            If b = -1 Then Exit While
            Select Case ChrW(b)
                Case ChrW(&H1A)
                    b = m_Stream.ReadByte()
                    If b = 0 Then
                        Exit While
                    End If
                    SetError("Header Error - <^Z><Null>")
                    Return False
                Case ChrW(13)
                    'do nothing

                Case ChrW(10)
                    str1 = sb1.ToString
                    sb1.Length = 0
                    If Not IsNothing(headerList) Then
                        headerList.Add(str1)
                    End If
                    lines.Add(str1)

                Case Else
                    sb1.Append(Chr(b))
            End Select
        End While
        ' b is zero only when the 0x1A, 0 terminator was seen; reaching end of file leaves it at
        ' -1.
        If b <> 0 Then
            SetError("Header Error - EOF")
            Return False
        End If

        ' Empty lines are dropped, and a line starting with a space is appended to the line before
        ' it after a comma. The walk runs backwards so that several continuation lines chain onto
        ' one line and removals do not shift the lines still to be visited. "PWX/2,a,b,c" followed
        ' by "    d,e,f" becomes one six-value line, the layout GenerateHeaderPolynomial writes.
        For j As Integer = lines.Count - 1 To 0 Step -1
            If lines.Item(j).Length = 0 Then
                lines.RemoveAt(j)
            ElseIf lines.Item(j).Substring(0, 1) = " " Then
                lines.Item(j - 1) = lines.Item(j - 1) & "," & lines.Item(j)
                lines.RemoveAt(j)
            End If
        Next j

        For j As Integer = 0 To lines.Count - 1
            str1 = lines.Item(j)
            If str1.Length < 4 Then
                Continue For
            End If

            ' Dispatches on the four-character tag. Unrecognised tags and lines shorter than four
            ' characters are ignored.
            Dim type As String = str1.Substring(0, 4)
            Select Case type
                ' BSB/ keys are found anywhere in the line with IndexOf, and each value runs up to
                ' the next comma. RA= supplies the width, then the height, and both must be
                ' positive.
                Case "BSB/"
                    k = str1.IndexOf("DU=")
                    If k <> -1 Then
                        Try
                            Dim array() As String = str1.Substring(k + 3).Split(New Char() {","c})
                            m_Resolution = CInt(array(0))
                        Catch
                            SetError("Header Error - BSB/DU, " & str1)
                            Return False
                        End Try
                    End If

                    k = str1.IndexOf("NA=")
                    If k <> -1 Then
                        Try
                            Dim array() As String = str1.Substring(k + 3).Split(New Char() {","c})
                            m_Name = array(0)
                        Catch
                            SetError("Header Error - BSB/NA, " & str1)
                            Return False
                        End Try
                    End If

                    k = str1.IndexOf("RA=")
                    If k <> -1 Then
                        Try
                            Dim array() As String = str1.Substring(k + 3).Split(New Char() {","c})
                            m_Width = CInt(array(0))
                            m_Height = CInt(array(1))
                            If m_Width <= 0 Or m_Height <= 0 Then
                                SetError("Header Error - BSB/RA, " & str1)
                                Return False
                            End If
                        Catch
                            SetError("Header Error - BSB/RA, " & str1)
                            Return False
                        End Try
                    End If

                Case "CPH/"
                    Try
                        m_LonOffset = CDbl(str1.Substring(4, str1.Length - 4))
                    Catch
                        SetError("Header Error - CPH/, " & str1)
                        Return False
                    End Try

                ' The depth must index the 8-entry shift table, so only 0..7 is accepted. The
                ' palette size is 2^depth, so depth 4 allows 16 colours.
                Case "IFM/"
                    Try
                        m_PixelDepth = CInt(str1.Substring(4))
                        If m_PixelDepth < 0 Or m_PixelDepth >= m_PixelShift.Length Then
                            SetError("Header Error - IFM/, " & str1)
                            Return False
                        End If
                        m_PixelCount = CInt(2 ^ m_PixelDepth)
                    Catch
                        SetError("Header Error - IFM/, " & str1)
                        Return False
                    End Try

                Case "KNP/"
                    k = str1.IndexOf("PR=")
                    If k <> -1 Then
                        Try
                            Dim array() As String = str1.Substring(k + 3).Split(New Char() {","c})
                            m_Projection = array(0)
                        Catch
                            SetError("Header Error - KNP/PR, " & str1)
                            Return False
                        End Try
                    End If

                    k = str1.IndexOf("SC=")
                    If k <> -1 Then
                        Try
                            Dim array() As String = str1.Substring(k + 3).Split(New Char() {","c})
                            m_Scale = CSng(array(0))
                        Catch
                            SetError("Header Error - KNP/SC, " & str1)
                            Return False
                        End Try
                    End If

                    k = str1.IndexOf("UN=")
                    If k <> -1 Then
                        Try
                            Dim array() As String = str1.Substring(k + 3).Split(New Char() {","c})
                            m_Depth = array(0)
                        Catch
                            SetError("Header Error - KNP/UN, " & str1)
                            Return False
                        End Try
                    End If

                ' Field 0 is the vertex number and is not used; fields 1 and 2 are lat and lon.
                Case "PLY/"
                    Try
                        Dim array() As String = str1.Substring(4).Split(New Char() {","c})
                        Dim data As New m_PolygonData
                        data.Lat = CDbl(array(1))
                        data.Lon = CDbl(array(2))
                        m_Polygon.Add(data)
                    Catch
                        SetError("Header Error - PLY/, " & str1)
                        Return False
                    End Try

                ' The digit after "PWX/" gives the degree, and the coefficients start after the
                ' following comma, in the order constant, x, y, x^2, xy, y^2, then x^3, x^2y,
                ' xy^2, y^3. PWX sets longitude from pixel position. A line with the wrong count
                ' is skipped with its flag left False, so the fit supplies that family instead.
                Case "PWX/"
                    Try
                        Select Case CInt(str1.Substring(4, 1))
                            Case 1
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 3 Then
                                    m_Lon0 = CDbl(array(0))
                                    m_LonX1 = CDbl(array(1))
                                    m_LonY1 = CDbl(array(2))
                                    m_LonPolynomials = True
                                End If

                            Case 2
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 6 Then
                                    m_Lon0 = CDbl(array(0))
                                    m_LonX1 = CDbl(array(1))
                                    m_LonY1 = CDbl(array(2))
                                    m_LonX2 = CDbl(array(3))
                                    m_LonX1Y1 = CDbl(array(4))
                                    m_LonY2 = CDbl(array(5))
                                    m_LonPolynomials = True
                                End If

                            Case 3
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 10 Then
                                    m_Lon0 = CDbl(array(0))
                                    m_LonX1 = CDbl(array(1))
                                    m_LonY1 = CDbl(array(2))
                                    m_LonX2 = CDbl(array(3))
                                    m_LonX1Y1 = CDbl(array(4))
                                    m_LonY2 = CDbl(array(5))
                                    m_LonX3 = CDbl(array(6))
                                    m_LonX2Y1 = CDbl(array(7))
                                    m_LonX1Y2 = CDbl(array(8))
                                    m_LonY3 = CDbl(array(9))
                                    m_LonPolynomials = True
                                End If

                        End Select
                    Catch
                        SetError("Header Error - PWX/, " & str1)
                        Return False
                    End Try

                ' Same layout as PWX/, but it fills the latitude coefficients.
                Case "PWY/"
                    Try
                        Select Case CInt(str1.Substring(4, 1))
                            Case 1
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 3 Then
                                    m_Lat0 = CDbl(array(0))
                                    m_LatX1 = CDbl(array(1))
                                    m_LatY1 = CDbl(array(2))
                                    m_LatPolynomials = True
                                End If

                            Case 2
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 6 Then
                                    m_Lat0 = CDbl(array(0))
                                    m_LatX1 = CDbl(array(1))
                                    m_LatY1 = CDbl(array(2))
                                    m_LatX2 = CDbl(array(3))
                                    m_LatX1Y1 = CDbl(array(4))
                                    m_LatY2 = CDbl(array(5))
                                    m_LatPolynomials = True
                                End If

                            Case 3
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 10 Then
                                    m_Lat0 = CDbl(array(0))
                                    m_LatX1 = CDbl(array(1))
                                    m_LatY1 = CDbl(array(2))
                                    m_LatX2 = CDbl(array(3))
                                    m_LatX1Y1 = CDbl(array(4))
                                    m_LatY2 = CDbl(array(5))
                                    m_LatX3 = CDbl(array(6))
                                    m_LatX2Y1 = CDbl(array(7))
                                    m_LatX1Y2 = CDbl(array(8))
                                    m_LatY3 = CDbl(array(9))
                                    m_LatPolynomials = True
                                End If

                        End Select
                    Catch
                        SetError("Header Error - PWY/, " & str1)
                        Return False
                    End Try

                ' Fields are point number (not used), X, Y, Lat, Lon, matching what
                ' GenerateHeaderReference writes.
                Case "REF/"
                    Try
                        Dim array() As String = str1.Substring(4).Split(New Char() {","c})
                        Dim data As New m_ReferenceData
                        data.X = CInt(array(1))
                        data.Y = CInt(array(2))
                        data.Lat = CDbl(array(3))
                        data.Lon = CDbl(array(4))
                        m_Reference.Add(data)
                    Catch
                        SetError("Header Error - REF/, " & str1)
                        Return False
                    End Try

                ' Fields are palette index, red, green, blue. An index outside the palette array
                ' raises an exception, which is caught and reported as a header error.
                Case "RGB/"
                    Try
                        Dim array() As String = str1.Substring(4).Split(New Char() {","c})
                        m_PixelColor(CInt(array(0))) = Drawing.Color.FromArgb(CInt(array(1)), CInt(array(2)), CInt(array(3)))
                        m_PixelColorArgb(CInt(array(0))) = m_PixelColor(CInt(array(0))).ToArgb()
                    Catch
                        SetError("Header Error - RGB/, " & str1)
                        Return False
                    End Try

                ' WPX/ gives pixel X from lat/lon with longitude terms listed first: constant,
                ' lon, lat, lon^2, lat*lon, lat^2, then lon^3, lat*lon^2, lat^2*lon, lat^3.
                Case "WPX/"
                    Try
                        Select Case CInt(str1.Substring(4, 1))
                            Case 1
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 3 Then
                                    m_X0 = CDbl(array(0))
                                    m_XLon1 = CDbl(array(1))
                                    m_XLat1 = CDbl(array(2))
                                    m_XPolynomials = True
                                End If

                            Case 2
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 6 Then
                                    m_X0 = CDbl(array(0))
                                    m_XLon1 = CDbl(array(1))
                                    m_XLat1 = CDbl(array(2))
                                    m_XLon2 = CDbl(array(3))
                                    m_XLat1Lon1 = CDbl(array(4))
                                    m_XLat2 = CDbl(array(5))
                                    m_XPolynomials = True
                                End If

                            Case 3
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 10 Then
                                    m_X0 = CDbl(array(0))
                                    m_XLon1 = CDbl(array(1))
                                    m_XLat1 = CDbl(array(2))
                                    m_XLon2 = CDbl(array(3))
                                    m_XLat1Lon1 = CDbl(array(4))
                                    m_XLat2 = CDbl(array(5))
                                    m_XLon3 = CDbl(array(6))
                                    m_XLat1Lon2 = CDbl(array(7))
                                    m_XLat2Lon1 = CDbl(array(8))
                                    m_XLat3 = CDbl(array(9))
                                    m_XPolynomials = True
                                End If

                        End Select
                    Catch
                        SetError("Header Error - WPX/, " & str1)
                        Return False
                    End Try

                ' Same layout as WPX/, but it fills the pixel-Y coefficients.
                Case "WPY/"
                    Try
                        Select Case CInt(str1.Substring(4, 1))
                            Case 1
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 3 Then
                                    m_Y0 = CDbl(array(0))
                                    m_YLon1 = CDbl(array(1))
                                    m_YLat1 = CDbl(array(2))
                                    m_YPolynomials = True
                                End If

                            Case 2
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count >= 6 Then
                                    m_Y0 = CDbl(array(0))
                                    m_YLon1 = CDbl(array(1))
                                    m_YLat1 = CDbl(array(2))
                                    m_YLon2 = CDbl(array(3))
                                    m_YLat1Lon1 = CDbl(array(4))
                                    m_YLat2 = CDbl(array(5))
                                    m_YPolynomials = True
                                End If

                            Case 3
                                Dim array() As String = str1.Substring(6).Split(New Char() {","c})
                                If array.Count = 10 Then
                                    m_Y0 = CDbl(array(0))
                                    m_YLon1 = CDbl(array(1))
                                    m_YLat1 = CDbl(array(2))
                                    m_YLon2 = CDbl(array(3))
                                    m_YLat1Lon1 = CDbl(array(4))
                                    m_YLat2 = CDbl(array(5))
                                    m_YLon3 = CDbl(array(6))
                                    m_YLat1Lon2 = CDbl(array(7))
                                    m_YLat2Lon1 = CDbl(array(8))
                                    m_YLat3 = CDbl(array(9))
                                    m_YPolynomials = True
                                End If

                        End Select
                    Catch
                        SetError("Header Error - WPY/, " & str1)
                        Return False
                    End Try

            End Select

        Next j

        Return True
    End Function
    ''' <summary>
    ''' Uses the same byte loop as ReadHeaderKap but parses each line as soon as it ends, with no
    ''' joining of continuation lines. It succeeds only on the 0x1A, 0 terminator, so reaching end
    ''' of file is an error.
    ''' </summary>
    Private Function ReadHeaderNos(ByRef headerList As List(Of String)) As Boolean
        Dim b As Integer
        Dim k As Integer
        Dim sb1 As New System.Text.StringBuilder
        Dim str1 As String = ""

        While m_Stream.Length > 0
            b = m_Stream.ReadByte()
            If b = -1 Then Exit While
            Select Case ChrW(b)
                Case ChrW(&H1A)
                    b = m_Stream.ReadByte()
                    If b = 0 Then
                        Return True
                    End If
                    SetError("Header Error - <^Z><Null>")
                    Return False

                Case ChrW(13)
                    'do nothing

                Case ChrW(10)
                    str1 = sb1.ToString
                    sb1.Length = 0
                    If Not IsNothing(headerList) Then
                        headerList.Add(str1)
                    End If
                    If str1.Length < 4 Then Continue While

                    Select Case str1.Substring(0, 4)
                        Case "NOS/"
                            k = str1.IndexOf("DU=")
                            If k <> -1 Then
                                Try
                                    Dim array() As String = str1.Substring(k + 3).Split(New Char() {","c})
                                    m_Resolution = CInt(array(0))
                                Catch
                                    SetError("Header Error - NOS/DU, " & str1)
                                    Return False
                                End Try
                            End If

                            k = str1.IndexOf("RA=")
                            If k <> -1 Then
                                Try
                                    Dim array() As String = str1.Substring(k + 3).Split(New Char() {","c})
                                    ' For NOS/ lines, the width and height are the third and
                                    ' fourth values after RA=.
                                    m_Width = CInt(array(2))
                                    m_Height = CInt(array(3))
                                    If m_Width <= 0 Or m_Height <= 0 Then
                                        SetError("Header Error - NOS/RA, " & str1)
                                        Return False
                                    End If
                                Catch
                                    SetError("Header Error - NOS/RA, " & str1)
                                    Return False
                                End Try
                            End If

                        Case "IFM/"
                            Try
                                m_PixelDepth = CInt(str1.Substring(4))
                                If m_PixelDepth < 0 Or m_PixelDepth >= m_PixelShift.Length Then
                                    SetError("Header Error - IFM/, " & str1)
                                    Return False
                                End If
                                m_PixelCount = CInt(2 ^ m_PixelDepth)
                            Catch
                                SetError("Header Error - IFM/, " & str1)
                                Return False
                            End Try

                        Case "RGB/"
                            Try
                                Dim array() As String = str1.Substring(4).Split(New Char() {","c})
                                m_PixelColor(CInt(array(0))) = Drawing.Color.FromArgb(CInt(array(1)), CInt(array(2)), CInt(array(3)))
                                m_PixelColorArgb(CInt(array(0))) = m_PixelColor(CInt(array(0))).ToArgb()
                            Catch
                                SetError("Header Error - RGB/, " & str1)
                                Return False
                            End Try

                    End Select


                Case Else
                    sb1.Append(Chr(b))
            End Select
        End While
        SetError("Header Error - EOF")
        Return False
    End Function
    ''' <summary>
    ''' Reads key=value lines from the GEO text file. The first value that fails to parse stops
    ''' reading and makes the result False. Reference points and polygon vertices are split on
    ''' single spaces.
    ''' </summary>
    Private Function ReadHeaderGeo(ByVal fileName As String, ByRef headerList As List(Of String)) As Boolean
        Dim k As Integer
        Dim str1 As String
        Dim reader As IO.StreamReader = Nothing

        Try
            ' The function name is the result variable. It starts as True and is cleared by any
            ' parse failure, including an exception while opening the file.
            ReadHeaderGeo = True

            reader = New IO.StreamReader(fileName, System.Text.Encoding.ASCII)
            Do While reader.EndOfStream = False

                str1 = reader.ReadLine
                If Not IsNothing(headerList) Then
                    headerList.Add(str1)
                End If
                k = str1.IndexOf("=")
                If k <> -1 Then
                    If "Name" = str1.Substring(0, k) Then
                        Try
                            m_Name = str1.Substring(k + 1)
                        Catch
                            ReadHeaderGeo = False
                            SetError("Header Error - Name, " & str1)
                            Exit Do
                        End Try
                    ElseIf "Projection" = str1.Substring(0, k) Then
                        Try
                            m_Projection = str1.Substring(k + 1)
                        Catch
                            ReadHeaderGeo = False
                            SetError("Header Error - Projection, " & str1)
                            Exit Do
                        End Try
                    ElseIf "Scale" = str1.Substring(0, k) Then
                        Try
                            m_Scale = CSng(str1.Substring(k + 1))
                        Catch
                            ReadHeaderGeo = False
                            SetError("Header Error - Scale, " & str1)
                            Exit Do
                        End Try
                    ElseIf "Depth Units" = str1.Substring(0, k) Then
                        Try
                            m_Depth = str1.Substring(k + 1)
                        Catch
                            ReadHeaderGeo = False
                            SetError("Header Error - Depth, " & str1)
                            Exit Do
                        End Try
                    ElseIf "Vertex" = str1.Substring(0, 6) Then
                        Try
                            Dim array() As String = str1.Substring(k + 1).Split(New Char() {" "c})
                            Dim data As New m_PolygonData
                            data.Lat = CDbl(array(0))
                            data.Lon = CDbl(array(1))
                            m_Polygon.Add(data)
                        Catch
                            ReadHeaderGeo = False
                            SetError("Header Error - Vertex, " & str1)
                            Exit Do
                        End Try
                    ElseIf "Point" = str1.Substring(0, 5) Then
                        Try
                            ' Point values are ordered lon, lat, y, x, which is the reverse of the
                            ' REF/ field order.
                            Dim array() As String = str1.Substring(k + 1).Split(New Char() {" "c})
                            Dim data As New m_ReferenceData
                            data.X = CInt(array(3))
                            data.Y = CInt(array(2))
                            data.Lat = CDbl(array(1))
                            data.Lon = CDbl(array(0))
                            m_Reference.Add(data)
                        Catch
                            ReadHeaderGeo = False
                            SetError("Header Error - Point, " & str1)
                            Exit Do
                        End Try
                    End If
                End If

            Loop
        Catch ex As Exception
            ReadHeaderGeo = False
            SetError(ex.Message)
        End Try

        If Not IsNothing(reader) Then
            reader.Close()
        End If
        Return ReadHeaderGeo
    End Function
    ''' <summary>
    ''' Decodes the whole image. The first byte must equal the pixel depth. Rows must appear in
    ''' order from 1, and each must fill exactly m_Width pixels before its zero terminator. Decoding
    ''' stops after row m_Height, so the trailing row index is never read here.
    ''' </summary>
    Private Function ReadDataChart() As Boolean
        Dim pixelColor As Integer
        Dim pixelCount As Integer
        Dim pixelIndex As Integer
        Dim x As Integer
        Dim yChart As Integer
        Dim yExpected As Integer

        pixelColor = m_Stream.ReadByte()
        If pixelColor <> m_PixelDepth Then
            SetError("Chart Error - PixelDepth, " _
                     & "Data=" & pixelColor _
                     & ", Depth=" & m_PixelDepth)
            Return False
        End If

        yExpected = 1
        While m_Stream.Length > 0
            pixelColor = m_Stream.ReadByte()
            yChart = pixelColor And 127
            While pixelColor >= 128
                pixelColor = m_Stream.ReadByte()
                yChart = 128 * yChart + (pixelColor And 127)
            End While
            If yChart <> yExpected Then
                SetError("Chart Error - Row out of order, " _
                        & "Row=" & yChart & ", Expected=" & yExpected)
                Return False
            End If

            If yChart > m_Height Then
                SetError("Chart Error - Row bigger than height, " _
                        & "Row=" & yChart _
                        & ", Height=" & m_Height)
                Return False
            End If

            x = 0
            While m_Stream.Length > 0
                pixelColor = m_Stream.ReadByte()
                If pixelColor = 0 Then
                    Exit While
                End If
                pixelIndex = (pixelColor And 127) \ m_PixelShift(m_PixelDepth)
                pixelCount = pixelColor And m_PixelMask(m_PixelDepth)
                While pixelColor >= 128
                    pixelColor = m_Stream.ReadByte()
                    pixelCount = 128 * pixelCount + (pixelColor And 127)
                End While
                pixelCount += 1
                x += pixelCount

                If x > m_Width Then
                    SetError("Chart Error - Column bigger than width, " _
                                & "Row=" & yChart & ", Col=" & x _
                                & ", Height=" & m_Height & ", Width=" & m_Width)
                    Return False
                End If

                ' A run of one pixel is set directly; longer runs are drawn as a line over 0-based
                ' columns x-pixelCount .. x-1. With x=10 after a run of 4, that covers columns
                ' 6..9.
                If pixelCount = 1 Then
                    m_Bitmap.SetPixel(x - 1, yChart - 1, m_PixelColor(pixelIndex))
                Else
                    m_Pen.Color = m_PixelColor(pixelIndex)
                    m_Graphics.DrawLine(m_Pen, x - pixelCount, yChart - 1, x - 1, yChart - 1)
                End If
            End While
            ' A row that ends short of the width is rejected, so every row fully covers the
            ' bitmap.
            If x <> m_Width Then
                SetError("Chart Error - Column not last Column, " _
                            & "Row=" & yChart & ", Col=" & x _
                            & ", Height=" & m_Height & ", Width=" & m_Width)
                Return False
            End If

            ' Returns True once row m_Height is done. Running out of rows earlier falls through to
            ' the EOF error.
            If yChart = m_Height Then
                Return True
            Else
                yExpected += 1
            End If
        End While

        SetError("Chart Error - EOF, " _
                & "Row=" & yChart & ", Col=" & x _
                & ", Height=" & m_Height & ", Width=" & m_Width)
        Return False
    End Function
    ''' <summary>
    ''' Evaluates the cubic pixel-to-geographic polynomials at (x, y); terms that were never set are
    ''' zero, so linear and quadratic fits use the same formula. The CPH/ longitude offset is
    ''' applied to the result.
    ''' </summary>
    Public Function GetLatLon(ByVal x As Integer, ByVal y As Integer, _
                              ByRef lat As Double, ByRef lon As Double) _
                              As Boolean

        If m_HeaderOk Then
            lat = m_Lat0 _
                  + m_LatX1 * x _
                  + m_LatY1 * y _
                  + m_LatX2 * x ^ 2 _
                  + m_LatX1Y1 * x * y _
                  + m_LatY2 * y ^ 2 _
                  + m_LatX3 * x ^ 3 _
                  + m_LatX2Y1 * x ^ 2 * y _
                  + m_LatX1Y2 * x * y ^ 2 _
                  + m_LatY3 * y ^ 3
            lon = m_Lon0 _
                  + m_LonX1 * x _
                  + m_LonY1 * y _
                  + m_LonX2 * x ^ 2 _
                  + m_LonX1Y1 * x * y _
                  + m_LonY2 * y ^ 2 _
                  + m_LonX3 * x ^ 3 _
                  + m_LonX2Y1 * x ^ 2 * y _
                  + m_LonX1Y2 * x * y ^ 2 _
                  + m_LonY3 * y ^ 3
            If m_LonOffset <> 0 Then
                If lon < 0 Then
                    lon = lon + m_LonOffset
                Else
                    lon = lon - m_LonOffset
                End If
            End If
            Return True
        Else
            SetError("Header Not Defined")
            Return False
        End If
    End Function
    ''' <summary>
    ''' Applies the longitude offset to the input first, then evaluates the cubic
    ''' geographic-to-pixel polynomials. The result is fractional pixels.
    ''' </summary>
    Public Function GetXY(ByVal lat As Double, ByVal lon As Double, _
                          ByRef x As Double, ByRef y As Double) _
                          As Boolean

        If m_HeaderOk Then
            If m_LonOffset <> 0 Then
                If lon < 0 Then
                    lon += m_LonOffset
                Else
                    lon -= m_LonOffset
                End If
            End If

            x = m_X0 + m_XLat1 * lat _
                + m_XLon1 * lon _
                + m_XLat2 * lat ^ 2 _
                + m_XLat1Lon1 * lat * lon _
                + m_XLon2 * lon ^ 2 _
                + m_XLat3 * lat ^ 3 _
                + m_XLat2Lon1 * lat ^ 2 * lon _
                + m_XLat1Lon2 * lat * lon ^ 2 _
                + m_XLon3 * lon ^ 3
            y = m_Y0 + m_YLat1 * lat _
                + m_YLon1 * lon _
                + m_YLat2 * lat ^ 2 _
                + m_YLat1Lon1 * lat * lon _
                + m_YLon2 * lon ^ 2 _
                + m_YLat3 * lat ^ 3 _
                + m_YLat2Lon1 * lat ^ 2 * lon _
                + m_YLat1Lon2 * lat * lon ^ 2 _
                + m_YLon3 * lon ^ 3
            Return True
        Else
            SetError("Header Not Defined")
            Return False
        End If
    End Function
    ''' <summary>
    ''' Rounds the Double result with CInt, which rounds halves to even, so 10.5 gives 10 and 11.5
    ''' gives 12.
    ''' </summary>
    Public Function GetXY(ByVal lat As Double, ByVal lon As Double, _
                          ByRef x As Integer, ByRef y As Integer) _
                          As Boolean

        Dim dx As Double
        Dim dy As Double

        If Not GetXY(lat, lon, dx, dy) Then
            Return False
        End If
        x = CInt(dx)
        y = CInt(dy)

        Return True
    End Function
    ''' <summary>
    ''' Interpolates linearly between the geographic positions of the window's top-left and
    ''' bottom-right corners across the output size. At y=240 of a 480-row output, the fraction is
    ''' 240/479. Any curvature of the polynomials inside the window is ignored.
    ''' </summary>
    Public Function RegionGetLatLon(ByVal x As Integer, ByVal y As Integer, _
                              ByRef lat As Double, ByRef lon As Double) _
                              As Boolean
        Dim latMin As Double
        Dim lonMin As Double
        Dim latMax As Double
        Dim lonMax As Double

        If m_RegionOk Then
            GetLatLon(m_RegionXMin, m_RegionYMin, latMin, lonMin)
            GetLatLon(m_RegionXMax, m_RegionYMax, latMax, lonMax)

            lat = latMin + y * (latMax - latMin) / (m_RegionHeight - 1)
            lon = lonMin + x * (lonMax - lonMin) / (m_RegionWidth - 1)
            Return True
        Else
            SetError("Region Not Defined")
            Return False
        End If
    End Function
    ''' <summary>
    ''' Solves the N-by-N system A*x = B by Gaussian elimination with partial pivoting. A is
    ''' column-major and 1-based, with row i, column j at A(i + N*(j-1)). The solution replaces
    ''' B(1..N), A is destroyed, and Ks becomes 1 when a pivot is zero.
    ''' </summary>
    Private Sub SIMQ(ByRef A() As Double, ByRef B() As Double, ByVal N As Integer, ByRef Ks As Integer)
        Dim Akk, Save As Double
        Dim i, j, JK, IJ, IK, IP, K, KK, KK1, KY, L, NN, NJ, NK, NY, C1 As Integer

        Const C As Double = 0
        Ks = 0
        NJ = 0 - N

        For K = 1 To N
            NJ = NJ + N + 1
            Akk = 0
            JK = NJ - K
            ' Picks the entry of largest magnitude in column K among rows K..N as the pivot; C1 is
            ' its row.
            For j = K To N
                IK = JK + j
                If Math.Abs(Akk) >= Math.Abs(A(IK)) Then GoTo Statement_4
                Akk = A(IK)
                C1 = j
Statement_4:
            Next j

            ' The tolerance C is zero, so only an exactly zero pivot is reported as singular.
            If Math.Abs(Akk) <= C Then
                Ks = 1
                Exit Sub
            End If
            IK = K + N * (K - 2)
            JK = C1 - K

            ' Swaps row K with the pivot row over columns K..N and divides the pivot row by the
            ' pivot. The same swap and scale are applied to B.
            For j = K To N
                IK = IK + N
                IJ = IK + JK
                Save = A(IK)
                A(IK) = A(IJ)
                A(IJ) = Save
                A(IK) = A(IK) / Akk
            Next j
            Save = B(C1)
            B(C1) = B(K)
            B(K) = Save / Akk
            If K = N Then Exit For

            KK1 = K + 1
            NK = N * (K - 1)
            ' Subtracts multiples of the normalised pivot row from every row below it, clearing
            ' column K.
            For L = KK1 To N
                NY = NK + L
                JK = K - L
                For IP = KK1 To N
                    NN = N * (IP - 1) + L
                    KY = NN + JK
                    A(NN) = A(NN) - A(NY) * A(KY)
                Next IP
                B(L) = B(L) - B(K) * A(NY)
            Next L
        Next K

        ' Back substitution from the last unknown upward, leaving the solution in B.
        KY = N - 1
        KK = N * N
        For i = 1 To KY
            IK = KK - i
            IJ = N - i
            L = N
            For j = 1 To i
                B(IJ) = B(IJ) - A(IK) * B(L)
                IK = IK - N
                L = L - 1
            Next j
        Next i

    End Sub
    ''' <summary>
    ''' Fills the 3x3 normal matrix for v = c0 + c1*x + c2*y; each row comes from multiplying the
    ''' model by 1, x or y and summing. The matrix is symmetric, so its column-major layout matches
    ''' its row-major one.
    ''' </summary>
    Private Sub ReadHeaderLatLon3Set(ByRef a() As Double, ByVal count As Double, _
                                     ByVal sumX As Double, ByVal sumXY As Double, _
                                     ByVal sumX2 As Double, ByVal sumY As Double, _
                                     ByVal sumY2 As Double)
        a(1) = count
        a(2) = sumX
        a(3) = sumY
        a(4) = sumX
        a(5) = sumX2
        a(6) = sumXY
        a(7) = sumY
        a(8) = sumXY
        a(9) = sumY2
    End Sub
    ''' <summary>
    ''' Fills the 5x5 normal matrix for the terms 1, x, x^2, y, y^2 in column-major order. Column 2,
    ''' for example, holds the sums of x, x^2, x^3, xy and xy^2.
    ''' </summary>
    Private Sub ReadHeaderLatLon5Set(ByRef a() As Double, ByVal count As Double, _
                                     ByVal sumX As Double, ByVal sumXY As Double, ByVal sumXY2 As Double, _
                                     ByVal sumX2 As Double, ByVal sumX2Y As Double, ByVal sumX2Y2 As Double, _
                                     ByVal sumX3 As Double, ByVal sumX4 As Double, _
                                     ByVal sumY As Double, ByVal sumY2 As Double, ByVal sumY3 As Double, _
                                     ByVal sumY4 As Double)
        a(1) = count
        a(2) = sumX
        a(3) = sumX2
        a(4) = sumY
        a(5) = sumY2
        a(6) = sumX
        a(7) = sumX2
        a(8) = sumX3
        a(9) = sumXY
        a(10) = sumXY2
        a(11) = sumX2
        a(12) = sumX3
        a(13) = sumX4
        a(14) = sumX2Y
        a(15) = sumX2Y2
        a(16) = sumY
        a(17) = sumXY
        a(18) = sumX2Y
        a(19) = sumY2
        a(20) = sumY3
        a(21) = sumY2
        a(22) = sumXY2
        a(23) = sumX2Y2
        a(24) = sumY3
        a(25) = sumY4
    End Sub

    ''' <summary>
    ''' Shows a folder picker that starts at directoryName. The path is updated only when the user
    ''' confirms.
    ''' </summary>
    Public Function OpenDirectoyDialog(ByRef directoryName As String) As DialogResult
        Dim dialog As New FolderBrowserDialog
        With dialog
            .SelectedPath = directoryName
            OpenDirectoyDialog = .ShowDialog()
            If OpenDirectoyDialog = Windows.Forms.DialogResult.OK Then
                directoryName = .SelectedPath
            End If
        End With
    End Function

    ''' <summary>
    ''' Starts the picker in the folder part of fileName, everything before the last backslash, and
    ''' filters for KAP and NOS files. fileName changes only on OK.
    ''' </summary>
    Public Function OpenFileDialog(ByRef fileName As String) As DialogResult
        Dim dialog As New OpenFileDialog
        With dialog
            Dim i As Integer = fileName.LastIndexOf("\")
            If i <> -1 Then
                .InitialDirectory = fileName.Substring(0, i)
            End If
            .FileName = fileName
            .Filter = "Chart files|*.KAP;*.NOS|" _
                      & "All files|**"
            OpenFileDialog = .ShowDialog()
            If OpenFileDialog = Windows.Forms.DialogResult.OK Then
                fileName = .FileName
            End If
        End With
    End Function

    ''' <summary>
    ''' Walks the tree depth-first, visiting subdirectories before files, and reads the header of
    ''' every KAP or NOS file into the catalog. The first header that fails stops the whole scan
    ''' with False, keeping the entries added so far. It reuses this instance's state, so the last
    ''' chart read stays loaded with its stream closed.
    ''' </summary>
    Public Function OpenCharts(ByVal directoryName As String, ByRef chartList As List(Of String)) As Boolean
        For Each s In My.Computer.FileSystem.GetDirectories(directoryName)
            OpenCharts(s, chartList)
        Next s

        Dim fileNames = My.Computer.FileSystem.GetFiles(directoryName)
        For Each fileName In fileNames
            Dim chartType As String = fileName.Substring(fileName.Length - 3).ToUpper()
            If chartType = "KAP" Or chartType = "NOS" Then
                ' chartList, if given, receives each file name followed by either summary lines or
                ' the error message.
                If Not IsNothing(chartList) Then
                    chartList.Add(fileName)
                End If
                If ReadHeader(fileName, Nothing) Then
                    Dim chartInfo As m_ChartInfo
                    chartInfo.File = fileName
                    chartInfo.Height = m_Height
                    chartInfo.LatMax = m_LatMax
                    chartInfo.LatMin = m_LatMin
                    chartInfo.LonMax = m_LonMax
                    chartInfo.LonMin = m_LonMin
                    chartInfo.Name = m_Name
                    chartInfo.Scale = m_Scale
                    chartInfo.Width = m_Width
                    m_ChartInfoList.Add(chartInfo)
                    If Not IsNothing(chartList) Then
                        chartList.Add("Name=" & m_Name)
                        chartList.Add("Width=" & m_Width & ", Height=" & m_Height)
                        chartList.Add("Lat=" & m_LatMin & ", " & m_LatMax)
                        chartList.Add("Lon=" & m_LonMin & ", " & m_LonMax)
                        chartList.Add("Scale=" & m_Scale)
                        chartList.Add("")
                    End If
                Else
                    If Not IsNothing(chartList) Then
                        chartList.Add(m_Error)
                    End If
                    Close()
                    Return False
                End If
                Close()
            End If
        Next fileName

        Return True
    End Function

    Public Function GetChartsCount() As Integer
        Return m_ChartInfoList.Count
    End Function

    ''' <summary>
    ''' Type 0 uses the latitude span over the image height, and type 1 the longitude span scaled by
    ''' the cosine of the mid latitude over the width. Both convert degrees to a length with fixed
    ''' constants and divide by the pixel size expressed in m_Resolution units. Any other type
    ''' returns 0.
    ''' </summary>
    Public Function GetScaleComputed(ByVal type As Integer) As Double
        Select Case type
            Case 0  'Height
                Return 60 * (m_LatMax - m_LatMin) * 6076.1 * 12 _
                             / (m_Height / m_Resolution)
            Case 1  'Width
                Return 60 * (m_LonMax - m_LonMin) * 6076.1 * 12 _
                             * Math.Abs(Math.Cos(Math.PI / 180 * (m_LatMax + m_LatMin) / 2)) _
                             / (m_Width / m_Resolution)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Writes each non-empty line as single bytes ending in CR LF, then the 0x1A, 0 terminator that
    ''' ReadHeaderKap stops on. OpenWrite must have been called first.
    ''' </summary>
    Public Function WriteHeaderKap(ByVal headerList() As String) As Boolean
        Dim line As String
        Dim i As Integer

        Try
            For Each line In headerList
                If line.Length <> 0 Then
                    For i = 0 To line.Length - 1
                        WriteByte(Asc(line(i)))
                    Next i
                    WriteByte(13)
                    WriteByte(10)
                End If
            Next line
            WriteByte(26)
            WriteByte(0)
        Catch ex As Exception
            SetError("WriteHeaderKap Error " & ex.Message)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Writes the depth byte, then one record per bitmap row: its 1-based row number, its runs, and
    ''' a zero byte. The start offset of each row is recorded, and these offsets are written as a
    ''' table of 4-byte big-endian values followed by the table's own offset. That is the layout
    ''' ReadDataRegion follows backwards from the end of the file.
    ''' </summary>
    Public Function WriteDataKap() As Boolean
        Dim argb As Integer
        Dim indexList As New List(Of Long)
        Dim indexRef As Long
        Dim origin As Long
        Dim x As Integer
        Dim y As Integer
        Dim xRunEnd As Integer

        WriteByte(m_PixelDepth)
        For y = 0 To m_Bitmap.Height - 1
            indexList.Add(m_Stream.Position)
            WriteCompressedNumber(y + 1)
            For x = 0 To m_Bitmap.Width - 1
                argb = m_Bitmap.GetPixel(x, y).ToArgb()
                ' Scans right until the colour changes. If the run reaches the edge, the For
                ' leaves xRunEnd at Width, so the decrement gives the last column; for the final
                ' column alone, the loop body never runs and xRunEnd returns to x.
                For xRunEnd = x + 1 To m_Bitmap.Width - 1
                    If argb <> m_Bitmap.GetPixel(xRunEnd, y).ToArgb() Then Exit For
                Next xRunEnd
                xRunEnd -= 1
                WriteCompressedPixelCount(argb, xRunEnd - x + 1)
                ' Moving the loop variable to the run's end makes the Next step to the first pixel
                ' after the run.
                x = xRunEnd
            Next x
            WriteByte(0)
        Next y

        origin = m_Stream.Position
        For Each indexRef In indexList
            WriteInteger(indexRef)
        Next indexRef
        WriteInteger(origin)

        Return True
    End Function
    Public Function CloseWrite() As Boolean
        If Not IsNothing(m_Stream) Then
            m_Stream.Close()
            m_Stream.Dispose()
            m_Stream = Nothing
        End If

        Return True
    End Function
    ''' <summary>
    ''' Emits the value as four big-endian bytes, so 258 is written as 0, 0, 1, 2.
    ''' </summary>
    Private Sub WriteInteger(ByVal number As Integer)
        WriteByte((number And &HFF000000) \ 16777216)
        WriteByte((number And &HFF0000) \ 65536)
        WriteByte((number And &HFF00) \ 256)
        WriteByte(number And &HFF)
    End Sub
    ''' <summary>
    ''' Encodes a run as colour index and count-1. If the count fits in the 7-depth low bits, one
    ''' byte holds both. Depth 4, index 6, run 6 gives 6*8+5 = 53. For a run of 100, count 99 needs
    ''' 7 bits: the first byte is 48 + 0 + 128 = 176, followed by byte 99, and decoding gives
    ''' 0*128+99+1 = 100.
    ''' </summary>
    Private Sub WriteCompressedPixelCount(ByVal argb As Integer, ByVal count As Integer)
        Dim i As Integer
        Dim pc As Integer
        Dim pn As Integer

        pc = PixelColorArgbIndex(argb)
        count -= 1

        pn = Log2(count)
        If pn + m_PixelDepth <= 7 Then
            WriteByte(pc * m_PixelShift(m_PixelDepth) + count)
        Else
            i = (pn + m_PixelDepth) \ 7
            pn = 2 ^ (7 * i)
            WriteByte(pc * m_PixelShift(m_PixelDepth) + count \ pn + 128)
            WriteCompressedNumber(count And (pn - 1), i)
        End If
    End Sub
    ''' <summary>
    ''' Searches palette entries 1..m_PixelCount for an exact ARGB match; index 0 is never returned.
    ''' A colour not in the palette gives -1.
    ''' </summary>
    Private Function PixelColorArgbIndex(ByVal argb As Integer) As Integer
        For i As Integer = 1 To m_PixelCount
            If m_PixelColorArgb(i) = argb Then
                Return i
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Creates the file, truncating any existing one, with the same error reporting as OpenRead.
    ''' </summary>
    Public Function OpenWrite(ByVal fileName As String) As Boolean
        Try
            m_Stream = New IO.FileStream(fileName, IO.FileMode.Create, IO.FileAccess.Write)
        Catch ex As Exception
            SetError("OpenWrite Error " & ex.Message)
            Return False
        End Try

        Return True
    End Function
    Private Sub WriteByte(ByVal number As Integer)
        m_Stream.WriteByte(number)
    End Sub
    ''' <summary>
    ''' Writes a number in base 128, most significant group first, setting the high bit on every
    ''' byte except the last. By default the byte count is the bit length rounded up to sevens: 133
    ''' has 8 bits, so two bytes, 129 then 5, which ReadDataRegion reads back as 133.
    ''' </summary>
    Private Sub WriteCompressedNumber(ByVal number As Integer, Optional ByVal i As Integer = 0)
        Dim p As Integer

        If i = 0 Then i = (Log2(number) + 6) \ 7
        While i > 1
            i -= 1
            p = 2 ^ (7 * i)
            WriteByte(number \ p + 128)
            number = number And (p - 1)
        End While

        WriteByte(number)
    End Sub
    ''' <summary>
    ''' Returns the number of bits needed to hold number, with a minimum of 1: values 0 and 1 give
    ''' 1, 5 gives 3, and 99 gives 7.
    ''' </summary>
    Private Function Log2(ByVal number As Integer) As Integer
        Dim p As Integer = 2
        For i As Integer = 1 To 30
            If number < p Then
                Return i
            End If
            p *= 2
        Next i
    End Function
    ''' <summary>
    ''' Compares the top and bottom edges of the chart. The first value is the ratio of the
    ''' longitude span across the top to the span across the bottom, and the second is the ratio of
    ''' the cosines of the top-left and bottom-left latitudes. When both edges span the same
    ''' longitude, the first value is 1.
    ''' </summary>
    Public Function GetProjectionComputed() As String
        Dim lat00 As Double
        Dim lat10 As Double
        Dim lat01 As Double
        Dim lat11 As Double
        Dim lon00 As Double
        Dim lon10 As Double
        Dim lon01 As Double
        Dim lon11 As Double

        GetLatLon(1, 1, lat00, lon00)
        GetLatLon(m_Width, 1, lat10, lon10)
        GetLatLon(1, m_Height, lat01, lon01)
        GetLatLon(m_Width, m_Height, lat11, lon11)

        Dim xScale As Double = (lon00 - lon10) / (lon01 - lon11)
        Dim yScale As Double = Math.Cos(lat00 * Math.PI / 180) / Math.Cos(lat01 * Math.PI / 180)

        GetProjectionComputed = CSng(xScale) & ", " & CSng(yScale)
    End Function

    ''' <summary>
    ''' Builds REF/ lines numbered from 1 in the X, Y, Lat, Lon order that ReadHeaderKap parses.
    ''' </summary>
    Public Function GenerateHeaderReference() As String
        Dim line As String = ""
        For i As Integer = 0 To m_Reference.Count - 1
            With m_Reference(i)
                line &= "REF/" & i + 1 & "," & .X & "," & .Y & "," & .Lat & "," & .Lon & Chr(13) & Chr(10)
            End With
        Next i

        Return line
    End Function
    ''' <summary>
    ''' Clears all four flags so that ReadHeaderLatLon refits every family from the reference
    ''' points, replacing the loaded coefficients and the RMS values. Each family is written as
    ''' degree 1 when its quadratic terms are zero; otherwise it is written as degree 2, with the
    ''' second line indented so that ReadHeaderKap joins it as a continuation line.
    ''' </summary>
    Public Function GenerateHeaderPolynomial() As String
        Dim line As String = ""
        m_LatPolynomials = False
        m_LonPolynomials = False
        m_XPolynomials = False
        m_YPolynomials = False

        If ReadHeaderLatLon() Then
            If m_LonX2 = 0 And m_LonX1Y1 = 0 And m_LonY2 = 0 Then
                line &= "PWX/1," & m_Lon0 & "," & m_LonX1 & "," & m_LonY1 & Chr(13) & Chr(10)
            Else
                line &= "PWX/2," & m_Lon0 & "," & m_LonX1 & "," & m_LonY1 & Chr(13) & Chr(10)
                line &= "    " & m_LonX2 & "," & m_LonX1Y1 & "," & m_LonY2 & Chr(13) & Chr(10)
            End If

            If m_LatX2 = 0 And m_LatX1Y1 = 0 And m_LatY2 = 0 Then
                line &= "PWY/1," & m_Lat0 & "," & m_LatX1 & "," & m_LatY1 & Chr(13) & Chr(10)
            Else
                line &= "PWY/2," & m_Lat0 & "," & m_LatX1 & "," & m_LatY1 & Chr(13) & Chr(10)
                line &= "    " & m_LatX2 & "," & m_LatX1Y1 & "," & m_LatY2 & Chr(13) & Chr(10)
            End If

            If m_XLon2 = 0 And m_XLat1Lon1 = 0 And m_XLat2 = 0 Then
                line &= "WPX/1," & m_X0 & "," & m_XLon1 & "," & m_XLat1 & Chr(13) & Chr(10)
            Else
                line &= "WPX/2," & m_X0 & "," & m_XLon1 & "," & m_XLat1 & Chr(13) & Chr(10)
                line &= "    " & m_XLon2 & "," & m_XLat1Lon1 & "," & m_XLat2 & Chr(13) & Chr(10)
            End If

            If m_YLon2 = 0 And m_YLat1Lon1 = 0 And m_YLat2 = 0 Then
                line &= "WPY/1," & m_Y0 & "," & m_YLon1 & "," & m_YLat1 & Chr(13) & Chr(10)
            Else
                line &= "WPY/2," & m_Y0 & "," & m_YLon1 & "," & m_YLat1 & Chr(13) & Chr(10)
                line &= "    " & m_YLon2 & "," & m_YLat1Lon1 & "," & m_YLat2 & Chr(13) & Chr(10)
            End If

            ' Lower-cases the exponent letter that number formatting can produce, such as 1.5E-05
            ' becoming 1.5e-05.
            line = line.Replace("E", "e")
        End If

        Return line
    End Function
    ''' <summary>
    ''' Builds PLY/ lines numbered from 1 with lat and lon, the fields that ReadHeaderKap reads
    ''' back.
    ''' </summary>
    Public Function GenerateHeaderPolygon() As String
        Dim line As String = ""
        For i As Integer = 0 To m_Polygon.Count - 1
            With m_Polygon(i)
                line &= "PLY/" & i + 1 & "," & .Lat & "," & .Lon & Chr(13) & Chr(10)
            End With
        Next i

        Return line
    End Function

End Class
