Option Compare Text

Imports System.IO
Imports FreeImageAPI
Imports System.Math
Imports MAPC2MAPC.geofunctions

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    Friend Function wcidecode(ByVal apath As String) As FIBITMAP
        Dim j, l As Short
        Dim data(255) As RGBQUAD, dcount, k, n As Integer, i As Byte
        Dim laddr() As Integer, laddrcont() As Integer, pstart As Integer, lxlen As Integer

        Dim fn As Integer, s As String
        fn = FreeFile()
        FileOpen(fn, apath, OpenMode.Binary, OpenAccess.Read)
        Try

        s = "WCI"
        ' FileGet fills a String to its current length, so the three-character value only makes
        ' this read skip the three signature bytes.
        FileGet(fn, s, , False)   'skip WCI header
        Dim b As Byte
        Dim grp As Byte

        ' Reads the nine header bytes after the signature; only the second one is kept, as the
        ' colour level grp, and l is reused for the height below.
        For l = 1 To 9
            FileGet(fn, b)
            ' level (1=BW, 2=Greyscale, 3=16, 4=256, 5=32K, 6=16M)
            If l = 2 Then grp = b
        Next
        ' colmod splits a run byte's low seven bits into a palette index (quotient) and a run
        ' count (remainder); for example, grp 4 gives colmod 8, so 128/8 = 16 colours with counts
        ' 0 to 7.
        Dim colmod As Byte
        If grp = 1 Then colmod = 64   '2
        If grp = 2 Then colmod = 32   '4
        If grp = 3 Then colmod = 16   '16
        If grp = 4 Then colmod = 8    '256
        If grp = 5 Then colmod = 4   '32K
        If grp = 6 Then colmod = 2   '16M

        ' repmax is the count value that flags a two-byte long run: grp 4 gives 2^2 = 4, grp 6
        ' gives 1 and grp 1 gives 32.
        Dim repmax As Byte = CByte(2 ^ (6 - grp))


        ldisptt("colmod " & colmod)
        ldisptt("repmax " & repmax)

        FileGet(fn, j)      'pixels wide
        FileGet(fn, l)      'pixels high
        iwide = j
        ihigh = l

        ' End stops the whole application here, not just this decode.
        If grp < 1 Or grp > 6 Or j <= 0 Or l <= 0 Then
            FileClose(fn)
            lmsgbox("Unknown WCI header")
            End
        End If

        ' Entries 1 to l hold each line's offset and entry l+1 marks where line data stops, which
        ' is where the palette read begins.
        ReDim laddr(l + 1), laddrcont(l + 1)
        ldisptt("WCI wide" & j & " " & l)

        FileGet(fn, pstart)   'palette start
        ' Each 32-bit entry packs a coding type in its top two bits and a byte offset in the rest;
        ' for example, &H40000100 gives type 64 and offset 256.
        For k = 1 To l + 1
            FileGet(fn, laddr(k))  'how far to get to the next line set
            laddrcont(k) = laddr(k) \ 16777216 And 192
            laddr(k) = laddr(k) And 1073741823   'strip off the top two bits 
            If laddr(k) < 0 Then laddr(k) = laddr(k) + 16777216
        Next
        ' Palette entries are stored as blue, green, red triples from offset laddr(l+1) up to
        ' pstart, capped at 256 entries; dcount is incremented before each read because binary
        ' FileGet positions count from 1.
        dcount = laddr(l + 1)
        k = 0
        While dcount < pstart AndAlso k <= UBound(data)
            dcount = dcount + 1
            FileGet(fn, i, dcount)
            data(k).rgbBlue = i
            dcount = dcount + 1
            FileGet(fn, i, dcount)
            data(k).rgbGreen = i
            dcount = dcount + 1
            FileGet(fn, i, dcount)
            data(k).rgbRed = i
            k = k + 1
        End While
        ldisptt("palette size = " & k)

        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = ihigh
        ProgressBar1.Value = 0
        vcdib.SetNull()
        Dim dib1 As FIBITMAP
        ' A 24-bit FreeImage bitmap of j by l pixels receives every decoded line; rows are written
        ' at l - line because FreeImage scanline 0 is the bottom row.
        dib1 = FreeImage.Allocate(j, l, 24)
        If dib1.IsNull Then
            lmsgbox("Unable to allocate space for chart")
            End
        End If
        ' ldispwci of -1 matches no line, so the per-run trace calls stay silent; setting it to a
        ' line number from 1 to l traces that line's runs.
        Dim lcount As Integer, ldispwci As Integer = -1
        Dim line, nextadd, lcont, rlen, llornext As Integer
        Dim lnext, lxlenn, k1, rlenn, llo, lcont1, lcont2 As Integer
        Dim lastprog As Integer = -1


        For line = 1 To l
            ProgressBar1.Value = line
            ' DoEvents lets the progress bar repaint during long decodes.
            Application.DoEvents()
deco:
            lcount = 0
            ' Adding 1 turns the zero-based offset into the one-based position that FileGet
            ' expects.
            nextadd = laddr(line) + 1
            lcont = laddrcont(line)
            ' Type 64 is run-length data; its byte span runs to the next line whose offset is
            ' nonzero, or to entry l+1.
            If lcont = 64 Then    'run length encoding with long leading run
                lnext = line + 1
lnexta:
                If lnext >= l + 1 OrElse laddr(lnext) > 0 Then GoTo lnextb
                lnext = lnext + 1
                GoTo lnexta
lnextb:
                lxlen = laddr(lnext) - laddr(line)
                If lxlen < 0 Then GoTo lnextc
                lxlenn = min(lxlen, j)
                ' The read buffer holds at most one byte per pixel of width; runs that need more
                ' bytes are refilled from nextadd below.
                Dim tcom((lxlenn - 1)) As Byte
                FileGet(fn, tcom, nextadd)
                k1 = 0
                While lcount < j
                    If k1 > UBound(tcom) Then
                        ' lastprog allows one refill or restart per line; a second one on the same
                        ' line abandons the line, leaving its remaining pixels as allocated.
                        If line = lastprog Then GoTo lnextc
                        lastprog = line
                        FileGet(fn, tcom, nextadd)    'continue compressed structures from the following bytes
                        k1 = 0
                    End If
                    rlen = tcom(k1)
                    k1 = k1 + 1
                    nextadd = nextadd + 1
                    ' Bit 7 marks a long run, and the other bits give palette index and count;
                    ' with colmod 8, byte 43 gives index 5 and count 3, so 4 pixels, while byte
                    ' 171 has the same fields with bit 7 set.
                    llo = rlen \ 128
                    lcont1 = (rlen Mod 128) \ colmod
                    lcont2 = rlen Mod colmod
                    If line = ldispwci Then
                        ldisptt(lcount & "+" & rlen & ":" & lcont1 & " " & lcont2 & " cont " & llo)
                    End If
                    If llo = 0 Then    ' run length run
                        For k = 1 To lcont2 + 1
                            FreeImage.SetPixelColor(dib1, lcount, l - line, data(lcont1))
                            lcount = lcount + 1
                        Next
                    Else        'different contexts for following bytes
                        If k1 > UBound(tcom) Then
                            If line = lastprog Then GoTo lnextc
                            lastprog = line
                            FileGet(fn, tcom, nextadd)
                            k1 = 0
                        End If
                        rlenn = tcom(k1)
                        k1 = k1 + 1
                        nextadd = nextadd + 1
                        llornext = rlenn
                        ' When the count field equals repmax, the next two bytes form a 16-bit
                        ' count and the field is zeroed; otherwise field*256 plus one byte is
                        ' used, so with colmod 8, byte 171 followed by 16 gives 3*256+16 = 784,
                        ' drawing 785 pixels.
                        If lcont2 = repmax Then
                            If k1 > UBound(tcom) Then
                                If line = lastprog Then GoTo lnextc
                                lastprog = line
                                FileGet(fn, tcom, nextadd)
                                k1 = 0
                            End If
                            rlenn = tcom(k1)
                            k1 = k1 + 1
                            nextadd = nextadd + 1
                            llornext = llornext * 256 + rlenn
                            lcont2 = 0
                        End If
                        If line = ldispwci Then
                            ldisptt(lcount & "+" & rlenn & ":" & llornext)
                        End If
                        lcont2 = lcont2 * 256 + llornext
                        For rlen = 1 To lcont2 + 1
                            FreeImage.SetPixelColor(dib1, lcount, l - line, data(lcont1))
                            lcount = lcount + 1
                        Next
                        If line = ldispwci Then ldisptt(lcount & ":")
                    End If
                End While
                ' If the runs overshoot the width, the line is decoded again from its start, once,
                ' under the same lastprog guard.
                If lcount > j Then
                    If line = lastprog Then GoTo lnextc
                    lastprog = line
                    GoTo deco
                End If
lnextc:
            ElseIf lcont = 192 Then    'duplicate line
                If laddr(line) <= UBound(data) Then
                    For llo = 0 To j - 1
                        FreeImage.SetPixelColor(dib1, llo, l - line, data(laddr(line)))
                    Next
                End If
            ElseIf lcont = 0 Then
                lnext = line + 1
lnextad:             'find next start address
                If lnext >= l + 1 OrElse laddr(lnext) <> 0 Then GoTo lnextbd
                lnext = lnext + 1
                GoTo lnextad
lnextbd:
                lxlen = laddr(lnext) - laddr(line)
                If lxlen > 0 AndAlso lxlen <= LOF(fn) Then
                    Dim tcom((lxlen - 1)) As Byte
                    Dim dcom(j + 1000) As Byte
                    FileGet(fn, tcom, nextadd)
                    MelsaLix.DotZLibCompressor.NativeMethods.UncompressByteArray(dcom, j + 1000, tcom, lxlen)
                    n = j - 1
                    For lcount = 0 To n
                        FreeImage.SetPixelColor(dib1, lcount, l - line, data(dcom(lcount)))
                    Next
                End If
            Else
                ' Type 128 falls here and only reports the line's offset field.
                MsgBox("Unknown WCI structure " & laddr(line))
            End If
        Next

        FileClose(fn)
        ProgressBar1.Visible = False

        'change red to white for print purposes
        redcross(dib1, j, l)
        Return dib1
        Finally
            FileClose(fn)
        End Try
    End Function

    ''' <summary>
    ''' Converts a PDF to GeoTIFF with the external gdal_translate, lets the user pick a page when
    ''' GDAL writes several numbered files, then hands the chosen TIFF to gettif.
    ''' </summary>
    Private Sub getpdf(ByVal f As String)
        ' call gdaltranslate first
        Dim switch(20) As String


        If no_gdal() Then Exit Sub

        mapchanged = True    ' will need saving
        Dim a1 As String
        ' For example, chart.pdf becomes chart_.tif, and the numbered outputs cleared below are
        ' chart__1.tif to chart__10.tif.
        Dim tifn As String = Replace(f, Path.GetExtension(f), "_.tif", , , CompareMethod.Text) ' not going to push gdal_translate too far
        If File.Exists(tifn) Then Kill(tifn)

        'delete old translated images
        For k As Integer = 1 To 10
            mftif = Replace(tifn, ".tif", "_" & k & ".tif", , , CompareMethod.Text)
            If File.Exists(mftif) Then Kill(mftif)
        Next
        ' get GDAL_TRANSLATE to translate the pdf into a tif
        Dim b1 As String

        Cursor.Current = Cursors.WaitCursor
        disptt("Converting image")
        ' The DPI preference controls the raster size GDAL renders; -sds writes each PDF
        ' subdataset to its own numbered file.
        a1 = " --config GDAL_PDF_DPI " & prefpdfdpi & gdal_config() & Chr(34) & " -of GTiff -sds -co compress=lzw -co BIGTIFF=IF_SAFER  """ & f & """ """ & tifn & """"

        If layersoff <> "" Then a1 = " --config GDAL_PDF_LAYERS_OFF " & layersoff & a1

        ldisptt(prefgdal & a1)
        b1 = cmdshell(Chr(34) & prefgdal & Chr(34), a1)

        disptt(b1)

        ' Success is judged only by the progress text reaching 100 in gdal_translate's output;
        ' anything else stops the program.
        If InStr(b1, "..100", CompareMethod.Text) = 0 Then

            lmsgbox("GDAL Translate has not completed")
            End
        End If


        fext = "tif"
        mxftif = 0
        ' With no single output, numbered files are counted while they run consecutively from _1;
        ' mxftif ends as the last one found, and a page choice of 0 in Form50 cancels the load.
        If Not File.Exists(tifn) Then
            '' if file previously split pick up page number and amended tfn name
            For k As Integer = 1 To 10
                mftif = Replace(tifn, ".tif", "_" & k & ".tif", , , CompareMethod.Text)
                If Not (File.Exists(mftif)) Then Exit For
                mxftif = k
            Next

            If mxftif = 0 Then
                lmsgbox("No TIF file created from input by GDAL_TRANSLATE")
                End
            End If
            Form50.ShowDialog()
            If form50page = 0 Then Exit Sub
        End If
        ' mxftif is nonzero only after a split, and then the chosen page's file replaces the
        ' unnumbered name.
        If mxftif Then tifn = Replace(tifn, ".tif", "_" & form50page & ".tif", , , CompareMethod.Text)
        Cursor.Current = Cursors.Default

        gettif(tifn)

    End Sub

    ''' <summary>
    ''' Runs gdalinfo, derived from the gdal_translate path, on the TIFF and builds the calibration
    ''' from its report: datum, neatline, projection, then ground control points or the four image
    ''' corners.
    ''' </summary>
    Private Sub gettif(ByVal f As String)
        Dim args(20) As String

        Dim a1, pdata As String

        If no_gdal() Then Exit Sub
        ' procedure reads GDALINFO output after GDALTRANSLATE is used to convert a pdf to a tif

        ' we do need a coordinate system if it is missing

        p2ll.Initialize()


        p2p.Initialize()


        a1 = " --config GDAL_PDF_DPI " & prefpdfdpi & gdal_config() & Chr(34) & " """ & f & """"
        ldisptt(Replace(LCase(prefgdal), "gdal_translate", "gdalinfo", , , CompareMethod.Text) & a1)
        pdata = cmdshell(Chr(34) & Replace(LCase(prefgdal), "gdal_translate", "gdalinfo", , , CompareMethod.Text) & Chr(34), a1)
        If InStr(pdata, "ERROR", CompareMethod.Text) <> 0 Then
            disptt(pdata)
        End If
        ldisptt(pdata)

        ' Deleting line feeds and turning carriage returns into spaces leaves the whole report as
        ' one line for the InStr searches below.
        pdata = Replace(pdata, "^", "", , , CompareMethod.Text)
        pdata = Replace(pdata, vbLf, "", , , CompareMethod.Text)
        pdata = Replace(pdata, vbCr, " ", , , CompareMethod.Text)

        ' Slot nd+1 is a spare datum entry, seeded with WGS84, and grcount+1 a spare grid slot,
        ' for values read from the file.
        indati = nd + 1  ' to hold values read from file

        datums(indati) = datums(wgs84)
        grno = grcount + 1    ' need a spare slot in grid structure
        If grno > UBound(grids) Then
            lmsgbox("Too many grids for setup")
            End
        End If

        p2p = p2ll

        getprj(pdata)

        ' pdata is the header text for the gdalinfo output

        If datums(0).da <> 0 Then
            If datums(0).name = "xxx" Then
                indati = nd + 1
                datums(indati) = datums(0)
            ElseIf datums(0).dx <> 0 Then
                indati = nd + 1
                datums(indati) = datums(0)
            Else
                finddatum(datums(0).name, indati)
            End If
        Else
            indati = wgs84
        End If
        ldisptt("Indati " & indati & datums(indati).name)
        Dim npt As Integer, a As Integer, inpt As Integer

        npt = InStr(LCase(pdata), "neatline=polygon", CompareMethod.Text)
        Dim dta As String
        If npt <> 0 Then
            'process the neatline data
            '=POLYGON ((3000978 10016797,-7910635 10024982,-7957447 4014782,3044729 4006765,3000978 10016797))' as 'WKT'

            dta = Mid(pdata, npt + 19)
            inpt = InStr(dta, ")", CompareMethod.Text)
            dta = Mid(dta, 1, inpt - 1)
            ncvert = 0
            ' Each pass takes an x, y pair into cvlon and cvlat and keeps the remainder in
            ' args(3); the loop ends when text_parse returns 2.
            Do Until inpt = 2
                inpt = text_parse(dta, True, " ,", args)
                ncvert = ncvert + 1
                cvlon(ncvert) = Val(args(1))
                cvlat(ncvert) = Val(args(2))
                dta = args(3)
            Loop
        End If

        neatline()   'set up wgs data on neatline

        ' A grid type of zero or less is used directly as the grid code, while a positive type
        ' points p2p at the spare local grid slot.
        If grids(grno).grt <= 0 Then
            p2p.grid = grids(grno).grt
        Else
            p2p.grid = grno  ' this will be a local grid
        End If

        proj2tfw(pdata)

        fext = "tif"
        getidata(f, iwide, ihigh)

        ' -999999999 in x0 means no origin was found, and without GCP text there is nothing left
        ' to calibrate from.
        If p2p.x0 = -999999999 And InStr(pdata, "GCP", CompareMethod.Text) = 0 Then
            MsgBox("No coordinate information")
            Exit Sub
        End If

        ' gettifgcp resets jpts, so with no GCP entries it leaves jpts at 0 and the corner block
        ' below supplies the points.
        gettifgcp(pdata)   ' will reset to Anquet corners if projlib is found in pdf file

        If grids(grno).grt = 6 AndAlso Int(grids(grno).grtolat) = 46 Then
            p2p.grid = -9
        ElseIf (p2p.grid = 0 And Abs(p2p.y0) > 90) Then
            ' give a chance for vrt file etc
            If fext = "tif" Then
                formtfwmess = tifinfo(f)
            End If


            tfwtfw()

        Else
            grids(grno).grdatum = datums(indati)   ' to cover cases of projected output datum and undefined internal wgs84 for projected values
        End If
        If p2p.grid = -3 Then inproj = "mercator"
        p2p.datum = indati   ' had been wgs84 - gave problem in upto wgs calculation
        indatn = datums(indati).name
        ldisptt(indati & " " & indatn)
        ipath = f  ' for record in Mempad .mmp file 

        finddatum(indatn, indati)
        Dim pt As Integer
        ' Without GCPs, the neatline y values become image rows and the four image corners,
        ' clockwise from top left, become the calibration points; each is converted to latitude
        ' and longitude, then to the input datum's coordinates.
        If InStr(pdata, "GCP", CompareMethod.Text) = 0 Then
            For a = 1 To ncvert
                cverty(a) = ihigh - cverty(a)
            Next
            p2ll.grid = 0
            p2p.datum = indati
            jpts = 4

            pix(1) = 0
            piy(1) = 0
            pix(2) = iwide - 1
            piy(2) = 0
            pix(3) = iwide - 1
            piy(3) = ihigh - 1
            pix(4) = 0
            piy(4) = ihigh - 1
            For pt = 1 To jpts
                xy2ll(pix(pt), piy(pt), lat(pt), lon(pt), p2p)
                ldisptt("lat " & lat(pt) & " lon " & lon(pt))
                wgs2x(datums(p2p.datum), lat(pt), lon(pt), 0)
                plat(pt) = p2pn
                plon(pt) = p2pe


            Next
        End If

        ' Points 1 to 4 are copied into slots 101 to 104.
        For pt = 1 To 4
            pix(100 + pt) = pix(pt)
            piy(100 + pt) = piy(pt)
            lat(100 + pt) = lat(pt)
            lon(100 + pt) = lon(pt)
        Next pt

        ' An .ntl file beside the image replaces the neatline, one latitude, longitude pair per
        ' line; with a positive grid each pair is converted to grid coordinates through d1 and d2.
        If File.Exists(fstem & "\" & fname & ".ntl") Then
            ' there is a ntl file of neatline points, for these to work this needs to be reentrant
            Dim fnum As Integer = FreeFile()
            FileOpen(fnum, fstem & "\" & fname & ".ntl", OpenMode.Input, OpenAccess.Default, -1)
            Try
            ncvert = 0
            Do Until EOF(fnum)
                pdata = LineInput(fnum)
                npt = text_parse(pdata, True, " ,", args)
                ncvert = ncvert + 1
                cvlat(ncvert) = Val(args(1))
                cvlon(ncvert) = Val(args(2))
                If p2p.grid > 0 Then
                    Call ll2g(grids(p2p.grid), cvlat(ncvert), cvlon(ncvert), d1, d2, True)
                    cvlat(ncvert) = d1
                    cvlon(ncvert) = d2
                End If
            Loop

            Finally
                FileClose(fnum)
            End Try
        End If
        ' if we put a coordinate to the image set the lattice parameters
        ' to keep the numbers from getting out of hand.
        ' ll using 4 decimal places is sufficient to index the index sheets 

        mapchanged = True   ' map has been  loaded but may not have been changed before exit


    End Sub

    ''' <summary>
    ''' Collects every GCP[ entry in the gdalinfo text, up to 91, as pixel, line, longitude and
    ''' latitude; plat and plon get the same geographic values.
    ''' </summary>
    Private Sub gettifgcp(ByVal prjdata As String)
        Dim npt As Integer, apt As String, args(20) As String
        ' adaptation of procsec
        jpts = 0

        npt = InStr(1, prjdata, "GCP[", CompareMethod.Text)
        Do While npt <> 0 And jpts <= 90
            apt = Mid(prjdata, npt)
            ' After splitting on the bracket and comma delimiters, args 2 and 3 are pixel and
            ' line, args 5 is x and args 6 is y, stored as longitude and latitude.
            text_parse(apt, False, "(,)(,)", args)
            jpts = jpts + 1
            pix(jpts) = Val(args(2))
            piy(jpts) = Val(args(3))
            lat(jpts) = Val(args(6))
            lon(jpts) = Val(args(5))
            plat(jpts) = lat(jpts)
            plon(jpts) = lon(jpts)
            npt = InStr(npt + 1, prjdata, "GCP[", CompareMethod.Text)  ' look for more control points
        Loop


    End Sub

    ''' <summary>
    ''' Reads a key = value calibration file, which gives the image name, datum, projection, size
    ''' and numbered calibration points, and sets the input datum and image path from it.
    ''' </summary>
    Private Sub getwcd(ByVal gfile As String)
        ' part of project maps data from WebCalibrator Project (wcp)
        ' the wcd file contains the geo corrections and a list of images
        Dim fnum As Integer
        Dim r As String, imgfile As String

        Dim args(20) As String, ipnt As Integer

        imgfile = ""
        indatn = "WGS 84"


        w1 = 0
        jpts = 0

        'Open web project file
        fnum = FreeFile()

        FileOpen(fnum, gfile, OpenMode.Input, OpenAccess.Default, -1)
        r = ""
        Dim feof As Boolean = False
        Do While Not feof
            ' Each line is lowercased before parsing; the key lands in args(1) and its value in
            ' args(4).
            text_parse(LCase(Trim(getline(r, fnum, feof))), True, " = ", args)
            If args(1) = "file" Then
                imgfile = args(4)
                disptt("filename =" & imgfile)
            End If
            If args(1) = "datum" Then
                indatn = args(4)
            End If
            If args(1) = "height" Then
                ihigh = Val(args(4))
            End If
            If args(1) = "width" Then
                iwide = Val(args(4))
            End If

            ' Keys such as lat3, lon3, x3 and y3 fill index 3 of each point array; jpts becomes
            ' the highest index seen, so gaps in the numbering still count.
            If Strings.Left(args(1), 3) = "lat" Then
                ipnt = Val(Mid(args(1), 4))
                jpts = max(jpts, ipnt)
                lat(ipnt) = Val(args(4))
            End If
            If Strings.Left(args(1), 3) = "lon" Then
                ipnt = Val(Mid(args(1), 4))
                jpts = max(jpts, ipnt)
                lon(ipnt) = Val(args(4))
            End If
            If Strings.Left(args(1), 1) = "x" Then
                ipnt = Val(Mid(args(1), 2))
                jpts = max(jpts, ipnt)
                pix(ipnt) = Val(args(4))
            End If
            If Strings.Left(args(1), 1) = "y" Then
                ipnt = Val(Mid(args(1), 2))
                jpts = max(jpts, ipnt)
                piy(ipnt) = Val(args(4))
            End If
            If args(1) = "projection" Then
                inproj = args(4)
            End If
        Loop

        FileClose(fnum)
        ' Anquet corner handling is turned off unless exactly four points were read.
        If jpts <> 4 Then
            anquet_corners = False
        End If

        ' Values were lowercased above, but Option Compare Text makes this test ignore case, so
        ' wgs84 is also matched.
        If indatn = "WGS84" Then
            indatn = "WGS 84"
        End If

        finddatum(indatn, indati)


        p2p.grid = 0  ' need local grids
        p2p.datum = indati
        p2ll.datum = indati
        ' The image path joins the project folder with the file name as read, in lowercase.
        ipath = fstem & "\" & imgfile
        disptt("Map has " & jpts & " calibration points")

    End Sub
End Class
