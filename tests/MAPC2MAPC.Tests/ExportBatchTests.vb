Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Ionic.Zip

' Batch directives that write one map in another format (GeoTIFF, KAP, RMP, TAR, RMAP, OZF2,
' BitMap7, zipped tiles) or through an outside program (7 Ways, Pathaway, GDAL for ECW), each
' read back. The map is 400 x 300, 45.5N 10E to 45N 11E, run unregistered.
Public Class ExportBatchTests

    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ' A map folder with an ini naming the outside programs (GDAL from a lower-case folder, as the
    ' program lower-cases its path), batch errors ending the run and no tile fetching.
    Private Shared Function MapDir(ParamArray ini() As String) As String
        Dim dir As String = NewDir()
        MakeMap(dir, "test", 400, 300, 45.5, 10.0, 45.0, 11.0)
        Dim gdal As String = Path.Combine(dir, "gdal")
        Directory.CreateDirectory(gdal)
        For Each f As String In {"gdal_translate.exe", "gdalinfo.exe"}
            File.Copy(Path.Combine(ProgramDir, f), Path.Combine(gdal, f))
        Next
        Directory.CreateDirectory(Path.Combine(dir, "home", ".local", "share"))
        File.WriteAllLines(Path.Combine(dir, "home", ".local", "share", "mapc2mapc.ini"),
            {"fillosm=false", "skipbatcherrors=true", "GDAL=" & Path.Combine(gdal, "gdal_translate.exe").ToLowerInvariant(),
             "7zip=" & Path.Combine(ProgramDir, "7z.exe"), "PRC=" & Path.Combine(ProgramDir, "pwmapconvert.exe"),
             "7WR=" & Path.Combine(ProgramDir, "7WaysConvC.exe")}.Concat(ini).ToArray())
        Return dir
    End Function

    ' World Mercator (EPSG 3395) northing on the WGS 84 ellipsoid.
    Private Shared Function Merc(lat As Double) As Double
        Dim e As Double = 0.0818191908426, s As Double = e * Math.Sin(lat * Math.PI / 180)
        Return 6378137.0 * (Math.Log(Math.Tan(Math.PI / 4 + lat * Math.PI / 360)) + e / 2 * Math.Log((1 - s) / (1 + s)))
    End Function

    ' GeoTIFF size and tags: tie point (x, y) and pixel scale, as FreeImage reads them.
    Private Shared Function GeoTiff(file As String, ByRef keys() As UShort) As Double()
        Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_TIFF, file)
        Assert.False(dib.IsNull, file)
        Dim geo As New Metadata.MDM_GEOTIFF(dib)
        keys = geo.GeoKeyDirectory
        Dim r() As Double = {FreeImage.GetWidth(dib), FreeImage.GetHeight(dib), geo.ModelTiePoints(3), geo.ModelTiePoints(4), geo.ModelPixelScale(0), geo.ModelPixelScale(1)}
        FreeImage.Unload(dib)
        Return r
    End Function

    ' Unregistered, the program stamps red and white crosses on the map it loads (the map itself
    ' has blue 128 everywhere): the -gt output carries them (written in full colour here, so that
    ' no palette blurs them).
    <Fact>
    Public Sub GeoTiffInLatLongHoldsTheBoundsAndTheUnregisteredMarks()
        Dim dir As String = MapDir("save8bit=false")
        RunProgram(dir, "test.map", "-gt")
        Dim keys() As UShort = Nothing
        Dim g() As Double = GeoTiff(Path.Combine(dir, "output", "test.tif"), keys)
        Assert.Equal(10.0, g(2), 3)
        Assert.Equal(45.5, g(3), 3)
        Assert.Equal(1.0, g(0) * g(4), 0.006)
        Assert.Equal(0.5, g(1) * g(5), 0.006)
        Assert.Contains(CUShort(4326), keys)
        Assert.True(File.Exists(Path.Combine(dir, "output", "test.tfw")))
        Dim dib As FIBITMAP = FreeImage.ConvertTo24Bits(FreeImage.Load(FREE_IMAGE_FORMAT.FIF_TIFF, Path.Combine(dir, "output", "test.tif")))
        Assert.True(Marks(dib) > 100, "crosses on an unregistered output")
        FreeImage.Unload(dib)
    End Sub

    ' Pixels that are not of the map: blue far from 128.
    Private Shared Function Marks(dib As FIBITMAP) As Integer
        Dim n As Integer
        For y As UInteger = 0 To FreeImage.GetHeight(dib) - 1UI
            For x As UInteger = 0 To FreeImage.GetWidth(dib) - 1UI
                Dim c As RGBQUAD
                FreeImage.GetPixelColor(dib, x, y, c)
                If Math.Abs(c.rgbBlue - 128) > 60 Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact>
    Public Sub GeoTiffInMercatorHoldsTheBoundsInMetres()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-gm")
        Dim keys() As UShort = Nothing
        Dim g() As Double = GeoTiff(Path.Combine(dir, "output", "test.tif"), keys)
        Assert.Equal(1113194.9, g(2), 0)
        Assert.Equal(Merc(45.5), g(3), 100.0)
        Assert.Equal(111319.5, g(0) * g(4), 1000.0)
        Assert.Equal(Merc(45.5) - Merc(45.0), g(1) * g(5), 1000.0)
        Assert.Contains(CUShort(3395), keys)
    End Sub

    ' -kap takes its scale from the map's metres per pixel; -kapNNNN sets it.
    <Fact>
    Public Sub KapHeaderHoldsScaleSizeAndCorners()
        Dim dir As String = MapDir()
        ' The map's first six rows red and its last six rows green (FreeImage rows count from the
        ' bottom), enough of each to keep its own colour in the KAP's seven-colour palette.
        Dim png As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "test.png"))
        For x As Integer = 0 To 399
            For y As Integer = 0 To 5
                FreeImage.SetPixelColor(png, CUInt(x), CUInt(299 - y), New RGBQUAD(Drawing.Color.Red))
                FreeImage.SetPixelColor(png, CUInt(x), CUInt(y), New RGBQUAD(Drawing.Color.Lime))
            Next
        Next
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, png, Path.Combine(dir, "test.png"), FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        FreeImage.Unload(png)
        RunProgram(dir, "test.map", "-kap")
        Assert.Contains("FN=TEST.KAP", File.ReadAllText(Path.Combine(dir, "TEST.BSB")))
        Dim kap() As String = File.ReadAllLines(Path.Combine(dir, "TEST.KAP"), Text.Encoding.ASCII).TakeWhile(Function(l) l.Length > 0 AndAlso AscW(l(0)) <> 26).ToArray()
        Dim ra As Match = Regex.Match(kap.First(Function(l) l.StartsWith("BSB/")), "NA=TEST,NU=11111,RA=(\d+),(\d+)")
        Assert.True(ra.Success)
        Dim w As Integer = CInt(ra.Groups(1).Value), h As Integer = CInt(ra.Groups(2).Value)
        Assert.InRange(w, 399, 402)
        ' About 196 m a pixel (1 degree of longitude at 45.25N over 400 pixels), times 10000.
        Dim sc As Double = Double.Parse(Regex.Match(kap.First(Function(l) l.StartsWith("KNP/")), "SC=(\d+)").Groups(1).Value, Inv)
        Assert.Equal(1960000.0, sc, 100000.0)
        Assert.Contains("PR=MERCATOR", kap.First(Function(l) l.StartsWith("KNP/")))
        ' REF/n,x,y,lat,lon: the top left pixel at 45.5N 10E, the bottom right at 45N 11E.
        Dim refs = kap.Where(Function(l) l.StartsWith("REF/")).Select(Function(l) l.Substring(4).Split(","c).Select(Function(v) Double.Parse(v, Inv)).ToArray()).ToList()
        Dim tl = refs.First(Function(r) r(1) <= 1 And r(2) <= 1)
        Assert.Equal(45.5, tl(3), 2)
        Assert.Equal(10.0, tl(4), 2)
        Dim br = refs.OrderBy(Function(r) -r(1) - r(2)).First()
        Assert.Equal(45.0, br(3), 0.006)
        Assert.Equal(11.0, br(4), 0.006)
        Dim ply = kap.Where(Function(l) l.StartsWith("PLY/")).Select(Function(l) l.Substring(4).Split(","c).Select(Function(v) Double.Parse(v, Inv)).ToArray()).ToList()
        Assert.Equal(4, ply.Count)
        Assert.Equal(45.5, ply.Max(Function(p) p(1)), 2)
        Assert.Equal(10.0, ply.Min(Function(p) p(2)), 2)
        ' The raster, read by GDAL, starts with the map's first row and ends with its last. Most of
        ' each row is counted, as an unregistered copy stamps red crosses at random over the map.
        RunGdal("gdal_translate", "-q -of PNG " & Path.Combine(dir, "TEST.KAP") & " " & Path.Combine(dir, "raster.png"))
        Dim raster As FIBITMAP = FreeImage.ConvertTo24Bits(FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "raster.png")))
        Dim c As RGBQUAD, red, green As Integer
        For x As Integer = 0 To w - 1
            FreeImage.GetPixelColor(raster, CUInt(x), FreeImage.GetHeight(raster) - 1UI, c)
            If c.rgbRed > 200 And c.rgbGreen < 100 Then red += 1
            FreeImage.GetPixelColor(raster, CUInt(x), 0UI, c)
            If c.rgbGreen > 200 And c.rgbRed < 100 Then green += 1
        Next
        FreeImage.Unload(raster)
        Assert.True(red > w * 3 \ 4, "red pixels in the first row " & red)
        Assert.True(green > w * 3 \ 4, "green pixels in the last row " & green)
        RunProgram(dir, "test.map", "-kap50000")
        Assert.Contains("KNP/SC=50000,", File.ReadAllText(Path.Combine(dir, "TEST.KAP"), Text.Encoding.ASCII))
    End Sub

    ' -pn: the map warped to a palette BMP, and its .ref: height, width, then the north-west and
    ' south-east corners as latitude and minus longitude.
    <Fact>
    Public Sub PortableNavigatorRefHoldsTheBmpSizeAndCorners()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-pn")
        Dim ref() As Double = File.ReadAllLines(Path.Combine(dir, "test.ref")).Take(6).Select(Function(l) Double.Parse(l, Inv)).ToArray()
        Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_BMP, Path.Combine(dir, "test.bmp"), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Assert.Equal({CDbl(FreeImage.GetHeight(dib)), CDbl(FreeImage.GetWidth(dib))}, {ref(0), ref(1)})
        FreeImage.Unload(dib)
        Assert.Equal({45.5, -10.0}, {ref(2), ref(3)})
        Assert.Equal(45.0, ref(4), 0.01)
        Assert.Equal(-11.0, ref(5), 0.01)
    End Sub

    ' An RMP is a directory of named parts: the ini naming the layer, the tile index (.tlm with the
    ' bounds as doubles: west, -north, east, -south) and the JPEG tiles (.a00).
    <Fact>
    Public Sub RmpHoldsTheLayerWithItsBoundsAndTiles()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-rmp")
        Dim b() As Byte = File.ReadAllBytes(Path.Combine(dir, "test.rmp"))
        Dim parts As New Dictionary(Of String, Byte())
        For i As Integer = 0 To BitConverter.ToInt32(b, 0) - 1
            Dim e As Integer = 8 + 24 * i
            Dim name As String = Text.Encoding.ASCII.GetString(b, e, 9).Split(ChrW(0))(0) & "." & Text.Encoding.ASCII.GetString(b, e + 9, 7).Split(ChrW(0))(0)
            parts(name.ToLowerInvariant()) = b.Skip(BitConverter.ToInt32(b, e + 16)).Take(BitConverter.ToInt32(b, e + 20)).ToArray()
        Next
        Assert.Contains("0=TOPO1", Text.Encoding.ASCII.GetString(parts("rmp.ini")))
        Dim tlm() As Byte = parts("topo1.tlm")
        Assert.Equal(10.0, BitConverter.ToDouble(tlm, 32), 3)
        Assert.Equal(-45.5, BitConverter.ToDouble(tlm, 40), 3)
        Assert.Equal(11.0, BitConverter.ToDouble(tlm, 48), 0.006)
        Assert.Equal(-45.0, BitConverter.ToDouble(tlm, 56), 0.006)
        Dim a00() As Byte = parts("topo1.a00")
        Assert.True(Enumerable.Range(0, a00.Length - 2).Count(Function(i) a00(i) = &HFF And a00(i + 1) = &HD8 And a00(i + 2) = &HFF) >= 2, "JPEG tiles")
        Assert.True(parts.ContainsKey("bmp4bit.ics") And parts.ContainsKey("cvg_map.msf"))
    End Sub

    ' A plain tar reader: name and contents of each entry.
    Private Shared Function TarEntries(file As String) As Dictionary(Of String, Byte())
        Dim b() As Byte = IO.File.ReadAllBytes(file)
        Dim r As New Dictionary(Of String, Byte())
        Dim p As Integer = 0
        While p + 512 <= b.Length AndAlso b(p) <> 0
            Dim name As String = Text.Encoding.ASCII.GetString(b, p, 100).Split(ChrW(0))(0)
            Dim size As Integer = Convert.ToInt32(Text.Encoding.ASCII.GetString(b, p + 124, 11).Trim(ChrW(0), " "c), 8)
            r(name) = b.Skip(p + 512).Take(size).ToArray()
            p += 512 + ((size + 511) \ 512) * 512
        End While
        Return r
    End Function

    ' Four levels of Trekbuddy tiles from the zoom matching the map's scale down, each tar with
    ' its .map for that level's halved size.
    <Fact>
    Public Sub TarSetHoldsFourLevelsWithTheirMaps()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-tar")
        Dim tars() As String = Directory.GetFiles(Path.Combine(dir, "test_tars"), "t_*.tar").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
        Assert.Equal({"t_6.tar", "t_7.tar", "t_8.tar", "t_9.tar"}, tars)
        For z As Integer = 6 To 9
            Dim t = TarEntries(Path.Combine(dir, "test_tars", "t_" & z & ".tar"))
            Dim w As Integer = 400 >> (9 - z), h As Integer = 300 >> (9 - z)
            Dim map As String = Text.Encoding.ASCII.GetString(t("test.map"))
            Assert.Contains(String.Format("IWH,Map Image Width/Height,{0:00000},{1:00000}", w, h), map)
            Assert.Contains("MMPLL,1,10.000000,45.500000", map)
            ' The south-east corner through the level's own halved scale.
            Dim se() As String = map.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.StartsWith("MMPLL,3,")).Split(","c)
            Assert.Equal(11.0, Double.Parse(se(2), Inv), 0.03)
            Assert.Equal(45.0, Double.Parse(se(3), Inv), 0.03)
            Assert.Contains("set/test_0_0.png", t.Keys)
        Next
        Assert.False(Directory.Exists(Path.Combine(dir, "test_tiles")))
    End Sub

    ' RMAP: CompeGPS header, then levels halving down to under 256 pixels, each with its tile
    ' table of JPEGs.
    <Fact>
    Public Sub RmapHoldsTheLevelsAndTheirTiles()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-tn")
        Dim b() As Byte = File.ReadAllBytes(Path.Combine(dir, "test.rmap"))
        Assert.Equal("CompeGPSRasterImage", Text.Encoding.ASCII.GetString(b, 0, 19))
        Dim i = Function(o As Integer) BitConverter.ToInt32(b, o)
        Dim w As Integer = i(31), h As Integer = -i(35)
        Assert.InRange(w, 399, 402)
        Assert.InRange(h, 250, 350)
        Dim levels As Integer = i(67)
        Assert.Equal(2, levels)
        Dim level As Integer = CInt(BitConverter.ToInt64(b, 71))
        Assert.Equal({w, -h, 2, 2}, {i(level), i(level + 4), i(level + 8), i(level + 12)})
        For t As Integer = 0 To 3
            Dim tile As Integer = CInt(BitConverter.ToInt64(b, level + 16 + 8 * t))
            Assert.Equal(7, i(tile))
            Assert.Equal(&HD8FF, BitConverter.ToUInt16(b, tile + 8))
        Next
    End Sub

    ' An RMAP it wrote, read back: from a folder whose name has capitals it becomes a KMZ, and a
    ' .rtmap read through virtual memory keeps its bytes (the .cal taken from it is named from
    ' the path as given).
    <Theory>
    <InlineData("Maps", "test.rmap", False)>
    <InlineData("", "test.rtmap", True)>
    Public Sub RmapIsReadBack(folder As String, name As String, vm As Boolean)
        Dim dir As String = MapDir(If(vm, "vmread=true", "vmread=false"))
        RunProgram(dir, "test.map", "-tn")
        Dim f As String = Path.Combine(dir, folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.Copy(Path.Combine(dir, "test.rmap"), f, True)
        Dim n As Long = New FileInfo(f).Length
        RunProgram(dir, f, "-g")
        Assert.Equal(n, New FileInfo(f).Length)
        If Not vm Then Assert.True(File.Exists(Path.ChangeExtension(f, ".kmz")))
    End Sub

    ' OZF2 and its _ozf.map, read back by the program: a lone run on the _ozf.map writes the
    ' calibration as .gmi from the image it read.
    <Fact>
    Public Sub OziOzf2IsReadBackWithItsMap()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-az")
        Dim ozf() As Byte = File.ReadAllBytes(Path.Combine(dir, "test.ozf2"))
        Assert.Equal(&H7778, BitConverter.ToUInt16(ozf, 0))
        Assert.Equal({"test.ozf2"}, File.ReadAllLines(Path.Combine(dir, "test_ozf.map")).Skip(1).Take(1))
        File.Delete(Path.Combine(dir, "test.map"))
        RunProgram(dir, "test_ozf.map")
        Dim gmi() As String = File.ReadAllLines(Directory.GetFiles(dir, "*.gmi").Single())
        Assert.Equal({"400", "300"}, gmi.Skip(2).Take(2))
        Assert.Equal("0;0;10.00000000;45.50000000", gmi(4))
    End Sub

    ' The tiles covering 10E to 11E and 45N to 45.5N at zoom z, as x/y.
    Private Shared Function Tiles(z As Integer) As IEnumerable(Of String)
        Dim n As Double = 2 ^ z
        Dim ty = Function(lat As Double) CInt(Math.Floor((1 - Math.Log(Math.Tan(lat * Math.PI / 180) + 1 / Math.Cos(lat * Math.PI / 180)) / Math.PI) / 2 * n))
        Dim tx = Function(lon As Double) CInt(Math.Floor((lon + 180) / 360 * n))
        Return From x In Enumerable.Range(tx(10), tx(11) - tx(10) + 1) From y In Enumerable.Range(ty(45.5), ty(45) - ty(45.5) + 1) Select x & "/" & y
    End Function

    ' -b7 and -bx write the map's tiles for four zooms from the one matching its scale (9) down.
    Private Shared Sub AssertTileSet(names As IEnumerable(Of String))
        For z As Integer = 6 To 9
            Dim zz As Integer = z
            Assert.Equal(Tiles(z).OrderBy(Function(s) s), names.Where(Function(s) s.StartsWith(zz & "/")).Select(Function(s) s.Substring(zz.ToString().Length + 1)).OrderBy(Function(s) s))
        Next
        Assert.Equal(Enumerable.Range(6, 4).Sum(Function(z) Tiles(z).Count()), names.Count())
    End Sub

    <Fact>
    Public Sub BitMap7HoldsTheTilesOfFourZooms()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-b7")
        Using z As ZipFile = ZipFile.Read(Path.Combine(dir, "test.bm7"))
            AssertTileSet(z.EntryFileNames.Where(Function(n) n.StartsWith("^")).Select(Function(n) n.Substring(1).Replace("^", "/").Replace(".png", "")).ToList())
        End Using
    End Sub

    <Fact>
    Public Sub ZippedTilesHoldTheTilesOfFourZooms()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-bx")
        Using z As ZipFile = ZipFile.Read(Path.Combine(dir, "test_mnt.zip"))
            AssertTileSet(z.EntryFileNames.Where(Function(n) n.EndsWith(".png")).Select(Function(n) n.Replace(".png", "")).ToList())
            Dim e As ZipEntry = z.Entries.First(Function(x) x.FileName.EndsWith(".png"))
            Dim tmp As String = Path.Combine(dir, "tile.png")
            Using f As FileStream = File.Create(tmp)
                e.Extract(f)
            End Using
            Dim dib As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, tmp)
            Assert.Equal({256UI, 256UI}, {FreeImage.GetWidth(dib), FreeImage.GetHeight(dib)})
            FreeImage.Unload(dib)
        End Using
    End Sub

    ' 7 Ways: the program writes a .map and JPEG for 7WaysConvC, whose stand-in packs them.
    <Fact>
    Public Sub SevenWaysGetsTheMapAndItsImage()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-7w")
        Using z As ZipFile = ZipFile.Read(Path.Combine(dir, "test.7wr"))
            Dim map As String
            Using r As New StreamReader(z("test.map").OpenReader())
                map = r.ReadToEnd()
            End Using
            Assert.Contains("MMPLL,1,10.000000,45.500000", map)
            Assert.Contains("test.jpg", map)
            Assert.NotNull(z("test.jpg"))
        End Using
    End Sub

    ' Pathaway: PWMapConvert is handed the warped JPEG and the bounds north, west, south, east
    ' (its stand-in packs them).
    <Fact>
    Public Sub PathawayGetsTheImageAndTheBounds()
        Dim dir As String = MapDir()
        RunProgram(dir, "test.map", "-pw")
        Using z As ZipFile = ZipFile.Read(Path.Combine(dir, "test.prc"))
            Dim bounds() As Double
            Using r As New StreamReader(z("bounds.txt").OpenReader())
                bounds = r.ReadToEnd().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(l) Double.Parse(l.Split("="c)(1), Inv)).ToArray()
            End Using
            Assert.Equal(45.5, bounds(0), 2)
            Assert.Equal(10.0, bounds(1), 2)
            Assert.Equal(45.0, bounds(2), 0.006)
            Assert.Equal(11.0, bounds(3), 0.006)
            Assert.NotNull(z("pdftemp.jpg"))
        End Using
    End Sub

    ' ECW: the program warps the map to a GeoTIFF and hands it to gdal_translate -of ECW (Debian's
    ' GDAL has no ECW writer, so the GeoTIFF it was given is what is checked).
    <Fact>
    Public Sub EcwHandsGdalTheGeoreferencedMap()
        Dim dir As String = MapDir()
        ' The program's temp folder (for the GeoTIFF) in the map's folder, not one other runs share.
        Dim tmp As String = Environment.GetEnvironmentVariable("TMPDIR")
        Environment.SetEnvironmentVariable("TMPDIR", dir)
        Try
            RunProgram(dir, "test.map", "-ec")
        Finally
            Environment.SetEnvironmentVariable("TMPDIR", tmp)
        End Try
        Dim log As String = File.ReadAllText(Path.Combine(dir, "home", ".local", "share", "mapc2mapc.log"))
        Dim cmd As Match = Regex.Match(log, "gdal_translate.exe"" +-of ECW .*""([^""]*pdftemp\.tif)"" +""([^""]*)""")
        Assert.True(cmd.Success, "gdal_translate -of ECW in the log")
        Assert.EndsWith("test.ecw", cmd.Groups(2).Value)
        Dim keys() As UShort = Nothing
        Assert.StartsWith(dir, cmd.Groups(1).Value)
        Dim g() As Double = GeoTiff(cmd.Groups(1).Value.Replace("\", "/"), keys)
        Assert.Equal(10.0, g(2), 3)
        Assert.Equal(45.5, g(3), 3)
        Assert.Equal(1.0, g(0) * g(4), 0.006)
        Assert.Contains(CUShort(4326), keys)
    End Sub

    ' With no outside program named in the ini, its job is refused with its message.
    <Theory>
    <InlineData("-7w", "7WaysConvC.exe is needed")>
    <InlineData("-pw", "PWMapConvert.exe is needed")>
    <InlineData("-ec", "gdal_translate.exe is needed")>
    Public Sub OutsideProgramJobIsRefusedWithoutItsProgram(directive As String, message As String)
        Dim dir As String = NewDir()
        MakeMap(dir, "test", 400, 300, 45.5, 10.0, 45.0, 11.0)
        Directory.CreateDirectory(Path.Combine(dir, "home", ".local", "share"))
        File.WriteAllLines(Path.Combine(dir, "home", ".local", "share", "mapc2mapc.ini"), {"fillosm=false", "skipbatcherrors=true"})
        RunProgram(dir, "test.map", directive)
        Assert.Contains(message, File.ReadAllText(Path.Combine(dir, "home", ".local", "share", "mapc2mapc.err")))
        Assert.Equal(2, Directory.GetFiles(dir).Length)
    End Sub

End Class
