Imports System.Reflection
Imports System.Windows.Forms
Imports MAPC2MAPC
Imports MAPC2MAPC.Tests.MenuJobTests

' The jobs of the Edit menu on a loaded map (120 x 80 pixels, 50N 1E to 49N 3E), each through
' its menu item with the program's dialogs answered, or through the routine the handler calls.
Public Class EditMenuTests

    Private Shared Function Load() As String
        Dim dir As String = NewDir()
        LoadMap(dir, "ed", 120, 80, 50.0, 1.0, 49.0, 3.0)
        Return dir
    End Function

    Private Shared Function Red() As RGBQUAD
        Dim c As RGBQUAD
        c.rgbRed = 255 : c.rgbGreen = 0 : c.rgbBlue = 0 : c.rgbReserved = 255
        Return c
    End Function

    <Fact>
    Public Sub CropByPixelsKeepsTheAreaAndItsCalibration()
        Load()
        Dim la0, lo0, la, lo As Double
        Corner(20, 10, la0, lo0)
        Answering(Sub() Program().ByPixelsToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form28)(Sub(f)
                                            f.TextBox1.Text = "20" : f.TextBox2.Text = "10" : f.TextBox3.Text = "80" : f.TextBox4.Text = "50"
                                            f.Button1.PerformClick()
                                        End Sub))
        Assert.Equal(60, Module1.iwide)
        Assert.Equal(40, Module1.ihigh)
        Assert.Equal(60UI, FreeImage.GetWidth(Module1.fidib))
        Corner(0, 0, la, lo)
        Assert.Equal(la0, la, 6)
        Assert.Equal(lo0, lo, 6)
        Assert.True(Module1.mapchanged)
    End Sub

    ' The copy also runs to the map's last row, and takes x 20 from between columns 40 and 41
    ' (made white here) rather than from column 40 alone.
    <Fact>
    Public Sub RescaleHalvesTheMapOverTheSameGround()
        Load()
        Dim la0, lo0, la, lo As Double
        Corner(120, 80, la0, lo0)
        For y As Integer = 0 To 79
            FreeImage.SetPixelColor(Module1.fidib, 41UI, CUInt(y), New RGBQUAD(Drawing.Color.White))
        Next
        Answering(Sub() Program().RescaleMapToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form6)(Sub(f)
                                           f.TextBox1.Text = "50"
                                           f.Button1.PerformClick()
                                       End Sub))
        Assert.Equal(60, Module1.iwide)
        Assert.Equal(40UI, FreeImage.GetHeight(Module1.fidib))
        Corner(60, 40, la, lo)
        Assert.Equal(la0, la, 5)
        Assert.Equal(lo0, lo, 5)
        Assert.True(Pixel(59, 39).rgbRed > 200, "red in the last row " & Pixel(59, 39).rgbRed)
        Assert.InRange(CInt(Pixel(20, 20).rgbBlue), 129, 254)
    End Sub

    ' Undo after a crop puts back the map, its size and its calibration, and is then disabled.
    <Fact>
    Public Sub UndoRestoresTheMapBeforeTheEdit()
        Load()
        Dim before As FIBITMAP = Module1.fidib
        Dim la0, lo0, la, lo As Double
        Corner(119, 79, la0, lo0)
        Module1.crx1 = 30 : Module1.cry1 = 20 : Module1.crx2 = 90 : Module1.cry2 = 60
        Module1.cropstate = 1
        Answering(Sub() Run("do_crop"))
        Assert.Equal(60, Module1.iwide)
        Assert.True(Program().UndoToolStripMenuItem.Enabled)
        Answering(Sub() Program().UndoToolStripMenuItem.PerformClick())
        Assert.Equal(before, Module1.fidib)
        Assert.Equal(120, Module1.iwide)
        Assert.Equal(80, Module1.ihigh)
        Corner(119, 79, la, lo)
        Assert.Equal(la0, la, 6)
        Assert.Equal(lo0, lo, 6)
        Assert.False(Program().UndoToolStripMenuItem.Enabled)
    End Sub

    <Fact>
    Public Sub DarkenWithTheFactorGivenChangesEveryPixel()
        Load()
        Dim c0 As RGBQUAD = Pixel(60, 40)
        Answering(Sub() Program().DarkenlightenImageToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form16)(Sub(f)
                                            f.CheckBox1.Checked = False
                                            f.TextBox1.Text = "2"
                                            f.Button1.PerformClick()
                                        End Sub))
        ' 252 - (252 - v) * 2 for each colour.
        Dim c As RGBQUAD = Pixel(60, 40)
        Assert.Equal(Math.Max(0, 252 - (252 - CInt(c0.rgbRed)) * 2), CInt(c.rgbRed))
        Assert.Equal(Math.Max(0, 252 - (252 - CInt(c0.rgbBlue)) * 2), CInt(c.rgbBlue))
        Assert.True(Module1.mapchanged)
        Assert.True(Program().UndoToolStripMenuItem.Enabled)
    End Sub

    <Fact>
    Public Sub SharpenChangesTheMapAndKeepsTheOriginalForUndo()
        Load()
        Dim before As FIBITMAP = Module1.fidib
        ' A dark square on the bands gives edges to sharpen.
        For x As Integer = 50 To 70
            For y As Integer = 30 To 50
                Dim c As New RGBQUAD(Drawing.Color.FromArgb(20, 20, 20))
                FreeImage.SetPixelColor(Module1.fidib, CUInt(x), CUInt(y), c)
            Next
        Next
        Dim edge0 As RGBQUAD = Pixel(49, 40)
        Answering(Sub() Program().SharpenMapToolStripMenuItem.PerformClick())
        Assert.NotEqual(before, Module1.fidib)
        Assert.NotEqual(edge0.rgbRed, Pixel(49, 40).rgbRed)
        Assert.True(Module1.mapchanged)
        Assert.Equal(before, Module1.undodib)
    End Sub

    ' Warp onto UTM: the map is redrawn on the new grid over the same ground; Undo gives back the
    ' map it read.
    <Fact>
    Public Sub WarpToUtmKeepsTheGround()
        Load()
        Dim la0, lo0, la, lo As Double
        Corner(60, 40, la0, lo0)
        Dim c0 As RGBQUAD = Pixel(60, 40)
        Answering(Sub() Program().WarpMapToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form3)(Sub(f)
                                           f.ListBox1.SelectedIndex = 1
                                           f.ListBox2.SelectedIndex = Module1.wgs84 - 1
                                           f.Button1.PerformClick()
                                       End Sub))
        Assert.Equal(-2, Module1.p2p.grid)
        Assert.True(Module1.mapchanged)
        Corner(Module1.iwide \ 2, Module1.ihigh \ 2, la, lo)
        Assert.True(Math.Abs(la - la0) < 0.02 And Math.Abs(lo - lo0) < 0.02, la & " " & lo)
        Answering(Sub() Program().UndoToolStripMenuItem.PerformClick())
        Assert.Equal(120UI, FreeImage.GetWidth(Module1.fidib))
        Assert.Equal({c0.rgbRed, c0.rgbGreen, c0.rgbBlue}, {Pixel(60, 40).rgbRed, Pixel(60, 40).rgbGreen, Pixel(60, 40).rgbBlue})
    End Sub

    ' Warp offers no datum for latitude/longitude, which it makes WGS 84.
    <Fact>
    Public Sub WarpToLatLongOffersNoDatum()
        Load()
        Dim offered As Boolean = True
        Answering(Sub() Program().WarpMapToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form3)(Sub(f)
                                           f.ListBox1.SelectedIndex = 0
                                           offered = f.ListBox2.Visible
                                           f.Button1.PerformClick()
                                       End Sub))
        Assert.False(offered)
        Assert.Equal(0, Module1.p2p.grid)
    End Sub

    ' Recalibrate › From a file of points on a map loaded from a .map: the points clicked give
    ' the new calibration, and its corners are written to a .map named after the image, which it
    ' names.
    <Fact>
    Public Sub RecalibrateFromPointsWritesTheNewCornersToTheMap()
        Dim dir As String = Load()
        ' Loaded again from a .map of another name that calibrates the same image.
        File.Copy(Path.Combine(dir, "ed.map"), Path.Combine(dir, "edw.map"))
        Answering(Sub() Run("loadcal", Path.Combine(dir, "edw.map")))
        Dim plt As String = Path.Combine(dir, "p.plt")
        File.WriteAllText(plt, "OziExplorer Track Point File Version 2.1" & vbCrLf & "WGS 84" & vbCrLf & "Altitude is in Feet" & vbCrLf &
            "Reserved 3" & vbCrLf & "0,2,255,p,0,0,2,0" & vbCrLf & "3" & vbCrLf &
            "51.0,2.0,1" & vbCrLf & "51.0,4.0,0" & vbCrLf & "50.0,2.0,0" & vbCrLf)
        Answering(Sub() Program().FromAFileOfPointsToolStripMenuItem.PerformClick(),
                  BoxAnswer("remove all existing"),
                  FileAnswer(Program().dlgFileOpen, plt),
                  FormAnswer(Of form2)(Sub(f)
                                           ' The file's points clicked at these pixels, as form2 takes them.
                                           Dim xy() As Integer = {20, 20, 100, 20, 20, 60}
                                           For i As Integer = 1 To 3
                                               Module1.jpts = i
                                               Module1.pix(i) = xy(2 * i - 2) : Module1.piy(i) = xy(2 * i - 1)
                                               Module1.lat(i) = Module1.clat(i) : Module1.lon(i) = Module1.clon(i)
                                           Next
                                           f.Close()
                                       End Sub),
                  BoxAnswer("OK to overwrite"))
        Dim la, lo As Double
        Corner(119, 79, la, lo)
        Assert.Equal(49.525, la, 6)
        Assert.Equal(4.475, lo, 6)
        Dim map As String = File.ReadAllText(Path.Combine(dir, "ed.map"))
        Assert.Equal("ed.png", File.ReadAllLines(Path.Combine(dir, "ed.map"))(1))
        Assert.Contains("MMPLL,1,1.500000,51.500000", map)
        Assert.Contains("MMPLL,3,4.475000,49.525000", map)
    End Sub

    ' A plain margin round the map is found and cropped off; the calibration follows.
    <Fact>
    Public Sub KillCollarCropsTheUniformMargin()
        Load()
        Dim white As New RGBQUAD(Drawing.Color.White)
        For x As Integer = 0 To 119
            For y As Integer = 0 To 79
                If x < 7 Or x >= 110 Or y < 5 Or y >= 72 Then FreeImage.SetPixelColor(Module1.fidib, CUInt(x), CUInt(79 - y), white)
            Next
        Next
        Dim la0, lo0, la, lo As Double
        Corner(7, 5, la0, lo0)
        Answering(Sub() Run("kill_collar", True))
        Assert.Equal(103, Module1.iwide)
        Assert.Equal(67, Module1.ihigh)
        Corner(0, 0, la, lo)
        Assert.Equal(la0, la, 6)
        Assert.Equal(lo0, lo, 6)
    End Sub

    ' The track store grows once its last free entry is handed out. A track drawn point by point
    ' (each point linked, the last ended) keeps its length when the next track starts; a track
    ' loaded point by point (the points left chained as handed out, the last ended) runs on into
    ' the new entries.
    <Fact>
    Public Sub TrackStoreGrowsWithoutJoiningOrCuttingTracks()
        For Each linked As Boolean In {True, False}
            trackmanager.tsinit()
            Dim n As Integer = UBound(trackmanager.tspoint) + If(linked, 0, 500)
            Dim first As Integer = trackmanager.tsadd(), p As Integer = first
            For i As Integer = 2 To n
                Dim q As Integer = trackmanager.tsadd()
                If linked Then trackmanager.tspoint(p) = q
                p = q
            Next
            trackmanager.tspoint(p) = 0
            trackmanager.tspoint(trackmanager.tsadd()) = 0
            Dim count As Integer = 0
            p = first
            While p <> 0
                count += 1 : p = trackmanager.tspoint(p)
            End While
            Assert.Equal(n, count)
        Next
    End Sub

    ' The points of track t, along its chain.
    Private Shared Function Points(t As Integer) As Integer
        Dim n As Integer = 0, p As Integer = trackmanager.tlpoint(t)
        While p <> 0
            n += 1 : p = trackmanager.tspoint(p)
        End While
        Return n
    End Function

    ' View: after a track of two points, Draw New Track ended (End track, then Close and end track)
    ' before any point drops the new track and ends drawing, so a later click adds no point.
    <Fact>
    Public Sub EndingAnEmptyNewTrackEndsDrawing()
        Load()
        Dim click As Action(Of form2, Integer) = Sub(f, x)
                                                     Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, x, 0)
                                                     Mouse(f.PictureBox1, "OnMouseDown", e)
                                                     Mouse(f.PictureBox1, "OnMouseUp", e)
                                                 End Sub
        Dim modes As New List(Of Integer), lengths As New List(Of Integer)
        For Each b As Integer In {4, 5}
            trackmanager.tsinit()
            trackmanager.tln = 0
            Answering(Sub() Program().ViewToolStripMenuItem.PerformClick(),
                      FormAnswer(Of form2)(Sub(f)
                                               f.Button5.PerformClick()
                                               click(f, 100) : click(f, 200)
                                               f.Button4.PerformClick()
                                               f.Button5.PerformClick()
                                               Dim stopper As Button = If(b = 4, f.Button4, f.Button5)
                                               stopper.PerformClick()
                                               click(f, 300)
                                               modes.Add(Module1.form2mode)
                                               lengths.Add(Points(1))
                                               f.Close()
                                           End Sub),
                      FormAnswer(Of Form10)(Sub(d) d.Button1.PerformClick()),
                      FormAnswer(Of Form10)(Sub(d) d.Button1.PerformClick()))
            Assert.Equal(1, trackmanager.tln)
        Next
        trackmanager.tln = 0
        Assert.Equal({2, 2}, lengths)
        Assert.Equal({1, 1}, modes)
    End Sub

    ' Load Track/Waypoints Overlay with a thick red line chosen in Form10: the track is drawn.
    <Fact>
    Public Sub TrackOverlayIsDrawnInTheChosenColour()
        Dim dir As String = Load()
        File.WriteAllText(Path.Combine(dir, "t.gpx"),
            "<?xml version=""1.0""?><gpx><trk><trkseg><trkpt lat=""49.5"" lon=""1.2""></trkpt><trkpt lat=""49.5"" lon=""2.8""></trkpt></trkseg></trk></gpx>")
        Module1.tcolour = Red()
        Module1.ttype = 4
        Dim x, y As Single
        geofunctions.ll2xy(49.5, 2.0, x, y, Module1.p2p)
        Answering(Sub() Program().LoadTrackOverlayToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form10)(Sub(f)
                                            f.ComboBox1.SelectedIndex = 3
                                            f.TextBox1.Text = "1" : f.TextBox2.Text = "0" : f.TextBox3.Text = "0"
                                            f.Button1.PerformClick()
                                        End Sub),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "t.gpx")))
        Dim c As RGBQUAD = Pixel(CInt(x), CInt(y))
        Assert.Equal(255, CInt(c.rgbRed))
        Assert.Equal(0, CInt(c.rgbGreen))
        Assert.Equal(16, CInt(Module1.dash))
    End Sub

    Private Shared Function Icon(dir As String) As String
        Dim p As String = Path.Combine(dir, "pin.png")
        Dim d As FIBITMAP = FreeImage.Allocate(6, 6, 32)
        Dim c As New RGBQUAD(Drawing.Color.FromArgb(255, 255, 0, 0))
        For x As Integer = 0 To 5
            For y As Integer = 0 To 5
                FreeImage.SetPixelColor(d, CUInt(x), CUInt(y), c)
            Next
        Next
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, d, p, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        FreeImage.Unload(d)
        Return p
    End Function

    ' Create Waypoint Icons from a GPX, as Form10 offers them.
    Private Shared Sub CreateIcons(gpx As String, pin As String)
        Answering(Sub() Program().CreateWaypointsToolStripMenuItem.PerformClick(),
                  FormAnswer(Of Form10)(Sub(f)
                                            f.ComboBox1.SelectedIndex = 5
                                            f.TextBox3.Text = "0" : f.TextBox4.Text = pin
                                            f.Button1.PerformClick()
                                        End Sub),
                  FileAnswer(Program().dlgFileOpen, gpx))
    End Sub

    ' Save Icon positions writes the icons with their offsets; Create Waypoint Icons reads them
    ' back the same.
    <Fact>
    Public Sub IconPositionsSavedLoadBackWithTheirOffsets()
        Dim dir As String = Load()
        Dim pin As String = Icon(dir)
        File.WriteAllText(Path.Combine(dir, "w.gpx"),
            "<?xml version=""1.0""?><gpx><wpt lat=""49.8"" lon=""1.5""><name>a</name><cmt>[stalk=5^-3]</cmt></wpt>" &
            "<wpt lat=""49.2"" lon=""2.5""><name>b</name></wpt></gpx>")
        CreateIcons(Path.Combine(dir, "w.gpx"), pin)
        Assert.Equal(2, Module1.ngw)
        Assert.Equal(5, Module1.gwxoff(1))
        Assert.Equal(-3, Module1.gwyoff(1))
        Module1.gwxoff(2) = -8
        Answering(Sub() Program().SaveIconPositionsToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().DlgFileSave, Path.Combine(dir, "saved.gpx")))
        Module1.ngw = 0
        CreateIcons(Path.Combine(dir, "saved.gpx"), pin)
        Assert.Equal(2, Module1.ngw)
        Assert.Equal(5, Module1.gwxoff(1))
        Assert.Equal(-3, Module1.gwyoff(1))
        Assert.Equal(-8, Module1.gwxoff(2))
        Assert.Equal(2.5, Module1.gwlon(2), 5)
    End Sub

    ' Fix Icons draws the viewer's icons into the map and drops them from the viewer.
    <Fact>
    Public Sub FixIconsDrawsTheIconsIntoTheMap()
        Dim dir As String = Load()
        File.WriteAllText(Path.Combine(dir, "w.gpx"), "<?xml version=""1.0""?><gpx><wpt lat=""49.5"" lon=""2.0""><name>a</name></wpt></gpx>")
        CreateIcons(Path.Combine(dir, "w.gpx"), Icon(dir))
        Assert.Equal(1, Module1.ngw)
        Dim x As Integer = Module1.gwx(1), y As Integer = Module1.gwy(1)
        Assert.NotEqual(0, CInt(Pixel(x, y).rgbGreen))
        Answering(Sub() Program().FixIconsToolStripMenuItem.PerformClick())
        Assert.Equal(0, Module1.ngw)
        Dim c As RGBQUAD = Pixel(x, y)
        Assert.Equal(255, CInt(c.rgbRed))
        Assert.Equal(0, CInt(c.rgbGreen))
        Assert.True(Module1.mapchanged)
    End Sub

    ' Draw grid lines (draw_grid; its menu item is shown to registered copies only) on a
    ' latitude/longitude map of one degree: black lines every 8 minutes.
    <Fact>
    Public Sub GridLinesAreDrawnAlongTheMapsLatitudes()
        Load()
        Answering(Sub() Run("draw_grid", False))
        Dim x, y As Single
        geofunctions.ll2xy(49 + 28 / 60, 2.0, x, y, Module1.p2p)
        Dim black As Integer = 0
        For i As Integer = 5 To 115
            Dim c As RGBQUAD = Pixel(i, CInt(Math.Round(y)))
            If c.rgbRed = 0 And c.rgbGreen = 0 And c.rgbBlue = 0 Then black += 1
        Next
        Assert.True(black > 100, "black pixels on the 49 28' line: " & black)
        Assert.True(Module1.mapchanged)
    End Sub

    ' View with the grid on a 128 dpi screen (dscale 0.75, jscale scaled with it, as form2 sets
    ' them): a grid dot, on its whole source pixel, is drawn at that pixel times jscale.
    <Fact>
    Public Sub ViewerGridDotsLieOnTheMapOnAHighDpiScreen()
        Load()
        Dim x, y As Single
        geofunctions.ll2xy(49.5, 2.1, x, y, Module1.p2p)
        Dim found As Boolean = False
        Module1.prefgrid = True
        Try
            Answering(Sub() Program().ViewToolStripMenuItem.PerformClick(),
                      FormAnswer(Of form2)(Sub(f)
                                               f.dscale = 0.75F : f.jscale *= 0.75F
                                               GetType(form2).GetMethod("reset_picture", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, Nothing)
                                               Dim b As Drawing.Bitmap = Snapshot(f)
                                               ' The dot of the 49 30' latitude (lines 15' apart here) at 2 6' E, within 2 pixels.
                                               Dim cx As Integer = CInt((CInt(x) - f.srcx) * f.jscale), cy As Integer = CInt((CInt(y) - f.srcy) * f.jscale)
                                               For c As Integer = cx - 2 To cx + 2
                                                   For r As Integer = cy - 2 To cy + 2
                                                       If b.GetPixel(c, r).ToArgb() = Drawing.Color.FromArgb(1, 0, 0).ToArgb() Then found = True
                                                   Next
                                               Next
                                               f.Close()
                                           End Sub))
        Finally
            Module1.prefgrid = False
        End Try
        Assert.True(found, "no grid dot where the 49 30' latitude crosses 2 6' E")
    End Sub

    ' Load SRTM Contours: the downloaded OSM contour file goes through srtm2plt and its tracks are
    ' drawn on the map in the contour colour.
    <Fact>
    Public Sub SrtmContoursAreConvertedAndDrawn()
        Dim dir As String = Load()
        Dim osm As String = Path.Combine(dir, "area.osm")
        File.WriteAllText(osm, "<?xml version=""1.0""?>" & vbLf & "<osm version=""0.5"">" & vbLf &
            "<node id=""1"" lat=""49.5"" lon=""1.2""/>" & vbLf & "<node id=""2"" lat=""49.5"" lon=""2.8""/>" & vbLf &
            "<way id=""10""><nd ref=""1""/><nd ref=""2""/><tag k=""ele"" v=""100""/><tag k=""contour"" v=""elevation""/></way>" & vbLf &
            "</osm>" & vbLf)
        ' Contours are drawn over light ground only (brightness above 500).
        Dim white As New RGBQUAD(Drawing.Color.White)
        For i As Integer = 0 To 119
            For j As Integer = 0 To 79
                FreeImage.SetPixelColor(Module1.fidib, CUInt(i), CUInt(j), white)
            Next
        Next
        Dim x, y As Single
        geofunctions.ll2xy(49.5, 2.0, x, y, Module1.p2p)
        Answering(Sub() Program().LOadSRTMContoursToolStripMenuItem.PerformClick(),
                  BoxAnswer("bbbike"),
                  FileAnswer(Program().dlgFileOpen, osm))
        Dim c As RGBQUAD = Pixel(CInt(x), CInt(y))
        Assert.Equal(230, CInt(c.rgbRed))
        Assert.Equal(200, CInt(c.rgbGreen))
        Assert.Equal(160, CInt(c.rgbBlue))
    End Sub

End Class
