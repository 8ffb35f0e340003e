Imports Ionic.Zip

' Batch directives -g and -jnx: a calibrated map written as a Garmin custom map (KMZ) or a
' Garmin BirdsEye raster (JNX) beside it.
Public Class GarminBatchTests

    ' The map given with its absolute path, as Batchbuilder writes it.
    <Fact>
    Public Sub KmzHoldsTheMapTileWithItsBounds()
        Dim dir As String = NewDir()
        MakeMap(dir, "test", 400, 300, 52.0, -2.0, 51.5, -1.0)
        RunProgram(dir, Path.Combine(dir, "test.map"), "-g")
        Dim kml As String = Nothing
        Dim jpgs As Integer = 0
        Dim jpg As String = Path.Combine(dir, "tile.jpg"), jpgname As String = ""
        Using z As ZipFile = ZipFile.Read(Path.Combine(dir, "test.kmz"))
            For Each en As ZipEntry In z
                If en.FileName = "doc.kml" Then
                    Using r As New StreamReader(en.OpenReader())
                        kml = r.ReadToEnd()
                    End Using
                ElseIf en.FileName.EndsWith(".jpg") Then
                    jpgs += 1
                    jpgname = en.FileName
                    Using f As FileStream = File.Create(jpg)
                        en.Extract(f)
                    End Using
                End If
            Next
        End Using
        Assert.Equal(1, jpgs)
        ' The overlay shows that tile, warped to latitude/longitude: 401 pixels across.
        Assert.Equal(jpgname, XElement.Parse(kml).Descendants().First(Function(e) e.Name.LocalName = "href").Value)
        Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_JPEG, jpg)
        Assert.InRange(CInt(FreeImage.GetWidth(dib)), 399, 402)
        FreeImage.Unload(dib)
        Dim box As XElement = XElement.Parse(kml).Descendants().First(Function(e) e.Name.LocalName = "LatLonBox")
        Dim v = Function(n As String) Double.Parse(box.Elements().First(Function(e) e.Name.LocalName = n).Value, Globalization.CultureInfo.InvariantCulture)
        Assert.Equal(52.0, v("north"), 2)
        Assert.Equal(51.5, v("south"), 2)
        Assert.Equal(-2.0, v("west"), 2)
        Assert.Equal(-1.0, v("east"), 2)
    End Sub

    ' A rubber-sheet map (a fifth point, rubber sheeting on, no reprojection) still goes to KMZ
    ' from the batch line, which asks nothing.
    <Fact>
    Public Sub RubberSheetMapBecomesKmzUnasked()
        Dim dir As String = NewDir()
        MakeMap(dir, "test", 400, 300, 52.0, -2.0, 51.5, -1.0)
        Dim map As String = Path.Combine(dir, "test.map")
        File.WriteAllText(map, File.ReadAllText(map).Replace("Point05,xy,     ,     ,in, deg,    ,        ,N,    ,        ,W",
                                                             "Point05,xy,  200,  150,in, deg,  51,45.000000,N,   1,30.000000,W"))
        Directory.CreateDirectory(Path.Combine(dir, "home", ".local", "share"))
        File.WriteAllLines(Path.Combine(dir, "home", ".local", "share", "mapc2mapc.ini"), {"fillosm=false", "RubberSheeting=True", "KMZReproject=False"})
        Using p As Process = Process.Start(ProgramStart(dir, {map, "-g"}))
            p.StandardOutput.ReadToEndAsync() : p.StandardError.ReadToEndAsync()
            Dim ended As Boolean = p.WaitForExit(60000)
            If Not ended Then p.Kill()
            Assert.True(ended, "the run waits on a question")
        End Using
        Assert.True(File.Exists(Path.Combine(dir, "test.kmz")))
    End Sub

    ' JNX: header bounds (north, east, south, west as 180/2^31 units), one level, and its tile
    ' table: one 400 x 300 JPEG stored without its first marker. -jnx runs as registered, so the
    ' tile has none of the crosses an unregistered copy stamps on the map (red and white where the
    ' map has blue 128).
    <Fact>
    Public Sub JnxHoldsTheBoundsAndTheTile()
        Dim dir As String = NewDir()
        MakeMap(dir, "test", 400, 300, 45.5, 10.0, 45.0, 11.0)
        RunProgram(dir, "test.map", "-jnx")
        Dim b() As Byte = File.ReadAllBytes(Path.Combine(dir, "test.jnx"))
        Dim i = Function(o As Integer) BitConverter.ToInt32(b, o)
        Dim deg = Function(o As Integer) i(o) * 180.0 / Integer.MaxValue
        Assert.Equal(3, i(0))
        ' A .map's points are taken as spanning one pixel more, so east and south lie a pixel out.
        Assert.Equal(45.5, deg(8), 0.0001)
        Assert.Equal(11.0, deg(12), 0.006)
        Assert.Equal(45.0, deg(16), 0.004)
        Assert.Equal(10.0, deg(20), 0.0001)
        Assert.Equal(1, i(24))
        Assert.Equal(1, i(48))
        Dim t As Integer = i(52)
        Assert.Equal({i(8), i(12), i(16), i(20)}, {i(t), i(t + 4), i(t + 8), i(t + 12)})
        Assert.Equal({400, 300}, {CInt(BitConverter.ToUInt16(b, t + 16)), CInt(BitConverter.ToUInt16(b, t + 18))})
        Dim jpg As String = Path.Combine(dir, "tile.jpg")
        File.WriteAllBytes(jpg, New Byte() {&HFF, &HD8}.Concat(b.Skip(i(t + 24)).Take(i(t + 20))).ToArray())
        Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_JPEG, jpg)
        Assert.Equal({400UI, 300UI}, {FreeImage.GetWidth(dib), FreeImage.GetHeight(dib)})
        Dim marks As Integer = 0
        For y As UInteger = 0 To 299
            For x As UInteger = 0 To 399
                Dim c As RGBQUAD
                FreeImage.GetPixelColor(dib, x, y, c)
                If Math.Abs(c.rgbBlue - 128) > 60 Then marks += 1
            Next
        Next
        Assert.Equal(0, marks)
        FreeImage.Unload(dib)
    End Sub

End Class
