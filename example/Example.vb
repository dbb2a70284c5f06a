' Renders the most detailed chart of a folder around a position to a PNG:
'   Example.exe FOLDER LAT LON RANGE OUTPUT.png
Module Example
    ''' <summary>
    ''' Takes five arguments (folder, latitude, longitude, range, output path) and returns 0 on
    ''' success or 1 after printing the chart's error; missing arguments are not checked and would
    ''' fail at the first args index.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim chart As New RasterChart
        Dim chartList As New List(Of String)
        Dim changeRequired As Boolean
        Dim view As New Drawing.Bitmap(640, 480)
        Dim lat As Double
        Dim lon As Double

        ' The list is printed before ok is tested, so the lines OpenCharts gathered are shown even
        ' when opening fails.
        Dim ok As Boolean = chart.OpenCharts(args(0), chartList)
        For Each line In chartList
            Console.WriteLine(line)
        Next line
        ' The 640 and 480 passed here must match the bitmap made above, because RegionGetFromFile
        ' then draws the chosen chart's region into that bitmap.
        If ok Then ok = chart.RegionSet(CDbl(args(1)), CDbl(args(2)), CSng(args(3)), 640, 480, False, changeRequired)
        If ok Then ok = chart.RegionGetFromFile(view)
        If Not ok Then
            Console.WriteLine(chart.m_Error)
            Return 1
        End If

        view.Save(args(4), Drawing.Imaging.ImageFormat.Png)
        Console.WriteLine("Chart: " & chart.m_Name)
        ' 639 and 479 are the last pixel indices of the 640 by 480 view, so these two calls give
        ' its outer corners.
        chart.RegionGetLatLon(0, 0, lat, lon)
        Console.WriteLine("Top left: " & lat & ", " & lon)
        chart.RegionGetLatLon(639, 479, lat, lon)
        Console.WriteLine("Bottom right: " & lat & ", " & lon)
        chart.Close()
        Return 0
    End Function
End Module
