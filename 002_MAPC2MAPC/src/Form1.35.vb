' Writes georeferencing sidecar files for a converted map image, one routine per output format,
' all reading shared form-level state: the transform in p2p, the control points held in lat, lon,
' pix and piy at indices 1 to jpts, and four corner points at indices 101 to 104. That state must
' be filled before any routine is called. Each routine builds its path from fstem and fname plus a
' format suffix, may ask before overwriting, then writes through a FreeFile handle with FileOpen,
' PrintLine and FileClose. Option Compare Text makes the extension and projection string checks
' ignore case.
Option Compare Text
Imports System.IO
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    Friend Sub puttfw()
        'code to output a Type 1 TFW file for use with UTM grid.
        Dim suff, fnam As String
        ' If the input is already a world file, nothing is written unless WGS 84 output is
        ' preferred and the input datum differs. In that case the name gets a "wgs84" suffix with
        ' no dot, so the input "map.tfw" is not overwritten and "mapwgs84.tfw" is written instead.
        If inext = "tfw" And (prefwgs84 = False Or indatn = "WGS 84") Then Exit Sub
        If inext = "tfw" Then
            suff = "wgs84.tfw"
        Else
            suff = ".tfw"
        End If
        fnam = fstem & "\" & fname & suff
        ' Both suffixes contain ".tfw", so this Replace also applies to the "wgs84" name. Only the
        ' last three characters of ipath are compared, and they are lowercased first.
        If prefwjgw Then
            If LCase(Microsoft.VisualBasic.Right(ipath, 3)) = "jpg" Then fnam = Replace(fnam, ".tfw", ".jgw")
            If LCase(Microsoft.VisualBasic.Right(ipath, 3)) = "png" Then fnam = Replace(fnam, ".tfw", ".pgw")
        End If
        ' The overwrite prompt only appears when prefwarnor is set. Cancel leaves the existing
        ' file untouched and writes nothing.
        If File.Exists(fnam) And prefwarnor Then
            If MsgBox("OK to overwrite " & fnam, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim rffil As Integer = FreeFile()
        ' For the spherical Mercator grids (-3 and -8), the four transform terms and the origin
        ' are multiplied by 6378137, the WGS 84 equatorial radius in metres. For example, a tf1 of
        ' 0.00001 is written as 63.78137.
        If p2p.grid = -3 Or p2p.grid = -8 Then
            'Spherical mercator
            FileOpen(rffil, fnam, OpenMode.Output)
            PrintLine(rffil, lformat(p2p.tf1 * 6378137.0#, "#########0.0000000"))
            PrintLine(rffil, lformat(p2p.tf2 * 6378137.0#, "#########0.0000000"))
            PrintLine(rffil, lformat(p2p.tf3 * 6378137.0#, "#########0.0000000"))
            PrintLine(rffil, lformat(p2p.tf4 * 6378137.0#, "#########0.0000000"))
            PrintLine(rffil, lformat(p2p.x0 * 6378137.0#, "#########0.00"))
            PrintLine(rffil, lformat(p2p.y0 * 6378137.0#, "#########0.00"))
        Else
            ' Other grids write the transform values unscaled, with ten decimals for the four
            ' terms and seven for the origin, in the same six-line order.
            FileOpen(rffil, fnam, OpenMode.Output)
            PrintLine(rffil, lformat(p2p.tf1, "###0.0000000000"))
            PrintLine(rffil, lformat(p2p.tf2, "###0.0000000000"))
            PrintLine(rffil, lformat(p2p.tf3, "###0.0000000000"))
            PrintLine(rffil, lformat(p2p.tf4, "###0.0000000000"))
            PrintLine(rffil, lformat(p2p.x0, "###0.0000000"))
            PrintLine(rffil, lformat(p2p.y0, "###0.0000000"))
        End If
        FileClose(rffil)
    End Sub
    Friend Sub putjpr()
        'code to output a QVMAP2 JPR file
        Dim suff, fnam As String
        ' This uses the same skip-or-rename rule as the world file. An input .jpr is only
        ' rewritten, as "<name>wgs84.jpr", when WGS 84 output is preferred and the input datum is
        ' not already WGS 84.
        If inext = "jpr" And (prefwgs84 = False Or indatn = "WGS 84") Then Exit Sub
        If inext = "jpr" Then
            suff = "wgs84.jpr"
        Else
            suff = ".jpr"
        End If

        'Warn of overwrite
        fnam = fstem & "\" & fname & suff
        If File.Exists(fnam) And prefwarnor Then
            If MsgBox("OK to overwrite " & fnam, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim rffil As Integer = FreeFile()
        FileOpen(rffil, fnam, OpenMode.Output)
        PrintLine(rffil, "nm=" & fname & "." & fext)

        ' For UTM (grid -2), the hemisphere letter follows the sign of the first control point's
        ' latitude. A positive value gives "t", while zero or negative gives "j".
        If p2p.grid = -2 Then
            PrintLine(rffil, "pr=UTM")
            If lat(1) > 0 Then
                PrintLine(rffil, "zn=" & p2p.zone & "t")
            Else
                PrintLine(rffil, "zn=" & p2p.zone & "j")
            End If
        ElseIf p2p.grid = -3 Or p2p.grid = -8 Then
            PrintLine(rffil, "pr=Mercator")
        ElseIf p2p.grid > 0 AndAlso grids(p2p.grid).grt = 1 Then
            PrintLine(rffil, "pr=Transverse Mercator")
        Else
            PrintLine(rffil, "pr=equirectangular")
        End If

        PrintLine(rffil, "it=" & outext)
        PrintLine(rffil, "sr=254")
        PrintLine(rffil, "st=0.000000")
        PrintLine(rffil, "sn=0.000000")
        PrintLine(rffil, "dm=WGS84")
        ' The projection parameters are written only for grt type 1 grids, in this order: origin
        ' longitude, origin latitude, scale factor, false northing, false easting.
        If p2p.grid > 0 AndAlso grids(p2p.grid).grt = 1 Then
            PrintLine(rffil, "pp=" & grids(p2p.grid).grtolon)
            PrintLine(rffil, "p1=" & grids(p2p.grid).grtolat)
            PrintLine(rffil, "p2=" & grids(p2p.grid).grsf)
            PrintLine(rffil, "p3=" & grids(p2p.grid).grfn)
            PrintLine(rffil, "p4=" & grids(p2p.grid).grfe)
        End If
        ' Each control point becomes an rp line numbered from 1, holding latitude, longitude,
        ' pixel x and pixel y.
        For ji = 1 To jpts
            PrintLine(rffil, "rp" & ji & "=" & lformat(lat(ji), "##0.000000") & "," & lformat(lon(ji), "##0.000000") & "," & Format(pix(ji), "####0") & "," & Format(piy(ji), "####0"))
        Next
        ' Indices 101 to 104 are shifted down by 100, so the corner lines are numbered vp1 to vp4
        ' (pixels) and vg1 to vg4 (latitude and longitude).
        For j = 101 To 104
            PrintLine(rffil, "vp" & j - 100 & "=" & Format(pix(j), "####0") & "," & Format(piy(j), "####0"))
        Next
        For j = 101 To 104
            PrintLine(rffil, "vg" & j - 100 & "=" & lformat(lat(j), "##0.000000") & "," & lformat(lon(j), "##0.000000"))
        Next
        FileClose(rffil)
    End Sub
    Private Sub puttab()
        'Code to output Mapinfo TAB file
        If inext = "tab" And (prefwgs84 = False Or indatn = "WGS 84") Then Exit Sub
        Dim suff, fnam As String
        If inext = "tab" Then
            suff = "wgs84.tab"
        Else
            suff = ".tab"
        End If

        'Warn of overwrite
        fnam = fstem & "\" & fname & suff
        If File.Exists(fnam) And prefwarnor Then
            If MsgBox("OK to overwrite " & fnam, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim rffil As Integer = FreeFile()
        FileOpen(rffil, fnam, OpenMode.Output)

        PrintLine(rffil, "!table")
        PrintLine(rffil, "!version 300")
        PrintLine(rffil, "!charset WindowsLatin1")
        PrintLine(rffil, "")
        PrintLine(rffil, "Definition Table")
        PrintLine(rffil, " File """ & fname & "." & fext & """")
        PrintLine(rffil, " Type ""RASTER""")
        Dim eols As String
        ' The four corner points form a comma-separated list, so every entry except the last,
        ' index 104, ends with a comma. Longitude comes before latitude here.
        For j = 101 To 104
            If j = 104 Then eols = "" Else eols = ","
            PrintLine(rffil, " (" & lstr(lon(j)) & "," & lstr(lat(j)) & ") " & "(" & pix(j) & "," & piy(j) & ") " & "Label ""Point " & j - 100 & """" & eols)
        Next
        ' This declares the coordinates as longitude/latitude on WGS 84.
        PrintLine(rffil, " CoordSys Earth Projection 1, 104")
        ' The first pair takes longitude from point 101 and latitude from point 103, and the
        ' second pair takes the reverse. Points 101 and 103 must therefore be diagonally opposite
        ' corners for the bounds to cover the image.
        PrintLine(rffil, " Bounds (" & lstr(lon(101)) & "," & lstr(lat(103)) & ") " & "(" & lstr(lon(103)) & "," & lstr(lat(101)) & ")")
        FileClose(rffil)
    End Sub
    Private Sub putimp()
        'Code to output CompeGPS IMP file
        If inext = "imp" And (prefwgs84 = False Or indatn = "WGS 84") Then Exit Sub
        Dim suff, fnam As String
        If inext = "imp" Then
            suff = "wgs84.imp"
        Else
            suff = ".imp"
        End If

        'Warn of overwrite
        fnam = fstem & "\" & fname & suff
        If File.Exists(fnam) And prefwarnor Then
            If MsgBox("OK to overwrite " & fnam, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim rffil As Integer = FreeFile()
        FileOpen(rffil, fnam, OpenMode.Output)

        PrintLine(rffil, "CompeGPS MAP File")
        PrintLine(rffil, "<Header>")
        PrintLine(rffil, "Version = 2")
        PrintLine(rffil, "VerCompeGPS = 6.6")
        PrintLine(rffil, "Projection=1,Lat/Long,")
        PrintLine(rffil, "Coordinates = 1")
        PrintLine(rffil, "Datum=WGS 84")
        PrintLine(rffil, "</Header>")
        PrintLine(rffil, "<Map>")
        PrintLine(rffil, "Bitmap=" & fname & "." & fext)
        PrintLine(rffil, "BitsPerPixel = 0")
        PrintLine(rffil, "BitmapWidth = " & iwide)
        PrintLine(rffil, "BitmapHeight = " & ihigh)
        PrintLine(rffil, "</Map>")
        PrintLine(rffil, "<Calibration>")
        ' Calibration points are numbered from zero, so control point 1 is written as P0. Each
        ' entry is pixel x, pixel y, the literal A, longitude, latitude, and a trailing comma.
        For j = 1 To jpts
            PrintLine(rffil, "P" & j - 1 & "=" & lformat(pix(j), "####0") & "," & lformat(piy(j), "####0") & ",A," & lformat(lon(j), "##0.000000") & "," & lformat(lat(j), "##0.000000") & ",")
        Next
        PrintLine(rffil, "</Calibration>")
        FileClose(rffil)
    End Sub

    Private Sub putcsv()
        'Code to output CSV file
        Dim suff, fnam As String
        suff = ".csv"

        'Warn of overwrite
        fnam = fstem & "\" & fname & suff
        If File.Exists(fnam) And prefwarnor Then
            If MsgBox("OK to overwrite " & fnam, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim rffil As Integer = FreeFile()
        FileOpen(rffil, fnam, OpenMode.Output)

        ' The CSV is always written as "<name>.csv", whatever the input type, with one row per
        ' control point: pixel x, pixel y, longitude, latitude.
        For j = 1 To jpts
            PrintLine(rffil, Format(pix(j), "####0") & "," & Format(piy(j), "####0") & "," & lformat(lon(j), "##0.000000") & "," & lformat(lat(j), "##0.000000"))
        Next
        FileClose(rffil)
    End Sub
    Private Sub putclb()
        'Code to output Compe GPS CB file
        Dim s As String
        Dim ss As String
        Dim suff, fnam As String
        suff = ".clb"

        'Warn of overwrite
        fnam = fstem & "\" & fname & suff
        If File.Exists(fnam) And prefwarnor Then
            If MsgBox("OK to overwrite " & fnam, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim rffil As Integer = FreeFile()
        FileOpen(rffil, fnam, OpenMode.Output)
        ' Each line starts from a fresh template whose placeholders are replaced in turn. The sign
        ' of each coordinate becomes a hemisphere letter, so it never appears on the degrees.
        For j = 1 To jpts
            s = "Pointii,xy,  aaa,  bbb,in, deg,  ccc ,eee,NN,  ddd, fff,WW"
            ss = Format(j - 1, "00")
            s = Replace(s, "ii", ss)
            ss = pix(j)
            s = Replace(s, "aaa", ss)
            ss = piy(j)
            s = Replace(s, "bbb", ss)
            ' Degrees are the whole part of the absolute value, and minutes are the remaining
            ' fraction times 60. Latitude -33.5 gives 33 degrees, 30 minutes and S, because zero
            ' or negative latitude is treated as south.
            s = Replace(s, "ccc", Format(Int(Math.Abs(lat(j))), "##0"))
            If lat(j) > 0 Then
                s = Replace(s, "NN", "N")
            Else
                s = Replace(s, "NN", "S")
            End If
            Dim d As Double = Math.Abs(lat(j))
            Dim mins As Double = d - Int(d)
            mins = mins * 60
            s = Replace(s, "eee", lformat(mins, "00.000000"))
            s = Replace(s, "ddd", Format(Int(Math.Abs(lon(j))), "##0"))
            ' Negative longitude is west, while zero or positive is east. Longitude 151.2 gives
            ' 151 degrees and a fraction of 0.2, which is about 12 minutes.
            If lon(j) < 0 Then
                s = Replace(s, "WW", "W")
            Else
                s = Replace(s, "WW", "E")
            End If
            d = Math.Abs(lon(j))
            mins = d - Int(d)
            mins = mins * 60
            s = Replace(s, "fff", lformat(mins, "00.000000"))
            ' All spaces, including those from the template padding, are removed, so fields are
            ' separated only by commas.
            s = Replace(s, " ", "")
            PrintLine(rffil, s)
        Next
        FileClose(rffil)
    End Sub
    Private Sub putgeo()
        'Code to output Magellanc geo file
        Dim s As String
        Dim sx As String
        Dim suff, fnam As String
        Dim a As Single
        suff = ".geo"

        'Warn of overwrite
        fnam = fstem & "\" & fname & suff
        If File.Exists(fnam) And prefwarnor Then
            If MsgBox("OK to overwrite " & fnam, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim rffil As Integer = FreeFile()
        FileOpen(rffil, fnam, OpenMode.Output)
        PrintLine(rffil, "FILENAME(" & fname & "," & fext & ")")
        PrintLine(rffil, "#             x       y       lon           lat")
        For j = 1 To jpts
            s = "TIEPOINT    aaa     bbb   ccc    ddd "
            sx = pix(j)
            s = Replace(s, "aaa", sx)
            sx = piy(j)
            s = Replace(s, "bbb", sx)
            ' Coordinates pass through Single before they are inserted as text, which keeps only
            ' about seven significant digits. A longitude of 151.123456789 therefore loses its
            ' last decimals. Unlike the clb lines, the template's spaces are kept.
            a = CSng(lon(j))
            s = Replace(s, "ccc", a)
            a = CSng(lat(j))
            s = Replace(s, "ddd", a)
            PrintLine(rffil, s)
        Next
        PrintLine(rffil, "IMAGESIZE    " & iwide & "    " & ihigh)
        PrintLine(rffil, "REFRESH      250 ")

        FileClose(rffil)
    End Sub

    Private Sub putcal()
        'Code to output oziac "cal" file which is actually a qv pkr file
        Dim suff, fnam As String
        ' The name joins the image extension with an underscore. With fname "map" and fext "png",
        ' the file is "map_png.cal".
        suff = fext & ".cal"

        'Warn of overwrite
        fnam = fstem & "\" & fname & "_" & suff
        If File.Exists(fnam) And prefwarnor Then
            If MsgBox("OK to overwrite " & fnam, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim rffil As Integer = FreeFile()
        FileOpen(rffil, fnam, OpenMode.Output)
        PrintLine(rffil, "; Calibration file for QV map")
        PrintLine(rffil, "; MAPC2MAPC Conversion program by Sam Example")
        PrintLine(rffil, "name = 10 = " & fname & "." & outext)
        PrintLine(rffil, "fname = 10 = " & fname & "." & outext)
        ' Only an inproj of "mercator", in any letter case, selects the Mercator projection lines.
        ' Every other value is written as plain latitude/longitude.
        If inproj = "mercator" Then
            PrintLine(rffil, "proj_mode = 10 = proj")
            PrintLine(rffil, "projparams = 10 = proj=merc")
        Else
            PrintLine(rffil, "proj_mode = 10 = frei")
            PrintLine(rffil, "projparams = 10 = proj=LatLong")
        End If
        PrintLine(rffil, "datum1 = 10 = WGS 84# 6378137# 298.257223563# 0# 0# 0#")
        ' All pixel coordinates are written first, followed in a second loop by all
        ' latitude/longitude pairs. Both use the same 1-based numbering, so c1_x and c1_lat
        ' describe the same point.
        For j = 1 To jpts
            PrintLine(rffil, "c" & j & "_x = 7 = " & pix(j))
            PrintLine(rffil, "c" & j & "_y = 7 = " & piy(j))
        Next
        For j = 1 To jpts
            PrintLine(rffil, "c" & j & "_lat = 7 = " & lformat(lat(j), "##0.000000"))
            PrintLine(rffil, "c" & j & "_lon = 7 = " & lformat(lon(j), "##0.000000"))
        Next
        FileClose(rffil)
    End Sub
End Class
