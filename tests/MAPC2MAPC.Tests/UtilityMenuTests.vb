Imports System.Reflection
Imports System.Windows.Forms
Imports System.Data.SQLite
Imports MAPC2MAPC
Imports MAPC2MAPC.Tests.MenuJobTests

' The jobs of the Map Source, Utilities, Settings and Help menus and of the wizard's buttons,
' each through its menu item or button with the program's dialogs answered. Tile sources are
' local folders; nothing goes to the network.
Public Class UtilityMenuTests

    Private Shared Sub SaveTile(file As String, colour As Drawing.Color)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim d As FIBITMAP = FreeImage.Allocate(256, 256, 24)
        Dim c As New RGBQUAD(colour)
        For x As Integer = 0 To 255
            For y As Integer = 0 To 255
                FreeImage.SetPixelColor(d, CUInt(x), CUInt(y), c)
            Next
        Next
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, d, file, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        FreeImage.Unload(d)
    End Sub

    Private Shared Sub Tile(z As Integer, lat As Double, lon As Double, ByRef x As Integer, ByRef y As Integer)
        Dim dx, dy As Double
        geofunctions.ll2xyz(dx, dy, z, lat, lon)
        x = CInt(Math.Floor(dx)) : y = CInt(Math.Floor(dy))
    End Sub

    ' A message box or input box: its text box (if any) given text, then OK.
    Private Shared Function InputAnswer(text As String) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   Dim tb As TextBox = AllOf(Of TextBox)(f).FirstOrDefault()
                   Dim ok As Button = AllOf(Of Button)(f).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "OK")
                   If tb Is Nothing Or ok Is Nothing Or TypeOf f Is Form5 Then Return False
                   tb.Text = text
                   Later(f, Sub() ok.PerformClick())
                   Return True
               End Function
    End Function

    Private Shared Function AllOf(Of T As Control)(c As Control) As IEnumerable(Of T)
        Dim l As New List(Of T)
        For Each k As Control In c.Controls
            If TypeOf k Is T Then l.Add(DirectCast(k, T))
            l.AddRange(AllOf(Of T)(k))
        Next
        Return l
    End Function

    ' Map Source › Define with North/south/east/west: the area's tiles (with their margin of two)
    ' come from the local z\x\y store chosen in Form19 and make one Mercator map.
    <Fact>
    Public Sub MapFromTileSourceIsBuiltFromTheLocalStore()
        Dim dir As String = NewDir()
        Dim tx, ty As Integer
        Tile(10, 50.02, 1.02, tx, ty)
        SaveTile(Path.Combine(dir, "10", tx.ToString(), ty & ".png"), Drawing.Color.FromArgb(200, 30, 40))
        Reset()
        Dim i As Integer = Math.Min(Module1.nturl + 1, 40)
        Module1.turl(i) = "local test|" & dir & "/{z}/{x}/{y}.png"
        Module1.nturl = i
        Answering(Sub() Program().DefineWithNorthsoutheastwestToolStripMenuItem.PerformClick(),
                  LatLongAnswer(),
                  CornerAnswer(50.04, 1.0, 50.0, 1.04),
                  FormAnswer(Of Form19)(Sub(f)
                                            f.ListBox1.SelectedIndex = i - 1
                                            f.TextBox1.Text = "10"
                                            f.CheckBox1.Checked = False
                                            f.Button1.PerformClick()
                                        End Sub))
        Assert.Equal(5 * 256, Module1.iwide)
        Assert.Equal(5 * 256, Module1.ihigh)
        ' The store's tile is the middle one; the unregistered marks leave most of it as stored.
        Dim same As Integer = 0
        For k As Integer = 0 To 99
            Dim c As RGBQUAD = Pixel(2 * 256 + 5 + (k Mod 10) * 24, 2 * 256 + 5 + (k \ 10) * 24)
            If c.rgbRed = 200 And c.rgbGreen = 30 And c.rgbBlue = 40 Then same += 1
        Next
        Assert.True(same > 80, "pixels of the stored tile: " & same)
        Dim la, lo, tla, tlo As Double
        Corner(2 * 256, 2 * 256, la, lo)
        geofunctions.xyz2ll(tx, ty, 10, tla, tlo)
        Assert.Equal(tla, la, 4)
        Assert.Equal(tlo, lo, 4)
    End Sub

    ' Utilities › Convert Tile Store area to TIFF: the routine behind the menu (tile2tiff) makes
    ' one palette TIFF of the area's tiles, in their colours, with a tile of margin round them.
    <Fact>
    Public Sub TileStoreAreaBecomesOneTiff()
        Dim dir As String = NewDir()
        Dim tx, ty As Integer
        Tile(12, 47.01, 8.01, tx, ty)
        Dim one As String = Path.Combine(dir, "12", tx.ToString(), ty & ".png")
        SaveTile(one, Drawing.Color.Red)
        Reset()
        ' A .map of a PNG loaded before, as after File › Load Calibrated Map.
        Module1.inext = "map"
        Module1.outext = "png"
        Dim tiff As String = Path.Combine(dir, "area.tif")
        Answering(Sub() tile2tiff.dotile2tiff(one, tiff, 47.015, 47.005, 8.015, 8.005))
        Dim d As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_TIFF, tiff, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Assert.False(d.IsNull)
        Assert.Equal(3UI * 256, FreeImage.GetWidth(d))
        Dim h As Integer = CInt(FreeImage.GetHeight(d))
        Dim mid As RGBQUAD
        Dim d24 As FIBITMAP = FreeImage.ConvertTo24Bits(d)
        ' The red tile's middle, in the second row of tiles (FreeImage rows count from the bottom),
        ' stays red; the colormap's 65280 reads as 254.
        FreeImage.GetPixelColor(d24, 384UI, CUInt(h - 1 - 384), mid)
        FreeImage.Unload(d24)
        Assert.True(mid.rgbRed >= 254 And mid.rgbGreen = 0 And mid.rgbBlue = 0, mid.rgbRed & "," & mid.rgbGreen & "," & mid.rgbBlue)
        FreeImage.Unload(d)
        Assert.True(h >= 256)
        ' Its corners (slots 1 to 4: NW, NE, SE, SW) hold the area with its margin.
        Assert.True(Module1.lat(1) > 47.015 And Module1.lat(3) < 47.005, Module1.lat(1) & " " & Module1.lat(3))
        Assert.True(Module1.lon(1) < 8.005 And Module1.lon(2) > 8.015, Module1.lon(1) & " " & Module1.lon(2))
        ' Its .map's south-east corner line, in degrees, where its last pixel lies.
        Dim se() As String = File.ReadAllLines(Path.Combine(dir, "area.map")).First(Function(l) l.StartsWith("MMPLL,3,")).Split(","c)
        Assert.Equal(Module1.lon(3), Double.Parse(se(2), Globalization.CultureInfo.InvariantCulture), 0.001)
        Assert.Equal(Module1.lat(3), Double.Parse(se(3), Globalization.CultureInfo.InvariantCulture), 0.001)
        ' Its .jpr gives the TIFF's own image type.
        Assert.Contains("it=tif", File.ReadAllLines(Path.Combine(dir, "area.jpr")))
        ' Its GeoTIFF keys give GDAL the coordinate system, Web Mercator, without complaint.
        Dim said As String = RunGdal("gdalinfo", """" & tiff & """")
        Assert.Contains("ID[""EPSG"",3857]", said)
        Assert.DoesNotContain("corrupt", said)
    End Sub

    ' Utilities › Convert charts to Maps: the tiles of a .navipack (tile code z, y, x in 20 bits
    ' each) become a Mercator map whose .map corner lines lie where its tiles do.
    <Fact>
    Public Sub NavipackChartsBecomeMapsWithTheirCorners()
        Dim dir As String = NewDir()
        Dim tx, ty As Integer
        Tile(12, 47.01, 8.01, tx, ty)
        Dim png As String = Path.Combine(dir, "t.png")
        SaveTile(png, Drawing.Color.Red)
        Dim pack As String = Path.Combine(dir, "charts.navipack")
        Using cn As New SQLiteConnection("Data Source=" & pack)
            cn.Open()
            Using cmd As New SQLiteCommand("CREATE TABLE tiles (id INTEGER, code INTEGER, image BLOB); INSERT INTO tiles VALUES (1, @c, @i)", cn)
                cmd.Parameters.AddWithValue("@c", (12L << 40) Or (CLng(ty) << 20) Or tx)
                cmd.Parameters.AddWithValue("@i", File.ReadAllBytes(png))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Reset()
        ' Its open dialog is its own, answered through the dialog's owner.
        Answering(Sub() Program().ConvertChartsToMapsToolStripMenuItem.PerformClick(),
                  Function(f As Form)
                      Dim o As FieldInfo = f.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic)
                      Return o IsNot Nothing AndAlso TypeOf o.GetValue(f) Is OpenFileDialog AndAlso FileAnswer(DirectCast(o.GetValue(f), FileDialog), pack)(f)
                  End Function)
        Dim se() As String = File.ReadAllLines(Path.Combine(dir, "charts_12_1.map")).First(Function(l) l.StartsWith("MMPLL,3,")).Split(","c)
        Dim la, lo As Double
        geofunctions.xyz2ll(tx + 1, ty + 1, 12, la, lo)
        Assert.Equal(lo, Double.Parse(se(2), Globalization.CultureInfo.InvariantCulture), 0.001)
        Assert.Equal(la, Double.Parse(se(3), Globalization.CultureInfo.InvariantCulture), 0.001)
    End Sub

    ' Utilities › Convert huge file to Mobile Atlas, format 5: the file (a PNG with its world file)
    ' cut by GDAL becomes z\x\y tiles without extension in the folder name_atlas.
    <Fact>
    Public Sub HugeFileBecomesTilesWithoutExtension()
        Dim dir As String = NewDir()
        MakeMap(dir, "huge", 600, 400, 46.5, 7.0, 46.0, 8.0)
        File.WriteAllLines(Path.Combine(dir, "huge.pgw"), {"0.0016666667", "0", "0", "-0.00125", "7.0008333333", "46.499375"})
        For Each f As String In {"gdal_translate.exe", "gdalinfo.exe"}
            File.Copy(Path.Combine(ProgramDir, f), Path.Combine(dir, f))
        Next
        Reset()
        Module1.prefgdal = Path.Combine(dir, "gdal_translate.exe")
        Answering(Sub() Program().ConvertHugeFielToMobileAtlasToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "huge.png")),
                  FormAnswer(Of Form45)(Sub(f)
                                            f.ListBox1.SelectedIndex = 4
                                            f.Button1.PerformClick()
                                        End Sub),
                  DatumAnswer())
        Module1.prefgdal = ""
        Dim tiles As String() = Directory.GetFiles(Path.Combine(dir, "huge_atlas"), "*", SearchOption.AllDirectories)
        Assert.NotEmpty(tiles)
        Assert.All(tiles, Sub(t) Assert.Matches("/huge_atlas/\d+/\d+/\d+$", t))
    End Sub

    ' Utilities › Merge/Convert Tile Stores: a z\x\y folder copied into a new mbtiles store, rows
    ' counted from the bottom as mbtiles keeps them.
    <Fact>
    Public Sub TileFolderIsCopiedIntoAnMbtilesStore()
        Dim dir As String = NewDir()
        SaveTile(Path.Combine(dir, "src", "3", "4", "2.png"), Drawing.Color.Red)
        SaveTile(Path.Combine(dir, "src", "3", "5", "2.png"), Drawing.Color.Blue)
        Reset()
        Dim mb As String = Path.Combine(dir, "out.mbtiles")
        Answering(Sub() Program().MergeTileStoresToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "src", "3", "4", "2.png")),
                  FileAnswer(Program().DlgFileSave, mb))
        Using cn As New SQLiteConnection("Data Source=" & mb)
            cn.Open()
            Using cmd As New SQLiteCommand("SELECT zoom_level, tile_column, tile_row FROM tiles ORDER BY tile_column", cn)
                Using r As SQLiteDataReader = cmd.ExecuteReader()
                    Assert.True(r.Read())
                    Assert.Equal(3L, CLng(r(0))) : Assert.Equal(4L, CLng(r(1))) : Assert.Equal(5L, CLng(r(2)))
                    Assert.True(r.Read())
                    Assert.Equal(5L, CLng(r(1))) : Assert.Equal(5L, CLng(r(2)))
                    Assert.False(r.Read())
                End Using
            End Using
        End Using
    End Sub

    ' Utilities › Merge Maps: two maps side by side become one, saved with its calibration.
    <Fact>
    Public Sub MergeMapsJoinsTwoMapsIntoOneCalibratedMap()
        Dim dir As String = NewDir()
        MakeMap(dir, "ma", 100, 50, 48.0, 1.0, 47.0, 2.0)
        MakeMap(dir, "mb", 100, 50, 48.0, 2.0, 47.0, 3.0)
        Reset()
        Dim merged As String = Path.Combine(dir, "merged.png")
        Answering(Sub() Program().MergeMapsToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "ma.map")),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "mb.map")),
                  FormAnswer(Of form8)(Sub(f As form8)
                                           f.CheckBox1.Checked = False
                                           f.CheckBox2.Checked = True
                                           f.Button1.PerformClick()
                                       End Sub),
                  Function(f As Form) FileAnswer(MAPC2MAPC.My.MyProject.Forms.Form1.DlgFileSave, merged)(f))
        Dim d As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, merged, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Dim w As Integer = CInt(FreeImage.GetWidth(d))
        FreeImage.Unload(d)
        Assert.InRange(w, 195, 205)
        Reset()
        Answering(Sub()
                      Run("loadcal", Path.Combine(dir, "merged.map"))
                      Run("calccal", True)
                  End Sub)
        Dim la, lo As Double
        Corner(0, 0, la, lo)
        Assert.Equal(48.0, la, 1)
        Assert.Equal(1.0, lo, 1)
        Corner(Module1.iwide - 1, Module1.ihigh - 1, la, lo)
        Assert.Equal(47.0, la, 1)
        Assert.Equal(3.0, lo, 1)
    End Sub

    ' The program's folder dialog given a folder (as Mono gives it, with "/"), then OK.
    Private Shared Function FolderAnswer(folder As String) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   Dim fb As FolderBrowserDialog = Program().FolderBrowserDialog1
                   If f IsNot GetType(CommonDialog).GetField("form", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(fb) Then Return False
                   fb.SelectedPath = folder
                   f.DialogResult = DialogResult.OK
                   Return True
               End Function
    End Function

    ' Utilities › Convert KMZ to Mobile Atlas: the KMZ, picked from those its file dialog lists,
    ' becomes tiles of its overlay in the folder chosen.
    <Fact>
    Public Sub KmzPickedFromTheListBecomesTiles()
        Dim dir As String = NewDir()
        Dim kmz As String = OverlayKmz(dir)
        Reset()
        Module1.map_dir = dir
        Dim dlg As FileDialog = Program().dlgFileOpen
        Answering(Sub() Program().ConvertKMZToMobileAtlasToolStripMenuItem.PerformClick(),
                  Function(f As Form)
                      Dim view As ListView = DirectCast(GetType(FileDialog).GetField("mwfFileView", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg), ListView)
                      If Not view.Items.Cast(Of ListViewItem)().Any(Function(i) i.Text = "ov.kmz") Then Return False
                      Return FileAnswer(dlg, kmz)(f)
                  End Function,
                  FolderAnswer(Path.Combine(dir, "out")))
        Assert.NotEmpty(Directory.GetFiles(Path.Combine(dir, "out"), "*.png", SearchOption.AllDirectories))
    End Sub

    ' Utilities › Convert Mobile Atlas to Time2Place: a z/x/y folder becomes a table named after
    ' the folder in the Time2Place database.
    <Fact>
    Public Sub TileFolderBecomesATime2PlaceTable()
        Dim dir As String = NewDir()
        SaveTile(Path.Combine(dir, "alps", "9", "270", "180.png"), Drawing.Color.Red)
        Dim db As String = Path.Combine(dir, "t2p.db")
        Using cn As New SQLiteConnection("Data Source=" & db)
            cn.Open()
            Call New SQLiteCommand("CREATE TABLE myMAPS (id integer, mapname text, maptable text, zoomlevels text, info text)", cn).ExecuteNonQuery()
        End Using
        Reset()
        Module1.preft2p = db
        Answering(Sub() Program().ConvertMobileATlasToTime2PlaceToolStripMenuItem.PerformClick(),
                  FolderAnswer(Path.Combine(dir, "alps")),
                  BoxAnswer("Time2Place server updated"))
        Using cn As New SQLiteConnection("Data Source=" & db)
            cn.Open()
            Assert.Equal("alps1|9", CStr(New SQLiteCommand("SELECT maptable || '|' || zoomlevels FROM myMAPS", cn).ExecuteScalar()))
            Assert.Equal("9|270|180", CStr(New SQLiteCommand("SELECT z || '|' || x || '|' || y FROM alps1", cn).ExecuteScalar()))
        End Using
    End Sub

    ' Convert ESRI cache to Mobile Atlas (esri2mobat; its menu item is shown to registered copies
    ' only): the tile L09/R<row>/C<column> of an exploded Web Mercator cache comes out as 9/column/row.
    <Fact>
    Public Sub EsriCacheTileGoesIntoTheAtlas()
        Dim dir As String = NewDir()
        Dim lods As String = String.Concat(Enumerable.Range(0, 10).Select(Function(z) String.Format(Globalization.CultureInfo.InvariantCulture,
            "<LODInfo><LevelID>{0}</LevelID><Resolution>{1}</Resolution></LODInfo>", z, 156543.03392804097 / 2 ^ z)))
        File.WriteAllText(Path.Combine(dir, "conf.xml"), "<CacheInfo><TileCacheInfo><SpatialReference><WKT>PROJCS[""Web_Mercator"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Mercator""],PARAMETER[""Central_Meridian"",0.0],UNIT[""Meter"",1.0]]</WKT></SpatialReference>" &
            "<TileOrigin><X>-20037508.342787</X><Y>20037508.342787</Y></TileOrigin><TileCols>256</TileCols><TileRows>256</TileRows><LODInfos>" & lods & "</LODInfos></TileCacheInfo>" &
            "<CacheStorageInfo><StorageFormat>esriMapCacheStorageModeExploded</StorageFormat></CacheStorageInfo></CacheInfo>" & vbLf)
        SaveTile(Path.Combine(dir, "_alllayers", "L09", "R000000b4", "C0000010e.png"), Drawing.Color.Red)
        Reset()
        ' No image size left from a map loaded before (each tile is checked against it).
        For Each n As String In {"inw", "inh"}
            GetType(Form1).GetField(n, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Program(), 0)
        Next
        Answering(Sub() Run("esri2mobat"),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "conf.xml")),
                  FolderAnswer(Path.Combine(dir, "out")))
        Using b As New Drawing.Bitmap(Path.Combine(dir, "out", "9", "270", "180.png"))
            Assert.Equal(Drawing.Color.Red.ToArgb(), b.GetPixel(128, 128).ToArgb())
        End Using
    End Sub

    ' Utilities › View SQLITEDB, MBTiles Map or Tile Store on a tile of a z/x/y folder: the viewer
    ' opens on that tile with its neighbours beside and below it.
    <Fact>
    Public Sub ViewerShowsTheTileFolder()
        Dim dir As String = NewDir()
        SaveTile(Path.Combine(dir, "9", "270", "180.png"), Drawing.Color.Red)
        SaveTile(Path.Combine(dir, "9", "271", "180.png"), Drawing.Color.Blue)
        SaveTile(Path.Combine(dir, "9", "270", "181.png"), Drawing.Color.Yellow)
        Reset()
        Dim shown As New List(Of Integer)
        Dim before As Drawing.Bitmap = Nothing, after As Drawing.Bitmap = Nothing
        Answering(Sub() Program().ViewSQLITEDBToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "9", "270", "180.png")),
                  FormAnswer(Of form2)(Sub(f)
                                           Application.DoEvents()
                                           Dim b As Drawing.Bitmap = Snapshot(f)
                                           shown.AddRange({b.GetPixel(10, 10).ToArgb(), b.GetPixel(300, 10).ToArgb(), b.GetPixel(10, 300).ToArgb()})
                                           before = b
                                           f.Width -= 20
                                           after = Snapshot(f)
                                           f.Close()
                                       End Sub))
        Assert.Equal({Drawing.Color.Red.ToArgb(), Drawing.Color.Blue.ToArgb(), Drawing.Color.Yellow.ToArgb()}, shown)
        ' The window resized draws a new snapshot and frees the one it replaces (Mono: a freed
        ' bitmap has no size).
        Assert.NotSame(before, after)
        Assert.Throws(Of ArgumentException)(Function() before.Width)
        Assert.True(after.Width > 0)
    End Sub

    ' Utilities › Create numbered map pins: pins 1 to N saved as N.png in the folder chosen.
    <Fact>
    Public Sub NumberedMapPinsAreSavedInTheChosenFolder()
        Dim dir As String = NewDir()
        Answering(Sub() Program().CreateNumberedMapPinsToolStripMenuItem.PerformClick(),
                  InputAnswer("3"),
                  InputAnswer("24"),
                  FolderAnswer(dir))
        For i As Integer = 1 To 3
            Dim d As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, i & ".png"), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            Assert.False(d.IsNull, i & ".png")
            Assert.Equal(24UI, FreeImage.GetWidth(d))
            FreeImage.Unload(d)
        Next
        Assert.False(File.Exists(Path.Combine(dir, "4.png")))
    End Sub

    ' Utilities › Coordinate Conversion: a WGS 84 position shown as its plus code and UTM, and
    ' another in a grid in feet (gdaltransform gives 775086.49 2956519.89 for EPSG:2249).
    <Fact>
    Public Sub CoordinateConversionShowsPlusCodeUtmAndFeet()
        Reset()
        Module1.form47count = 0
        Dim shown As String = "", feet As String = ""
        Answering(Sub() Program().CoordinateConversionToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form47)(Sub(f)
                                            f.ListBox1.SelectedIndex = 0
                                            f.ListBox2.SelectedIndex = Module1.wgs84 - 1
                                            f.ListBox3.SelectedIndex = 1
                                            f.ListBox4.SelectedIndex = Module1.wgs84 - 1
                                            f.Text1.Text = "47.365590" : f.Text2.Text = "" : f.Text3.Text = ""
                                            f.Text4.Text = "8.524997" : f.Text5.Text = "" : f.Text6.Text = ""
                                            f.Text7.Text = "N" : f.Text8.Text = "E"
                                            f.Button5.PerformClick()
                                            shown = f.Label15.Text & " | " & f.Label19.Text
                                            f.ListBox3.SelectedIndex = f.ListBox3.FindString("EPSG2249")
                                            f.Text1.Text = "42.36" : f.Text4.Text = "71.06" : f.Text8.Text = "W"
                                            f.Button5.PerformClick()
                                            feet = f.Label19.Text
                                            f.Button4.PerformClick()
                                        End Sub))
        Assert.Contains("8FVC9G8F+6X", shown)
        Assert.Contains("UTM 32 ", shown)
        Assert.EndsWith(" 775086 2956520 Feet", feet)
        Assert.Equal(2, Module1.form47count)
    End Sub

    ' Utilities › Convert lines to Portable Navigator chart: a KML line running due north-south
    ' saved as .cht (the second filter) gives its .cfg the average latitude and, with no span of
    ' longitude to scale by, zoom 0. Both dialogs are the default main form's.
    <Fact>
    Public Sub LineOnOneLongitudeBecomesAChartWithZoomZero()
        Dim dir As String = NewDir()
        File.WriteAllLines(Path.Combine(dir, "ns.kml"), {"<?xml version=""1.0"" encoding=""UTF-8""?>", "<kml xmlns=""http://www.opengis.net/kml/2.2""><Document>",
            "<Placemark><name>ns</name><LineString>", "<coordinates>2.0,49.0 2.0,49.5</coordinates>", "</LineString></Placemark>", "</Document></kml>"})
        Reset()
        Dim failed As String = ""
        Answering(Sub() Program().ConvertLinesToPNChartToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form49)(Sub(f)
                                            f.ListBox1.SelectedIndex = 0
                                            f.ListBox2.SelectedIndex = Module1.wgs84 - 1
                                            f.ListBox3.SelectedIndex = 0
                                            f.Button3.PerformClick()
                                            Try
                                                f.Button2.PerformClick()
                                            Catch ex As Exception
                                                failed = ex.Message
                                            End Try
                                            f.Button1.PerformClick()
                                        End Sub),
                  Function(f As Form) FileAnswer(MAPC2MAPC.My.MyProject.Forms.Form1.dlgFileOpen, Path.Combine(dir, "ns.kml"))(f),
                  Function(f As Form)
                      Dim dlg As FileDialog = MAPC2MAPC.My.MyProject.Forms.Form1.DlgFileSave
                      If Not FileAnswer(dlg, Path.Combine(dir, "ns.cht"))(f) Then Return False
                      ' The second file type, *.cht, chosen in the dialog's type box.
                      DirectCast(GetType(FileDialog).GetField("fileTypeComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg), ComboBox).SelectedIndex = 1
                      Return True
                  End Function)
        Assert.Equal("", failed)
        Assert.True(File.Exists(Path.Combine(dir, "ns.cht")))
        Dim cfg() As String = File.ReadAllLines(Path.Combine(dir, "ns.cfg"))
        Assert.Equal(49.25, Double.Parse(cfg(0), Globalization.CultureInfo.InvariantCulture), 6)
        Assert.Equal("0", cfg(2).Trim())
    End Sub

    ' Utilities › GEOCode Photographs: a photo dragged from the strip onto the track point of its
    ' time, with the events Mono gives (a click and a release at x < 0 and y -1, the pointer over
    ' the map), places the photos; Apply GEOCode writes each the point of its own time.
    <Fact>
    Public Sub GeocodeDragFromTheStripTagsThePhotosAtTheirTrackPoints()
        Dim dir As String = NewDir()
        LoadMap(dir, "gc", 400, 200, 50.0, 1.0, 49.0, 3.0)
        File.WriteAllText(Path.Combine(dir, "t.gpx"), "<gpx><trk><trkseg>" & String.Concat(Enumerable.Range(0, 11).Select(Function(i) String.Format(Globalization.CultureInfo.InvariantCulture,
            "<trkpt lat=""{0}"" lon=""{1}""><time>2020-05-01T10:{2:00}:00Z</time></trkpt>", 49.3 + 0.04 * i, 1.2 + 0.16 * i, i))) & "</trkseg></trk></gpx>")
        For Each m As Integer In {2, 5}
            Dim d As FIBITMAP = FreeImage.Allocate(40, 30, 24)
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, d, Path.Combine(dir, "p" & m & ".jpg"), FREE_IMAGE_SAVE_FLAGS.DEFAULT)
            FreeImage.Unload(d)
            Process.Start("exiftool", "-q -overwrite_original ""-DateTimeOriginal=2020:05:01 10:0" & m & ":00"" " & Path.Combine(dir, "p" & m & ".jpg")).WaitForExit()
        Next
        trackmanager.tln = 0
        Module1.prefexif = Path.Combine(ProgramDir, "ExifTool.exe")
        Dim tm As Form29 = Nothing
        Answering(Sub() tm = MAPC2MAPC.My.MyProject.Forms.Form29)
        Answering(Sub() tm.load_track_table(False), FileAnswer(tm.dlgfileopent, Path.Combine(dir, "t.gpx")))
        Dim placedFromBelow As Boolean = True
        Answering(Sub() Program().GEOCodePhotographsToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "p2.jpg")),
                  FormAnswer(Of form2)(Sub(f)
                                           Dim m As Integer = If(trackmanager.jpfiles(1).EndsWith("p2.jpg"), 2, 5), x, y As Single
                                           geofunctions.ll2xy(49.3 + 0.04 * m, 1.2 + 0.16 * m, x, y, Module1.p2p)
                                           Cursor.Position = f.PictureBox1.PointToScreen(New Drawing.Point(CInt((x - f.srcx) * f.jscale / f.dscale), CInt((y - f.srcy) * f.jscale / f.dscale)))
                                           Dim up As New MouseEventArgs(MouseButtons.Left, 1, f.PictureBox3.PointToClient(Cursor.Position).X, -1, 0)
                                           ' Below the last photo a click opens nothing, and a drag onto the map places nothing.
                                           Dim below As New MouseEventArgs(MouseButtons.Left, 1, 40, 80 * trackmanager.jpn + 40, 0)
                                           Mouse(f.PictureBox3, "OnMouseClick", below)
                                           Mouse(f.PictureBox3, "OnMouseDown", below)
                                           Mouse(f.PictureBox3, "OnMouseUp", up)
                                           Mouse(f.PictureBox1, "OnMouseEnter", EventArgs.Empty)
                                           placedFromBelow = f.Button5.Enabled
                                           Mouse(f.PictureBox3, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 40, 30, 0))
                                           Mouse(f.PictureBox3, "OnMouseClick", up)
                                           Mouse(f.PictureBox3, "OnMouseUp", up)
                                           Mouse(f.PictureBox1, "OnMouseEnter", EventArgs.Empty)
                                           f.Button5.PerformClick()
                                           f.Close()
                                       End Sub))
        trackmanager.tln = 0
        Assert.False(placedFromBelow, "A drag from below the last photo enabled Apply GEOCode")
        For Each m As Integer In {2, 5}
            Dim p As Process = Process.Start(New ProcessStartInfo("exiftool", "-n -s3 -GPSLatitude -GPSLongitude " & Path.Combine(dir, "p" & m & ".jpg")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Assert.Equal(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.####}" & vbLf & "{1:0.####}" & vbLf, 49.3 + 0.04 * m, 1.2 + 0.16 * m), p.StandardOutput.ReadToEnd())
        Next
        ' View opened afterwards offers its track buttons again.
        Dim offered As Boolean = False
        Answering(Sub() Program().ViewToolStripMenuItem.PerformClick(),
                  FormAnswer(Of form2)(Sub(f)
                                           offered = f.Button4.Enabled And f.Button5.Enabled
                                           f.Close()
                                       End Sub))
        Assert.True(offered, "View after GEOCode has its track buttons off")
    End Sub

    ' Settings › Preferences: what OK takes is written to the ini and read back on loading.
    <Fact>
    Public Sub PreferencesAreStoredAndReadBack()
        Reset()
        Dim wgs As Boolean = Module1.prefwgs84, zone As String = Module1.prefcalzone
        Try
            Answering(Sub() Program().PreferencesToolStripMenuItem.PerformClick(),
                      FormAnswer(Of Form26)(Sub(f)
                                                f.CheckBox2.Checked = Not wgs
                                                f.TextBox4.Text = "SW"
                                                f.Button1.PerformClick()
                                            End Sub))
            Module1.prefwgs84 = wgs
            Module1.prefcalzone = "NE"
            Answering(Sub() Run("loadini"))
            Assert.Equal(Not wgs, Module1.prefwgs84)
            Assert.Equal("SW", UCase(Module1.prefcalzone))
        Finally
            Module1.prefwgs84 = wgs
            Module1.prefcalzone = zone
            Answering(Sub() Run("putini"))
        End Try
    End Sub

    ' The wizard's buttons move between its states and take their labels from wizard.txt.
    <Fact>
    Public Sub WizardButtonsMoveBetweenStates()
        Reset()
        Dim f As Form1 = Program()
        Dim click As Action(Of Control) = Sub(c) GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, New Object() {EventArgs.Empty})
        GetType(Form1).GetField("menustate", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, 0)
        Answering(Sub() click(f.Button2))
        Assert.Equal(3, CInt(Field("menustate")))
        Assert.Equal("With two points", f.Button2.Text)
        Assert.Equal("With four points", f.Button3.Text)
        Assert.False(f.Button5.Visible And f.Button5.Text.Length <= 6)
        Answering(Sub() click(f.PictureBox5))
        Assert.Equal(0, CInt(Field("menustate")))
        Assert.Equal("Open a calibrated map", f.Button1.Text)
        Answering(Sub() click(f.Button3))
        Assert.Equal(4, CInt(Field("menustate")))
        Assert.Equal("Load a place", f.Button1.Text)
        ' Back from "change the map" to "map loaded", where the fifth button opens the print dialog.
        GetType(Form1).GetField("menustate", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, 2)
        Answering(Sub() click(f.PictureBox5))
        Assert.Equal("Print the map", f.Button5.Text)
        Answering(Sub() click(f.Button5), FormAnswer(Of Form21)(Sub(p) p.Button2.PerformClick()))
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndThatTheCopyIsUnregistered()
        Reset()
        Answering(Sub() Program().AboutToolStripMenuItem.PerformClick(),
                  BoxAnswer("Unregistered"))
        Assert.False(Module1.regok)
    End Sub

    ' Help › View Log File: the log is flushed for the viewer, and shown in the window when the
    ' system has no viewer for it.
    <Fact>
    Public Sub ViewLogFileShowsTheLog()
        Reset()
        Answering(Sub()
                      Program().disptt("log marker 4711")
                      Program().ViewLogFileToolStripMenuItem.PerformClick()
                  End Sub)
        ' Without a viewer for the log here, the window shows it.
        Assert.Contains("log marker 4711", Program().TextBox1.Text)
    End Sub

    ' Help › Register with a key that is not one: refused, and the copy stays unregistered.
    <Fact>
    Public Sub RegisterRefusesABadKey()
        Reset()
        Dim title As String = Program().Text
        Answering(Sub() Program().RegisterToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form14)(Sub(f)
                                            f.TextBox1.Text = "abc123"
                                            f.Button1.PerformClick()
                                        End Sub),
                  BoxAnswer("Invalid registration key"))
        Assert.False(Module1.regok)
        Assert.Equal(title, Program().Text)
    End Sub

    ' Every menu item that opens no submenu runs a handler when it is clicked (Load image for
    ' calibration › From a file of points, among them, reaches calibrate_fileofpoints through it).
    <Fact>
    Public Sub EveryMenuItemIsWiredToAHandler()
        Dim key As Object = GetType(ToolStripItem).GetField("ClickEvent", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Dim eventsOf As PropertyInfo = GetType(System.ComponentModel.Component).GetProperty("Events", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim unwired As New List(Of String)
        Dim points As [Delegate] = Nothing
        For Each p As PropertyInfo In GetType(Form1).GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If p.PropertyType IsNot GetType(ToolStripMenuItem) Then Continue For
            Dim item As ToolStripMenuItem = DirectCast(p.GetValue(Program()), ToolStripMenuItem)
            Dim h As [Delegate] = DirectCast(eventsOf.GetValue(item), System.ComponentModel.EventHandlerList)(key)
            If h Is Nothing AndAlso item.DropDownItems.Count = 0 Then unwired.Add(p.Name)
            If p.Name = "FroemAFileOfPointsToolStripMenuItem" Then points = h
        Next
        Assert.Empty(unwired)
        Assert.Contains(points.GetInvocationList(), Function(d) d.Method.Name = "FroemAFileOfPointsToolStripMenuItem_Click")
    End Sub

End Class
