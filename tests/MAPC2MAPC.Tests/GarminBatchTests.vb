Imports Ionic.Zip

' Batch directive -g: a calibrated map written as a Garmin custom map (KMZ) beside it.
Public Class GarminBatchTests

    <Fact>
    Public Sub KmzHoldsTheMapTileWithItsBounds()
        Dim dir As String = NewDir()
        MakeMap(dir, "test", 400, 300, 52.0, -2.0, 51.5, -1.0)
        RunProgram(dir, "test.map", "-g")
        Dim kml As String = Nothing
        Dim jpgs As Integer = 0
        Using z As ZipFile = ZipFile.Read(Path.Combine(dir, "test.kmz"))
            For Each en As ZipEntry In z
                If en.FileName = "doc.kml" Then
                    Using r As New StreamReader(en.OpenReader())
                        kml = r.ReadToEnd()
                    End Using
                ElseIf en.FileName.EndsWith(".jpg") Then
                    jpgs += 1
                End If
            Next
        End Using
        Assert.Equal(1, jpgs)
        Dim box As XElement = XElement.Parse(kml).Descendants().First(Function(e) e.Name.LocalName = "LatLonBox")
        Dim v = Function(n As String) Double.Parse(box.Elements().First(Function(e) e.Name.LocalName = n).Value, Globalization.CultureInfo.InvariantCulture)
        Assert.Equal(52.0, v("north"), 2)
        Assert.Equal(51.5, v("south"), 2)
        Assert.Equal(-2.0, v("west"), 2)
        Assert.Equal(-1.0, v("east"), 2)
    End Sub

End Class
