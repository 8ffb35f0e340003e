' Reads map calibration files in four formats into form-wide state that later steps share: control
' points in lat, lon, pix and piy with their count in jpts, the datum name and index in indatn and
' indati, the projection name in inproj, grid definitions in grids, the pixel transform in p2p,
' and the image path in ipath. Each loader opens the file by a VB file number, parses it line by
' line with getline, getbline or LineInput and text_parse, then resolves the datum through
' finddatum. Option Compare Text makes every = and InStr string test below case-insensitive, so
' keys such as "dm", "vp3" and "WGS84" match in any case.
Option Compare Text
Imports System.Math
Imports System.IO
Imports Ionic.Zip
Imports System.Drawing.Color

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

#Region "Variable Declarations"

#End Region

    ''' <summary>
    ''' Reads a fixed-order file: four transform factors, x0, y0 (optionally with two
    ''' caret-separated cross terms), a grid code, a datum line and then a grid line whose meaning
    ''' depends on the code. It then converts the image's four pixel corners to lat/lon through p2p.
    ''' </summary>
    Private Sub getp2g(gfile As String)
        'p2g is p2k without the geo
        Dim drive As String
        Dim buffer As String
        Dim tline As String
        Dim eoi As Boolean
        Dim inp As Integer
        Dim s(20) As String
        Dim gridn As Integer
        Dim i As Integer
        Dim j As Integer
        Dim gridname As String
        Dim ss() As String

        disptt("Map name is " & fname)

        inp = FreeFile()
        FileOpen(inp, gfile, OpenMode.Input)

        buffer = ""
        eoi = False
        p2p.Initialize()
        tline = getline(buffer, inp, eoi)
        p2p.tf1 = Val(Trim(tline))
        tline = getline(buffer, inp, eoi)
        p2p.tf2 = Val(Trim(tline))
        tline = getline(buffer, inp, eoi)
        p2p.tf3 = Val(Trim(tline))
        tline = getline(buffer, inp, eoi)
        p2p.tf4 = Val(Trim(tline))
        tline = getline(buffer, inp, eoi)
        p2p.x0 = Val(Trim(tline))
        tline = getline(buffer, inp, eoi)
        ' When the buffer left by getline holds carets, field 0 is y0 and fields 1 and 2 are the
        ' cross terms tfxy and tfyx.
        If InStr(buffer, "^", CompareMethod.Text) <> 0 Then
            ss = Split(buffer, "^", , CompareMethod.Text)
            p2p.y0 = Val(Trim(ss(0)))
            p2p.tfxy = Val(Trim(ss(1)))
            p2p.tfyx = Val(Trim(ss(2)))
        Else
            p2p.y0 = Val(Trim(tline))
        End If
        tline = getline(buffer, inp, eoi)
        p2p.grid = Val(tline)
        tline = getline(buffer, inp, eoi)
        ' text_parse puts the first comma-separated field in s(1); here that is the datum name,
        ' which finddatum turns into the index stored in p2p.datum.
        text_parse(tline, True, ",,,,,,,,,,,,", s)
        indatn = s(1)
        finddatum(indatn, indati)
        p2p.datum = indati

        ' The grid line is parsed now but read only by the branches below that match the grid
        ' code.
        tline = getline(buffer, inp, eoi)
        text_parse(tline, True, ",,,,,,,,,,,,", s)

        ' Code -4 defines a grid inline in the next free slot after grcount, from fields type,
        ' origin lat, origin lon, scale factor, false easting, false northing and two standard
        ' parallels. grcount itself is not advanced here. If the slot is past the end of grids the
        ' program ends.
        If p2p.grid = -4 Then
            grno = (grcount + 1)
            If grno > UBound(grids) Then
                Call lmsgbox("Too many grids")
                End
            End If
            grids(grno).grt = CShort(Val(s(1)))
            grids(grno).grtolat = Val(s(2))
            grids(grno).grtolon = Val(s(3))
            grids(grno).grsf = Val(s(4))
            grids(grno).grfe = Val(s(5))
            grids(grno).grfn = Val(s(6))
            grids(grno).grlat1 = Val(s(7))
            grids(grno).grlat2 = Val(s(8))
            grcalcd = "x"
            grids(grno).grmade = True
        End If
        ' Codes -6 and -7 read 40 further lines, one coefficient each, filling row 1 columns 1 to
        ' 10 first, then row 2, and so on.
        If p2p.grid = -6 Or p2p.grid = -7 Then
            For i = 1 To 4
                For j = 1 To 10
                    tline = getline(buffer, inp, eoi)
                    text_parse(tline, True, ",,,,,,,,,,,,", s)
                    p2p.coeffs(i, j) = Val(s(1))
                Next j
            Next i
        End If
        If (p2p.grid = -2) Then
            p2p.zone = Val(s(1))
        End If
        ' A positive code above 1 names a grid; the name is matched case-insensitively and,
        ' because the loop never exits early, the last match wins. If none matches, the file is
        ' closed and the sub returns before any corners are computed.
        If (p2p.grid > 1) Then
            gridname = s(1)
            grno = 0
            For i = 1 To grcount
                If UCase(grids(i).grname) = UCase(gridname) Then grno = i
            Next i
            If grno = 0 Then
                Call lmsgbox(gridname & "grid not found")
                FileClose(inp)
                Exit Sub
            End If
            p2p.grid = grno
            grids(grno).grdatum = datums(p2p.datum)
        End If
        If grids(grno).grt > 0 Then inproj = oziname(CInt(grids(grno).grt))
        ' The -4 code is replaced by the new slot index only after the type check above, so that
        ' xy2ll below uses the inline grid.
        If p2p.grid = -4 Then
            p2p.grid = grno
            grids(grno).grdatum = datums(p2p.datum)
        End If
        FileClose(inp)
        ldisptt("tf=" & p2p.tf1)
        ldisptt("tf=" & p2p.tf2)
        ldisptt("tf=" & p2p.tf3)
        ldisptt("tf=" & p2p.tf4)
        ldisptt("tf=" & p2p.x0)
        ldisptt("tf=" & p2p.y0)
        ldisptt("tf=" & p2p.grid)
        ldisptt("tf=" & indatn)
        ' p2p.datum keeps the file's datum, while indatn and indati are switched to WGS 84 from
        ' here on.
        indatn = "WGS 84"
        finddatum(indatn, indati)
        ' The image must be a PNG named after the map in the fstem folder; getidata fills iwide
        ' and ihigh from it.
        ipath = fstem & "\" & fname & ".png"
        Call getidata(ipath, iwide, ihigh)
        Call disptt("using " & ipath & " as image file")
        fext = Strings.Right(ipath, 3)
        'we need to make the corner coords
        jpts = 4
        'UL
        pix(1) = 0
        ' Corners run clockwise from the top-left in zero-based pixels, so a 1000 x 800 image
        ' gives (0,0), (999,0), (999,799) and (0,799).
        piy(1) = 0
        pix(2) = iwide - 1
        piy(2) = 0
        pix(3) = iwide - 1
        piy(3) = ihigh - 1
        pix(4) = 0
        piy(4) = ihigh - 1
        For i = 1 To jpts
            ' plat and plon are read from p2pn and p2pe right after each xy2ll call, so each pair
            ' belongs to the corner just converted.
            xy2ll(pix(i), piy(i), lat(i), lon(i), p2p)
            plat(i) = p2pn
            plon(i) = p2pe
            ldisptt("lat " & lat(i) & " lon " & lon(i))
            ldisptt("plat " & plat(i) & " plon " & plon(i))
        Next i
        For j = 1 To 4
            ' Keeps a second copy of the four corners in slots 101 to 104.
            pix(100 + j) = pix(j)
            piy(100 + j) = piy(j)
            lat(100 + j) = lat(j)
            lon(100 + j) = lon(j)
        Next j
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads a key=value script in which keys are matched on their first two characters: dm sets
    ''' the datum, pr the projection, rpN a calibration point and vp3 the image size. Lines without
    ''' '=' are read as space-separated lat, lon, x, y points.
    ''' </summary>
    Private Sub getjpr(gfile As String)
        'get jpgraphics script file
        Dim drive As String
        Dim buffer As String
        Dim tline As String
        Dim eoi As Boolean
        Dim inp As Integer
        Dim s(20) As String
        Dim i As Integer
        Dim j As Integer
        Dim jn As Integer
        Dim gridn As Integer
        Dim ss() As String
        Dim pos As Integer
        Dim jt As Integer
        Dim rand As New Random()

        disptt("Map name is " & fname)
        indatn = "WGS 84"
        w1 = 0.0

        i = 0
        jpts = 0
        inp = FreeFile()
        FileOpen(inp, gfile, OpenMode.Input)

        buffer = ""
        eoi = False
        Do Until eoi
            tline = getline(buffer, inp, eoi)
            i = i + 1
            ' jt is the field count; a line with fewer than two fields is skipped entirely,
            ' including by the no-'=' branch below.
            jt = text_parse(tline, True, "=,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,", s)
            If jt >= 2 Then
                If Strings.Left(s(1), 2) = "dm" Then 'datum
                    indatn = s(2)
                End If
                If Strings.Left(s(1), 2) = "pr" Then 'projection
                    inproj = LCase(s(2))
                End If
                If Strings.Left(s(1), 2) = "rp" Then 'calibration points
                    'a random number is used to select a point so as the order
                    'is not important
                    jt = Val(Mid(s(1), 3))
                    jn = jt
                    ' The slot is the number after "rp", so rp12 lands in slot 12. Above 30 a
                    ' random slot from 1 to jt-1 is drawn, since Random.Next excludes its upper
                    ' bound; for rp40 that draw is kept only if it falls in 0 to 30, and it may
                    ' overwrite an earlier point.
                    If jt > 30 Then jn = rand.Next(1, jt)
                    If jn >= 0 And jn <= 30 Then 'might be more than the default in the new version
                        lat(jn) = Val(s(2))
                        lon(jn) = Val(s(3))
                        pix(jn) = Val(s(4))
                        piy(jn) = Val(s(5))
                        ' jpts tracks the highest slot filled, so unfilled slots below it still
                        ' count as points.
                        jpts = max(jpts, jn)
                    End If
                End If
                ' A point without '=' is appended after jpts, and s is re-parsed on spaces, so the
                ' vp3 test below sees the space-split fields for such lines.
                If InStr(tline, "=", CompareMethod.Text) = 0 Then
                    text_parse(tline, True, "        ", s)
                    jpts = jpts + 1
                    lat(jpts) = Val(s(1))
                    lon(jpts) = Val(s(2))
                    pix(jpts) = Val(s(3))
                    piy(jpts) = Val(s(4))
                End If
                ' vp3 sets the image size only when both width and height fields are shorter than
                ' six characters.
                If s(1) = "vp3" And Len(s(2)) < 6 And Len(s(3)) < 6 Then
                    iwide = Val(s(2))
                    ihigh = Val(s(3))
                End If
            End If
        Loop
        FileClose(inp)

        If indatn = "WGS84" Then indatn = "WGS 84"
        finddatum(indatn, indati)
        ipath = fstem & "\" & fname & ".png"
        Call disptt("Map has " & jpts & " calibration points")
        Exit Sub
    End Sub
    ''' <summary>
    ''' Reads a script up to its ylabel line: XI and YI give minute offsets for two corners, and
    ''' xlabel and ylabel give the whole-degree base and hemisphere. The two corners are then
    ''' widened to four.
    ''' </summary>
    Private Sub getm(gfile As String)
        'rect.htm (jpgraph) script file
        Dim drive As String
        Dim buffer As String
        Dim eoi As Boolean
        Dim inp As Integer
        Dim s(20) As String
        Dim i As Integer

        Dim minlat As Double
        Dim maxlon As Double
        Dim rand As New Random()

        disptt("Map name is " & fname)
        indatn = "WGS 84"
        w1 = 0.0

        jpts = 0
        inp = FreeFile()
        FileOpen(inp, gfile, OpenMode.Input)

        buffer = ""
        eoi = False
        Do Until eoi
            If EOF(inp) Then Exit Do
            buffer = LineInput(inp)
            If Strings.Left(buffer, 4) = "XI=[" Then
                ' With "[::]" as delimiters, fields 2 and 4 hold the two minute values; YI stores
                ' them in reverse order, so lat(1) takes the later field.
                text_parse(buffer, True, "[::]", s)
                lon(1) = Val(s(2))
                lon(2) = Val(s(4))
            End If
            If Strings.Left(buffer, 4) = "YI=[" Then
                text_parse(buffer, True, "[::]", s)
                lat(1) = Val(s(4))
                lat(2) = Val(s(2))
            End If
            If Strings.Left(buffer, 7) = "xlabel(" Then
                text_parse(buffer, False, "'   ", s)
                lon(0) = Val(s(2))
                ' A "W" or "S" hemisphere field negates only the base degrees; the minutes are
                ' still added below.
                If s(4) = "W" Then
                    lon(0) = lon(0) * -1.0
                End If
            End If
            If Strings.Left(buffer, 7) = "ylabel(" Then
                text_parse(buffer, False, "'   ", s)
                lat(0) = Val(s(2))
                If s(4) = "S" Then
                    lat(0) = lat(0) * -1.0
                End If
                ' Reading stops at ylabel, so XI, YI and xlabel lines must come before it or their
                ' values stay unset.
                Exit Do
            End If
        Loop
        FileClose(inp)

        ' Minutes become degrees on top of the base: with lat(0) = 50 and a YI value of 30, lat(1)
        ' = 30 / 60 + 50 = 50.5.
        lat(1) = lat(1) / 60.0 + lat(0)
        lat(2) = lat(2) / 60.0 + lat(0)
        lon(1) = lon(1) / 60.0 + lon(0)
        lon(2) = lon(2) / 60.0 + lon(0)
        'make the projected points
        lat(3) = lat(1)
        lon(3) = lon(2)
        lat(4) = lat(2)
        lon(4) = lon(1)
        jpts = 4

        If indatn = "WGS84" Then indatn = "WGS 84"
        finddatum(indatn, indati)
        ipath = fstem & "\" & fname & ".tif"
        Call disptt("Map has " & jpts & " calibration points")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads a binary file whose text header holds key=value lines until a Chr(26) marker. It sets
    ''' size, datum, projection parameters, control points, border vertices and comments, builds a
    ''' grid for three of the projections, and decodes the image from the same file.
    ''' </summary>
    Private Sub getwci(ByVal gfile As String)
        'WCI file
        Dim drive As String
        Dim buffer As String
        Dim tline As String
        Dim eoi As Boolean
        Dim inp As Integer
        Dim s(20) As String
        Dim i As Integer
        Dim o As Integer
        Dim z As Integer
        Dim c As Byte
        Dim q As Integer

        Dim flen As Integer
        Dim comlen As Integer

        Dim xs As Double
        Dim ys As Double
        Dim hemi As Integer

        Dim cpt1 As Double
        Dim cpt2 As Double
        Dim scale As Double
        Dim lat0 As Double
        Dim lon0 As Double
        Dim lats As Double
        Dim latn As Double

        Dim offset As Double
        Dim itemp As Integer
        Dim bn As Double

        disptt("Map name is " & fname)
        indatn = ""
        w1 = 0.0

        jpts = 0
        scale = 1.0
        ncvert = 0

        ipath = gfile
        inp = FreeFile()
        FileOpen(inp, gfile, OpenMode.Binary, OpenAccess.Read)
        ' A 4-byte Integer at byte 17 gives a position, and reading one byte there moves the file
        ' pointer so that getbline starts reading from that point.
        FileGet(inp, flen, 17)
        FileGet(inp, c, flen)
        buffer = ""
        inproj = "lat/long"

        eoi = False
        Do Until eoi
            tline = getbline(buffer, inp, eoi)
            If Len(tline) > 0 Then
                If Strings.Left(tline, 1) = Chr(26) Then
                    ldisptt("escape")
                    Exit Do
                End If
            End If
            ' Lowercasing and collapsing " = " to "=" let keys match regardless of case and
            ' spacing; "!" comment text is therefore stored lowercased as well.
            tline = LCase(Replace(tline, " = ", "=", , , CompareMethod.Text))
            text_parse(tline, True, "=,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,", s)

            If Strings.Left(s(1), 2) = "wi" Then
                inw = Val(Trim(s(2)))
            End If
            If Strings.Left(s(1), 2) = "he" Then
                inh = Val(Trim(s(2)))
            End If

            If Strings.Left(s(1), 2) = "gd" Then
                ' Only the first gd line sets the datum.
                If indatn = "" Then indatn = s(2)
            End If
            If (s(1) = "lat0") Then
                lat0 = Val(Trim(s(2)))
            End If
            If (s(1) = "lon0") Then
                lon0 = Val(Trim(s(2)))
            End If
            If (s(1) = "lats") Then
                lats = Val(Trim(s(2)))
            End If
            If (s(1) = "latn") Then
                latn = Val(Trim(s(2)))
            End If
            ' The numeric projection code maps 0 to 6 onto names; any other value becomes
            ' "unknown".
            If Strings.Left(s(1), 2) = "pr" Then
                If Val(Trim(s(2))) = 0.0 Then
                    inproj = "lat/long"
                ElseIf Val(Trim(s(2))) = 1.0 Then
                    inproj = "mercator"
                ElseIf Val(Trim(s(2))) = 2.0 Then
                    inproj = "transverse mercator"
                ElseIf Val(Trim(s(2))) = 3.0 Then
                    inproj = "lambert"
                ElseIf Val(Trim(s(2))) = 4.0 Then
                    inproj = "polyconic"
                ElseIf Val(Trim(s(2))) = 5.0 Then
                    inproj = "sinusoidal"
                ElseIf Val(Trim(s(2))) = 6.0 Then
                    inproj = "orthographic"
                Else
                    inproj = "unknown"
                End If
            End If
            ' A key such as c3 adds a point with fields x, y, lat, lon, up to 100 points; c0 or a
            ' c with no number is ignored.
            If Strings.Left(s(1), 1) = "c" And Val(Mid(s(1), 2)) <> 0 And jpts < 100 Then
                jpts = jpts + 1
                lat(jpts) = Val(s(4))
                lon(jpts) = Val(s(5))
                pix(jpts) = Val(s(2))
                piy(jpts) = Val(s(3))
            End If
            ' ncvert ends as the number of the last accepted bN key, not a count of vertices.
            If Strings.Left(s(1), 1) = "b" And Val(Mid(s(1), 2)) <> 0 Then
                bn = Val(Mid(s(1), 2))
                If bn >= 0 And bn <= UBound(cvlat) And bn <= UBound(cvlon) Then
                    ncvert = bn
                    cvlat(ncvert) = Val(s(2))
                    cvlon(ncvert) = Val(s(3))
                End If
            End If
            ' Each "!" line is appended to chart_comments after a caret separator.
            If Strings.Left(tline, 1) = "!" Then chart_comments = chart_comments & "^" & Mid(tline, 2)
        Loop
        FileClose(inp)
        If indatn = "" Then indatn = "WGS 84"
        If LCase(indatn) = "wgs84" Then indatn = "WGS 84"
        finddatum(indatn, indati)
        'now work out projection parameters
        If inproj = "polyconic" Or inproj = "lambert" Or inproj = "transverse mercator" Then
            grno = grcount + 1
            If grno > UBound(grids) Then
                Call lmsgbox("Too many grids for setup")
                End
            End If
            p2p.grid = grno
            If inproj = "polyconic" Then grids(grno).grt = 4
            If inproj = "lambert" Then grids(grno).grt = 2
            If inproj = "transverse mercator" Then grids(grno).grt = 1
            grids(grno).grmade = True
            grids(grno).grdatum = datums(indati)
            grids(grno).grtolat = lat0
            grids(grno).grtolon = lon0
            If Abs(lats) < Abs(latn) Then
                grids(grno).grlat1 = lats
                grids(grno).grlat2 = latn
            Else
                grids(grno).grlat1 = latn
                grids(grno).grlat2 = lats
            End If
            grids(grno).grsf = scale
            grids(grno).grfe = 0.0
            grids(grno).grfn = 0.0
            grids(grno).grname = inproj
            p2p.datum = indati
            For i = 1 To jpts
                ll2g(grids(grno), lat(i), lon(i), plat(i), plon(i), False)
            Next i
        ElseIf inproj = "orthographic" Or inproj = "sinusoidal" Or inproj = "lat/long" Or inproj = "unknown" Then
            If inproj = "orthographic" Or inproj = "sinusoidal" Or inproj = "unknown" Then
                MsgBox(inproj & " projection teated as latitude/longitude")
            End If
        End If
        mapchanged = True

        ' The previous image is unloaded only when it exists, diba is empty and it is not
        ' VMImage.FIDIBVM.
        If Not fidib.IsNull And diba.IsNull And fidib <> VMImage.FIDIBVM Then
            freeimage_unload(fidib)
        End If

        fidib = wcidecode(gfile)

        If Not vcdib.IsNull Then
            freeimage_unload(vcdib)
        End If
        ' Clears s_jscale so it is worked out again for the new image.
        s_jscale = 0.0
        Exit Sub
    End Sub

End Class
