Imports MAPC2MAPC

' Datum shifts (geofunctions x2wgs, wgs2x) with the datums the program loads from its shipped
' datums.txt, and the datum name aliases (datummatch). Expected values are worked out apart from
' the program: local ellipsoid to earth-centred coordinates, the shift, and back on WGS 84.
Public Class DatumTests

    Private Shared Sub Near(expected As Double, actual As Double, tolerance As Double)
        Assert.True(Math.Abs(expected - actual) <= tolerance, "expected " & expected & " got " & actual)
    End Sub

    Private Shared Function Loaded(name As String) As geofunctions.datum
        Program()
        For i As Integer = 1 To Module1.nd
            If Module1.datums(i).name = name Then Return Module1.datums(i)
        Next
        Throw New Xunit.Sdk.XunitException("datum " & name & " not loaded")
    End Function

    ' Three parameters (International 1924, -87 -98 -121): ED50 50°N 10°E = 49.9991986°N
    ' 9.9988646°E in WGS 84, and back.
    <Fact>
    Public Sub ThreeParameterShiftBothWays()
        Dim d As geofunctions.datum = Loaded("EUROPEAN 1950")
        Dim lat As Double = 50.0, lon As Double = 10.0
        geofunctions.x2wgs(d, lat, lon, 0)
        Near(49.99919859, lat, 0.0000002)
        Near(9.99886462, lon, 0.0000002)
        geofunctions.wgs2x(d, lat, lon, 0)
        Near(50.0, lat, 0.0000002)
        Near(10.0, lon, 0.0000002)
    End Sub

    ' Seven parameters, rotations in arcseconds and scale in ppm as the file gives them (OSGB 1936
    ' to WGS 84): 52.6575703°N 1.7179215°E = 52.6579786°N 1.7160519°E.
    <Fact>
    Public Sub SevenParameterShiftUsesScaleAndRotations()
        Dim d As geofunctions.datum = Loaded("ORD SRVY GRT BRITN")
        Dim lat As Double = 52 + 39 / 60 + 27.2531 / 3600, lon As Double = 1 + 43 / 60 + 4.5177 / 3600
        geofunctions.x2wgs(d, lat, lon, 0)
        Near(52.65797860, lat, 0.0000002)
        Near(1.71605194, lon, 0.0000002)
    End Sub

    ' East of 90° the earth-centred longitude comes back in the wrong quadrant and is put right:
    ' Tokyo datum 35°N 139°E = 35.0033232°N 138.9968720°E.
    <Fact>
    Public Sub ShiftKeepsLongitudesBeyondNinetyDegrees()
        Dim d As geofunctions.datum = Loaded("TOKYO")
        Dim lat As Double = 35.0, lon As Double = 139.0
        geofunctions.x2wgs(d, lat, lon, 0)
        Near(35.00332317, lat, 0.0000002)
        Near(138.99687198, lon, 0.0000002)
    End Sub

    ' An alias (the ini's datum pairs, or one chosen in the matching dialog) names a loaded datum
    ' or grid; matching ignores case, the first pair wins, and a name without an alias is left
    ' alone.
    <Fact>
    Public Sub DatumAliasesResolveToLoadedDatums()
        Program()
        Dim keep1 As String() = CType(datummatch.md1.Clone(), String()), keep2 As String() = CType(datummatch.md2.Clone(), String())
        Dim keepn As Integer = datummatch.nmd
        Try
            datummatch.init()
            datummatch.add("Euro 1950 (mean)", "EUROPEAN 1950")
            datummatch.add("EURO 1950 (MEAN)", "WGS 84")
            Dim s As String = "euro 1950 (Mean)"
            Assert.True(datummatch.match(s))
            Assert.Equal("EUROPEAN 1950", s)
            Dim other As String = "Tokyo"
            Assert.False(datummatch.match(other))
            Assert.Equal("Tokyo", other)
            Dim fid As Integer
            Program().finddatum("EURO 1950 (MEAN)", fid)
            Assert.Equal("EUROPEAN 1950", Module1.datums(fid).name)
            Assert.True(Module1.grcount > 1)
            datummatch.add("Some grid", Module1.grids(2).grname)
            Assert.Equal(2, datummatch.gridmatch("SOME GRID"))
            Assert.Equal(-1, datummatch.gridmatch("Tokyo"))
        Finally
            datummatch.md1 = keep1
            datummatch.md2 = keep2
            datummatch.nmd = keepn
        End Try
    End Sub

End Class
