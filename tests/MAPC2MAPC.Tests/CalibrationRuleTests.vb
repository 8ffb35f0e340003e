Imports System.Reflection
Imports MAPC2MAPC

' The rules a calibration rests on: the least-squares fit (Form1.fit), pixel to position and back
' through a grid (xy2ll, ll2xy), the two-point solution and the .map stretch in calccal, a written
' calibration read back (write_cals, loadcal), and a .map that calibrates nothing.
Public Class CalibrationRuleTests
    Implements IDisposable

    ' The preferences these tests set are given back their values afterwards.
    Private Shared ReadOnly Prefs As String() = {"batchmode", "prefstretch", "prefbilinear", "prefrubber", "prefcropmap",
        "prefcropmpl", "prefcropmpx", "prefcropmpc", "prefkillcollar", "prefdmult", "shiftx", "shifty", "prefvmread",
        "prefwgs84", "prefwarnor", "prefwtfw", "prefwjpr", "prefwcal", "prefwgmi", "prefwimp", "prefwcsv", "prefwkml",
        "prefwtab", "prefwclb", "prefwgeo"}
    Private ReadOnly saved As New Dictionary(Of String, Object)

    Public Sub New()
        For Each n As String In Prefs
            saved(n) = GetType(Module1).GetField(n, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Nothing)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each n As String In Prefs
            GetType(Module1).GetField(n, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(Nothing, saved(n))
        Next
    End Sub

    Private Shared Sub Near(expected As Double, actual As Double, tolerance As Double)
        Assert.True(Math.Abs(expected - actual) <= tolerance, "expected " & expected & " got " & actual)
    End Sub

    ' The preferences that would crop, warp, darken or shift a map as it is calibrated, held off.
    Private Shared Sub PlainCalibration()
        Program()
        Module1.batchmode = ""
        Module1.prefstretch = False
        Module1.prefbilinear = False
        Module1.prefrubber = False
        Module1.prefcropmap = False
        Module1.prefcropmpl = False
        Module1.prefcropmpx = False
        Module1.prefcropmpc = False
        Module1.prefkillcollar = False
        Module1.prefdmult = 0
        Module1.shiftx = 0
        Module1.shifty = 0
        Module1.prefvmread = False
    End Sub

    ' lon = 20 + 0.01 x + 0.002 y, lat = 10 + 0.001 x - 0.01 y through three points.
    <Fact>
    Public Sub FitSolvesAnAffineFromThreePoints()
        Dim lat() As Double = {0, 10, 10.1, 9.5, 0}, lon() As Double = {0, 20, 21, 20.1, 0}
        Dim px() As Integer = {0, 0, 100, 0, 0}, py() As Integer = {0, 0, 0, 50, 0}
        Dim w As New geofunctions.world()
        w.Initialize()
        Assert.True(Program().fit(lat, lon, px, py, w, "L", 3))
        Near(20, w.x0, 0.000000001)
        Near(0.01, w.tf1, 0.000000001)
        Near(0.002, w.tf3, 0.000000001)
        Near(10, w.y0, 0.000000001)
        Near(0.001, w.tf2, 0.000000001)
        Near(-0.01, w.tf4, 0.000000001)
    End Sub

    ' Corners of a 100-pixel square with latitudes 0, 0, 0, 1: the least-squares plane is
    ' -0.25 + 0.005 x + 0.005 y.
    <Fact>
    Public Sub FitTakesTheLeastSquaresPlaneOverFourPoints()
        Dim lat() As Double = {0, 0, 0, 0, 1}, lon() As Double = {0, 5, 6, 5, 6}
        Dim px() As Integer = {0, 0, 100, 0, 100}, py() As Integer = {0, 0, 0, 100, 100}
        Dim w As New geofunctions.world()
        w.Initialize()
        Assert.True(Program().fit(lat, lon, px, py, w, "L", 4))
        Near(-0.25, w.y0, 0.000000001)
        Near(0.005, w.tf2, 0.000000001)
        Near(0.005, w.tf4, 0.000000001)
        Near(5, w.x0, 0.000000001)
        Near(0.01, w.tf1, 0.000000001)
    End Sub

    <Fact>
    Public Sub FitRefusesPointsOnALine()
        Dim lat() As Double = {0, 10, 9.5, 9, 0}, lon() As Double = {0, 20, 20.5, 21, 0}
        Dim px() As Integer = {0, 0, 50, 100, 0}, py() As Integer = {0, 0, 50, 100, 0}
        Dim w As New geofunctions.world()
        w.Initialize()
        Assert.False(Program().fit(lat, lon, px, py, w, "L", 3))
    End Sub

    ' A UTM calibration of 1 m pixels from 630000 E, 4834000 N (zone 17): pixel 84, 562 is
    ' 630084 E, 4833438 N, the CN Tower (43°38'33.24"N 79°23'13.7"W = 630084.31 E, 4833438.55 N).
    <Fact>
    Public Sub PixelsConvertThroughAUtmGridBothWays()
        Program()
        Dim w As New geofunctions.world()
        w.Initialize()
        w.grid = geofunctions.Grid_UTM
        w.zone = "17"
        w.datum = Module1.wgs84
        w.x0 = 630000
        w.y0 = 4834000
        w.tf1 = 1
        w.tf4 = -1
        Dim lat, lon As Double
        geofunctions.xy2ll(84, 562, lat, lon, w)
        Near(43 + 38 / 60 + 33.24 / 3600, lat, 0.00001)
        Near(-(79 + 23 / 60 + 13.7 / 3600), lon, 0.00001)
        Dim x, y As Single
        geofunctions.ll2xy(43 + 38 / 60 + 33.24 / 3600, -(79 + 23 / 60 + 13.7 / 3600), x, y, w)
        Near(84.31, x, 0.05)
        Near(561.45, y, 0.05)
    End Sub

    ' Rubber sheeting on a turned grid: a grid position between the pick points goes back to its
    ' pixel, each point reaching it through the inverse of the turned slopes.
    <Fact>
    Public Sub RubberSheetTakesGridPositionsBackToTheirPixels()
        Program()
        Dim w As New geofunctions.world()
        w.Initialize()
        w.rubber = True
        w.x0 = 1000 : w.y0 = 5000
        w.tf1 = 2 : w.tf3 = 0.5 : w.tf2 = -0.4 : w.tf4 = -2
        Dim keep As geofunctions.world = Module1.p2p, kept As Integer = Module1.jpts
        Try
            Module1.p2p.gdiag = 100
            Dim px() As Integer = {0, 10, 200, 50}, py() As Integer = {0, 20, 40, 180}
            Module1.jpts = 3
            For i As Integer = 1 To 3
                Module1.pix(i) = px(i) : Module1.piy(i) = py(i)
                Module1.plon(i) = w.x0 + px(i) * w.tf1 + py(i) * w.tf3
                Module1.plat(i) = w.y0 + px(i) * w.tf2 + py(i) * w.tf4
            Next
            Dim x, y As Single
            geofunctions.g2xy(w.y0 + 90 * w.tf2 + 70 * w.tf4, w.x0 + 90 * w.tf1 + 70 * w.tf3, x, y, w)
            Near(90, x, 0.01)
            Near(70, y, 0.01)
        Finally
            Module1.p2p = keep
            Module1.jpts = kept
        End Try
    End Sub

    ' Two points give scale and rotation alone; both points then map back exactly.
    <Fact>
    Public Sub TwoPointCalibrationMapsBothPoints()
        PlainCalibration()
        Dim dir As String = NewDir()
        MakeMap(dir, "two", 200, 100, 10.0, 20.0, 9.0, 22.0)
        Run("loadcal", Path.Combine(dir, "two.map"))
        Module1.jpts = 2
        Module1.inext = "xxx"
        Module1.inproj = ""
        Module1.pix(1) = 0 : Module1.piy(1) = 0 : Module1.lat(1) = 10.0 : Module1.lon(1) = 20.0
        Module1.pix(2) = 199 : Module1.piy(2) = 99 : Module1.lat(2) = 9.0 : Module1.lon(2) = 22.0
        Run("calccal", False)
        Dim lat, lon As Double
        geofunctions.xy2ll(0, 0, lat, lon, Module1.p2ll)
        Near(10.0, lat, 0.000000001)
        Near(20.0, lon, 0.000000001)
        geofunctions.xy2ll(199, 99, lat, lon, Module1.p2ll)
        Near(9.0, lat, 0.0000001)
        Near(22.0, lon, 0.0000001)
    End Sub

    ' A .map gives its corners at pixels 0 and width - 1; the lat/long calibration keeps them
    ' there, while the projected one (p2p) is stretched by one pixel: its pixel w - 1, h - 1 is
    ' where the lat/long calibration has w, h (8.989899°N 22.010050°E).
    <Fact>
    Public Sub MapCalibrationStretchesTheProjectedFitByOnePixel()
        PlainCalibration()
        Dim dir As String = NewDir()
        MakeMap(dir, "stretch", 200, 100, 10.0, 20.0, 9.0, 22.0)
        Run("loadcal", Path.Combine(dir, "stretch.map"))
        Run("calccal", True)
        Dim lat, lon As Double
        geofunctions.xy2ll(199, 99, lat, lon, Module1.p2ll)
        Near(9.0, lat, 0.0000001)
        Near(22.0, lon, 0.0000001)
        geofunctions.xy2ll(199, 99, lat, lon, Module1.p2p)
        Near(10 - 100 / 99, lat, 0.0000001)
        Near(20 + 400 / 199, lon, 0.0000001)
        geofunctions.xy2ll(0, 0, lat, lon, Module1.p2p)
        Near(10.0, lat, 0.0000001)
        Near(20.0, lon, 0.0000001)
    End Sub

    ' A map on another datum is written back as a WGS 84 copy (name + "wgs84.map"); read again, it
    ' has the same corners.
    <Fact>
    Public Sub WrittenCalibrationReadsBackToTheSameCorners()
        PlainCalibration()
        Module1.prefwgs84 = True
        Module1.prefwarnor = False
        Module1.prefwtfw = False : Module1.prefwjpr = False : Module1.prefwcal = False : Module1.prefwgmi = False
        Module1.prefwimp = False : Module1.prefwcsv = False : Module1.prefwkml = False : Module1.prefwtab = False
        Module1.prefwclb = False : Module1.prefwgeo = False
        Module1.mapsource = 0
        Dim dir As String = NewDir()
        MakeMap(dir, "ed", 200, 100, 50.0, 10.0, 49.0, 12.0)
        Dim mapfile As String = Path.Combine(dir, "ed.map")
        File.WriteAllText(mapfile, File.ReadAllText(mapfile).Replace("WGS 84,WGS 84,", "European 1950,WGS 84,"))
        Run("loadcal", mapfile)
        Run("calccal", True)
        Dim before(7) As Double
        geofunctions.xy2ll(0, 0, before(0), before(1), Module1.p2ll)
        geofunctions.xy2ll(199, 99, before(2), before(3), Module1.p2ll)
        geofunctions.xy2ll(0, 0, before(4), before(5), Module1.p2p)
        geofunctions.xy2ll(199, 99, before(6), before(7), Module1.p2p)
        Near(49.99919859, before(0), 0.0000002)
        Run("write_cals")
        Dim copy As String = Path.Combine(dir, "edwgs84.map")
        Assert.True(File.Exists(copy))
        Run("loadcal", copy)
        Run("calccal", True)
        Dim after(7) As Double
        geofunctions.xy2ll(0, 0, after(0), after(1), Module1.p2ll)
        geofunctions.xy2ll(199, 99, after(2), after(3), Module1.p2ll)
        geofunctions.xy2ll(0, 0, after(4), after(5), Module1.p2p)
        geofunctions.xy2ll(199, 99, after(6), after(7), Module1.p2p)
        For i As Integer = 0 To 7
            Near(before(i), after(i), 0.0000001)
        Next
    End Sub

    ' A .map whose Point lines are all empty calibrates nothing: no points, and its image is not
    ' loaded in place of the map before it.
    <Fact>
    Public Sub MapWithoutCalibrationPointsLoadsNothing()
        PlainCalibration()
        Dim dir As String = NewDir()
        MakeMap(dir, "before", 200, 100, 10.0, 20.0, 9.0, 22.0)
        Run("loadcal", Path.Combine(dir, "before.map"))
        Run("calccal", True)
        MakeMap(dir, "nopts", 60, 40, 10.0, 20.0, 9.0, 22.0)
        Dim lines As List(Of String) = File.ReadAllLines(Path.Combine(dir, "nopts.map")).
            Where(Function(l) Not l.StartsWith("MMP")).
            Select(Function(l) If(l.StartsWith("Point"), l.Substring(0, 7) & ",xy,     ,     ,in, deg,    ,        ,N,    ,        ,W, grid,   ,           ,           ,N", l)).ToList()
        File.WriteAllLines(Path.Combine(dir, "nopts.map"), lines)
        Run("loadcal", Path.Combine(dir, "nopts.map"))
        Assert.Equal(0, Module1.jpts)
        Assert.Equal(200, Module1.iwide)
    End Sub

    ' A .map with no Point lines but its moving-map corners (MMPXY/MMPLL) takes the four corners as
    ' its calibration points.
    <Fact>
    Public Sub MapWithOnlyCornersIsCalibratedFromThem()
        PlainCalibration()
        Dim dir As String = NewDir()
        MakeMap(dir, "corners", 200, 100, 10.0, 20.0, 9.0, 22.0)
        Dim lines As List(Of String) = File.ReadAllLines(Path.Combine(dir, "corners.map")).
            Select(Function(l) If(l.StartsWith("Point"), l.Substring(0, 7) & ",xy,     ,     ,in, deg,    ,        ,N,    ,        ,W, grid,   ,           ,           ,N", l)).ToList()
        File.WriteAllLines(Path.Combine(dir, "corners.map"), lines)
        Run("loadcal", Path.Combine(dir, "corners.map"))
        Assert.Equal(4, Module1.jpts)
        Run("calccal", True)
        Dim lat, lon As Double
        geofunctions.xy2ll(199, 99, lat, lon, Module1.p2ll)
        Near(9.0, lat, 0.0000001)
        Near(22.0, lon, 0.0000001)
    End Sub

    ' A missing calibration file named on the command line is reported and nothing is done.
    <Fact>
    Public Sub MissingCalibrationFileIsReported()
        Dim dir As String = NewDir()
        Dim said As String = RunProgram(dir, "missing.map", "-tfw")
        Assert.Contains("missing.map does not exist", said)
        Assert.Empty(Directory.GetFiles(dir, "*.tfw", SearchOption.AllDirectories))
    End Sub

End Class
