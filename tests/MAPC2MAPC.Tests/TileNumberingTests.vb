Imports MAPC2MAPC

' The web tile numbering the tile stores are written in (geofunctions xyz2ll, ll2xyz, xyz2q,
' q2xyz): x = (lon + 180) / 360 * 2^z, y = (1 - asinh(tan lat) / pi) / 2 * 2^z, and Bing's
' quadkeys, one digit a level (x bit + 2 * y bit).
Public Class TileNumberingTests

    Private Shared Sub Near(expected As Double, actual As Double, tolerance As Double)
        Assert.True(Math.Abs(expected - actual) <= tolerance, "expected " & expected & " got " & actual)
    End Sub

    ' Zürich 47.3769°N 8.5417°E at zoom 10 lies in tile 536, 358 at 536.29639, 358.59012; that
    ' tile's north-west corner is 47.5172007°N 8.4375°E; the world's is 85.0511288°N 180°W.
    <Fact>
    Public Sub TileNumbersAndCornersFollowWebMercator()
        Dim x, y, lat, lon As Double
        geofunctions.ll2xyz(x, y, 10, 47.3769, 8.5417)
        Near(536.2963911, x, 0.000001)
        Near(358.5901151, y, 0.000001)
        geofunctions.xyz2ll(536, 358, 10, lat, lon)
        Near(47.5172007, lat, 0.0000001)
        Near(8.4375, lon, 0.0000001)
        geofunctions.xyz2ll(0, 0, 0, lat, lon)
        Near(85.0511287798, lat, 0.0000001)
        Near(-180, lon, 0.0000001)
    End Sub

    ' Bing Maps tile system example: tile 3, 5 at level 3 is quadkey 213.
    <Fact>
    Public Sub QuadkeysGiveBingsExampleBothWays()
        Assert.Equal("213", geofunctions.xyz2q(3, 5, 3))
        Dim x, y, z As Integer
        geofunctions.q2xyz("213", x, y, z)
        Assert.Equal(3, x)
        Assert.Equal(5, y)
        Assert.Equal(3, z)
    End Sub

End Class
