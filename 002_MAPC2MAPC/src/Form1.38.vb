' Draws ornament polygons onto the loaded map, calibrates the loaded image, loads images, and
' chooses a calibration type. load_ornaments reads each polygon into pcoord and converts it to
' pixel coordinates with p2p. fill_ornament then computes the crx1/crx2/cry1/cry2 bounding box,
' and polyofill greys the light pixels inside that box and polygon in fidib. calibrate_from_TIF
' and calibrate_fileofpoints both call load_image first, because that sets iwide, ihigh, fidib and
' ipath, which their size checks and corner points depend on. Both then pass control to calccal.
' choose_cal loops over dialogs until it has a usable caltype.
Option Compare Text
Option Infer Off

Imports MAPC2MAPC.geofunctions
Imports System.IO
Imports MAPC2MAPC.sysfunctions
Imports FreeImageAPI


Partial Friend Class Form1
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The file holds one vertex-count line per polygon, then that many lines whose fields 1 to 4
    ''' are two coordinate pairs, giving the start and end of one edge. Each polygon is filled as
    ''' soon as it has been read. A missing file is reported only in "-os" batch mode.
    ''' </summary>
    Private Sub load_ornaments(ByVal gfile As String)
        'draw ornaments polygons on image when loaded. Fills to grey.
        Dim eofile As Boolean : Dim fileno, n1, i, n2 As Integer
        Dim wds(20) As String
        If Not (File.Exists(gfile)) Then
            If batchmode = "-os" Then ldisptt(gfile & " missing")
            Exit Sub
        End If

        fileno = FreeFile()
        FileOpen(fileno, gfile, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
        n1 = 0 : ncvert = 0

        ' eofile is updated only after each vertex line is read, so the outer loop stops once a
        ' polygon's last vertex line is the last line of the file.
        Do Until eofile
            ncvert = Val(LineInput(fileno)) 'number of vertices
            ' Without Preserve, ReDim discards the previous polygon, so pcoord always holds
            ' exactly the ncvert edges being read.
            ReDim pcoord(ncvert - 1)
            n2 = UBound(pcoord)
            n1 = 0
            Do Until n1 > n2
                Dim grin As String
                grin = LineInput(fileno)
                eofile = EOF(fileno)
                text_parse(grin, False, ",,,,,,,,,,,,,,,,,,,,,,,,,", wds)
                d1 = Val(wds(1)) : d2 = Val(wds(2)) : d3 = Val(wds(3)) : d4 = Val(wds(4))
                ll2xy(d1, d2, pcoord(n1).x1, pcoord(n1).y1, p2p)
                ll2xy(d3, d4, pcoord(n1).x2, pcoord(n1).y2, p2p)
                n1 = n1 + 1
            Loop
            fill_ornament()
        Loop

        FileClose(fileno)
        disptt("Ornaments loaded")

    End Sub

    Private Sub fill_ornament()
        Dim w As Integer

        ' The bounding box starts at the first edge's start point and widens over both endpoints
        ' of every edge. For example, edges (10,5)-(20,5) and (20,5)-(15,30) give x 10..20 and y
        ' 5..30.
        crx1 = pcoord(0).x1 : crx2 = pcoord(0).x1 : cry1 = pcoord(0).y1 : cry2 = pcoord(0).y1

        For w = 0 To UBound(pcoord)
            crx1 = min(crx1, pcoord(w).x1) : crx2 = max(crx2, pcoord(w).x1) : cry1 = min(cry1, pcoord(w).y1) : cry2 = max(cry2, pcoord(w).y1)
            crx1 = min(crx1, pcoord(w).x2) : crx2 = max(crx2, pcoord(w).x2) : cry1 = min(cry1, pcoord(w).y2) : cry2 = max(cry2, pcoord(w).y2)
        Next

        ' A polygon wholly off the image is skipped. A partly visible one is clipped by the scan
        ' limits in polyofill.
        If crx1 > iwide Or crx2 < 0 Or cry1 > ihigh Or cry2 < 0 Then
            Exit Sub
        End If
        polyofill()
    End Sub

    ''' <summary>
    ''' Uses even-odd ray casting over the pcoord edges, restricted to the bounding box
    ''' fill_ornament set.
    ''' </summary>
    Private Sub polyofill()
        Dim i3, j3 As Long
        Dim i1, ny As Integer
        Dim p As Boolean
        Dim cmyc As RGBQUAD
        Dim fipix As RGBQUAD
        Dim fitemp As FIBITMAP

        ' Only pixels whose R+G+B exceeds 500 are recoloured. White (765) becomes grey, while dark
        ' linework and the grey itself (480) are left as they are, so overlapping ornaments do not
        ' darken twice.
        cmyc.rgbRed = 160 : cmyc.rgbGreen = 160 : cmyc.rgbBlue = 160 : cmyc.rgbReserved = 255

        ' A bitmap that reports palette colours is converted to 24 bits so any RGB value can be
        ' written. The old bitmap is unloaded and fidib is replaced.
        If FreeImage.GetColorsUsed(fidib) Then
            fitemp = FreeImage.ConvertTo24Bits(fidib)
            If fitemp.IsNull Then
                lmsgbox("Unable to convert map to 24 bits")
                Exit Sub
            End If
            freeimage_unload(fidib)
            fidib = fitemp
        End If

        ' The scan covers the box plus one pixel on each side, clamped to columns 0..iwide-1.
        For i3 = max(crx1 - 1, 0) To min(crx2 + 1, iwide - 1)
            ' Rows run 1..ihigh because each pixel call uses row ihigh - j3, so j3 = ihigh maps to
            ' row 0 and j3 = 1 maps to row ihigh-1.
            For j3 = max(cry1 - 1, 1) To min(cry2 + 1, ihigh)
                ny = 0
                For i1 = 0 To UBound(pcoord)
                    'see if point (i,j) is within polygon bounds
                    If (pcoord(i1).y1 > j3) <> (pcoord(i1).y2 > j3) AndAlso i3 < (pcoord(i1).x2 - pcoord(i1).x1) * (j3 - pcoord(i1).y1) / (pcoord(i1).y2 - pcoord(i1).y1) + pcoord(i1).x1 Then
                        ny = ny + 1
                    End If
                Next i1
                ' An odd crossing count means the point is inside the polygon.
                If ny Mod 2 = 1 Then
                    p = pixel_colour(fidib, i3, ihigh - j3, fipix)
                    If CInt(fipix.rgbRed) + fipix.rgbGreen + fipix.rgbBlue > 500 Then p = Set_Pixel_Colour(fidib, i3, ihigh - j3, cmyc)
                    ' p holds the read result unless a set was attempted, so a failed read alone
                    ' also raises this message.
                    If Not p Then
                        lmsgbox("ofill set pixel 1")
                    End If
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns False when the image, TIF or GDAL is unavailable. Later failure exits also return
    ''' False by default.
    ''' </summary>
    Public Function calibrate_from_TIF() As Boolean
        'calibrate image from embedded TIF geo-info

        Dim pstring, tfile As String : Dim mx, my, i As Integer : Dim wds(20) As String

        load_image()
        If ipath = "" Then
            calibrate_from_TIF = False
            Exit Function
        End If

        mapsource = 0
        dlgFileOpen.FileName = ""
        tfile = getfile("Load TIF file from which to calibrate", "", "GEOTIF files(*.tif)|*.tif", map_dir)
        If tfile = "" Then
            calibrate_from_TIF = False
            Exit Function
        End If

        If no_gdal() Then
            calibrate_from_TIF = False
            Exit Function
        End If

        p2ll.Initialize()
        p2p.Initialize()

        ' The gdalinfo path is prefgdal lower-cased with gdal_translate replaced, so both tools
        ' are assumed to share a folder.
        pstring = " --config GDAL_PDF_DPI " & prefpdfdpi & gdal_config() & Chr(34) & " " & Chr(34) & tfile & Chr(34)
        ldisptt(Replace(LCase(prefgdal), "gdal_translate", "gdalinfo", , , CompareMethod.Text) & pstring)
        pstring = cmdshell(Chr(34) & Replace(LCase(prefgdal), "gdal_translate", "gdalinfo", , , CompareMethod.Text) & Chr(34), pstring)
        If InStr(pstring, "ERROR", CompareMethod.Text) Then disptt(pstring)
        ldisptt(pstring)
        ' The 20 characters after "Size is" split into width and height. For example, "Size is
        ' 4000, 3000" gives mx=4000 and my=3000, which must equal the loaded image's dimensions.
        Dim i1 As Integer = InStr(pstring, "Size is", CompareMethod.Text)
        If i1 = 0 Then
            lmsgbox("No Size data")
            Exit Function
        End If

        text_parse(Mid(pstring, i1 + 7, 20), False, ",^", wds)
        mx = Val(Trim(wds(1))) : my = Val(Trim(wds(2)))
        If mx <> iwide Or my <> ihigh Then
            lmsgbox("Size mismatch " & mx & "/" & my & " : " & iwide & "/" & ihigh)
            Exit Function
        End If

        ' Removing ^ and LF and turning CR into spaces leaves a single line for getprj and
        ' proj2tfw to search.
        pstring = Replace(pstring, "^", "", , , CompareMethod.Text)
        pstring = Replace(pstring, vbLf, "", , , CompareMethod.Text)
        pstring = Replace(pstring, vbCr, " ", , , CompareMethod.Text)
        ' A spare datum slot after the nd known datums is seeded with WGS84. A new grid slot after
        ' grcount is reserved, and the program ends if the grids array is full.
        indati = nd + 1
        datums(indati) = datums(wgs84)
        grno = grcount + 1
        If grno > UBound(grids) Then
            lmsgbox("Too many grids for setup")
            End
        End If

        p2p = p2ll
        getprj(pstring)
        ' getprj fills datums(0). A non-zero da with the name "xxx" or a dx shift is copied to the
        ' spare slot, other names are looked up, and a zero da means WGS84.
        If datums(0).da <> 0 Then
            If datums(0).name = "xxx" Then
                indati = nd + 1 : datums(indati) = datums(0)  ' unknown datum to be defined
            ElseIf datums(0).dx <> 0 Then
                indati = nd + 1 : datums(indati) = datums(0)  ' unknown datum to be defined
            Else : finddatum(datums(0).name, indati)
            End If
        Else
            indati = wgs84
        End If

        ldisptt("Indati " & indati & datums(indati).name)
        If grids(grno).grt <= 0 Then p2p.grid = grids(grno).grt Else p2p.grid = grno
        proj2tfw(pstring)

        ' -999999999 marks that proj2tfw found no origin. Grid type 6 with integer origin 46/7
        ' becomes grid -9. Grid 0 with |y0| > 90 cannot be a latitude, so the world file is read
        ' instead.
        If p2p.x0 = -999999999 Then
            MsgBox("No coordinate information") : Exit Function
        ElseIf grids(grno).grt = 6 AndAlso Int(grids(grno).grtolat) = 46 AndAlso Int(grids(grno).grtolon) = 7 Then
            p2p.grid = -9 'swiss national
        ElseIf p2p.grid = 0 And Math.Abs(p2p.y0) > 90 Then 'not a projection recognised by proj2.ccp
            If fext = "tif" Then formtfwmess = tifinfo(tfile)
            tfwtfw() 'read from tfw file - probably not given
        Else
            grids(grno).grdatum = datums(indati)
        End If

        If p2p.grid = -3 Then inproj = "mercator"
        p2p.datum = indati : indatn = datums(indati).name
        ldisptt(indati & " " & indatn)
        finddatum(indatn, indati)
        p2ll.grid = 0 : p2p.datum = indati
        ' The four corners are taken in the order top-left, top-right, bottom-right, bottom-left.
        ' Each is converted to lat/lon through p2p, then by wgs2x into the datum, with the results
        ' stored in plat/plon.
        jpts = 4
        pix(1) = 0 : piy(1) = 0 : pix(2) = iwide - 1 : piy(2) = 0
        pix(3) = iwide - 1 : piy(3) = ihigh - 1 : pix(4) = 0 : piy(4) = ihigh - 1

        For i = 1 To jpts
            xy2ll(pix(i), piy(i), lat(i), lon(i), p2p)
            ldisptt("lat " & lat(i) & " lon " & lon(i))
            wgs2x(datums(p2p.datum), lat(i), lon(i), 0)
            plat(i) = p2pn : plon(i) = p2pe
        Next

        ' Slots 101-104 keep a second copy of the corner points alongside 1-4.
        For i = 1 To 4
            pix(100 + i) = pix(i) : piy(100 + i) = piy(i) : lat(100 + i) = lat(i) : lon(100 + i) = lon(i)
        Next

        calccal(False)  'not forcetps
        calibrate_from_TIF = True

    End Function

    ''' <summary>
    ''' When mapload is True a new image is loaded first. Up to 100 points are stored in
    ''' clat/clon/cname from index 1, and cj counts them.
    ''' </summary>
    Public Function calibrate_fileofpoints(ByVal mapload As Boolean) As Boolean
        'calibration using input file of points
        Dim st1, ctxt, mfile As String : Dim cfileno, i1 As Integer : Dim wds(20) As String

        If dont_load() Then Exit Function
        If mapload Then
            If dont_load() Then
                calibrate_fileofpoints = False
                Exit Function
            Else
                load_image()
            End If
        End If

        mapsource = 0
        indatn = "WGS 84"
        finddatum(indatn, indati)

        dlgFileOpen.FileName = ""
        mfile = getfile("Load points file", "", "Track/marks/routes files(*.txf,*.mxf,*.rxf,*.plt,*.kml,*.gpx)|*.txf;*.mxf;*.rxf;*.plt;*.kml;*.gpx", oth_dir)
        If mfile = "" Then
            calibrate_fileofpoints = False
            Exit Function
        End If

        cfileno = FreeFile()
        FileOpen(cfileno, mfile, OpenMode.Input)

        ctxt = "" : cj = 0
        Dim fineof As Boolean = False
        ' A KML coordinates field is a space-separated list of lon,lat[,alt] tuples, consumed
        ' while more than 5 characters remain. For example, "7.1,46.2,0 7.3,46.4,0" gives two
        ' points named after the Placemark.
        If LCase(Path.GetExtension(mfile)) = ".kml" Then
            xfield(1) = "coordinates" : xfield(2) = "name" : xpos = 1
            Do Until fineof
                getxml(ctxt, "Placemark", "xxyzz", "xxyzz", 2, 0, fineof, cfileno)
                Do While Len(xvalue(1)) > 5
                    i1 = InStr(xvalue(1), " ", CompareMethod.Text)
                    If i1 = 0 Then
                        st1 = xvalue(1) : xvalue(1) = ""
                    Else
                        st1 = Strings.Left(xvalue(1), i1 - 1) : xvalue(1) = Mid(xvalue(1), i1 + 1)
                    End If
                    text_parse(st1, False, ",,,", wds)
                    ' The limit is checked after the increment, so the 101st point aborts. The
                    ' file is closed and the function returns its default of False.
                    cj = cj + 1 : If cj > 100 Then lmsgbox("Too many points") : FileClose(cfileno) : Exit Function
                    clat(cj) = Val(wds(2)) : clon(cj) = Val(wds(1)) : cname(cj) = xvalue(2)
                Loop
            Loop
        ElseIf LCase(Path.GetExtension(mfile)) = ".gpx" Then
            ' GPX attribute order varies. If the field between the two values mentions lon, the
            ' first value is the latitude; otherwise the two are swapped.
            xfield(1) = "cmt" : xfield(2) = "name" : xtestword(1) = "trkseg" : xtestword(2) = "rte" : xpos = 1
            Do Until fineof
                st1 = getxml(ctxt, "trkpt", "wpt", "rtept", 2, 2, fineof, cfileno)
                If Not fineof Then
                    text_parse(st1, True, Chr(34) & Chr(34) & Chr(34) & Chr(34) & "@@@", wds)
                    cj = cj + 1 : If cj > 100 Then lmsgbox("Too many points") : FileClose(cfileno) : Exit Function
                    If InStr(LCase(wds(3)), "lon") Then
                        clat(cj) = Val(wds(2)) : clon(cj) = Val(wds(4))
                    Else
                        clat(cj) = Val(wds(4)) : clon(cj) = Val(wds(2))
                    End If
                    cname(cj) = xvalue(2)
                End If
            Loop
        ElseIf LCase(Path.GetExtension(mfile)) = ".plt" Then
            ' Six header lines are skipped. Each later line longer than 5 characters gives lat,
            ' lon and name in fields 1 to 3. Here the limit is checked before the increment, so
            ' exactly 100 points are accepted.
            For i1 = 1 To 6 : st1 = getline(ctxt, cfileno, fineof) : Next
            Do Until fineof
                st1 = getline(ctxt, cfileno, fineof)
                If Len(st1) > 5 Then
                    If cj = 100 Then lmsgbox("Too many points") : FileClose(cfileno) : Exit Function
                    text_parse(st1, True, ",,,,,,,,,,,,,,,,,,,", wds)
                    cj = cj + 1 : clat(cj) = Val(wds(1)) : clon(cj) = Val(wds(2)) : cname(cj) = wds(3)
                End If
                ldisptt(st1 & "/" & clat(cj) & " " & clon(cj))
            Loop
        End If

        FileClose(cfileno)
        ctxt = cj & " points in file"
        disptt(ctxt)

        ' An empty file fails silently, while a single point is reported as too few.
        If cj = 0 Then
            calibrate_fileofpoints = False
            Exit Function
        ElseIf cj < 2 Then
            lmsgbox("Too few points") : calibrate_fileofpoints = False : Exit Function
        End If

        ' form2 in mode 3 lets the user match file points to the image and sets jpts, and at least
        ' two matches are required.
        jpts = 0 : form2mode = 3
        form2.ShowDialog()
        caltype = 0
        If jpts < 2 Then
            ctxt = "Insufficient points to proceed"
            disptt(ctxt)
            calibrate_fileofpoints = False
            Exit Function
        End If
        If jpts >= 2 Then
            ' inext "xxx" marks the image as having no input calibration file. calccal(True)
            ' forces TPS, unlike the TIF path. prefwarnor is forced True while names and the map
            ' are written, then restored.
            inext = "xxx"
            p2ll.Initialize()
            p2p.Initialize()
            calccal(True)
            calchanged = True
            sprefwarnor = prefwarnor : prefwarnor = True
            names_from_image()
            putmap("")
            prefwarnor = sprefwarnor
        End If
        calibrate_fileofpoints = True

    End Function
    ''' <summary>
    ''' An empty ipath after a cancel or a failed GDAL check tells callers to stop. getidata sets
    ''' iwide and ihigh.
    ''' </summary>
    Private Sub load_image()
        ipath = getfile("Open image file", "", "Image files(*.png,*.bmp,*.jpg,*.jpeg,*.gif,*.tif,*.pdf,*.sid,*.ecw)|*.png;*.bmp;*.jpg;*.jpeg;*.gif;*.tif;*.tiff;*.pdf;*.sid;*.ecw", map_dir)
        If ipath = "" Then
            Exit Sub
        End If
        no_inpals = 0

        ' Under Option Compare Text these comparisons ignore case, so ".PDF" also takes this
        ' branch.
        If Path.GetExtension(ipath) = ".pdf" OrElse Path.GetExtension(ipath) = ".sid" OrElse Path.GetExtension(ipath) = ".ecw" Then
            If no_gdal() Then ipath = "" : Exit Sub
            pdftemp = Path.GetTempPath & "pdftemp" & logno & "\"
            If Directory.Exists(pdftemp) Then Directory.Delete(pdftemp, True)
            Directory.CreateDirectory(pdftemp)

            Dim wtifo, wtif1, pstring1 As String
            wtifo = ipath : mapchanged = True
            ' The output is the input stem plus "_.tif", with numbered variants such as
            ' map__1.tif. Stale copies are deleted so the existence checks below reflect only this
            ' conversion.
            wtif1 = Replace(ipath, Path.GetExtension(ipath), "_.tif", , , CompareMethod.Text)
            If File.Exists(wtif1) Then Kill(wtif1)
            For i1 As Integer = 1 To 10
                mftif = Replace(wtif1, ".tif", "_" & i1 & ".tif", , , CompareMethod.Text)
                If File.Exists(mftif) Then Kill(mftif)
            Next

            Cursor.Current = Cursors.WaitCursor
            disptt("Converting image")
            pstring1 = " --config GDAL_PDF_DPI " & prefpdfdpi & gdal_config() & Chr(34) & " -of GTiff -sds -co compress=lzw -co BIGTIFF=IF_SAFER " & Chr(34) & wtifo & Chr(34) & " " & Chr(34) & wtif1 & Chr(34)
            If layersoff <> "" Then pstring1 = " --config GDAL_PDF_LAYERS_OFF " & layersoff & pstring1
            ldisptt(prefgdal & pstring1)
            pstring1 = cmdshell(Chr(34) & prefgdal & Chr(34), pstring1)
            disptt(pstring1)
            ' Success is judged by the "..100" progress text in the tool output. Otherwise the
            ' program ends.
            If InStr(pstring1, "..100", CompareMethod.Text) = 0 Then

                lmsgbox("GDAL Translate has not completed")
                End

            End If

            fext = "tif" : mxftif = 0
            ' With no single output file, -sds produced numbered subdataset files. mxftif counts
            ' the consecutive ones from 1, Form50 picks one, and page 0 cancels.
            If Not File.Exists(wtif1) Then
                For i1 As Integer = 1 To 10
                    mftif = Replace(wtif1, ".tif", "_" & i1 & ".tif", , , CompareMethod.Text)
                    If File.Exists(mftif) Then mxftif = i1 Else Exit For
                Next
                If mxftif = 0 Then
                    lmsgbox("No TIF file created from input by GDAL_TRANSLATE")
                    End
                End If
                Form50.ShowDialog()
                If form50page = 0 Then Cursor.Current = Cursors.Default : ipath = "" : Exit Sub
            End If

            ' A non-zero mxftif selects the chosen numbered file.
            If mxftif Then wtif1 = Replace(wtif1, ".tif", "_" & form50page & ".tif", , , CompareMethod.Text)
            getidata(wtif1, iwide, ihigh)
            Cursor.Current = Cursors.Default
            ipath = wtif1
        Else
            getidata(ipath, iwide, ihigh)
        End If

        ' For converted inputs these names describe the TIF, not the original file.
        fstem = Path.GetDirectoryName(ipath)
        fname = Path.GetFileNameWithoutExtension(ipath)
        fext = Mid(LCase(Path.GetExtension(ipath)), 2)
        mapchanged = False
        ' The new image has no input calibration file, as calibrate_frommap sets it.
        inext = "xxx"

    End Sub


    ''' <summary>
    ''' Form3 sets caltype. Type 4 also needs Form12, and the loop repeats until Form12 succeeds or
    ''' another type is chosen. Only caltype 0 returns False.
    ''' </summary>
    Private Function choose_cal() As Boolean

        form3mode = 1
        Do
            Form3.ShowDialog()
            If caltype = 4 Then Form12.ShowDialog()
        Loop Until Not (caltype = 4 And Not form12OK)

        If caltype = 4 Then
            indatn = grids(grno).grdatum.name : finddatum(indatn, indati)
        End If

        If caltype = 0 Then
            choose_cal = False
        Else
            choose_cal = True
        End If

    End Function

End Class
