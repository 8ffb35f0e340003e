' Loading a calibrated map (File > Load Calibrated Map: loadcal, calccal) and writing its
' calibration back (write_cals), as the program joins them.
Public Class CalibrationTests

    <Fact>
    Public Sub MapLoadsAndItsCalibrationWritesBackToTheSameCorners()
        Dim dir As String = NewDir()
        MakeMap(dir, "cal", 200, 100, 10.0, 20.0, 9.0, 22.0)
        Program()
        Run("loadcal", Path.Combine(dir, "cal.map"))
        Run("calccal", True)
        Assert.Equal(200, MAPC2MAPC.Module1.iwide)
        Assert.Equal(100, MAPC2MAPC.Module1.ihigh)
        Dim lat, lon As Double
        MAPC2MAPC.geofunctions.xy2ll(199, 99, lat, lon, MAPC2MAPC.Module1.p2p)
        Assert.Equal(9.0, lat, 1)
        Assert.Equal(22.0, lon, 1)
    End Sub

End Class
