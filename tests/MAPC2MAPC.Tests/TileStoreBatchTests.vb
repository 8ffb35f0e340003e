' Batch jobs around tile stores: -tp, the zoom range of -ma, -qc, -tq, -ox, -sd, -os, -tos, and a
' .jnx or a .mbtiles/.sqlitedb (getsql) as the source of a mobile atlas.
Public Class TileStoreBatchTests
    Inherits AtlasBatchRuns

    ' Four zoom-9 tiles and one zoom-8 tile as z\x\y.png, each its own colour.
    Private Shared ReadOnly folderTiles As Integer()() = {New Integer() {8, 126, 84}, New Integer() {9, 253, 169}, New Integer() {9, 254, 169}, New Integer() {9, 253, 170}}

    Private Shared Function MakeTileFolder(root As String) As Dictionary(Of String, Byte())
        Dim made As New Dictionary(Of String, Byte())
        For i As Integer = 0 To folderTiles.Length - 1
            Dim t As Integer() = folderTiles(i)
            Dim png As Byte() = SolidPng(60 * i, 255 - 60 * i, 100)
            Directory.CreateDirectory(Path.Combine(root, CStr(t(0)), CStr(t(1))))
            File.WriteAllBytes(Path.Combine(root, CStr(t(0)), CStr(t(1)), t(2) & ".png"), png)
            made.Add(t(0) & "|" & t(1) & "|" & t(2), png)
        Next
        Return made
    End Function

    ' -tp writes the map's native zoom as a new table of the Time2Place database set in the ini,
    ' each tile with its south-west and north-east corners, and records the table in myMAPS.
    <Fact>
    Public Sub T2pTableHoldsNativeZoomTilesWithCorners()
        Dim dir As String = NewDir()
        Dim db As String = Path.Combine(dir, "t2p.db")
        MakeMap(dir, "test", 400, 300, North, West, South, East)
        WriteIni(dir, "t2pmapserver=" & db)
        RunProgram(dir, "test.map", "-tp")
        Assert.Equal("test|test1|9", Query(db, "SELECT mapname, maptable, zoomlevels FROM myMAPS").Single())
        Dim want = Tiles(9, 9).Select(Function(t) String.Format(Globalization.CultureInfo.InvariantCulture, "9|{0}|{1}|{2:0.000}|{3:0.000}",
            t(1), t(2), t(1) / 512.0 * 360 - 180, (t(1) + 1) / 512.0 * 360 - 180))
        Assert.Equal(Sorted(want), Sorted(Query(db, "SELECT z, x, y, printf('%.3f', lon1), printf('%.3f', lon2) FROM test1 WHERE lat1 < lat2")))
    End Sub

    ' "0-0" lets the program choose: four levels ending at the map's native zoom (9).
    <Fact>
    Public Sub ZeroRangeBuildsFourLevelsToNativeZoom()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-ma", "0-0", Target(dir, "out"))
        Assert.Equal({"6", "7", "8", "9"}, Sorted(Directory.GetDirectories(Path.Combine(dir, "out")).Select(Function(d) Path.GetFileName(d))))
    End Sub

    ' A minimum above the maximum, a zero minimum, a range that is no range and a missing output
    ' path are refused: the message is logged and the run ends with nothing written.
    <Theory>
    <InlineData("5-3", "Invalid parameter for -ma/-mq")>
    <InlineData("0-4", "Invalid parameter for -ma/-mq")>
    <InlineData("7", "Invalid parameter for mobile atlas")>
    <InlineData("", "Missing parameter for mobile atlas")>
    Public Sub BadZoomRangeIsRefused(range As String, message As String)
        Dim dir As String = NewMapDir()
        If range = "" Then
            RunProgram(dir, "test.map", "-mq", "7-9")
        Else
            RunProgram(dir, "test.map", "-mq", range, Target(dir, "out.aqm"))
        End If
        Assert.Contains(message, ErrLog(dir))
        Assert.False(File.Exists(Path.Combine(dir, "out.aqm")))
    End Sub

    ' -qc packs a z\x\y folder (named relative to the current folder) into a GEMF of rectangles
    ' of tiles (an L of three gives two), each indexed tile the folder's PNG byte for byte; the
    ' folder is removed.
    <Fact>
    Public Sub QuiltedChartPacksTileFolderIntoGemf()
        Dim dir As String = NewMapDir()
        Dim src As String = Path.Combine(dir, "tiles")
        Dim made = MakeTileFolder(src)
        RunProgram(dir, "tiles", "-qc", Path.Combine(dir, "chart.gemf"))
        Dim b As Byte() = File.ReadAllBytes(Path.Combine(dir, "CHART.gemf"))
        Assert.Equal("CHART", System.Text.Encoding.ASCII.GetString(b, 20, BE(b, 16)))
        Assert.Equal(3, BE(b, 25))
        Dim ranges As New List(Of String)
        Dim got As New Dictionary(Of String, Byte())
        For i As Integer = 0 To 2
            Dim at As Integer = 29 + i * 32
            Dim z As Integer = BE(b, at), idx As Integer = BE(b, at + 28)
            ranges.Add(String.Join(",", Enumerable.Range(0, 5).Select(Function(k) BE(b, at + 4 * k))))
            For x As Integer = BE(b, at + 4) To BE(b, at + 8)
                For y As Integer = BE(b, at + 12) To BE(b, at + 16)
                    Dim len As Integer = BE(b, idx + 8)
                    Dim data(len - 1) As Byte
                    Array.Copy(b, BE(b, idx + 4), data, 0, len)
                    got.Add(z & "|" & x & "|" & y, data)
                    idx += 12
                Next
            Next
        Next
        Assert.Equal({"8,126,126,84,84", "9,253,253,169,170", "9,254,254,169,169"}, ranges)
        Assert.Equal(made, got)
        Assert.True(File.Exists(Path.Combine(dir, "CHART.zdat")))
        Assert.False(Directory.Exists(src))
    End Sub

    ' -tq copies a z\x\y folder (named relative to the current folder) into a new table of the
    ' Time2Place database, records its zoom levels, and ends by showing where the database is (a
    ' message box, so the run is ended here).
    <Fact>
    Public Sub TileFolderGoesIntoT2pTable()
        Dim dir As String = NewDir()
        Dim db As String = Path.Combine(dir, "t2p.db")
        WriteIni(dir, "t2pmapserver=" & db)
        Dim src As String = Path.Combine(dir, "tiles")
        Dim made = MakeTileFolder(src)
        ' A zoom level with no tiles yet is recorded too.
        Directory.CreateDirectory(Path.Combine(src, "10"))
        Dim listed = Function()
                         Try
                             Return File.Exists(db) AndAlso Query(db, "SELECT count(*) FROM myMAPS").Single() = "1"
                         Catch ex As Exception
                             Return False
                         End Try
                     End Function
        Assert.True(RunToMessage(dir, listed, "tiles", "-tq", "mymap"))
        Assert.Equal("mymap|mymap1|8,9,10", Query(db, "SELECT mapname, maptable, zoomlevels FROM myMAPS").Single())
        Assert.Equal(Sorted(made.Keys.Select(Function(k) k & "|" & BitConverter.ToString(made(k)).Replace("-", ""))),
                     Sorted(Query(db, "SELECT z, x, y, hex(image) FROM mymap1")))
    End Sub

    ' -ox turns an OruxMaps calibration into an OZF2 map a layer; unregistered, it stops after the
    ' first layer with a message (the run is ended here) and the second layer is not converted.
    ' The layer's first tile, made of 64-pixel blocks (blue and green 0, 64, 128 or 191 by column and
    ' row: palette entry column + 5 * row), gives the OZF2's first 4 x 4 blocks, each whole.
    <Fact>
    Public Sub OruxLayerBecomesOzf2ThenUnregisteredStops()
        Dim dir As String = NewMapDir("matchdatum=WGS84=WGS 84")
        RunProgram(dir, "test.map", "-mx", "8-9", Target(dir, "out"))
        Dim dib As FIBITMAP = FreeImage.Allocate(256, 256, 24)
        For x As Integer = 0 To 255
            For y As Integer = 0 To 255
                FreeImage.SetPixelColor(dib, CUInt(x), CUInt(255 - y), New RGBQUAD(Drawing.Color.FromArgb(0, {0, 64, 128, 191}(y \ 64), {0, 64, 128, 191}(x \ 64))))
            Next
        Next
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib, Path.Combine(dir, "blocks.png"), FREE_IMAGE_SAVE_FLAGS.DEFAULT) : FreeImage.Unload(dib)
        Using c As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(dir, "out", "OruxMapsImages.db"))
            c.Open()
            Using cmd As New Data.SQLite.SQLiteCommand("UPDATE tiles SET image = @i WHERE x = 0 AND y = 0 AND z = 8", c)
                cmd.Parameters.AddWithValue("@i", File.ReadAllBytes(Path.Combine(dir, "blocks.png")))
                Assert.Equal(1, cmd.ExecuteNonQuery())
            End Using
        End Using
        Data.SQLite.SQLiteConnection.ClearAllPools()
        Dim map As String = Path.Combine(dir, "out", "test.otrk2_8_ozf.map")
        Assert.True(RunToMessage(dir, Function() File.Exists(map), "out/test.otrk2.xml", "-ox"))
        ' The file ends with the offset of the full-size level's trailer: size, block counts, the
        ' palette, then the offsets of the blocks, row by row.
        Dim b() As Byte = File.ReadAllBytes(Path.Combine(dir, "out", "test.otrk2_8.ozf2"))
        Dim t As Integer = BitConverter.ToInt32(b, b.Length - 16)
        For k As Integer = 0 To 15
            Dim o As Integer = t + 1036 + 4 * ((k \ 4) * BitConverter.ToInt16(b, t + 8) + k Mod 4)
            Dim s As Integer = BitConverter.ToInt32(b, o)
            Assert.Equal(Enumerable.Repeat(CByte(k Mod 4 + 5 * (k \ 4)), 4096), Ionic.Zlib.ZlibStream.UncompressBuffer(b.Skip(s).Take(BitConverter.ToInt32(b, o + 4) - s).ToArray()))
        Next
        Dim ll = File.ReadAllLines(map).Where(Function(l) l.StartsWith("MMPLL")).Select(Function(l) l.Split(","c).Skip(2).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()).ToArray()
        ' The layer's image is padded to whole 256-pixel chunks, so it reaches beyond the map's
        ' south-east corner.
        Assert.Equal(4, ll.Length)
        Assert.Equal(West, ll.Min(Function(p) p(0)), 3) : Assert.Equal(North, ll.Max(Function(p) p(1)), 3)
        Assert.InRange(ll.Max(Function(p) p(0)), East, East + 1) : Assert.InRange(ll.Min(Function(p) p(1)), South - 1, South)
        Assert.Empty(Directory.GetFiles(Path.Combine(dir, "out"), "test.otrk2_9*"))
    End Sub

    ' A SEAClear chart: 3-byte tag, colour level, size, text offset, a line table (each line here
    ' one palette colour repeated, or packed: a zlib stream of the line's colour indexes), the
    ' packed lines, the palette and the text header.
    Private Shared Sub MakeWci(f As String, w As Short, h As Short, packed As Boolean, ParamArray text() As String)
        Dim lines As Byte()() = Enumerable.Range(1, h).Select(Function(n) If(packed, Ionic.Zlib.ZlibStream.CompressBuffer(Enumerable.Repeat(CByte(n Mod 2), w).ToArray()), New Byte() {})).ToArray()
        Using bw As New BinaryWriter(File.Create(f))
            Dim at As Integer = 20 + (h + 1) * 4
            Dim pal As Integer = at + lines.Sum(Function(b) b.Length)
            bw.Write("WCI".ToCharArray())
            bw.Write(New Byte() {0, 6, 0, 0, 0, 0, 0, 0, 0})
            bw.Write(w) : bw.Write(h) : bw.Write(pal + 6)
            For line As Integer = 1 To h
                bw.Write(If(packed, at, &HC0000000 Or (line Mod 2)))
                at += lines(line - 1).Length
            Next
            bw.Write(pal)
            For Each b As Byte() In lines : bw.Write(b) : Next
            bw.Write(New Byte() {0, 0, 255, 255, 0, 0})
            bw.Write(System.Text.Encoding.ASCII.GetBytes(String.Join(vbCr, text) & vbCr & Chr(26)))
        End Using
    End Sub

    ' -sd converts every SEAClear chart of the folder: image saved as PNG in output\ with its
    ' calibrations (.map and the others the preferences name); a chart without calibration points
    ' is skipped. Chart c's lines are zlib-packed.
    <Fact>
    Public Sub SeaClearFolderIsConverted()
        Dim dir As String = NewMapDir()
        Directory.CreateDirectory(Path.Combine(dir, "sea"))
        Dim cal As String() = {"WI = 40", "HE = 30", "GD = WGS84", "PR = 0",
                "C1 = 0,0,52.0,-2.0", "C2 = 40,0,52.0,-1.0", "C3 = 40,30,51.5,-1.0", "C4 = 0,30,51.5,-2.0"}
        MakeWci(Path.Combine(dir, "sea", "a.wci"), 40, 30, False, cal)
        MakeWci(Path.Combine(dir, "sea", "b.wci"), 40, 30, False, "WI = 40", "HE = 30", "GD = WGS84")
        MakeWci(Path.Combine(dir, "sea", "c.wci"), 40, 30, True, cal)
        RunProgram(dir, "sea/a.wci", "-sd")
        Dim outDir As String = Path.Combine(dir, "sea", "output")
        Dim made As String() = Directory.GetFiles(outDir).Select(Function(f) Path.GetFileName(f)).ToArray()
        Assert.Contains("a.map", made)
        Assert.Contains("c.map", made)
        Assert.DoesNotContain(made, Function(f) f.StartsWith("b."))
        Assert.Equal({40, 30}, PngSize(Path.Combine(outDir, "a.png")))
        Dim map As String() = File.ReadAllLines(Path.Combine(outDir, "a.map"))
        Assert.Equal("a.png", map(1))
        Dim ll = map.Where(Function(l) l.StartsWith("MMPLL")).Select(Function(l) l.Split(","c).Skip(2).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()).ToArray()
        Assert.Equal(West, ll.Min(Function(p) p(0)), 3) : Assert.Equal(North, ll.Max(Function(p) p(1)), 3)
        Assert.Equal(East, ll.Max(Function(p) p(0)), 1) : Assert.Equal(South, ll.Min(Function(p) p(1)), 1)
    End Sub

    ' A JNX made by the program's own -jnx, given with -ma, has its tiles written as the atlas.
    <Fact>
    Public Sub JnxTilesBecomeMobileAtlas()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-jnx")
        RunProgram(dir, "test.jnx", "-ma", "8-9", Target(dir, "out"))
        Dim root As String = Path.Combine(dir, "out")
        Assert.Equal(Sorted(Tiles(8, 9).Select(Function(t) String.Format("{0}/{1}/{2}.png", t(0), t(1), t(2)))),
                     Names(Directory.GetFiles(root, "*", SearchOption.AllDirectories), root))
    End Sub

    ' -os (unregistered too) builds zooms 11 and 12 for a two-letter map name into the fixed store
    ' t:\ostiles\, which on this system is a folder name in the working folder.
    <Fact>
    Public Sub OsStoreTakesZoomsFromNameLength()
        Dim dir As String = NewDir()
        MakeMap(dir, "ab", 100, 100, 52.0, -2.0, 51.95, -1.95)
        WriteIni(dir)
        RunProgram(dir, "ab.map", "-os")
        Dim want As New List(Of String)
        For z As Integer = 11 To 12
            Dim r As Integer() = Range(z, 52.0, -2.0, 51.95, -1.95)
            want.Add("t:\ostiles\\" & z)
            For x As Integer = r(0) To r(1)
                want.Add("t:\ostiles\\" & z & "\" & x)
            Next
        Next
        Assert.Equal(Sorted(want), Sorted(Directory.GetDirectories(dir).Select(Function(d) d.Substring(dir.Length + 1)).Where(Function(n) n.StartsWith("t:"))))
    End Sub

    ' -tos centres the image's OS 10 km square (SU12: SU 15000 25000, about 51.02N 1.79W) at zoom
    ' 14 with a margin of height/512 + 2 tiles and loads that area from its fixed tile store; with
    ' no store there it stops at the message offering MAP and OZF2 output (the run is ended here).
    <Fact>
    Public Sub TosLoadsTheSquaresTileArea()
        Dim dir As String = NewDir()
        WriteIni(dir)
        File.WriteAllBytes(Path.Combine(dir, "SU12.png"), SolidPng(0, 128, 0))
        Dim log As String = Path.Combine(dir, "home", ".local", "share", "mapc2mapc.log")
        Dim said = Function() If(File.Exists(log), File.ReadAllText(log), "")
        Assert.True(RunToMessage(dir, Function() said().Contains("No tiles found at zoom 14"), "SU12.png", "-tos"))
        Assert.Contains("8108 atilexy 5481", said())
        Assert.Contains("8112 btilexy 5485", said())
    End Sub

    ' A tile store opened as the map (getsql): its top zoom is loaded (MBTiles rows flipped from
    ' TMS, .sqlitedb zoom as 17 - z) and -ma writes each tile back at the same place.
    <Theory>
    <InlineData("store.mbtiles")>
    <InlineData("store.sqlitedb")>
    Public Sub TileStoreOpensAsMap(store As String)
        Dim dir As String = NewDir()
        WriteIni(dir)
        Dim db As String = Path.Combine(dir, store)
        Dim colours As New Dictionary(Of String, Drawing.Color)
        If store.EndsWith(".mbtiles") Then
            Exec(db, "CREATE TABLE metadata (name text, value text); CREATE TABLE tiles (zoom_level integer, tile_column integer, tile_row integer, tile_data blob);" &
                 "INSERT INTO metadata VALUES ('name','store'), ('format','png'), ('bounds','-2.2,51.1,-0.7,52.1')")
        Else
            Exec(db, "CREATE TABLE tiles (x int, y int, z int, s int, image blob, PRIMARY KEY (x,y,z,s)); CREATE TABLE info (minzoom, maxzoom); INSERT INTO info VALUES (8, 8)")
        End If
        For Each t As Integer() In Tiles(9, 9)
            Dim c As Drawing.Color = Drawing.Color.FromArgb(40 + 60 * (t(1) Mod 2), 40 + 120 * (t(2) Mod 2), 200)
            colours.Add(t(1) & "/" & t(2), c)
            If store.EndsWith(".mbtiles") Then
                Exec(db, String.Format("INSERT INTO tiles VALUES (9, {0}, {1}, @b0)", t(1), 511 - t(2)), SolidPng(c.R, c.G, c.B))
            Else
                Exec(db, String.Format("INSERT INTO tiles VALUES ({0}, {1}, 8, 0, @b0)", t(1), t(2)), SolidPng(c.R, c.G, c.B))
            End If
        Next
        RunProgram(dir, store, "-ma", "9-9", Target(dir, "out"))
        For Each k As String In colours.Keys
            Assert.Equal(colours(k).ToArgb(), MainColour(Path.Combine(dir, "out", "9", k & ".png")).ToArgb())
        Next
    End Sub

End Class
