Imports MAPC2MAPC

' The grid conversions the calibrations rest on (geofunctions, polar), checked against published
' examples: UTM (the CN Tower position of the UTM description), the Ordnance Survey's worked
' example, swisstopo's example for its approximate formulas, EPSG's polar stereographic examples,
' and Mercator values worked out independently.
Public Class GridConversionTests

    Private Shared Sub Near(expected As Double, actual As Double, tolerance As Double)
        Assert.True(Math.Abs(expected - actual) <= tolerance, "expected " & expected & " got " & actual)
    End Sub

    <Fact>
    Public Sub UtmNorthGivesThePublishedCnTowerPosition()
        Dim zone As Integer = 999
        Dim n, e As Double
        geofunctions.ll2utm(43 + 38 / 60 + 33.24 / 3600, -(79 + 23 / 60 + 13.7 / 3600), zone, n, e)
        Assert.Equal(17, zone)
        Near(630084.31, e, 0.5)
        Near(4833438.55, n, 0.5)
    End Sub

    ' South of the equator the program keeps northings negative (no 10,000,000 m false northing).
    <Fact>
    Public Sub UtmSouthKeepsNegativeNorthingsBothWays()
        Dim zone As Integer = 999
        Dim n, e, lat, lon As Double
        geofunctions.ll2utm(-33.8568, 151.2153, zone, n, e)
        Assert.Equal(56, zone)
        Near(334900.57, e, 0.05)
        Near(-3747711.25, n, 0.05)
        geofunctions.utmx2ll(CShort(56), -3747711.25, 334900.57, 0, 0, lat, lon)
        Near(-33.8568, lat, 0.000001)
        Near(151.2153, lon, 0.000001)
    End Sub

    ' The projection alone (OSGB 1936 latitude/longitude, datum shift held off): OS worked example
    ' 52°39'27.2531"N 1°43'4.5177"E = 651409.903 E, 313177.270 N, square TG.
    <Fact>
    Public Sub OsGridGivesTheOrdnanceSurveyWorkedExample()
        Dim keep As geofunctions.datum = geofunctions.osd
        Try
            geofunctions.osd = New geofunctions.datum()
            Dim sq As String = ""
            Dim n, e, lat, lon As Double
            geofunctions.ll2os(52 + 39 / 60 + 27.2531 / 3600, 1 + 43 / 60 + 4.5177 / 3600, sq, n, e)
            Assert.Equal("TG", sq)
            Near(51409.903, e, 0.01)
            Near(13177.27, n, 0.01)
            geofunctions.os2ll("TG", 13177.27, 51409.903, lat, lon)
            Near(52 + 39 / 60 + 27.2531 / 3600, lat, 0.0000002)
            Near(1 + 43 / 60 + 4.5177 / 3600, lon, 0.0000002)
        Finally
            geofunctions.osd = keep
        End Try
    End Sub

    ' swisstopo: 46°2'38.87"N 8°43'49.79"E = 699999.76 E, 99999.97 N (LV95: 2699999.76, 1099999.97);
    ' 700000 E, 100000 N = 46°2'38.86"N 8°43'49.80"E.
    <Fact>
    Public Sub SwissGridsGiveSwisstopoExample()
        Dim n, e, lat, lon As Double
        geofunctions.ll2sw(46 + 2 / 60 + 38.87 / 3600, 8 + 43 / 60 + 49.79 / 3600, n, e)
        Near(699999.76, e, 0.02)
        Near(99999.97, n, 0.02)
        geofunctions.sw2ll(100000, 700000, lat, lon)
        Near(46 + 2 / 60 + 38.86 / 3600, lat, 0.01 / 3600)
        Near(8 + 43 / 60 + 49.8 / 3600, lon, 0.01 / 3600)
        geofunctions.ll2swp(46 + 2 / 60 + 38.87 / 3600, 8 + 43 / 60 + 49.79 / 3600, n, e)
        Near(2699999.76, e, 0.02)
        Near(1099999.97, n, 0.02)
        geofunctions.swp2ll(1100000, 2700000, lat, lon)
        Near(46 + 2 / 60 + 38.86 / 3600, lat, 0.01 / 3600)
    End Sub

    ' Both Mercator grids keep radians on the unit sphere: ellipsoidal y(45°) =
    ' ln(tan 67.5° ((1 - e sin 45°)/(1 + e sin 45°))^(e/2)) = 0.8766346534, and web Mercator y = pi
    ' at 85.0511287798° (the edge of the tiled world).
    <Fact>
    Public Sub MercatorGridsMapPixelsThroughIsometricLatitude()
        Dim w As New geofunctions.world()
        w.Initialize()
        w.grid = geofunctions.Grid_Mercator
        w.tf1 = 0.001
        w.tf4 = -0.001
        Dim x, y As Single
        Dim lat, lon As Double
        geofunctions.ll2xy(45.0, 10.0, x, y, w)
        Near(10 * Math.PI / 180 / 0.001, x, 0.01)
        Near(-876.6346534, y, 0.01)
        w.y0 = 0.8766346534
        geofunctions.xy2ll(0, 0, lat, lon, w)
        Near(45.0, lat, 0.0000001)
        w.grid = geofunctions.Grid_SphMerc
        w.y0 = 0
        w.tf4 = -Math.PI / 1000
        geofunctions.xy2ll(1000, -1000, lat, lon, w)
        Near(85.0511287798, lat, 0.0000001)
        Near(57.29577951, lon, 0.000001)
    End Sub

    ' Grids of the grid table (ll2g): transverse Mercator set up as the British National Grid on
    ' the Airy ellipsoid gives the OS worked example above, and Lambert conformal conic on two
    ' parallels gives EPSG's Texas South Central example (Clarke 1866; false origin 27°50'N 99°W at
    ' 2000000 US ft; parallels 28°23'N and 30°17'N): 28°30'N 96°W = 2963503.91, 254759.80 US ft.
    <Fact>
    Public Sub TableGridsProjectTransverseMercatorAndLambert()
        Program()
        Dim ft As Double = 1200 / 3937
        Dim g As New geofunctions.grid()
        g.grname = "td BNG check"
        g.grt = 1
        g.grdatum = DatumNamed("ORD SRVY GRT BRITN")
        g.grtolat = 49
        g.grtolon = -2
        g.grsf = 0.9996012717
        g.grfe = 400000
        g.grfn = -100000
        Dim n, e As Double
        geofunctions.ll2g(g, 52 + 39 / 60 + 27.2531 / 3600, 1 + 43 / 60 + 4.5177 / 3600, n, e, False)
        Near(651409.903, e, 0.01)
        Near(313177.27, n, 0.01)
        g = New geofunctions.grid()
        g.grname = "td LCC check"
        g.grt = 2
        g.grdatum = DatumNamed("NAD27 CONUS")
        g.grtolat = 27 + 50 / 60
        g.grtolon = -99
        g.grlat1 = 28 + 23 / 60
        g.grlat2 = 30 + 17 / 60
        g.grfe = 2000000 * ft
        geofunctions.ll2g(g, 28.5, -96, n, e, False)
        Near(2963503.91 * ft, e, 0.01)
        Near(254759.8 * ft, n, 0.01)
    End Sub

    Private Shared Function DatumNamed(name As String) As geofunctions.datum
        For i As Integer = 1 To Module1.nd
            If Module1.datums(i).name = name Then Return Module1.datums(i)
        Next
        Throw New Xunit.Sdk.XunitException("datum " & name & " not loaded")
    End Function

    ' EPSG examples. Variant B (south, standard parallel 71°S, origin 70°E): 75°S 120°E =
    ' 7255380.79 E, 7053389.56 N with false origin 6000000/6000000, as a grid the program calibrates
    ' with. North with true scale at the pole: the UPS example 73°N 44°E = 3320416.75 E,
    ' 632668.43 N at scale 0.994 and false origin 2000000, so (E - 2000000) / 0.994 at scale 1.
    <Fact>
    Public Sub PolarStereographicGivesEpsgExamplesAtBothPoles()
        Program()
        Dim g As New geofunctions.grid()
        g.grt = 5
        g.grdatum = Module1.datums(Module1.wgs84)
        g.grtolat = -90
        g.grlat1 = -71
        g.grtolon = 70
        g.grfe = 6000000
        g.grfn = 6000000
        Dim n, e, lat, lon As Double
        geofunctions.ll2g(g, -75, 120, n, e, True)
        Near(7255380.79, e, 0.05)
        Near(7053389.56, n, 0.05)
        geofunctions.g2ll(g, "", 7053389.56, 7255380.79, lat, lon)
        Near(-75, lat, 0.0000001)
        Near(120, lon, 0.0000001)

        Dim x, y As Double
        polar.polarstereo_fwd(73, 44, 6378137.0, 0.08181919, 90, 0, x, y)
        Near((3320416.75 - 2000000) / 0.994, x, 0.05)
        Near((632668.43 - 2000000) / 0.994, y, 0.05)
        polar.polarstereo_inv(x, y, 6378137.0, 0.08181919, 90, 0, lat, lon)
        Near(73, lat, 0.0000001)
        Near(44, lon, 0.0000001)
    End Sub

End Class
