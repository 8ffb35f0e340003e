Imports System.Data.SQLite
Imports Ionic.Zip

' What the mobile-atlas and tile-store batch tests share: the calibrated test map, an ini that
' keeps the program off the network and ends a batch error, the Web Mercator tile ranges the map
' covers, and readers for what the jobs write.
Public MustInherit Class AtlasBatchRuns

    ' The test map: 400 x 300 pixels over 52N to 51.5N, 2W to 1W. Its tiles sit well inside tile
    ' borders at zooms 6 to 12.
    Protected Const North As Double = 52.0, West As Double = -2.0, South As Double = 51.5, East As Double = -1.0

    Protected Shared Function NewMapDir(ParamArray ini() As String) As String
        Dim dir As String = NewDir()
        MakeMap(dir, "test", 400, 300, North, West, South, East)
        WriteIni(dir, ini)
        Return dir
    End Function

    Protected Shared Sub WriteIni(dir As String, ParamArray extra() As String)
        Dim share As String = Path.Combine(dir, "home", ".local", "share")
        Directory.CreateDirectory(share)
        File.WriteAllText(Path.Combine(share, "mapc2mapc.ini"),
            String.Join(vbCrLf, New String() {"fillosm=false", "skipbatcherrors=true"}.Concat(extra)) & vbCrLf)
    End Sub

    ' Columns and rows {xmin, xmax, ymin, ymax} of the map at zoom z, counted from the north-west.
    Protected Shared Function Range(z As Integer, Optional n As Double = North, Optional w As Double = West,
                                    Optional s As Double = South, Optional e As Double = East) As Integer()
        Dim nt As Double = 2 ^ z
        Dim ty = Function(la As Double) Math.Floor((1 - Math.Log(Math.Tan(la * Math.PI / 180) + 1 / Math.Cos(la * Math.PI / 180)) / Math.PI) / 2 * nt)
        Return {CInt(Math.Floor((w + 180) / 360 * nt)), CInt(Math.Floor((e + 180) / 360 * nt)), CInt(ty(n)), CInt(ty(s))}
    End Function

    ' Every tile {z, x, y} of the map from zoom z0 to z1.
    Protected Shared Function Tiles(z0 As Integer, z1 As Integer) As List(Of Integer())
        Dim t As New List(Of Integer())
        For z As Integer = z0 To z1
            Dim r As Integer() = Range(z)
            For x As Integer = r(0) To r(1)
                For y As Integer = r(2) To r(3)
                    t.Add({z, x, y})
                Next
            Next
        Next
        Return t
    End Function

    Protected Shared Function IsPng(b As Byte(), Optional at As Long = 0) As Boolean
        Return b.Length >= at + 8 AndAlso b(at) = &H89 AndAlso b(at + 1) = &H50 AndAlso b(at + 2) = &H4E AndAlso b(at + 3) = &H47
    End Function

    ' Width and height from a PNG's header.
    Protected Shared Function PngSize(f As String) As Integer()
        Dim b As Byte() = File.ReadAllBytes(f)
        Assert.True(IsPng(b), f & " is no PNG")
        Return {BE(b, 16), BE(b, 20)}
    End Function

    Protected Shared Function BE(b As Byte(), at As Long) As Integer
        Return (CInt(b(at)) << 24) Or (CInt(b(at + 1)) << 16) Or (CInt(b(at + 2)) << 8) Or b(at + 3)
    End Function

    ' Rows of a query, each row's columns joined with "|".
    Protected Shared Function Query(db As String, sql As String) As List(Of String)
        Dim rows As New List(Of String)
        Using c As New SQLiteConnection("Data Source=" & db & ";Read Only=True;")
            c.Open()
            Using cmd As SQLiteCommand = c.CreateCommand()
                cmd.CommandText = sql
                Using r As SQLiteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                    End While
                End Using
            End Using
        End Using
        SQLiteConnection.ClearAllPools()
        Return rows
    End Function

    Protected Shared Sub Exec(db As String, sql As String, ParamArray blobs As Byte()())
        Using c As New SQLiteConnection("Data Source=" & db & ";")
            c.Open()
            Using cmd As SQLiteCommand = c.CreateCommand()
                cmd.CommandText = sql
                For i As Integer = 0 To blobs.Length - 1
                    cmd.Parameters.AddWithValue("@b" & i, blobs(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
        SQLiteConnection.ClearAllPools()
    End Sub

    ' A 256 x 256 tile of one colour, as PNG bytes.
    Protected Shared Function SolidPng(r As Integer, g As Integer, b As Integer) As Byte()
        Dim dib As FIBITMAP = FreeImage.Allocate(256, 256, 24)
        Dim c As New RGBQUAD(Drawing.Color.FromArgb(r, g, b))
        For y As Integer = 0 To 255
            For x As Integer = 0 To 255
                FreeImage.SetPixelColor(dib, CUInt(x), CUInt(y), c)
            Next
        Next
        Dim f As String = Path.GetTempFileName()
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib, f, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        FreeImage.Unload(dib)
        Dim bytes As Byte() = File.ReadAllBytes(f)
        File.Delete(f)
        Return bytes
    End Function

    ' The colour most pixels of an image have (unregistered runs scatter red crosses over maps).
    Protected Shared Function MainColour(f As String) As Drawing.Color
        Dim png As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, f, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Dim dib As FIBITMAP = FreeImage.ConvertTo24Bits(png)
        FreeImage.Unload(png)
        Dim n As New Dictionary(Of Integer, Integer)
        For y As Integer = 0 To CInt(FreeImage.GetHeight(dib)) - 1 Step 4
            For x As Integer = 0 To CInt(FreeImage.GetWidth(dib)) - 1 Step 4
                Dim c As RGBQUAD
                FreeImage.GetPixelColor(dib, CUInt(x), CUInt(y), c)
                Dim k As Integer = (CInt(c.rgbRed) << 16) Or (CInt(c.rgbGreen) << 8) Or c.rgbBlue
                n(k) = If(n.ContainsKey(k), n(k), 0) + 1
            Next
        Next
        FreeImage.Unload(dib)
        Return Drawing.Color.FromArgb(&HFF000000 Or n.OrderByDescending(Function(p) p.Value).First().Key)
    End Function

    ' The built program started as RunProgram starts it, for a job that ends by showing a message
    ' box: once done() holds, the run must still be waiting (the box is up); it is then ended.
    ' True when it was found waiting.
    Protected Shared Function RunToMessage(dir As String, done As Func(Of Boolean), ParamArray args() As String) As Boolean
        Using p As Process = Process.Start(ProgramStart(dir, args))
            p.StandardOutput.ReadToEndAsync()
            p.StandardError.ReadToEndAsync()
            Dim t As Stopwatch = Stopwatch.StartNew()
            While Not p.HasExited AndAlso t.ElapsedMilliseconds < 60000
                If done() Then
                    Threading.Thread.Sleep(1000)
                    Dim waiting As Boolean = Not p.HasExited
                    If waiting Then p.Kill()
                    p.WaitForExit()
                    Return waiting
                End If
                Threading.Thread.Sleep(200)
            End While
            If Not p.HasExited Then p.Kill()
            Return False
        End Using
    End Function

    ' An output path as the program builds its own, dir\name; the backslash is doubled because mono
    ' unescapes the command line.
    Protected Shared Function Target(dir As String, name As String) As String
        Return dir & "\\" & name
    End Function

    Protected Shared Function ErrLog(dir As String) As String
        Dim f As String = Path.Combine(dir, "home", ".local", "share", "mapc2mapc.err")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    Protected Shared Function Names(files As IEnumerable(Of String), root As String) As List(Of String)
        Return files.Select(Function(f) f.Substring(root.Length + 1)).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
    End Function

    Protected Shared Function Sorted(s As IEnumerable(Of String)) As List(Of String)
        Return s.OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
    End Function

End Class

' Batch directives -ma -mb -mm -mg -mf -mx -mv -mz -mq -mo -ms -mt -mi -mn -mr -m2 -mw -mc -my:
' test.map -m? zmin-zmax output, one test per writer path of write_mobile_atlas/marley.
Public Class MobileAtlasBatchTests
    Inherits AtlasBatchRuns

    ' Tile folders: zoom\x\y with each format's name (-ms as zZ\y\x); -mr and -m2 build only the
    ' highest level.
    <Theory>
    <InlineData("-ma", "{0}/{1}/{2}.png", 7)>
    <InlineData("-mm", "{0}/{1}/{2}.png.tile", 7)>
    <InlineData("-mv", "{0}/{1}/{2}.png.andnav", 7)>
    <InlineData("-mb", "{0}/{1}/{2}.png.bcnav", 7)>
    <InlineData("-my", "{0}/{1}/{2}", 7)>
    <InlineData("-ms", "z{0}/{2}/{1}.png", 7)>
    <InlineData("-mr", "{0}/{1}/{2}.png", 9)>
    Public Sub TileFolderHoldsEveryTileOfEachZoom(directive As String, layout As String, lowest As Integer)
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", directive, "7-9", Target(dir, "out"))
        Dim root As String = Path.Combine(dir, "out")
        Assert.Equal(Sorted(Tiles(lowest, 9).Select(Function(t) String.Format(layout, t(0), t(1), t(2)))),
                     Names(Directory.GetFiles(root, "*", SearchOption.AllDirectories), root))
        For Each f As String In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
            Assert.Equal({256, 256}, PngSize(f))
        Next
    End Sub

    ' SQLite stores: RMaps .sqlitedb keeps zoom as 17 - z, MBTiles counts rows from the south
    ' (TMS), Navitel .nmap (JPEG tiles) and OsmAnd .sqlite (key z*4^z + x*2^z + y) number from the
    ' north-west.
    <Theory>
    <InlineData("-mt", "out.sqlitedb", "SELECT 17-z, x, y, hex(substr(image,1,4)) FROM tiles WHERE s=0", "SELECT minzoom, maxzoom FROM info", "8|10", "89504E47")>
    <InlineData("-mi", "out.mbtiles", "SELECT zoom_level, tile_column, (1<<zoom_level)-1-tile_row, hex(substr(tile_data,1,4)) FROM tiles",
        "SELECT (SELECT value FROM metadata WHERE name='minzoom'), (SELECT value FROM metadata WHERE name='maxzoom'), (SELECT value FROM metadata WHERE name='format')", "7|9|png", "89504E47")>
    <InlineData("-mn", "out.nmap", "SELECT Zoom, X, Y, hex(substr(Tile,1,4)) FROM Tiles JOIN TilesData USING (id)",
        "SELECT group_concat(Zoom||':'||MinX||'-'||MaxX||':'||MinY||'-'||MaxY, ' ') FROM (SELECT * FROM MapInfo ORDER BY Zoom)", "7:63-63:42-42 8:126-127:84-85 9:253-254:169-170", "FFD8FFE0")>
    <InlineData("-mw", "out.sqlite", "SELECT key, hex(substr(tile,1,4)) FROM tiles", "SELECT DISTINCT provider FROM tiles", "MAPC2MAPC", "89504E47")>
    Public Sub SqliteStoreHoldsEveryTileNumberedAsItsFormat(directive As String, store As String, tileSql As String, meta As String, want As String, image As String)
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", directive, "7-9", Target(dir, store))
        Dim db As String = Path.Combine(dir, store)
        Dim expect As IEnumerable(Of String) = Tiles(7, 9).Select(Function(t) If(directive = "-mw",
            CStr(CLng(t(0) * 4 ^ t(0) + t(1) * 2 ^ t(0) + t(2))), t(0) & "|" & t(1) & "|" & t(2)) & "|" & image)
        Assert.Equal(Sorted(expect), Sorted(Query(db, tileSql)))
        Assert.Equal(want, Query(db, meta).Single())
    End Sub

    ' An OsmAnd store written a second time: its tiles (here 1 x 1 stand-ins) are replaced by the
    ' map's 256-pixel tiles.
    <Fact>
    Public Sub OsmAndStoreWrittenAgainReplacesItsTiles()
        Dim dir As String = NewMapDir()
        Dim db As String = Path.Combine(dir, "out.sqlite")
        RunProgram(dir, "test.map", "-mw", "9-9", Target(dir, "out.sqlite"))
        Dim dib As FIBITMAP = FreeImage.Allocate(1, 1, 24)
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib, Path.Combine(dir, "dot.png"), FREE_IMAGE_SAVE_FLAGS.DEFAULT) : FreeImage.Unload(dib)
        Using c As New Data.SQLite.SQLiteConnection("Data Source=" & db)
            c.Open()
            Using cmd As New Data.SQLite.SQLiteCommand("UPDATE tiles SET tile = @t", c)
                cmd.Parameters.AddWithValue("@t", File.ReadAllBytes(Path.Combine(dir, "dot.png")))
                Assert.Equal(Tiles(9, 9).Count, cmd.ExecuteNonQuery())
            End Using
        End Using
        Data.SQLite.SQLiteConnection.ClearAllPools()
        RunProgram(dir, "test.map", "-mw", "9-9", Target(dir, "out.sqlite"))
        Assert.Equal({"00000100"}, Query(db, "SELECT DISTINCT hex(substr(tile,17,4)) FROM tiles"))
    End Sub

    ' Bounds of the MBTiles metadata enclose the map (minlon,minlat,maxlon,maxlat).
    <Fact>
    Public Sub MbtilesBoundsEncloseTheMap()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-mi", "9-9", Target(dir, "out.mbtiles"))
        Dim b As Double() = Query(Path.Combine(dir, "out.mbtiles"), "SELECT value FROM metadata WHERE name='bounds'").Single().Split(","c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()
        Assert.InRange(b(0), -2.2, West) : Assert.InRange(b(1), 51.1, South)
        Assert.InRange(b(2), East, -0.7) : Assert.InRange(b(3), North, 52.1)
    End Sub

    ' OruxMaps database: one layer a zoom, tiles numbered from the map's own corner, and the
    ' calibration XML giving each layer's chunks and the map's bounds.
    <Fact>
    Public Sub OruxDatabaseHoldsEachLayerWithItsCalibration()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-mx", "7-9", Target(dir, "out"))
        Dim xml As String = File.ReadAllText(Path.Combine(dir, "out", "test.otrk2.xml"))
        Dim chunks = Text.RegularExpressions.Regex.Matches(xml, "layerLevel=""(\d+)"">\s*<MapName>.*?</MapName>\s*<MapChunks xMax=""(\d+)"" yMax=""(\d+)""")
        Assert.Equal({"7", "8", "9"}, chunks.Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
        Dim want As New List(Of String)
        For Each m As Text.RegularExpressions.Match In chunks
            For x As Integer = 0 To CInt(m.Groups(2).Value) - 1
                For y As Integer = 0 To CInt(m.Groups(3).Value) - 1
                    want.Add(m.Groups(1).Value & "|" & x & "|" & y)
                Next
            Next
        Next
        Assert.Equal(Sorted(want), Sorted(Query(Path.Combine(dir, "out", "OruxMapsImages.db"), "SELECT z, x, y FROM tiles")))
        Dim bounds = Text.RegularExpressions.Regex.Match(xml, "<MapBounds minLat=""([-.\d]+)"" maxLat=""([-.\d]+)"" minLon=""([-.\d]+)"" maxLon=""([-.\d]+)""")
        Dim v = Function(i As Integer) Double.Parse(bounds.Groups(i).Value, Globalization.CultureInfo.InvariantCulture)
        Assert.Equal(South, v(1), 1) : Assert.Equal(North, v(2), 3) : Assert.Equal(West, v(3), 3) : Assert.Equal(East, v(4), 1)
    End Sub

    ' OruxMaps folders: "name zz" a level, its .omc2 pieces numbered from the level's first tile.
    <Fact>
    Public Sub OruxFoldersHoldEachLevelsPieces()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-mo", "8-9", Target(dir, "out"))
        Dim root As String = Path.Combine(dir, "out")
        Dim want As New List(Of String) From {"test.otrk2.xml"}
        For z As Integer = 8 To 9
            Dim r As Integer() = Range(z)
            want.Add(String.Format("test 0{0}/test 0{0}.otrk2.xml", z))
            For Each t As Integer() In Tiles(z, z)
                want.Add(String.Format("test 0{0}/set/test 0{0}_{1}_{2}.omc2", z, t(1) - r(0), t(2) - r(2)))
            Next
        Next
        Assert.Equal(Sorted(want), Names(Directory.GetFiles(root, "*", SearchOption.AllDirectories), root))
    End Sub

    ' AlpineQuest .aqm: one FLATPACK file, a level header per zoom with rows counted from the
    ' south as 2^z - y, an entry x_(2^z - y) per tile and the PNGs packed after.
    <Fact>
    Public Sub AlpineQuestPackHoldsLevelsAndTiles()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-mq", "8-9", Target(dir, "out.aqm"))
        Dim b As Byte() = File.ReadAllBytes(Path.Combine(dir, "out.aqm"))
        Dim s As String = Text.Encoding.GetEncoding(28591).GetString(b)
        Assert.StartsWith("FLATPACK1", s)
        For z As Integer = 8 To 9
            Dim r As Integer() = Range(z)
            Assert.Contains(String.Format("id = {0}" & vbLf & "Name = test", z), s)
            Assert.Contains(String.Format("xtmin = {0}" & vbLf & "xtmax = {1}" & vbLf & "ytmin = {2}" & vbLf & "ytmax = {3}", r(0), r(1), 2 ^ z - r(3), 2 ^ z - r(2)), s)
        Next
        For Each t As Integer() In Tiles(8, 9)
            Assert.Contains(vbNullChar & t(1) & "_" & (2 ^ t(0) - t(2)) & vbNullChar, s)
        Next
        Assert.Equal(Tiles(8, 9).Count, Text.RegularExpressions.Regex.Matches(s, ChrW(&H89) & "PNG").Count)
        Assert.False(Directory.Exists(Path.Combine(dir, "home", ".local", "share", "alpine")))
    End Sub

    ' MGMaps cache (its folder given as Linux gives it): cache.conf, a folder name_z a zoom, an
    ' .mgm a block of 8 x 8 tiles holding a count and each tile's place in the block.
    <Fact>
    Public Sub MgMapsCacheHoldsBlocksOfTiles()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-mg", "8-9", Path.Combine(dir, "out"))
        Dim root As String = Path.Combine(dir, "out")
        Assert.Contains("tiles_per_file=64", File.ReadAllText(Path.Combine(root, "cache.conf")))
        For z As Integer = 8 To 9
            Dim r As Integer() = Range(z)
            Dim b As Byte() = File.ReadAllBytes(Path.Combine(root, "out_" & z, (r(0) \ 8) & "_" & (r(2) \ 8) & ".mgm"))
            Dim n As Integer = Tiles(z, z).Count
            Assert.Equal(n, b(0) * 256 + b(1))
            Dim places As New List(Of String)
            For i As Integer = 0 To n - 1
                places.Add(b(2 + i * 6) & "," & b(3 + i * 6))
            Next
            Assert.Equal(Sorted(Tiles(z, z).Select(Function(t) (t(1) Mod 8) & "," & (t(2) Mod 8))), Sorted(places))
            Assert.True(IsPng(b, 386))
        Next
    End Sub

    ' GEMF: header, one range a zoom with its columns and rows, an index entry a tile pointing at
    ' its PNG; the .zdat beside it holds the install script.
    <Fact>
    Public Sub GemfHoldsRangesAndIndexedTiles()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-mf", "7-9", Path.Combine(dir, "out.gemf"))
        Dim b As Byte() = File.ReadAllBytes(Path.Combine(dir, "OUT.gemf"))
        Assert.Equal({4, 256, 1, 0, 9}, {BE(b, 0), BE(b, 4), BE(b, 8), BE(b, 12), BE(b, 16)})
        Assert.Equal("MAPC2MAPC", Text.Encoding.ASCII.GetString(b, 20, 9))
        Assert.Equal(3, BE(b, 29))
        Dim count As Integer = 0
        For i As Integer = 0 To 2
            Dim at As Integer = 33 + i * 32
            Dim r As Integer() = Range(7 + i)
            Assert.Equal({7 + i, r(0), r(1), r(2), r(3), 0, 0}, {BE(b, at), BE(b, at + 4), BE(b, at + 8), BE(b, at + 12), BE(b, at + 16), BE(b, at + 20), BE(b, at + 24)})
            Dim idx As Integer = BE(b, at + 28)
            For t As Integer = 0 To (r(1) - r(0) + 1) * (r(3) - r(2) + 1) - 1
                Assert.Equal(0, BE(b, idx + t * 12))
                Assert.True(IsPng(b, BE(b, idx + t * 12 + 4)))
                count += 1
            Next
        Next
        Assert.Equal(Tiles(7, 9).Count, count)
        Using z As ZipFile = ZipFile.Read(Path.Combine(dir, "OUT.zdat"))
            Assert.Equal({"OUT.sql"}, z.EntryFileNames.ToArray())
        End Using
        Assert.False(File.Exists(Path.Combine(dir, "OUT.sql")))
    End Sub

    ' AFTrack .osz: a zip of Manifest.txt and the top zoom's tiles only.
    <Fact>
    Public Sub OszHoldsManifestAndTopZoomTiles()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-mz", "7-9", Target(dir, "out.osz"))
        Dim r As Integer() = Range(9)
        Using z As ZipFile = ZipFile.Read(Path.Combine(dir, "out.osz"))
            Assert.Equal(Sorted(Tiles(9, 9).Select(Function(t) String.Format("9/{0}/{1}.png", t(1), t(2))).Concat({"Manifest.txt"})),
                         Sorted(z.EntryFileNames.Where(Function(n) Not n.EndsWith("/"))))
            Using rd As New StreamReader(z("Manifest.txt").OpenReader())
                Assert.Equal(String.Format("zoom=9|minx={0}|maxx={1}|miny={2}|maxy={3}", r(0), r(1), r(2), r(3)),
                             String.Join("|", rd.ReadToEnd().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)))
            End Using
        End Using
    End Sub

    ' Naviator .chart: the PNGs, then an index of \z\x\y names (rows from the south) with offset
    ' and length, and the index size last.
    <Fact>
    Public Sub NaviatorChartIndexesEveryTile()
        Dim dir As String = NewMapDir()
        RunProgram(dir, "test.map", "-mc", "8-9", Target(dir, "out.chart"))
        Dim b As Byte() = File.ReadAllBytes(Path.Combine(dir, "out.chart"))
        Dim at As Integer = b.Length - 4 - BitConverter.ToInt32(b, b.Length - 4)
        Dim n As Integer = BitConverter.ToInt32(b, at) : at += 4
        Dim got As New List(Of String)
        For i As Integer = 1 To n
            Dim k As Integer = BitConverter.ToInt32(b, at)
            got.Add(Text.Encoding.ASCII.GetString(b, at + 4, k))
            Dim off As Integer = BitConverter.ToInt32(b, at + 4 + k)
            Assert.True(IsPng(b, off))
            Assert.Equal(&H49454E44, BE(b, off + BitConverter.ToInt32(b, at + 8 + k) - 8))
            at += 12 + k
        Next
        Assert.Equal(Sorted(Tiles(8, 9).Select(Function(t) String.Format("\{0}\{1}\{2}", t(0), t(1), 2 ^ t(0) - 1 - t(2)))), Sorted(got))
    End Sub

End Class
