' Reads a six-number world file into the pixel-to-map transform p2ll, picks the matching image
' file and then works out which coordinate system the numbers are in. If a .prj file of the same
' name exists, its text is parsed with gutprj into a new entry in grids and a datum slot.
' Otherwise a zip grid is reused, small origins are taken as geographic degrees, or tfwtfw maps
' the tfz/tfx choice to a grid code and datum. Each branch leaves p2p ready for recalc_corners,
' which turns the image corners into latitude and longitude. Option Compare Text makes string
' tests such as fext = "tif" case-insensitive.
Option Compare Text
Imports System.Drawing
Imports System.IO
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub gettfw(ByVal gfile As String)
        'from TFW form data
        Dim line1, sline As String
        Dim lrc As Boolean
        Dim mpas, fout As Integer
        Dim sx(20) As String
        Dim pas As String
        Dim lk As Double
        disptt("Map name is " & fname)
        formtfwmess = "No TIF information"

        fout = FreeFile()
        FileOpen(fout, gfile, OpenMode.Input)
        sline = ""
        lrc = False
        lk = 1.0#
        p2ll.Initialize()
        'need to be able to handle repeated CR/LF (sysfunctions.getline now handles)
        line1 = sysfunctions.getline(sline, fout, lrc)
        If (Trim(line1) = "") Then
            line1 = sysfunctions.getline(sline, fout, lrc)
        End If
        ' Commas become points so that Val, which only takes '.' as the decimal sign, reads "12,5"
        ' as 12.5 and not as 12.
        line1 = Replace(line1, ",", ".")
        p2ll.tf1 = Val(xtrim(line1))
        line1 = sysfunctions.getline(sline, fout, lrc)
        If (Trim(line1) = "") Then
            line1 = sysfunctions.getline(sline, fout, lrc)
        End If
        line1 = Replace(line1, ",", ".")
        p2ll.tf2 = Val(xtrim(line1))
        line1 = sysfunctions.getline(sline, fout, lrc)
        If (Trim(line1) = "") Then
            line1 = sysfunctions.getline(sline, fout, lrc)
        End If
        line1 = Replace(line1, ",", ".")
        p2ll.tf3 = Val(xtrim(line1))
        line1 = sysfunctions.getline(sline, fout, lrc)
        If (Trim(line1) = "") Then
            line1 = sysfunctions.getline(sline, fout, lrc)
        End If
        line1 = Replace(line1, ",", ".")
        p2ll.tf4 = Val(xtrim(line1))
        line1 = sysfunctions.getline(sline, fout, lrc)
        If (Trim(line1) = "") Then
            line1 = sysfunctions.getline(sline, fout, lrc)
        End If
        line1 = Replace(line1, ",", ".")
        p2ll.x0 = Val(xtrim(line1))
        line1 = sysfunctions.getline(sline, fout, lrc)
        If (Trim(line1) = "") Then
            line1 = sysfunctions.getline(sline, fout, lrc)
        End If
        line1 = Replace(line1, ",", ".")
        p2ll.y0 = Val(xtrim(line1))
        FileClose(fout)
        indatn = "WGS 84"
        finddatum(indatn, indati)
        ldisptt("tf1=" & p2ll.tf1)
        ldisptt("tf2=" & p2ll.tf2)
        ldisptt("tf3=" & p2ll.tf3)
        ldisptt("tf4=" & p2ll.tf4)
        ldisptt("tfx0=" & p2ll.x0)
        ldisptt("tfy0=" & p2ll.y0)
        p2ll.grid = 0
        ' p2p starts as a copy of the raw transform, and the branches below adjust its grid, datum
        ' and scale.
        p2p = p2ll
        ' The image defaults to a .png with the same stem; jgw gives .jpg, tfw gives .tif, and pgw
        ' or pngw keep .png.
        ipath = fstem & "\" & fname & ".png"
        If LCase(fext) = "jgw" Then
            ipath = fstem & "\" & fname & ".jpg"
        End If
        If LCase(fext) = "pgw" Then
            ipath = fstem & "\" & fname & ".png"
        End If
        If LCase(fext) = "pngw" Then
            ipath = fstem & "\" & fname & ".png"
        End If
        If LCase(fext) = "tfw" Then
            ipath = fstem & "\" & fname & ".tif"
        End If
        getidata(ipath, iwide, ihigh)
        disptt("using " & ipath & " as image file")

        'check for a projection file with similar name and setup similar projection
        prjdata = "no prj"
        ' fext now holds the image extension instead of the world file's, so the later test for
        ' "tif" refers to the image.
        fext = Mid(LCase(System.IO.Path.GetExtension(ipath)), 2)
        If (File.Exists(fstem & "\" & fname & ".prj")) Then
            mpas = FreeFile()
            FileOpen(mpas, fstem & "\" & fname & ".prj", OpenMode.Input)
            prjdata = LineInput(mpas)
            FileClose(mpas) 'add geo reference data as a new grid (2 projection params, unit
            ' prjdata holds the whole .prj text, and gutprj cuts segments out of it as they are
            ' read.
            prjdata = File.ReadAllText(fstem & "\" & fname & ".prj")
            ldisptt(prjdata)
            ' The slot after the last user datum starts as a copy of WGS 84 and is then changed by
            ' the SPHEROID and DATUM segments.
            indati = nd + 1  'last user datum
            datums(indati) = datums(wgs84)

            ' A new grid goes one past grcount, and the program ends if that would overrun the
            ' grids array.
            grno = grcount + 1
            If (grno > UBound(grids)) Then
                lmsgbox("Too many grids for setup")
                End
            End If
            Dim offlon As Double = 0.0#
            ' -99 marks the projection as unrecognised: if proj2grt leaves it unchanged, the
            ' program reports the name and ends.
            grids(grno).grt = -99
            grids(grno).grmade = True
            grids(grno).grtolat = 0.0#
            grids(grno).grtolon = 0.0#
            grids(grno).grsf = 1.0#
            grids(grno).grfe = 0.0#
            grids(grno).grfn = 0.0#
            grids(grno).grsz = 0
            grids(grno).grse = 7
            grids(grno).grsn = 7

            'projection
            grids(grno).grlat1 = 0.0#
            grids(grno).grlat2 = 0.0#
            pas = gutprj("PROJECTION", prjdata)
            ' A .prj with no PROJECTION segment gets grt 0, which later makes p2p.grid 0.
            If (pas = "") Then
                grids(grno).grt = 0 '(not used)
            End If
            proj2grt(pas)
            If (grids(grno).grt = -99) Then
                lmsgbox("Unknown projection " & pas)
                End
            End If
            ldisptt(pas)

            'grid longitude range
            pas = gutprj("PRIMEM", prjdata)
            If pas <> "" Then
                text_parse(pas, True, ",,", sx)
                offlon = Val(sx(2))
            End If
            ldisptt(pas)

            ' Because gutprj removes each segment it returns, repeated calls walk through every
            ' PARAMETER entry in turn, and the loop stops when none are left. sx(1) is used as the
            ' parameter name and sx(2) as its value.
            Do
                pas = gutprj("PARAMETER", prjdata)
                If pas = "" Then Exit Do
                ldisptt(pas)
                text_parse(pas, True, ",,", sx)
                ' A value that parses as zero but whose text does not start with "0" was probably
                ' not a number, so the user is warned, but the value is still applied.
                If ((Val(sx(2)) = 0.0#) And (Not Strings.Left(Trim(sx(2)), 1) = "0")) Then lmsgbox("Possible error in projection data : " & sx(1) & "=" & sx(2))
                projparam2grid(sx(1), Val(sx(2)))
            Loop Until pas = ""

            'spheroid params (may not match WGS84 or whatever datum specified)
            pas = gutprj("SPHEROID", prjdata)
            If pas <> "" Then
                text_parse(pas, True, ",,,", sx)
                datums(indati).name = sx(1)
                ' da is the difference from the WGS 84 semi-major axis. A file value of 6378137
                ' gives 0, and 6378206.4 gives -69.4.
                datums(indati).da = 6378137.0# - Val(sx(2))
                ldisptt("da " & datums(indati).da)
                ' 0.003352811 is the WGS 84 flattening, so df is that minus 1 over the inverse
                ' flattening in the file; an inverse flattening of 0 marks a sphere (flattening 0).
                If Val(sx(3)) = 0 Then datums(indati).df = 0.003352811# Else datums(indati).df = (0.003352811#) - 1.0# / Val(sx(3))
                ldisptt("df " & datums(indati).df)
            End If
            grids(grno).grtolon = grids(grno).grtolon + offlon
            ' Angular units (degree, grad) are skipped so that the first linear unit is used. If
            ' no UNIT remains, pas is empty and nothing is rescaled.
            Do
                pas = gutprj("UNIT", prjdata)
                If pas = "" Then Exit Do
                text_parse(pas, True, ",,,", sx)
            Loop Until (Not (LCase(sx(1)) = "degree" Or LCase(sx(1)) = "grad"))
            If pas <> "" Then
                ldisptt("unit " & sx(2))
                grids(grno).grunit = Val(sx(2))
                ' The transform and the false easting and northing are multiplied by the unit
                ' factor, so with 0.3048 an x0 of 1000 becomes 304.8.
                p2ll.tf1 = p2ll.tf1 * Val(sx(2))
                p2ll.tf2 = p2ll.tf2 * Val(sx(2))
                p2ll.tf3 = p2ll.tf3 * Val(sx(2))
                p2ll.tf4 = p2ll.tf4 * Val(sx(2))
                p2ll.x0 = p2ll.x0 * Val(sx(2))
                p2ll.y0 = p2ll.y0 * Val(sx(2))
                grids(grno).grfe = grids(grno).grfe * grids(grno).grunit
                grids(grno).grfn = grids(grno).grfn * grids(grno).grunit
            End If
            'geographic data
            pas = gutprj("DATUM", prjdata)
            If pas <> "" Then
                finddatum(pas, indati)
            End If

            p2p = p2ll
            'geographic (determine datum and if a grid is used)
            'lat,lon to grid datum and get grid(if any)
            'p2p.grid = grid nor
            'p2p.datum = grid datum
            grids(grno).grdatum = datums(indati)
            ' Zero or negative grt values are used directly as the grid code, and a positive value
            ' points p2p at the new grid number.
            If (grids(grno).grt <= 0) Then
                p2p.grid = grids(grno).grt
            Else
                p2p.grid = grno
            End If
            ' klemf is cos φ / sqrt(1 - 0.00669 sin²φ) at the grid's latitude of origin. At a
            ' latitude of 0 it is 1, so the metres are divided by 6378137 only.
            If p2p.grid = -3 Then 'convert metres to radians = metres / meridian radius in mercator projection
                Dim pphi As Double = grids(grno).grtolat * kdeg2rad
                Dim klemf As Double = System.Math.Cos(pphi) / System.Math.Sqrt(1.0 - 0.00669 * System.Math.Sin(pphi) * System.Math.Sin(pphi))
                p2p.x0 = p2p.x0 / 6378137.0# / klemf
                p2p.y0 = p2p.y0 / 6378137.0# / klemf
                p2p.tf1 = p2p.tf1 / 6378137.0# / klemf
                p2p.tf2 = p2p.tf2 / 6378137.0# / klemf
                p2p.tf3 = p2p.tf3 / 6378137.0# / klemf
                p2p.tf4 = p2p.tf4 / 6378137.0# / klemf
                inproj = "mercator"
            End If
            p2p.datum = indati
            indatn = datums(indati).name
            ldisptt(indati & " " & indatn)

            tfz = -1

        Else

            ' For a zip source, the grid already set in grno is reused, and the file name parts
            ' are reset from zgfile.
            If (zzip) Then
                p2p.grid = grno
                indatn = grids(grno).grdatum.name
                finddatum(indatn, indati)
                p2p.datum = indati
                fname = System.IO.Path.GetFileNameWithoutExtension(zgfile)
                fext = LCase(Mid(System.IO.Path.GetExtension(zgfile), 2))
                fstem = System.IO.Path.GetDirectoryName(zgfile)
            Else
                If (fext = "tif") Then
                    formtfwmess = tifinfo(ipath)
                End If

                ' An origin beyond ±180 or ±90 cannot be degrees, so it is treated as projected
                ' coordinates and passed to tfwtfw.
                If Math.Abs(p2ll.x0) > 180.0# Or Math.Abs(p2ll.y0) > 90.0# Then
                    tfwtfw() 'co-ords too large use UTM
                Else
                    'co-ords small TFW uses geographic data
                    mddatum = "TFW file datum"
                    ' In batch mode, a datum name that datummatch already knows is used directly;
                    ' otherwise matchdatums chooses it.
                    If batchmode <> "" And datummatch.match(mddatum) Then
                        indatn = mddatum
                        finddatum(indatn, indati)
                    Else
                        matchdatums(mddatum, indati)
                    End If

                    indatn = datums(indati).name
                    disptt(indati & " " & indatn)
                    If indatn <> "WGS 84" Then
                        'translate to WGS84 datum
                        x2wgs(datums(indati), p2p.y0, p2p.x0, 0.0#)
                        indatn = "WGS 84"
                        finddatum(indatn, indati)
                        p2p.datum = indati
                    End If
                    p2p.grid = 0
                End If 'UTM
            End If
            ' Any projected grid is labelled WGS 84, whatever datum the grid itself uses.
            If Not p2p.grid = 0 Then
                indatn = "WGS 84"
            End If
        End If 'PRJ found
        ' The corners are recalculated with the final p2p, and the units, hemisphere and tfx
        ' choices are kept as preferences for the next map.
        recalc_corners()
        prefuf = unitsfeet
        prefhemis = hemis
        preftfx = tfx
    End Sub
    Private Sub recalc_corners()
        'rescale / reproject premodification map
        jpts = 4
        pix(1) = 0
        piy(1) = 0
        pix(2) = iwide - 1
        piy(2) = 0
        pix(3) = iwide - 1
        piy(3) = ihigh - 1
        pix(4) = 0
        piy(4) = ihigh - 1
        Dim pj As Integer
        For pj = 1 To jpts
            xy2ll(pix(pj), piy(pj), lat(pj), lon(pj), p2p)
            ldisptt("lat " & lat(pj) & " lon " & lon(pj))
        Next pj
        ' Slots 101 to 104 keep a copy of the unmodified corners beside the working slots 1 to 4.
        For pj = 1 To 4
            pix(100 + pj) = pix(pj)
            piy(100 + pj) = piy(pj)
            lat(100 + pj) = lat(pj)
            lon(100 + pj) = lon(pj)
        Next
    End Sub
    Private Sub tfwtfw()
        'determine coords for TIF file
        Dim lx As String

        k500 = 0.0#

' The label lets a cancelled Form18 dialog return to the TFW choice.
tfzcase:
        ' Batch mode "-os" forces tfz 0. Any other non-empty batch mode keeps the tfz already set,
        ' and only interactive mode shows the TFW dialog.
        If batchmode = "-os" Then
            tfz = 0
        ElseIf batchmode = "" Then
            TFW.ShowDialog()
        End If

        'coordinate system definition option
        If tfx = 3 Then
            grno = grcount + 1
            If (grno > UBound(grids)) Then
                lmsgbox("Too many grids for setup")
                End
            End If
            p2p.grid = grno
            Form18.ShowDialog()
            If (Not form18ok) Then GoTo tfzcase
            indatn = grids(grno).grdatum.name
            finddatum(indatn, indati)
            p2p.datum = indati
            tfz = -1
        Else
            'mapinfo raster or tfz=0 or arcview file
            'co-ordinate system : zone, geographic(-3), UK OS(-1), Gauss Kruger(-2)
            'co-ordinates: UTM if geographic < 180 deg, else in TFz grid
            ldisptt("tfz=" & tfz)
            preftfz = tfz
            'if tfz convert metres at feet to tfz metres
            If unitsfeet = 2 Then
                p2ll.tf1 = p2ll.tf1 * 600000.0# / 1968500.0#
                p2ll.tf2 = p2ll.tf2 * 600000.0# / 1968500.0#
                p2ll.tf3 = p2ll.tf3 * 600000.0# / 1968500.0#
                p2ll.tf4 = p2ll.tf4 * 600000.0# / 1968500.0#
                p2ll.x0 = p2ll.x0 * 600000.0# / 1968500.0#
                p2ll.y0 = p2ll.y0 * 600000.0# / 1968500.0#
                p2p = p2ll
            End If
            If unitsfeet = 3 Then
                p2ll.tf1 = p2ll.tf1 * (0.3048)
                p2ll.tf2 = p2ll.tf2 * (0.3048)
                p2ll.tf3 = p2ll.tf3 * (0.3048)
                p2ll.tf4 = p2ll.tf4 * (0.3048)
                p2ll.x0 = p2ll.x0 * (0.3048)
                p2ll.y0 = p2ll.y0 * (0.3048)
                p2p = p2ll
            End If
            ' tfz 0 selects grid code -1 on the Ordnance Survey datum, with hemis cleared.
            If tfz = 0 Then
                hemis = False
                p2p.grid = -1
                lx = "Ord srvy grt britn"
                finddatum(lx, p2p.datum)
            End If
            ' tfz -1 and -2 both divide the metre values by 6378137 into radians for a Mercator
            ' grid, giving codes -3 and -8 respectively.
            If tfz = -1 Then
                p2p.grid = -3
                lx = "WGS 84"
                finddatum(lx, p2p.datum)
                p2p.x0 = p2p.x0 / 6378137.0#
                p2p.y0 = p2p.y0 / 6378137.0#
                p2p.tf1 = p2p.tf1 / 6378137.0#
                p2p.tf2 = p2p.tf2 / 6378137.0#
                p2p.tf3 = p2p.tf3 / 6378137.0#
                p2p.tf4 = p2p.tf4 / 6378137.0#
                inproj = "mercator"
            End If
            If tfz = -2 Then
                p2p.grid = -8
                lx = "WGS 84"
                finddatum(lx, p2p.datum)
                p2p.x0 = p2p.x0 / 6378137.0#
                p2p.y0 = p2p.y0 / 6378137.0#
                p2p.tf1 = p2p.tf1 / 6378137.0#
                p2p.tf2 = p2p.tf2 / 6378137.0#
                p2p.tf3 = p2p.tf3 / 6378137.0#
                p2p.tf4 = p2p.tf4 / 6378137.0#
                inproj = "mercator"
            End If
            If tfz = -3 Then
                hemis = False
                p2p.grid = -5
                lx = "CH-1903"
                finddatum(lx, p2p.datum)
            End If
            ' Values of tfz below -3 pick a user grid by number, grno = -tfz - 3, so tfz -5 gives
            ' grid 2.
            If tfz < -3 Then
                grno = (tfz * -1) - 3
                p2p.grid = grno
                lx = "grno " & grno & " " & Grid_description(p2p)
                disptt(lx)
                indatn = grids(grno).grdatum.name
                finddatum(indatn, indati)
                p2p.datum = indati
            End If
            ' A positive tfz is used as the zone number under grid code -2, using the datum chosen
            ' here when tfx is 2, or indati as it stands otherwise.
            If tfz > 0 Then
                'need to get datum for grid
                If tfx = 2 Then
                    mddatum = "TFW file datum"
                    If batchmode <> "" And datummatch.match(mddatum) Then
                        indatn = mddatum
                        finddatum(indatn, indati)
                    Else
                        matchdatums(mddatum, indati)
                    End If
                    indatn = datums(indati).name
                    lx = indati & " " & indatn
                    disptt(lx)
                End If
                'might (or not) need to deal with Gauss Kruger that bends zones
                If hemis = True Then
                    p2p.y0 = p2p.y0 - 10000000.0#
                End If
                p2p.grid = -2
                p2p.zone = CStr(tfz)
                p2p.datum = indati
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds the first "param[" (case-insensitive) and cuts the text up to the first "]" after it,
    ''' so nested segments end at their inner bracket. That text is removed from prjdata, doubled
    ''' commas and ",]" left behind are tidied, and the keyword, bracket and quotes are stripped
    ''' from the result. For example, PARAMETER["False_Easting",500000.0] returns
    ''' False_Easting,500000.0. A missing segment returns an empty string, and an unclosed bracket
    ''' ends the program.
    ''' </summary>
    Private Function gutprj(ByVal param As String, ByRef prjdata As String) As String
        'get segment following param and remove segment from remaining prjdata
        Dim l, m As Integer
        Dim segf, work As String
        l = InStr(prjdata, param & "[", CompareMethod.Text)
        If l = 0 Then
            gutprj = ""
        Else
            m = InStr(Mid(prjdata, l), "]", CompareMethod.Text)
            If m = 0 Then
                lmsgbox("Invalid PRJ data : " & prjdata)
                End
            End If
            segf = Mid(prjdata, l, m)
            work = Replace(prjdata, segf, "", , , CompareMethod.Text)
            prjdata = work
            work = Replace(prjdata, ",,", ",", , , CompareMethod.Text)
            prjdata = work
            work = Replace(prjdata, ",]", "]", , , CompareMethod.Text)
            prjdata = work
            segf = Replace(segf, param & "[", "", , , CompareMethod.Text)
            segf = Replace(segf, "]", "", , , CompareMethod.Text)
            segf = Replace(segf, """", "", , , CompareMethod.Text)
            gutprj = segf
        End If
    End Function

End Class
