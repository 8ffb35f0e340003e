' Plain stand-in for srtm2osm.exe, a Windows program no registry serves (it made OSM contour files
' from SRTM elevation data). MAPC2MAPC (srtmimg, imgtosql.vb) runs it as
'   srtm2osm -bounds1 south west north east -o "out.osm" -d "cache folder"
' and then hands out.osm to srtm2plt. This is not an elevation engine: it writes the contours of a
' made-up round hill in the middle of the bounds (100, 200 and 300 m), in the OSM XML layout
' srtm2plt reads (nodes; ways of nd refs with contour=elevation and ele tags). Windows paths ("\")
' are read as Linux ones ("/").
Imports System.Globalization

Module Program

    Function Main(ByVal args() As String) As Integer
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Dim s, w, n, e As Double
        Dim outfile As String = "", cache As String = ""
        Dim gotbounds As Boolean = False
        For i As Integer = 0 To args.Length - 1
            If args(i) = "-bounds1" AndAlso i + 4 < args.Length Then
                s = Double.Parse(args(i + 1), inv) : w = Double.Parse(args(i + 2), inv)
                n = Double.Parse(args(i + 3), inv) : e = Double.Parse(args(i + 4), inv)
                gotbounds = True
            ElseIf args(i) = "-o" AndAlso i + 1 < args.Length Then
                outfile = args(i + 1).Replace("\", "/")
            ElseIf args(i) = "-d" AndAlso i + 1 < args.Length Then
                cache = args(i + 1).Replace("\", "/")
            End If
        Next
        If Not gotbounds Or outfile = "" Then
            Console.Error.WriteLine("usage: srtm2osm -bounds1 south west north east -o out.osm [-d cachefolder]")
            Return 1
        End If
        If cache <> "" Then Directory.CreateDirectory(cache)

        Dim clat As Double = (s + n) / 2, clon As Double = (w + e) / 2
        Dim nodes As New List(Of String), ways As New List(Of String)
        Dim id As Integer = 0
        For ring As Integer = 1 To 3
            ' Each ring is closed: its first node is referred to again at the end.
            Dim frac As Double = 0.15 * (4 - ring)
            Dim first As Integer = id + 1
            Dim way As New Text.StringBuilder()
            way.AppendLine("  <way id=""" & ring & """>")
            For k As Integer = 0 To 23
                id += 1
                Dim a As Double = k * Math.PI / 12
                Dim lat As Double = clat + frac * (n - s) * Math.Sin(a)
                Dim lon As Double = clon + frac * (e - w) * Math.Cos(a)
                nodes.Add("  <node id=""" & id & """ lat=""" & lat.ToString("0.0000000", inv) & """ lon=""" & lon.ToString("0.0000000", inv) & """/>")
                way.AppendLine("    <nd ref=""" & id & """/>")
            Next
            way.AppendLine("    <nd ref=""" & first & """/>")
            way.AppendLine("    <tag k=""ele"" v=""" & (ring * 100) & """/>")
            way.AppendLine("    <tag k=""contour"" v=""elevation""/>")
            way.Append("  </way>")
            ways.Add(way.ToString())
        Next

        Using f As New StreamWriter(outfile, False)
            f.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            f.WriteLine("<osm version=""0.6"" generator=""srtm2osm stand-in"">")
            f.WriteLine("  <bounds minlat=""" & s.ToString(inv) & """ minlon=""" & w.ToString(inv) & """ maxlat=""" & n.ToString(inv) & """ maxlon=""" & e.ToString(inv) & """/>")
            For Each l As String In nodes
                f.WriteLine(l)
            Next
            For Each l As String In ways
                f.WriteLine(l)
            Next
            f.WriteLine("</osm>")
        End Using
        Console.WriteLine("Written " & outfile)
        Return 0
    End Function

End Module
