' Reads map calibration files in four text layouts into shared form state: pixel positions in
' pix/piy, geographic positions in lat/lon (both indexed from 1), the point count jpts, the datum,
' the projection and the image path ipath/inp. Each reader gets a handle from FreeFile, pulls
' lines through getline until its end flag turns True, splits each line into w with text_parse,
' and closes the file. getcal_1 reads keyed files, can rearrange grid-style points, and fills
' plat/plon with projected coordinates. getcal_2 and getcal_3 build four corner points, and getgmi
' reads a header followed by a point list. Option Compare Text makes every = and <> string test
' below case-insensitive.
Option Compare Text
Imports BitMiracle.LibTiff.Classic
Imports System.Drawing.Drawing2D
Imports System.Data.SQLite
Imports Ionic.Zip
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Reads a key/value file: lines starting with ";" are skipped, and otherwise w(1) holds the
    ''' key and w(3) the value. After reading, grid-style points are expanded, trailing empty points
    ''' are dropped, pixels are scaled, and points are projected.
    ''' </summary>
    Private Sub getcal_1(ByVal gfile As String)
        Dim a1, line As String, J As Boolean, t As Boolean, j1 As Integer
        Dim l, i, k As Integer
        Dim w(20) As String
        ' The twips divisors default to 1, so pixels stay unchanged when twipsx/twipsy are absent.
        Dim temp As Single = 1
        Dim temp2 As Single = 1
        disptt("Map name is " & fname)
        indatn = "WGS 84"
        w1 = 0.0#
        l = 0
        jpts = 0

        j1 = FreeFile()
        FileOpen(j1, gfile, OpenMode.Input)

        a1 = ""
        p2p.Initialize()
        t = False
        While t = False
            line = getline(a1, j1, t)
            l = l + 1
            If Strings.Left(line, 1) <> ";" Then

                text_parse(line, True, "==#", w)
                w(1) = Trim(w(1))

                ' Removes one leading space from the value.
                If Strings.Left(w(3), 1) = " " Then w(3) = Mid(w(3), 2)
                If LCase(w(1)) = "datum1" Then indatn = w(3)
                If LCase(w(1)) = "fname" Then inp = w(3)
                If LCase(w(1)) = "map" Then inp = w(3)
                If LCase(w(1)) = "twipsx" Then temp = Val(w(3))
                If LCase(w(1)) = "twipsy" Then temp2 = Val(w(3))

                If LCase(w(1)) = "proj_mode" Then
                    inproj = LCase(w(3))
                    ' Rejected modes close the file and return early, leaving any state already
                    ' set from earlier lines.
                    If inproj = "acc" Or inproj = "ng" Then
                        lmsgbox("Proj mode " & inproj & " not supported")
                        FileClose(j1)
                        Exit Sub
                    End If
                    If inproj = "utm" Then p2p.grid = -2
                End If
                ' Only takes effect when a proj_mode of "proj" came earlier in the file, so key
                ' order matters.
                If LCase(w(1)) = "projparams" And inproj = "proj" Then
                    ' Turning "=" into spaces and collapsing doubled spaces twice shrinks space
                    ' runs of up to four to one. After parsing, w(4) is the projection name and
                    ' name/value pairs start at w(5).
                    line = Replace(LCase(line), "=", " ")
                    line = Replace(line, "  ", " ")
                    line = Replace(line, "  ", " ")
                    disptt(line)
                    i = text_parse(line, False, "                         ", w)
                    If w(4) = "merc" Then
                        inproj = "mercator"
                        p2p.grid = -3
                    ElseIf w(4) = "latlong" Then
                        inproj = "latlong"
                        p2p.grid = 0
                    ElseIf w(4) = "utm" Then
                        ' inproj becomes "latlong" rather than "utm", so the step after the datum
                        ' lookup converts the points with ll2utm.
                        inproj = "latlong"
                        p2p.grid = -2
                        For k = 5 To i Step 2
                            ' For example, lon_0=9 gives Int(195/6)=Int(32.5)=32, and lon_0=-3
                            ' gives Int(30.5)=30.
                            If w(k) = "lon_0" Then p2p.zone = Int((Val(w(k + 1)) + 186.0#) / 6.0#)
                            If w(k) = "zone" Then p2p.zone = w(k + 1)
                        Next
                    ElseIf w(4) = "tmerc" Or w(4) = "lcc" Then
                        inproj = w(4)
                        ' The grid takes the slot after grcount. Its parameters are zeroed, with a
                        ' unit scale factor, before the file's values are applied.
                        grno = grcount + 1
                        p2p.grid = grno
                        If inproj = "tmerc" Then grids(grno).grt = 1
                        If inproj = "lcc" Then grids(grno).grt = 2
                        grids(grno).grmade = True
                        grids(grno).grtolat = 0.0#
                        grids(grno).grtolon = 0.0#
                        grids(grno).grsf = 1.0#
                        grids(grno).grfe = 0.0#
                        grids(grno).grfn = 0.0#
                        ' Only the keys present in the file override the defaults. grlat1/grlat2
                        ' are written only when lat_1/lat_2 appear.
                        For k = 5 To i Step 2
                            If w(k) = "lat_0" Then grids(grno).grtolat = Val(w(k + 1))
                            If w(k) = "lon_0" Then grids(grno).grtolon = Val(w(k + 1))
                            If w(k) = "k" Then grids(grno).grsf = Val(w(k + 1))
                            If w(k) = "x_0" Then grids(grno).grfe = Val(w(k + 1))
                            If w(k) = "y_0" Then grids(grno).grfn = Val(w(k + 1))
                            If w(k) = "lat_1" Then grids(grno).grlat1 = Val(w(k + 1))
                            If w(k) = "lat_2" Then grids(grno).grlat2 = Val(w(k + 1))
                        Next
                    Else
                        lmsgbox("Proj mode " & w(4) & " not supported")
                        FileClose(j1)
                        Exit Sub
                    End If
                End If

                If w(1) = "utm_zone" Then
                    p2p.zone = Val(Trim(w(3)))
                End If

                ' For a key such as c3_x, calIndex returns 3. Out-of-range indexes are ignored.
                ' jpts tracks the highest index seen, not the number of keys.
                If Strings.Left(w(1), 1) = "c" And Strings.Right(w(1), 2) = "_x" Then
                    k = calIndex(w(1), 2, UBound(pix))
                    If k >= 0 Then
                        If k > jpts Then jpts = k
                        pix(k) = Val(w(3))
                    End If
                End If

                If Strings.Left(w(1), 1) = "c" And Strings.Right(w(1), 2) = "_y" Then
                    k = calIndex(w(1), 2, UBound(piy))
                    If k >= 0 Then
                        If k > jpts Then jpts = k
                        piy(k) = Val(w(3))
                    End If
                End If

                If Strings.Left(w(1), 1) = "c" And Strings.Right(w(1), 4) = "_lat" Then
                    k = calIndex(w(1), 4, UBound(lat))
                    If k >= 0 Then
                        If k > jpts Then jpts = k
                        lat(k) = Val(w(3))
                    End If
                End If

                If Strings.Left(w(1), 1) = "c" And Strings.Right(w(1), 4) = "_lon" Then
                    k = calIndex(w(1), 4, UBound(lon))
                    If k >= 0 Then
                        If k > jpts Then jpts = k
                        lon(k) = Val(w(3))
                    End If
                End If
            End If
        End While
        FileClose(j1)
        ' J doubles as the stop flag for the trailing-point trim below.
        j = False

        ' No more than 9 points are kept.
        jpts = min(jpts, 9)

        'three 3 by 3 box to three point
        If LCase(inproj) = "3x3" Or (pix(9) <> 0 And pix(10) = 0 And lat(4) = 0.0# And lon(4) = 0.0#) Then
            ' In grid form, lat(1..3) are row latitudes and lon(1..3) are column longitudes. They
            ' are spread row by row over points 1-9. lat(4..9) must be filled before lat(2) and
            ' lat(3) are overwritten.
            lat(4) = lat(2) : lat(5) = lat(2) : lat(6) = lat(2)
            lat(7) = lat(3) : lat(8) = lat(3) : lat(9) = lat(3)
            lat(2) = lat(1) : lat(3) = lat(1)
            lon(4) = lon(1) : lon(7) = lon(1)
            lon(5) = lon(2) : lon(8) = lon(2)
            lon(6) = lon(3) : lon(9) = lon(3)
            If LCase(inproj) = "3x3" Then inproj = "latitude/longitude"
        End If
        ' Two rows and two columns become points 1=(lat1,lon1), 2=(lat1,lon2), 3=(lat2,lon1),
        ' 4=(lat2,lon2).
        If LCase(inproj) = "2x2" Then
            lat(3) = lat(2) : lat(4) = lat(2) : lat(2) = lat(1)
            lon(3) = lon(1) : lon(4) = lon(2)
            inproj = "latitude/longitude"
        End If

        'Then remove non-calibrated points
        While j = False
            ' Drops points from the top down while both coordinates are zero, stopping at the
            ' first point with a nonzero coordinate.
            If lat(jpts) = 0.0# And lon(jpts) = 0.0# Then
                jpts = jpts - 1
            Else
                j = True
            End If
        End While
        'Now put pixels in the map coordinates
        For k = 1 To jpts
            ' For example, a pixel of 1500 with twipsx=15 becomes 100.
            pix(k) = pix(k) / temp
            piy(k) = piy(k) / temp2
        Next

        ' Makes the spacing-free name match the spaced datum name. The comparison is
        ' case-insensitive.
        If indatn = "WGS84" Then indatn = "WGS 84"
        finddatum(indatn, indati)
        p2p.datum = indati
        If inproj = "tmerc" Then
            grids(grno).grdatum = datums(indati)
        End If
        If inproj = "lcc" Then
            grids(grno).grdatum = datums(indati)
        End If
        If p2p.grid = -2 Then
            ' With proj_mode utm, the values read into lat/lon are UTM coordinates. They are kept
            ' in plat/plon and converted back into lat/lon.
            If inproj = "utm" Then
                For k = 1 To jpts
                    plat(k) = lat(k)
                    plon(k) = lon(k)
                    utmx2ll(p2p.zone, plat(k), plon(k), datums(p2p.datum).da, datums(p2p.datum).df, lat(k), lon(k))
                    ldisptt(plat(k) & " " & plon(k))
                    ldisptt(lat(k) & " " & lon(k))
                Next
            Else
                ' The zone is set to 999 before ll2utm, which writes projected values into
                ' plat/plon.
                p2p.zone = 999
                For k = 1 To jpts
                    ll2utm(lat(k), lon(k), p2p.zone, plat(k), plon(k))
                Next
            End If
        End If

        ' Applies to the tmerc/lcc grid created above, projecting each point into plat/plon.
        If p2p.grid = grno Then
            For k = 1 To jpts
                ll2g(grids(p2p.grid), lat(k), lon(k), plat(k), plon(k), False)
            Next
        End If
        If indatn = "WGS84" Then indatn = "WGS 84"
        finddatum(indatn, indati)
        p2p.datum = indati
        ' The image path combines the folder in fstem with the name from the fname or map key.
        ipath = fstem & "\" & inp
        disptt("Map has " & jpts & " calibration points")

    End Sub
    ''' <summary>
    ''' Takes the digits between the leading "c" and the suffix. For example, "c12_lat" with
    ''' suffixLen 4 gives Mid(key,2,2)="12". Values below 0 or above upper return -1, and fractional
    ''' values are rounded by CInt.
    ''' </summary>
    Private Function calIndex(ByVal key As String, ByVal suffixLen As Integer, ByVal upper As Integer) As Integer
        Dim v As Double = Val(Mid(key, 2, Len(key) - 1 - suffixLen))
        If v < 0 Or v > upper Then Return -1
        Return CInt(v)
    End Function
    ''' <summary>
    ''' Reads a file of "$GPM" lines, each giving one bounding edge. The edges are combined into
    ''' four corners: 1 top-left, 2 top-right, 3 bottom-left, 4 bottom-right. The image is assumed
    ''' to be fname.png.
    ''' </summary>
    Private Sub getcal_2(ByVal gfile As String)
        Dim a1, line As String, J As Boolean
        Dim i As Integer
        Dim j1 As Integer
        Dim w(20) As String
        Dim tt As Integer
        disptt("Map name is " & fname)
        indatn = "WGS 84"
        w1 = 0.0#
        tt = 0
        jpts = 4

        j1 = FreeFile()
        FileOpen(j1, gfile, OpenMode.Input)

        a1 = ""
9:
        ' The line is handled before J is tested, so the line returned along with the end flag is
        ' still processed.
        line = getline(a1, j1, J)
        tt = tt + 1
        text_parse(line, True, ",*", w)
        ' Pixel positions are left at zero here. They are reset on every line.
        For i = 1 To 4
            pix(i) = 0
            piy(i) = 0
        Next

        ' Each edge value goes to the two corners that share it. For example, the left longitude
        ' goes to points 1 and 3.
        If w(1) = "$GPML" Then lon(1) = Val(w(2)) : lon(3) = Val(w(2))
        If w(1) = "$GPMT" Then lat(1) = Val(w(2)) : lat(2) = Val(w(2))
        If w(1) = "$GPMR" Then lon(2) = Val(w(2)) : lon(4) = Val(w(2))
        If w(1) = "$GPMB" Then lat(3) = Val(w(2)) : lat(4) = Val(w(2))

        If J = False Then GoTo 9
        FileClose(j1)

        If indatn = "WGS84" Then indatn = "WGS 84"
        finddatum(indatn, indati)
        ipath = fstem & "\" & fname & ".png"

        inp = fname & ".png"
        disptt("Map has " & jpts & " calibration points")
    End Sub
    ''' <summary>
    ''' Like getcal_2, except that each "$GPM" line names one corner and carries its longitude in
    ''' w(3) and its latitude in w(4). The corners are numbered 1 top-left, 2 top-right, 3
    ''' bottom-left, 4 bottom-right.
    ''' </summary>
    Private Sub getcal_3(ByVal gfile As String)
        Dim a1, line As String, J As Boolean
        Dim i As Integer
        Dim j1 As Integer
        Dim tt As Integer

        Dim w(20) As String
        disptt("Map name is " & fname)
        indatn = "WGS 84"
        w1 = 0.0#
        tt = 0
        jpts = 4
        j1 = FreeFile()
        FileOpen(j1, gfile, OpenMode.Input)

        a1 = ""
9:
        line = getline(a1, j1, J)
        tt = tt + 1
        text_parse(line, True, ",,,*", w)
        For i = 1 To 4
            pix(i) = 0
            piy(i) = 0
        Next
        If w(1) = "$GPMTL" Then lon(1) = Val(w(3)) : lat(1) = Val(w(4))
        If w(1) = "$GPMTR" Then lon(2) = Val(w(3)) : lat(2) = Val(w(4))
        If w(1) = "$GPMBR" Then lon(4) = Val(w(3)) : lat(4) = Val(w(4))
        If w(1) = "$GPMBL" Then lon(3) = Val(w(3)) : lat(3) = Val(w(4))

        If J = False Then GoTo 9
        FileClose(j1)

        If indatn = "WGS84" Then indatn = "WGS 84"
        finddatum(indatn, indati)
        ipath = fstem & "\" & fname & ".png"

        inp = fname & ".png"
        disptt("Map has " & jpts & " calibration points")
    End Sub
    ''' <summary>
    ''' Reads a header and then a point list. The first line is skipped, and the next three lines
    ''' give the image name and extension, the width and the height. Each point line gives pixel x,
    ''' pixel y, longitude and latitude, separated by ";". The datum is always WGS 84.
    ''' </summary>
    Private Sub getgmi(ByVal gfile As String)
        Dim line As String, a1 As String, l As Boolean
        Dim w(20) As String
        Dim j1 As Integer
        disptt("Map name is " & fname)
        indatn = "WGS 84"
        finddatum(indatn, indati)
        w1 = 0.0#

        jpts = 0
        j1 = FreeFile()
        FileOpen(j1, gfile, OpenMode.Input)

        a1 = ""
        l = False
        line = getline(a1, j1, l)
        line = getline(a1, j1, l)
        text_parse(line, False, ".     ", w)
        ' Replaces the fname that was shown above with the name found in the file.
        fname = w(1)
        fext = w(2)
        line = getline(a1, j1, l)
        text_parse(line, False, "      ", w)
        inw = CInt(Val(w(1)))
        disptt(CStr(Val(inw)))
        line = getline(a1, j1, l)
        text_parse(line, False, ".     ", w)
        inh = CShort(w(1))

        While l = False
            line = getline(a1, j1, l)
            ' Reading stops at a line starting with "Bor", at the end of the file, or when the
            ' smallest of the four arrays is full.
            If Strings.Left(line, 3) = "Bor" Then Exit While
            If jpts >= Math.Min(Math.Min(UBound(pix), UBound(piy)), Math.Min(UBound(lat), UBound(lon))) Then Exit While
            jpts = jpts + 1
            text_parse(line, True, ";;;;;;", w)
            pix(jpts) = CInt(w(1))
            piy(jpts) = CInt(w(2))
            ' Longitude comes before latitude in each point line.
            lon(jpts) = Val(w(3))
            lat(jpts) = Val(w(4))
        End While

        FileClose(j1)
        ipath = fstem & "\" & fname & "." & fext
        inp = fname & "." & fext
        disptt("j = " & jpts)
    End Sub

End Class
