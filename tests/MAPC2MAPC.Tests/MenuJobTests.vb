Imports System.Reflection
Imports System.Windows.Forms
Imports MAPC2MAPC

' The jobs of the File menu reached from the main window: each through its menu item or the
' routine the handler calls, with the program's dialogs answered as a user answers them.
Public Class MenuJobTests

    ' --- Dialog answers -------------------------------------------------------------------

    ' Runs act while a timer answers, in order, the modal windows it opens. An answer returns
    ' True when the window was its own. A window no answer takes within 10 s is closed and the
    ' test fails, so a path that opens an unexpected window never blocks the run. Act and the
    ' timer run on one thread kept for the dialogs, whichever thread the test runs on.
    Friend Shared Sub Answering(act As Action, ParamArray answers() As Func(Of Form, Boolean))
        Dim n As Integer = 0
        Dim stray As String = ""
        Dim failed As Exception = Nothing
        Dim seen As New Dictionary(Of Form, Date)
        Dim answered As New Dictionary(Of Form, Date)
        Program()
        UiThread().Invoke(New Action(
            Sub()
                Dim t As New Timer() With {.Interval = 50}
                AddHandler t.Tick,
                    Sub()
                        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                            If Not f.Visible Or f Is Program() Then Continue For
                            ' A window answered stays open until its answer has run.
                            If answered.ContainsKey(f) AndAlso (Now - answered(f)).TotalSeconds < 0.5 Then Continue For
                            If n < answers.Length AndAlso answers(n)(f) Then
                                n += 1
                                answered(f) = Now
                                seen.Remove(f)
                            ElseIf Not seen.ContainsKey(f) Then
                                seen(f) = Now
                            ElseIf (Now - seen(f)).TotalSeconds > 10 Then
                                stray &= f.GetType().Name & " " & f.Text & " " & Said(f) & "; "
                                If f.Modal Then f.DialogResult = DialogResult.Cancel Else f.Close()
                            End If
                        Next
                    End Sub
                t.Start()
                Try
                    act()
                Catch ex As Exception
                    failed = ex
                Finally
                    t.Stop()
                    t.Dispose()
                End Try
            End Sub))
        If failed IsNot Nothing Then Throw New Exception("In the program: " & failed.ToString(), failed)
        Assert.True(stray = "", "Unanswered windows: " & stray)
        Assert.True(n = answers.Length, "Windows answered: " & n & " of " & answers.Length)
    End Sub

    Private Shared ui As Control

    Private Shared Function UiThread() As Control
        If ui Is Nothing Then
            Dim ready As New Threading.ManualResetEvent(False)
            Dim th As New Threading.Thread(
                Sub()
                    Dim c As New Control()
                    c.CreateControl()
                    Dim h As IntPtr = c.Handle
                    ui = c
                    ready.Set()
                    Application.Run()
                End Sub)
            th.IsBackground = True
            th.SetApartmentState(Threading.ApartmentState.STA)
            th.Start()
            ready.WaitOne()
        End If
        Return ui
    End Function

    ' The strings a window holds (for a message box, its text).
    Friend Shared Function Said(f As Form) As String
        Dim s As String = ""
        Dim ty As Type = f.GetType()
        While ty IsNot Nothing AndAlso ty IsNot GetType(Form)
            For Each fi As FieldInfo In ty.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
                If fi.FieldType Is GetType(String) Then s &= CStr(fi.GetValue(f)) & "|"
            Next
            ty = ty.BaseType
        End While
        Return s
    End Function

    ' The file dialog of the main window answered with a file name (OK).
    Friend Shared Function FileAnswer(dlg As FileDialog, file As String) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   Dim df As Object = GetType(CommonDialog).GetField("form", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg)
                   If f IsNot df Then Return False
                   ' Typed into the name box and Open/Save pressed, as a user does.
                   DirectCast(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg), ComboBox).Text = file
                   Later(f, Sub() GetType(FileDialog).GetMethod("OnClickOpenSaveButton", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dlg, New Object() {Nothing, EventArgs.Empty}))
                   Return True
               End Function
    End Function

    ' The answer is given once the timer's tick is over, so a window the answer opens in turn
    ' is answered too.
    Friend Shared Sub Later(f As Form, a As Action)
        f.BeginInvoke(a)
    End Sub

    ' A message box (or any window of that kind) whose text holds part, answered with button b.
    Friend Shared Function BoxAnswer(part As String, Optional ok As Boolean = True) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   If Not f.GetType().FullName.Contains("MessageBox") OrElse Not Said(f).Contains(part) Then Return False
                   f.DialogResult = If(ok, DialogResult.OK, DialogResult.Cancel)
                   Return True
               End Function
    End Function

    ' A dialog of type T filled and confirmed by fill.
    Friend Shared Function FormAnswer(Of T As Form)(fill As Action(Of T)) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   If Not TypeOf f Is T Then Return False
                   Later(f, Sub() fill(DirectCast(f, T)))
                   Return True
               End Function
    End Function

    ' Form5 given its corners (latitude, longitude pairs, signed decimal degrees) one after another.
    Friend Shared Function CornerAnswer(ParamArray ll() As Double) As Func(Of Form, Boolean)
        Return FormAnswer(Of Form5)(
            Sub(f)
                For i As Integer = 0 To ll.Length - 1 Step 2
                    f.Text1.Text = ll(i).ToString(Globalization.CultureInfo.InvariantCulture)
                    f.Text4.Text = ll(i + 1).ToString(Globalization.CultureInfo.InvariantCulture)
                    f.Text7.Text = "N" : f.Text8.Text = "E"
                    f.Button1.PerformClick()
                Next
            End Sub)
    End Function

    ' Form3 with latitude/longitude on WGS 84 chosen.
    Friend Shared Function LatLongAnswer() As Func(Of Form, Boolean)
        Return FormAnswer(Of Form3)(
            Sub(f)
                f.ListBox1.SelectedIndex = 0
                f.ListBox2.SelectedIndex = Module1.wgs84 - 1
                f.Button1.PerformClick()
            End Sub)
    End Function

    Friend Shared Sub Reset()
        Program()
        Module1.mapchanged = False
        Module1.calchanged = False
        Module1.batchmode = ""
        Module1.prefwarnor = False
        Module1.prefeditsave = False
        Module1.prefkillcollar = False
        Module1.prefcropmap = False
        Module1.prefdmult = 0
        Module1.preffillosm = False
        ' A tile store viewed before leaves the viewer on tiles.
        Module1.mapsource = 0
    End Sub

    ' A mouse event (OnMouseDown, OnMouseClick, ...) raised on a control as Mono raises it.
    Friend Shared Sub Mouse(c As Control, ev As String, e As Object)
        GetType(Control).GetMethod(ev, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, New Object() {e})
    End Sub

    ' The composed view the viewer last drew.
    Friend Shared Function Snapshot(f As form2) As Drawing.Bitmap
        Return DirectCast(GetType(form2).GetField("m_BufferBitmap", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), Drawing.Bitmap)
    End Function

    ' A KMZ in dir: ov.png (100 x 50) as a ground overlay from 47N 10.5E to 46.5N 11.5E.
    Friend Shared Function OverlayKmz(dir As String) As String
        MakeMap(dir, "ov", 100, 50, 0, 0, 0, 0)
        File.WriteAllText(Path.Combine(dir, "doc.kml"),
            "<?xml version=""1.0"" encoding=""UTF-8""?><kml xmlns=""http://www.opengis.net/kml/2.2""><Document><GroundOverlay><name>ov</name>" &
            "<Icon><href>ov.png</href></Icon><LatLonBox><north>47</north><south>46.5</south><east>11.5</east><west>10.5</west></LatLonBox>" &
            "</GroundOverlay></Document></kml>")
        Using z As New Ionic.Zip.ZipFile()
            z.AddFile(Path.Combine(dir, "doc.kml"), "")
            z.AddFile(Path.Combine(dir, "ov.png"), "")
            z.Save(Path.Combine(dir, "ov.kmz"))
        End Using
        Return Path.Combine(dir, "ov.kmz")
    End Function

    ' A field of the main window, private too.
    Friend Shared Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Program())
    End Function

    Friend Shared Sub Corner(x As Integer, y As Integer, ByRef lat As Double, ByRef lon As Double)
        geofunctions.xy2ll(x, y, lat, lon, Module1.p2p)
    End Sub

    ' The map name.png/.map made and loaded as File › Load Calibrated Map loads it.
    Friend Shared Sub LoadMap(dir As String, name As String, w As Integer, h As Integer,
                              north As Double, west As Double, south As Double, east As Double)
        MakeMap(dir, name, w, h, north, west, south, east)
        Reset()
        Answering(Sub()
                      Run("loadcal", Path.Combine(dir, name & ".map"))
                      Run("calccal", True)
                  End Sub)
    End Sub

    ' frmMatch given WGS 84 for a datum the file does not name.
    Friend Shared Function DatumAnswer() As Func(Of Form, Boolean)
        Return FormAnswer(Of frmMatch)(
            Sub(f)
                f.ListBox1.SelectedIndex = Module1.wgs84 - 1
                f.Button1.PerformClick()
            End Sub)
    End Function

    Friend Shared Function Pixel(x As Integer, y As Integer) As RGBQUAD
        Dim c As RGBQUAD
        FreeImage.GetPixelColor(Module1.fidib, CUInt(x), CUInt(Module1.ihigh - 1 - y), c)
        Return c
    End Function

    ' --- File › Load Calibrated Map --------------------------------------------------------

    <Fact>
    Public Sub LoadCalibratedMapFromTheMenuLoadsAndCalibratesTheMap()
        Dim dir As String = NewDir()
        MakeMap(dir, "lc", 120, 80, 50.0, 1.0, 49.0, 3.0)
        Reset()
        Answering(Sub() Program().OpenCalibrationToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "lc.map")))
        Assert.Equal(1, CInt(Field("state")))
        Assert.Equal(120, Module1.iwide)
        Assert.Equal(80, Module1.ihigh)
        Dim la, lo As Double
        Corner(119, 79, la, lo)
        Assert.Equal(49.0, la, 1)
        Assert.Equal(3.0, lo, 1)
    End Sub

    ' --- File › Load image for calibration › Four corners ------------------------------------

    <Fact>
    Public Sub FourCornersCalibratesTheImageAndWritesItsMap()
        Dim dir As String = NewDir()
        MakeMap(dir, "fc", 100, 60, 0, 0, 0, 0)
        File.Delete(Path.Combine(dir, "fc.map"))
        Reset()
        Answering(Sub() Program().FourCornersToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "fc.png")),
                  LatLongAnswer(),
                  CornerAnswer(45, 6, 45, 8, 44, 8, 44, 6))
        Assert.Equal(4, Module1.jpts)
        Dim la, lo As Double
        Corner(99, 59, la, lo)
        Assert.Equal(44.0, la, 2)
        Assert.Equal(8.0, lo, 2)
        Assert.True(File.Exists(Path.Combine(dir, "fc.map")))
    End Sub

    ' --- File › Load image for calibration › North/South/East/West ---------------------------

    <Fact>
    Public Sub TwoCornersCalibrateTheImageWithTheOtherTwoCornersFilledIn()
        Dim dir As String = NewDir()
        MakeMap(dir, "tp", 100, 60, 0, 0, 0, 0)
        File.Delete(Path.Combine(dir, "tp.map"))
        Reset()
        Answering(Sub() Program().NorthSoutEastWestToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "tp.png")),
                  LatLongAnswer(),
                  CornerAnswer(45, 6, 44, 8))
        Assert.Equal(4, Module1.jpts)
        Dim la, lo As Double
        Corner(99, 0, la, lo)
        Assert.Equal(45.0, la, 2)
        Assert.Equal(8.0, lo, 2)
        Corner(0, 59, la, lo)
        Assert.Equal(44.0, la, 2)
        Assert.Equal(6.0, lo, 2)
    End Sub

    ' --- File › Open via GDAL ----------------------------------------------------------------

    ' A GeoTIFF made by GDAL from a PNG loads with its corners (GDAL from a lower-case folder).
    <Fact>
    Public Sub OpenViaGdalLoadsAGeoTiffWithItsCorners()
        Dim dir As String = NewDir()
        MakeMap(dir, "gt", 100, 50, 0, 0, 0, 0)
        RunGdal("gdal_translate", "-q -a_ullr 10.5 47 11.5 46.5 -a_srs EPSG:4326 " & Path.Combine(dir, "gt.png") & " " & Path.Combine(dir, "gt.tif"))
        For Each f As String In {"gdal_translate.exe", "gdalinfo.exe"}
            File.Copy(Path.Combine(ProgramDir, f), Path.Combine(dir, f))
        Next
        Reset()
        Module1.prefgdal = Path.Combine(dir, "gdal_translate.exe")
        Try
            Answering(Sub() Program().OpenViaGDALToolStripMenuItem.PerformClick(),
                      FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "gt.tif")))
        Finally
            Module1.prefgdal = ""
        End Try
        Assert.Equal(100, Module1.iwide)
        Dim la, lo As Double
        Corner(0, 0, la, lo)
        Assert.Equal(47.0, la, 6)
        Assert.Equal(10.5, lo, 6)
        Corner(100, 50, la, lo)
        Assert.Equal(46.5, la, 6)
        Assert.Equal(11.5, lo, 6)
    End Sub

    ' --- File › Write Calibrations --------------------------------------------------------

    ' After an edit the image is saved where the user says and its .map, .gmi, world file (.pgw) and
    ' .kml name it; each loads back to the corners of the edited map.
    <Fact>
    Public Sub WriteCalibrationsSavesTheChangedImageAndCalibrationsThatLoadBackToTheSameCorners()
        Dim dir As String = NewDir()
        LoadMap(dir, "wc", 120, 80, 50.0, 1.0, 49.0, 3.0)
        Module1.crx1 = 10 : Module1.cry1 = 10 : Module1.crx2 = 110 : Module1.cry2 = 70
        Module1.cropstate = 1
        Answering(Sub() Run("do_crop"))
        Dim n0, w0, s0, e0 As Double
        Corner(0, 0, n0, w0)
        Corner(99, 59, s0, e0)
        Module1.prefwgmi = True : Module1.prefwtfw = True : Module1.prefwjgw = True : Module1.prefwkml = True
        Try
            Answering(Sub() Program().WriteCalibrationsToolStripMenuItem.PerformClick(),
                      FileAnswer(Program().DlgFileSave, Path.Combine(dir, "edited.png")))
        Finally
            Module1.prefwgmi = False : Module1.prefwtfw = False : Module1.prefwjgw = False : Module1.prefwkml = False
        End Try
        Assert.False(Module1.mapchanged)
        Dim img As FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.Combine(dir, "edited.png"), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Assert.Equal(100UI, FreeImage.GetWidth(img))
        FreeImage.Unload(img)
        For Each c As String In {"edited.map", "edited.gmi", "edited.pgw", "edited.kml"}
            Assert.True(File.Exists(Path.Combine(dir, c)), c)
            Reset()
            Answering(Sub()
                          Run("loadcal", Path.Combine(dir, c))
                          Run("calccal", True)
                      End Sub, If(c.EndsWith("pgw"), {DatumAnswer()}, {}))
            Assert.Equal(100, Module1.iwide)
            ' The same corners to the pixel.
            Dim x, y As Single
            geofunctions.ll2xy(n0, w0, x, y, Module1.p2p)
            Assert.True(Math.Abs(x) < 1.5 And Math.Abs(y) < 1.5, c & " NW at " & x & "," & y)
            geofunctions.ll2xy(s0, e0, x, y, Module1.p2p)
            Assert.True(Math.Abs(x - 99) < 1.5 And Math.Abs(y - 59) < 1.5, c & " SE at " & x & "," & y)
        Next
    End Sub

    ' --- File › Cut map into tiles and save -----------------------------------------------

    ' Each tile's .map has the tile's own size and corners; the last tiles are clipped to the map.
    <Fact>
    Public Sub CutIntoTilesGivesEachTileItsOwnSizeAndCorners()
        Dim dir As String = NewDir()
        LoadMap(dir, "ct", 300, 300, 46.5, 7.0, 46.0, 8.0)
        Dim la, lo As Double
        Corner(299, 299, la, lo)
        Dim tw As Integer = Module1.preftw, th As Integer = Module1.prefth
        Module1.preftw = 256 : Module1.prefth = 256
        Try
            Answering(Sub() Program().CutMapIntoTilesAndSaveToolStripMenuItem.PerformClick())
        Finally
            Module1.preftw = tw : Module1.prefth = th
        End Try
        Assert.Contains("IWH,Map Image Width/Height,00256,00256", File.ReadAllText(Path.Combine(dir, "ct_1_1.map")))
        Dim map() As String = File.ReadAllLines(Path.Combine(dir, "ct_2_2.map"))
        Assert.Contains("IWH,Map Image Width/Height,00044,00044", map)
        Dim se() As String = map.First(Function(l) l.StartsWith("MMPLL,3,")).Split(","c)
        Assert.Equal(lo, Double.Parse(se(2), Globalization.CultureInfo.InvariantCulture), 0.00001)
        Assert.Equal(la, Double.Parse(se(3), Globalization.CultureInfo.InvariantCulture), 0.00001)
    End Sub

    ' --- Mobile atlas › As Simple Set ------------------------------------------------------

    ' A map of Great Britain in a folder with a dot in its name: the OS format .map asked for is
    ' written into the tiles folder.
    <Fact>
    Public Sub SimpleSetOfABritishMapGetsItsOsMap()
        Dim dir As String = Path.Combine(NewDir(), "my.maps")
        Directory.CreateDirectory(dir)
        LoadMap(dir, "gb", 120, 80, 52.0, -2.0, 51.0, -1.0)
        Answering(Sub() Program().AsSimpleSetToolStripMenuItem.PerformClick(),
                  Function(f As Form)
                      If Not Said(f).Contains("Write OS format") Then Return False
                      f.DialogResult = DialogResult.Yes
                      Return True
                  End Function)
        Dim map() As String = File.ReadAllLines(Path.Combine(dir, "gb_tiles", "gb.map"))
        Assert.Equal("Ord Srvy Grt Britn,WGS 84,   0.0000,   0.0000,WGS 84", map(4))
    End Sub

    ' --- Calibration readers without a batch test: Glopus .kal, KMZ overlay -----------------

    <Fact>
    Public Sub GlopusKalCalibrationLoads()
        Dim dir As String = NewDir()
        MakeMap(dir, "gk", 100, 50, 0, 0, 0, 0)
        File.WriteAllText(Path.Combine(dir, "gk.kal"),
            "[Calibration Point 1]" & vbCrLf & "Longitude = 10,5" & vbCrLf & "Latitude = 47" & vbCrLf & "Pixel = POINT(0,0)" & vbCrLf &
            "[Calibration Point 2]" & vbCrLf & "Longitude = 11.5" & vbCrLf & "Latitude = 47" & vbCrLf & "Pixel = POINT(99,0)" & vbCrLf &
            "[Calibration Point 3]" & vbCrLf & "Longitude = 11.5" & vbCrLf & "Latitude = 46.5" & vbCrLf & "Pixel = POINT(99,49)" & vbCrLf &
            "[Calibration Point 4]" & vbCrLf & "Longitude = 10.5" & vbCrLf & "Latitude = 46.5" & vbCrLf & "Pixel = POINT(0,49)" & vbCrLf &
            "[Map]" & vbCrLf & "Bitmap = gk.png" & vbCrLf & "Size = SIZE(100,50)" & vbCrLf &
            "[Projection]" & vbCrLf & "Projection = Latitude/Longitude" & vbCrLf)
        Reset()
        Answering(Sub()
                      Run("loadcal", Path.Combine(dir, "gk.kal"))
                      Run("calccal", True)
                  End Sub)
        Assert.Equal(4, Module1.jpts)
        Assert.Equal(100, Module1.iwide)
        Dim la, lo As Double
        Corner(99, 49, la, lo)
        Assert.Equal(46.5, la, 3)
        Assert.Equal(11.5, lo, 3)
    End Sub

    <Fact>
    Public Sub KmzGroundOverlayLoads()
        Dim kmz As String = OverlayKmz(NewDir())
        Reset()
        Answering(Sub()
                      Run("loadcal", kmz)
                      Run("calccal", True)
                  End Sub)
        Assert.Equal(100, Module1.iwide)
        Dim la, lo As Double
        Corner(0, 0, la, lo)
        Assert.Equal(47.0, la, 2)
        Assert.Equal(10.5, lo, 2)
        Corner(100, 50, la, lo)
        Assert.Equal(46.5, la, 2)
        Assert.Equal(11.5, lo, 2)
    End Sub

End Class
