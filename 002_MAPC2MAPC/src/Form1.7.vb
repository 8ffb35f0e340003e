' Loads an OziExplorer .MAP calibration file into the form's shared calibration arrays. Each line
' is read in turn, and a line counter picks out the header, image-file, datum and projection
' lines. Point lines fill pix/piy with pixel positions and lat/lon with geographic or grid
' coordinates. MMPXY and MMPLL corners are stored from index 100 up, and the ProjectionSetup line
' then builds or selects a grid and fills plat/plon. After the file closes, missing points are
' made from the corners, and ipath is set to the image to open. Option Compare Text makes every
' string "=" and "<>" here case-insensitive.
Option Compare Text
Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
    Private Sub getmap(ByVal gfile As String)
        Dim a(50) As String
        Dim i, pno As Integer
        Dim gpar As String
        Dim jmd, kmd, mpno As Integer
        Dim da, df As Integer
        Dim dx, dy, yoff, xoff As Double
        Dim utmz As Integer
        Dim lsce As Boolean
        Dim ipctr As Integer
        Dim cline As String
        Dim cmm As String
        Dim ifnopath As String
        Dim fno As Integer
        Dim pts(20) As String
        ' Under this fstem/regname condition the grid table is set up first, and the same test at
        ' the Point handling routes each coordinate through tile2tiff169.merc2nz.
        If InStr(fstem, "mobac", CompareMethod.Text) <> 0 Then
            If InStr(regname, "Marlowe", CompareMethod.Text) <> 0 Then tile2tiff169.setgrids(15)
        End If
        Dim mymsg As String
        mymsg = "Map name is " & fname : disptt(mymsg)
        ' These counters and the corner slot 104 are cleared so that values from a previously
        ' loaded map cannot leak in; the check after the loop relies on pix(104)/piy(104) being
        ' zero unless a fourth corner was read.
        w1 = 0
        ipctr = 0
        mpts = 0
        jpts = 0 : pix(104) = 0 : piy(104) = 0
        k500 = 0
        ' lsce stays True only while no Point line carries latitude/longitude, meaning calibration
        ' is in grid coordinates alone; ProjectionSetup converts in the opposite direction in that
        ' case.
        lsce = True
        fno = FreeFile()
        indatn = "WGS 84"
        ifnopath = "x.x"
        pno = 888 ' flag to be changed if VERTical name for projection read
        ' Files over 10000 bytes are rejected before opening.
        If FileLen(gfile) > 10000 Then    ' sanity check
            lmsgbox("File too large to be an OZI .MAP file") : Exit Sub
        End If
        If Strings.Right(LCase(fname), 4) = "_ozf" Then
            fname = Strings.Left(fname, Len(fname) - 4)
        End If
        finddatum(indatn, indati)
        FileOpen(fno, gfile, OpenMode.Input)
        cmm = "" : Dim eof As Boolean = False
        While Not eof
            cline = getline(cmm, fno, eof)
            ' Only one blank line is skipped per pass, so the line counter still advances once per
            ' logical line.
            If cline = "" And Not eof Then cline = getline(cmm, fno, eof) ' in case carriage returns supressed in .MAP file
            ipctr = ipctr + 1
            If ipctr = 1 Then
                If Strings.Left(cline, 11) <> "OziExplorer" Then
                    FileClose(fno)
                    lmsgbox("Wrong file header - not OZI Explorer") : jpts = 0 : Exit Sub
                End If
            End If
            If Strings.Left(cline, 14) = "Map Projection" Then ipctr = 9
            If ipctr = 2 Then ifnopath = System.IO.Path.GetFileName(cline)
            If ipctr = 3 Then
                ifnopath = System.IO.Path.GetFileName(cline)
                If InStr(cline, "\") = 0 Then cline = fstem & "\" & cline
                If Strings.Right(LCase(ifnopath), 5) = "ozfx3" Or Strings.Right(LCase(ifnopath), 4) = "ozf2" Or Strings.Right(LCase(ifnopath), 3) = "ecw" Or Strings.Right(LCase(ifnopath), 3) = "sid" Then
                    If no_gdal() Then FileClose(fno) : Exit Sub
                    ' If the path stored in the file does not exist but the same file name sits in
                    ' fstem, the local copy is used.
                    If Not System.IO.File.Exists(cline) And System.IO.File.Exists(fstem & "\" & System.IO.Path.GetFileName(cline)) Then cline = fstem & "\" & System.IO.Path.GetFileName(cline)
                    If Not System.IO.File.Exists(cline) Then
                        Dim gext As String = System.IO.Path.GetExtension(cline)
                        MsgBox("Identify image file associated with" & vbCrLf & fname & "." & fext, MsgBoxStyle.Question)
                        cline = getfile("Open image file", cline, "Image files(*" & gext & ")|*" & gext, map_dir)
                        If cline = "" Then
                            FileClose(fno)
                            Exit Sub
                        End If
                    End If
                    If prefgdal <> "" Then
                        ' The output path is the input with its extension swapped for .tif, and
                        ' gfile is reused to carry it; ipath takes this value after the loop.
                        gfile = Replace(cline, System.IO.Path.GetExtension(cline), ".tif", , , CompareMethod.Text)
                        Dim args As String = " -of GTiff  " & gdal_config() + """ -co compress=lzw -co BIGTIFF=IF_SAFER """ + cline + """ """ + gfile + """"
                        mymsg = prefgdal + args : disptt(mymsg)
                        mymsg = cmdshell("""" + prefgdal + """", args) : disptt(mymsg)
                        fext = "tif" : mymsg = gfile : disptt(mymsg)
                        If Not System.IO.File.Exists(gfile) Then
                            ' A failed conversion abandons this load only.
                            FileClose(fno)
                            lmsgbox("No TIF file created from input by GDAL_TRANSLATE") : jpts = 0 : Exit Sub
                        End If
                    End If
                End If
            End If
            ' pts is refilled for every line, and the field count in jmd is used later to require
            ' enough fields on a Point line.
            jmd = text_parse(cline, ipctr = 5, ",,,,,,,,,,,,,,,,,,,", pts)
            If ipctr = 5 Then indatn = UCase(ozi2my(pts(1))) : finddatum(indatn, indati)
            If ipctr = 9 Then
                text_parse(cline, True, ",,,,,,,,,,,,,,,,,,,,,", pts)
                ' The projection name is lowercased, but because of Option Compare Text the
                ' aliases below still match regardless of case.
                inproj = Trim(LCase(pts(2)))
                If inproj = "(ig) irish grid" Then inproj = "Irish Grid"
                If inproj = "(vg94) vicgrid94 victoria australia" Then inproj = "(vicgrid) victoria australia"
            End If
            ' A Point line needs more than 8 fields and a non-empty pixel x; the point number
            ' comes from the last two characters, so "Point01" gives 1.
            If Strings.Left(pts(1), 5) = "Point" AndAlso jmd > 8 Then
                If pts(3) > "" Then
                    jpts = Val(Strings.Right(pts(1), 2))
                    ' The number is checked against the bound of every array it indexes, and a bad
                    ' value ends the load with jpts reset to 0.
                    If jpts < 0 Or jpts > UBound(a) Or jpts > UBound(pix) Or jpts > UBound(piy) Or jpts > UBound(lat) Or jpts > UBound(lon) Or jpts > UBound(plat) Or jpts > UBound(plon) Then
                        FileClose(fno)
                        lmsgbox("Calibration point number out of range in .MAP file") : jpts = 0 : Exit Sub
                    End If
                    pix(jpts) = Val(pts(3))
                    piy(jpts) = Val(pts(4))
                    ' A non-empty degrees field marks a lat/long calibration, which clears lsce.
                    If pts(7) <> "" Then
                        lsce = False
                        ' Minutes fields with no decimal point and more than two characters are
                        ' read as decimal-degree fraction digits; decdeg is only ever set here, so
                        ' later points are read the same way.
                        If InStr(pts(8), ".") = 0 And InStr(pts(11), ".") = 0 And (Len(pts(8)) > 2 Or Len(pts(11)) > 2) Then decdeg = True
                        If decdeg = True Then
                            ' The digits are padded or cut to 8 and divided by 1e8, so "123"
                            ' becomes 12300000 and then 0.123.
                            Do While Len(pts(8)) < 8
                                pts(8) = pts(8) & "0"
                            Loop
                            pts(8) = Strings.Left(pts(8), 8)
                            w1 = Val(pts(8)) / 100000000
                        Else
                            ' Otherwise the field is minutes: 30.5 gives 0.50833, and the latitude
                            ' becomes 51.50833 for 51 degrees with a positive sign.
                            w1 = Val(pts(8)) / 60
                        End If
                        lat(jpts) = Val(pts(7)) + w1 * plus_sign(Val(pts(7)))
                        ' A hemisphere letter flips only positive values, so a degree field that
                        ' is already negative is not flipped twice.
                        If pts(9) = "S" And lat(jpts) > 0 Then lat(jpts) = lat(jpts) * -1
                        If decdeg = True Then
                            Do While Len(pts(11)) < 8
                                pts(11) = pts(11) & "0"
                            Loop
                            pts(11) = Strings.Left(pts(11), 8)
                            w1 = Val(pts(11)) / 100000000
                        Else
                            w1 = Val(pts(11)) / 60
                        End If
                        lon(jpts) = Val(pts(10)) + w1 * plus_sign(Val(pts(10)))
                        If pts(12) = "W" And lon(jpts) > 0 Then lon(jpts) = lon(jpts) * -1
                        If InStr(fstem, "mobac", CompareMethod.Text) <> 0 Then
                            If InStr(regname, "Marlowe", CompareMethod.Text) <> 0 Then tile2tiff169.merc2nz(lat(jpts), lon(jpts), lat(jpts), lon(jpts))
                        End If
                        If Strings.Left(inproj, 5) = "(utm)" Then
                            If jpts = 1 Then
                                ' utmz is set to 999 only for the first point and kept across
                                ' later points, so each later point is passed whatever ll2utmx
                                ' left in it.
                                utmz = 999 ' default
                            End If
                            ll2utmx(lat(jpts), lon(jpts), datums(indati).da, datums(indati).df, utmz, plat(jpts), plon(jpts))
                            p2p.zone = CStr(utmz) : p2p.grid = -2 : p2p.datum = indati
                        End If
                        If Strings.Left(inproj, 5) = "(sui)" Then
                            ll2sw(lat(jpts), lon(jpts), plat(jpts), plon(jpts)) : p2p.grid = -5 : p2p.datum = wgs84
                        End If
                        If Strings.Left(inproj, 5) = "(bng)" Then
                            If indatn <> "WGS 84" Then
                                ' For a non-WGS 84 datum, lat/lon are moved to WGS 84 before
                                ' ll2os, then moved back to the OS datum with wgs2x after the grid
                                ' values are stored.
                                x2wgs(osd, lat(jpts), lon(jpts))
                            End If
                            ll2os(lat(jpts), lon(jpts), gpar, dy, dx) ' returns grid parameter, easting, northing
                            grid2m(gpar, xoff, yoff) ' convert grid offset to metres
                            ' Full projected coordinates are the letter square's metre offset plus
                            ' the in-square easting and northing.
                            plat(jpts) = yoff + dy : plon(jpts) = xoff + dx : wgs2x(osd, lat(jpts), lon(jpts)) : p2p.grid = -1 : p2p.datum = indati
                        End If
                        If debug Then ldisptt(lat(jpts) & " getmap1 " & lon(jpts))
                    Else
                        ' Grid-only UTM points are converted back to lat/lon and then reprojected
                        ' into the zone of point 1 (pno), so all plat/plon share one zone; a point
                        ' in zone 31 beside a first point in zone 30 is stored in zone 30 metres.
                        If Strings.Left(inproj, 5) = "(utm)" Or Strings.Left(inproj, 5) = "latit" Then
                            utmz = Val(pts(14))
                            If jpts = 1 Then pno = utmz
                            dx = Val(pts(15))
                            dy = Val(pts(16))
                            If UCase(pts(17)) = "S" Then
                                ' A southern hemisphere northing has the 10,000,000 m false
                                ' northing removed before conversion.
                                dy = dy - 10000000
                            End If
                            utmx2ll(utmz, dy, dx + k500, datums(indati).da, datums(indati).df, lat(jpts), lon(jpts))
                            ll2utmx(lat(jpts), lon(jpts), datums(indati).da, datums(indati).df, pno, dy, dx)
                            p2p.grid = -2 : plat(jpts) = dy : plon(jpts) = dx + k500 : p2p.datum = indati : p2p.zone = utmz
                        Else
                            If Strings.Left(inproj, 5) = "(bng)" Then
                                gpar = pts(14) : dx = Val(pts(15)) : dy = Val(pts(16))
                                os2ll(gpar, dy, dx, lat(jpts), lon(jpts))
                                grid2m(gpar, xoff, yoff) ' convert grid offset to metres
                                plat(jpts) = yoff + dy : plon(jpts) = xoff + dx : p2p.grid = -1 : finddatum("Ord srvy grt britn", p2p.datum) : wgs2x(datums(p2p.datum), lat(jpts), lon(jpts))

                            Else
                                If Strings.Left(inproj, 5) = "(sui)" Then
                                    ' For these projections the raw zone is kept in a(), with
                                    ' northing in lat and easting in lon for now; ProjectionSetup
                                    ' later moves them into plat/plon and converts lat/lon in
                                    ' place.
                                    a(jpts) = pts(14) : lat(jpts) = Val(pts(16)) : lon(jpts) = Val(pts(15))
                                Else
                                    If oziproj(Strings.Left(inproj, 5)) <> 0 Then
                                        a(jpts) = pts(14) : lat(jpts) = Val(pts(16)) : lon(jpts) = Val(pts(15))
                                    Else
                                        If matchgrid(inproj) Then
                                            a(jpts) = pts(14)
                                            If inproj = "Irish Grid" Then
                                                ' For the Irish grid, igrid2m turns the letter into
                                                ' metre offsets, returned in da and df, which are
                                                ' added to the easting and northing.
                                                igrid2m(pts(14), da, df) : dx = Val(pts(15)) + da : dy = Val(pts(16)) + df
                                            Else
                                                dx = Val(pts(15)) : dy = Val(pts(16))
                                            End If
                                            ' The grid's datum is set to the file datum before
                                            ' g2ll so the conversion uses it.
                                            grids(grno).grdatum = datums(indati) ' until gcalc retrieved
                                            g2ll(grids(grno), a(jpts), dy, dx, lat(jpts), lon(jpts)) : p2p.grid = grno : p2p.datum = indati : plat(jpts) = dy : plon(jpts) = dx
                                            grids(grno).grdatum = datums(indati) : indatn = "WGS 84"
                                        Else
                                            lmsgbox("unknown projection " & inproj)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If pts(1) = "MMPXY" Then
                mpno = Val(pts(2))
                ' Corner numbers 0 to 98 are kept, so their slots 100 to 198 stay inside the
                ' arrays; mpts records the highest corner seen.
                If mpno >= 0 And mpno < 99 Then
                    pix(100 + mpno) = Val(pts(3))
                    piy(100 + mpno) = Val(pts(4))
                    If mpno > mpts Then mpts = mpno
                End If
            End If
            If pts(1) = "MMPLL" Then
                mpno = Val(pts(2))
                If mpno >= 0 And mpno < 99 Then
                    ' MMPLL lists longitude before latitude.
                    lon(100 + mpno) = Val(pts(3))
                    lat(100 + mpno) = Val(pts(4))
                    If mpno > mpts Then mpts = mpno
                End If
            End If
            If pts(1) = "IWH" Then inw = Val(pts(3)) : inh = Val(pts(4))
            If pts(1) = "ProjectionSetup" Then
                If debug Then
                    For i = 1 To jpts
                        ldisptt(lat(i) & " getmapb " & lon(i))
                    Next
                End If
                kmd = oziproj(Strings.Left(inproj, 5)) : If debug Then ldisptt("pno " & kmd)
                If kmd <> 0 Then
                    ' A new grid goes in the slot after grcount; grcount itself is not increased
                    ' here, and running past the grid table ends the whole program.
                    grno = grcount + 1
                    If grno > UBound(grids) Then
                        lmsgbox("Too many grids for setup") : End
                    End If
                    p2p.grid = grno : grcalcd = "x" : grids(grno).grt = kmd : grids(grno).grmade = True : grids(grno).grdatum = datums(indati)
                    ' ProjectionSetup fields 2 to 8 give origin latitude, origin longitude, scale
                    ' factor, false easting, false northing and the two standard parallels.
                    grids(grno).grtolat = Val(pts(2)) : grids(grno).grtolon = Val(pts(3)) : grids(grno).grsf = Val(pts(4)) : grids(grno).grfe = Val(pts(5))
                    grids(grno).grfn = Val(pts(6)) : grids(grno).grlat1 = Val(pts(7)) : grids(grno).grlat2 = Val(pts(8)) : p2p.datum = indati
                    For i = 1 To jpts ' get reference projection coordinates
                        ' With grid-only points, the stored northing/easting become plat/plon and
                        ' lat/lon are replaced by their g2ll conversion; with lat/long points,
                        ' plat/plon are computed with ll2g instead.
                        If lsce Then
                            plat(i) = lat(i) : plon(i) = lon(i) : p2p.zone = a(i)
                            g2ll(grids(grno), a(i), lat(i), lon(i), lat(i), lon(i)) : indatn = "WGS 84"
                        Else
                            ll2g(grids(grno), lat(i), lon(i), plat(i), plon(i), False)
                        End If
                    Next
                Else
                    If matchgrid(inproj) Then
                        If debug Then ldisptt("grno " & grno)
                        p2p.grid = grno : p2p.datum = indati
                        For i = 1 To jpts ' get reference projection coordinates
                            If lsce Then
                                indatn = "WGS 84"
                            Else
                                ll2g(grids(grno), lat(i), lon(i), plat(i), plon(i), False)
                            End If
                        Next
                    Else
                        If Strings.Left(inproj, 5) = "(sui)" Then
                            For i = 1 To jpts
                                p2p.grid = -5
                                If lsce Then
                                    ' Swiss grid-only points keep their grid values in plat/plon
                                    ' and are converted to lat/lon in place with sw2ll.
                                    plat(i) = lat(i) : plon(i) = lon(i) : sw2ll(lat(i), lon(i), lat(i), lon(i))
                                Else
                                    If indatn <> "WGS 84" Then
                                        x2wgs(datums(indati), lat(i), lon(i))
                                    End If
                                    ll2sw(lat(i), lon(i), plat(i), plon(i))
                                End If
                                ldisptt(lat(i) & " l " & lon(i) & " " & plat(i) & " p " & plon(i))
                            Next i : indatn = "WGS 84"
                        End If
                    End If
                End If
            End If
        End While
        FileClose(fno)
        If debug Then
            For i = 1 To jpts
                ldisptt(lat(i) & " getmapc " & lon(i))
            Next
        End If
        ' With no Point lines but a non-zero fourth corner, corners 1 to 4 become the calibration
        ' points, with plat/plon set to the same lat/lon.
        If jpts = 0 And piy(104) + pix(104) <> 0 Then
            i = 1 : Do While i <= 4 : lat(i) = lat(100 + i) : lon(i) = lon(100 + i) : pix(i) = pix(100 + i) : piy(i) = piy(100 + i) : plat(i) = lat(100 + i) : plon(i) = lon(100 + i) : i = i + 1 : Loop : jpts = 4
        End If
        If jpts = 2 And Strings.Left(inproj, 5) = "latit" Then
            ' Two lat/long points are treated as opposite corners of a rectangle: point 3 takes
            ' point 2's longitude and x with point 1's latitude and y, and point 4 the reverse,
            ' giving four points.
            lon(3) = lon(2) : lat(3) = lat(1) : pix(3) = pix(2) : piy(3) = piy(1) : lon(4) = lon(1) : lat(4) = lat(2) : pix(4) = pix(1) : piy(4) = piy(2) : jpts = 4
        End If
        If Strings.Right(LCase(ifnopath), 5) = "ozfx3" Or Strings.Right(LCase(ifnopath), 4) = "ozf2" Or Strings.Right(LCase(ifnopath), 3) = "ecw" Or Strings.Right(LCase(ifnopath), 3) = "sid" Then
            ipath = gfile
        Else
            ipath = fstem & "\" & ifnopath
        End If
        mymsg = "Map has " & jpts & " calibration points" : disptt(mymsg)
    End Sub
End Class
