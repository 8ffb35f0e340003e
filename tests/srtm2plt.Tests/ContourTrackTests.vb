' srtm2plt's job: an OSM contour file run through the program, the PLT track file read back.
Public Class ContourTrackTests

    ''' <summary>
    ''' Four nodes and three ways go in, but only ways 10 and 11 carry a contour tag, so two tracks
    ''' of two points each should come out.
    ''' </summary>
    <Fact>
    Public Sub WritesOneTrackPerContourWayInFeet()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "s2p" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim osm As String = Path.Combine(dir, "area.osm")
        ' Ways 10 and 11 list their ele and contour tags in opposite orders, so both orders are
        ' exercised; way 12 is a highway and must be skipped.
        File.WriteAllText(osm, "<?xml version=""1.0""?>" & vbLf & "<osm version=""0.5"">" & vbLf &
            "<node id=""1"" lat=""0.00003"" lon=""-1.5""/>" & vbLf &
            "<node id=""2"" lat=""51.5"" lon=""-1.49""/>" & vbLf &
            "<node id=""3"" lat=""51.51"" lon=""-1.48""/>" & vbLf &
            "<node id=""4"" lat=""52"" lon=""-1""/>" & vbLf &
            "<way id=""10""><nd ref=""1""/><nd ref=""2""/><tag k=""ele"" v=""100""/><tag k=""contour"" v=""elevation""/></way>" & vbLf &
            "<way id=""11""><nd ref=""2""/><nd ref=""3""/><tag k=""contour"" v=""elevation""/><tag k=""ele"" v=""200""/></way>" & vbLf &
            "<way id=""12""><nd ref=""3""/><nd ref=""4""/><tag k=""highway"" v=""path""/></way>" & vbLf &
            "</osm>" & vbLf)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "srtm2plt.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ """ & osm & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Dim p As Process = Process.Start(psi)
        ' Standard output is read to the end before waiting, so a full pipe cannot stall the child
        ' process.
        Dim said As String = p.StandardOutput.ReadToEnd()
        Assert.True(p.WaitForExit(60000))
        Assert.Contains("4 input nodes, 2 output tracks", said)

        Dim lines() As String = File.ReadAllLines(Path.Combine(dir, "area.plt"))
        Assert.Equal("OziExplorer Track Point File Version 2.1", lines(0))
        Assert.Equal("Altitude is in Feet", lines(2))
        ' Six header lines, then one line per point.
        Assert.Equal(10, lines.Length)
        ' The third field is 1 where a track starts and 0 where it continues; 100 m times 3.281
        ' gives 328.10 ft, padded to four whole digits.
        Assert.StartsWith("0.00003,-1.5,1,0328.10,", lines(6))
        Assert.StartsWith("51.5,-1.49,0,0328.10,", lines(7))
        ' Node 2 ends the first track and starts the second, so it appears twice.
        Assert.StartsWith("51.5,-1.49,1,0656.20,", lines(8))
        Assert.StartsWith("51.51,-1.48,0,0656.20,", lines(9))
        Directory.Delete(dir, True)
    End Sub

End Class
