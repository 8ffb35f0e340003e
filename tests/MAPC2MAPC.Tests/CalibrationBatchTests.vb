Imports System.Globalization

' Batch directives that write the calibrations of one map (a lone file, -pd) and the edits
' run before them (-dk, -sh, -cr, -lt, -wll, -wm), chained as users chain them, and a bad
' directive. The map is 400 x 300, 45.5N 10E to 45N 11E.
Public Class CalibrationBatchTests

    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ' A map folder with an ini that keeps batch errors from waiting on a message box and keeps
    ' the program off the network.
    Private Shared Function MapDir(ParamArray ini() As String) As String
        Dim dir As String = NewDir()
        MakeMap(dir, "test", 400, 300, 45.5, 10.0, 45.0, 11.0)
        Directory.CreateDirectory(Path.Combine(dir, "home", ".local", "share"))
        File.WriteAllLines(Path.Combine(dir, "home", ".local", "share", "mapc2mapc.ini"),
                           {"fillosm=false", "skipbatcherrors=true"}.Concat(ini).ToArray())
        Return dir
    End Function

    ' The MMPLL corners of an OziExplorer .map: corner n gives (longitude, latitude).
    Private Shared Function Corners(mapfile As String) As Dictionary(Of Integer, Double())
        Dim c As New Dictionary(Of Integer, Double())
        For Each l As String In File.ReadAllLines(mapfile)
            Dim f() As String = l.Split(","c)
            If f(0) = "MMPLL" Then c(CInt(f(1))) = {Double.Parse(f(2), Inv), Double.Parse(f(3), Inv)}
        Next
        Return c
    End Function

    ' Pixel colour with y counted from the top.
    Private Shared Function Pixel(dib As FIBITMAP, x As Integer, y As Integer) As RGBQUAD
        Dim c As RGBQUAD
        FreeImage.GetPixelColor(dib, CUInt(x), FreeImage.GetHeight(dib) - 1UI - CUInt(y), c)
        Return c
    End Function

    ' The median of a band down column x, so that the red crosses of the unregistered copy do not
    ' count.
    Private Shared Function ColumnMedian(dib As FIBITMAP, x As Integer, band As Func(Of RGBQUAD, Byte)) As Integer
        Dim h As Integer = CInt(FreeImage.GetHeight(dib))
        Return Enumerable.Range(0, h).Select(Function(y) CInt(band(Pixel(dib, x, y)))).OrderBy(Function(v) v).ElementAt(h \ 2)
    End Function

    <Fact>
    Public Sub LoneFileWritesTheMapAndTheCalibrationsThePreferencesChoose()
        Dim dir As String = MapDir("puttfw=true", "putjpr=false", "putcal=false", "putkml=true")
        File.Delete(Path.Combine(dir, "test.map"))
        File.WriteAllLines(Path.Combine(dir, "test.gmi"), {"Map Calibration data file v3.0", "test.png", "400", "300",
            "0;0;10.00000000;45.50000000", "399;0;11.00000000;45.50000000", "399;299;11.00000000;45.00000000",
            "0;299;10.00000000;45.00000000", "Border and Scale"})
        RunProgram(dir, "test.gmi")
        Dim tfw() As Double = File.ReadAllLines(Path.Combine(dir, "test.tfw")).Select(Function(s) Double.Parse(s, Inv)).ToArray()
        Assert.Equal(1 / 399.0, tfw(0), 6)
        Assert.Equal(-0.5 / 299.0, tfw(3), 6)
        Assert.Equal(10.0, tfw(4), 5)
        Assert.Equal(45.5, tfw(5), 5)
        Assert.Contains("<north>45.5", File.ReadAllText(Path.Combine(dir, "test.kml")))
        Assert.False(File.Exists(Path.Combine(dir, "test.jpr")))
        Assert.False(File.Exists(Path.Combine(dir, "test_png.cal")))
        ' The written .map read back by the program: its calibration comes out again as a .gmi.
        Dim c = Corners(Path.Combine(dir, "test.map"))
        Assert.Equal(10.0, c(1)(0), 5)
        Assert.Equal(45.5, c(1)(1), 5)
        File.Delete(Path.Combine(dir, "test.gmi"))
        RunProgram(dir, "test.map")
        Dim gmi() As String = File.ReadAllLines(Path.Combine(dir, "test.gmi"))
        Assert.Equal({"400", "300"}, gmi.Skip(2).Take(2))
        Assert.Equal("399;299;11.00000000;45.00000000", gmi(6))
    End Sub

    ' The .txt and .mcd (PutTXT, PutMCD, on by default), each read back alone beside the image,
    ' give the map's border again in the .gmi written from them.
    <Fact>
    Public Sub TxtAndMcdReadBackToTheSameBorder()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map")
        Dim border = Function(d As String) File.ReadAllLines(Path.Combine(d, "test.gmi")).SkipWhile(Function(l) l <> "Border and Scale").
            ElementAt(1).Split(";"c).Select(Function(s) Double.Parse(s, Inv)).ToArray()
        Dim want() As Double = border(dir)
        For Each ext As String In {"txt", "mcd"}
            Directory.CreateDirectory(Path.Combine(dir, ext))
            File.Copy(Path.Combine(dir, "test.png"), Path.Combine(dir, ext, "test.png"))
            File.Copy(Path.Combine(dir, "test." & ext), Path.Combine(dir, ext, "test." & ext))
            RunProgram(dir, ext & "/test." & ext)
            Dim got() As Double = border(Path.Combine(dir, ext))
            For i As Integer = 0 To 3
                Assert.Equal(want(i), got(i), 0.000001)
            Next
        Next
    End Sub

    <Fact>
    Public Sub DarkenDirectiveSavesADarkerImageWithItsCorners()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-pd1.5")
        Dim before As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "test.png"))
        Dim after As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "output", "test.png"))
        Assert.Equal(400UI, FreeImage.GetWidth(after))
        ' 252 - (252 - 128) * 1.5 = 66 in the blue band the map is drawn with.
        Assert.Equal(128, ColumnMedian(before, 200, Function(q) q.rgbBlue))
        Assert.InRange(ColumnMedian(after, 200, Function(q) q.rgbBlue), 64, 68)
        FreeImage.Unload(before)
        FreeImage.Unload(after)
        Dim c = Corners(Path.Combine(dir, "output", "test.map"))
        Assert.Equal(10.0, c(1)(0), 4)
        Assert.Equal(45.5, c(1)(1), 4)
        Assert.Equal(11.0, c(3)(0), 0.006)
        Assert.Equal(45.0, c(3)(1), 0.006)
    End Sub

    ' -dk and -sh change the image in memory; the -pd1 after them (darkening by 1 leaves it) writes
    ' it, so what it writes shows they ran first, in order.
    <Fact>
    Public Sub ChainedDirectivesDarkenAndSharpenBeforeTheWrite()
        Dim dir As String = MapDir()
        ' Two grey halves: 160 left of x = 200, 220 from it.
        Dim dib As FIBITMAP = FreeImage.Allocate(400, 300, 24)
        For y As Integer = 0 To 299
            For x As Integer = 0 To 399
                Dim g As Integer = If(x < 200, 160, 220)
                FreeImage.SetPixelColor(dib, CUInt(x), CUInt(y), New RGBQUAD(Drawing.Color.FromArgb(g, g, g)))
            Next
        Next
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib, Path.Combine(dir, "test.png"), FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        FreeImage.Unload(dib)
        RunProgram(dir, "test.map", "-dk", "1.5", "-sh", "1.0", "True", "-pd1.0")
        Dim after As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "output", "test.png"))
        Dim col = Function(x As Integer) ColumnMedian(after, x, Function(q) q.rgbGreen)
        ' Darkened: 252 - 92 * 1.5 = 114 and 252 - 32 * 1.5 = 204, away from the edge.
        Assert.InRange(col(100), 112, 116)
        Assert.InRange(col(300), 202, 206)
        ' Sharpened: the edge overshoots on both sides.
        Assert.True(col(199) < 110, "dark side of the edge " & col(199))
        Assert.True(col(200) > 208, "light side of the edge " & col(200))
        FreeImage.Unload(after)
    End Sub

    <Fact>
    Public Sub CropKeepsTheRectangleWithItsCorners()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-cr", "50", "40", "249", "189", "*")
        Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "output", "test.png"))
        Assert.Equal(199UI, FreeImage.GetWidth(dib))
        Assert.Equal(149UI, FreeImage.GetHeight(dib))
        FreeImage.Unload(dib)
        Dim c = Corners(Path.Combine(dir, "output", "test.map"))
        ' Pixel 50, 40 of the map: 1/8 of a degree east, 1/15 of half a degree south (within a
        ' pixel: a .map's points are taken as spanning one pixel more).
        Assert.Equal(10.125, c(1)(0), 0.003)
        Assert.Equal(45.5 - 40 * 0.5 / 300, c(1)(1), 0.002)
        Assert.Equal(10.125 + 199 / 400.0, c(3)(0), 0.006)
        Assert.Equal(45.5 - 189 * 0.5 / 300, c(3)(1), 0.004)
        Assert.Contains("IWH,Map Image Width/Height,00199,00149", File.ReadAllText(Path.Combine(dir, "output", "test.map")))
    End Sub

    <Fact>
    Public Sub WarpToLatLongWritesTheSameBoundsInLatLong()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-wll")
        Dim map As String = File.ReadAllText(Path.Combine(dir, "output", "test.map"))
        Assert.Contains("Map Projection,Latitude/Longitude", map)
        Dim c = Corners(Path.Combine(dir, "output", "test.map"))
        Assert.Equal(10.0, c(1)(0), 3)
        Assert.Equal(45.5, c(1)(1), 3)
        Assert.Equal(11.0, c(3)(0), 0.006)
        Assert.Equal(45.0, c(3)(1), 0.006)
        Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "output", "test.png"))
        Assert.Contains(String.Format("IWH,Map Image Width/Height,{0:00000},{1:00000}", FreeImage.GetWidth(dib), FreeImage.GetHeight(dib)), map)
        FreeImage.Unload(dib)
    End Sub

    <Fact>
    Public Sub WarpToMercatorWritesAWorldFileInMetres()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-wm")
        Assert.Contains("Map Projection,Mercator", File.ReadAllText(Path.Combine(dir, "output", "test.map")))
        Dim tfw() As Double = File.ReadAllLines(Path.Combine(dir, "output", "test.tfw")).Select(Function(s) Double.Parse(s, Inv)).ToArray()
        Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "output", "test.png"))
        Dim w As Double = FreeImage.GetWidth(dib), h As Double = FreeImage.GetHeight(dib)
        FreeImage.Unload(dib)
        ' World Mercator northing on the WGS 84 ellipsoid.
        Dim merc = Function(lat As Double) 6378137.0 * (Math.Log(Math.Tan(Math.PI / 4 + lat * Math.PI / 360)) +
            0.0818191908426 / 2 * Math.Log((1 - 0.0818191908426 * Math.Sin(lat * Math.PI / 180)) / (1 + 0.0818191908426 * Math.Sin(lat * Math.PI / 180))))
        ' West edge at 10E and north edge at 45.5N, in metres.
        Assert.Equal(1113194.9, tfw(4), 0)
        Assert.Equal(merc(45.5), tfw(5), 100.0)
        ' Square pixels spanning one degree east and down to 45N.
        Assert.Equal(tfw(0), -tfw(3), 3)
        Assert.Equal(111319.5, w * tfw(0), 1000.0)
        Assert.Equal(merc(45.5) - merc(45.0), -h * tfw(3), 1000.0)
    End Sub

    ' -lt file ttype dash red green blue: a track from a .plt drawn as a line in that colour.
    <Fact>
    Public Sub TrackOverlayIsDrawnInItsColour()
        Dim dir As String = MapDir()
        File.WriteAllLines(Path.Combine(dir, "track.plt"), {"OziExplorer Track Point File Version 2.1", "WGS 84", "Altitude is in Feet",
            "Reserved 3", "0,2,255,track,0,0,2,8421376", "2",
            "45.2500000,10.1000000,1,0,0,,", "45.2500000,10.9000000,0,0,0,,"})
        RunProgram(dir, "test.map", "-lt", "track.plt", "2", "16", "0", "255", "0", "*")
        Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "output", "test.png"))
        ' The map has no pure green; the line runs along row 150 from x = 40 to 360.
        Dim green = Function(y As Integer) Enumerable.Range(0, 400).Count(Function(x)
                                                                               Dim c As RGBQUAD = Pixel(dib, x, y)
                                                                               Return c.rgbGreen = 255 And c.rgbRed = 0 And c.rgbBlue = 0
                                                                           End Function)
        Assert.True(Enumerable.Range(148, 5).Sum(green) > 150, "green pixels on the track")
        Assert.Equal(0, Enumerable.Range(0, 100).Sum(green))
        FreeImage.Unload(dib)
    End Sub

    <Fact>
    Public Sub BadDirectiveIsRefusedWithItsMessage()
        Dim dir As String = MapDir()
        Dim said As String = RunProgram(dir, "test.map", "-xq")
        Assert.Contains("Invalid command line directive -xq", said)
        Assert.Contains("Invalid command line directive -xq", File.ReadAllText(Path.Combine(dir, "home", ".local", "share", "mapc2mapc.err")))
        Assert.Equal({"test.map", "test.png"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

End Class
