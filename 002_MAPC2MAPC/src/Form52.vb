''' <summary>
''' Shows the loaded map's datum (datums(p2p.datum)) and how far it lies from WGS 84 at the map's
''' centre. The centre goes through xy2ll to WGS 84, through wgs2x into the map datum and back
''' through x2wgs; the shift is the difference of the last two, in metres.
''' </summary>
Public Class Form52

    Private Sub Form52_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim d As datum = datums(p2p.datum)
        Dim wlat, wlon, mlat, mlon, blat, blon, h As Double
        Dim s As String

        s = "Map datum : " & d.name & vbCrLf & vbCrLf
        s = s & "Shift to WGS 84 (m)  dx " & lformat(d.dx, "0.00") & "  dy " & lformat(d.dy, "0.00") & "  dz " & lformat(d.dz, "0.00") & vbCrLf
        s = s & "Ellipsoid differences  da " & lformat(d.da, "0.000") & "  df " & lformat(d.df, "0.000000000") & vbCrLf
        If d.s <> 0 Then
            s = s & "Scale " & lstr(d.s) & "  rx " & lstr(d.rx) & "  ry " & lstr(d.ry) & "  rz " & lstr(d.rz) & vbCrLf
        End If
        If d.pm <> 0 Then s = s & "Prime meridian " & lstr(d.pm) & vbCrLf

        xy2ll(iwide \ 2, ihigh \ 2, wlat, wlon, p2p)
        mlat = wlat : mlon = wlon : h = 0
        wgs2x(d, mlat, mlon, h)
        blat = mlat : blon = mlon : h = 0
        x2wgs(d, blat, blon, h)
        s = s & vbCrLf & "Map centre (WGS 84)  " & lformat(wlat, "0.000000") & "  " & lformat(wlon, "0.000000") & vbCrLf
        s = s & "Map centre (" & d.name & ")  " & lformat(mlat, "0.000000") & "  " & lformat(mlon, "0.000000") & vbCrLf
        ' One degree of latitude is about 111320 m; a degree of longitude shrinks with cos(lat).
        s = s & "Datum shift at the centre : " & lformat((blat - mlat) * 111320, "0.0") & " m north, " &
            lformat((blon - mlon) * 111320 * Math.Cos(wlat * kdeg2rad), "0.0") & " m east"
        Label1.Text = s
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
