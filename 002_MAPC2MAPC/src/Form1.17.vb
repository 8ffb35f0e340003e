Option Compare Text
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO.Path
Imports System.Math
Imports FreeImageAPI
Imports System.Runtime.InteropServices
Imports System.Data.SQLite
Imports Ionic.Zip
Imports System.Data.Linq
Imports BitMiracle.LibTiff.NET

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ' ****************************************************************************************
    '
    '   FUNCTIONS TO IMPORT AND EXPORT KAP
    '
    ' ****************************************************************************************


    Private Sub getkapc(ByVal gfile As String)
        ' Reads a chart file at fixed byte offsets: 128 RGB triplets from offset 672, width and
        ' height from offset 390 followed by a length-prefixed datum name, and four corner records
        ' from offset 7840. It then allocates an 8-bit FreeImage bitmap with that palette and
        ' hands it to kapc_dec to fill in the pixels.
        Dim bprj(20) As String
        Dim cpal((2 ^ 8)) As RGBQUAD
        Dim irnd As Random
        Dim ippos As Integer
        Dim ipspos As Integer
        Dim iwpos As Integer
        Dim itpos As Integer
        Dim rdib As FIBITMAP
        Dim i, j As Integer
        Dim tval As Integer
        Dim tcol As Byte
        Dim pj As String
        Dim llata(), llona() As Byte
        irnd = New Random()
        ' These offsets count from zero; each Seek adds one because VB file positions start at 1.
        ippos = 390
        ipspos = 672
        iwpos = 7840
        disptt("Map name is " & fname)
        indatn = "WGS 84"
        indati = wgs84
        p2p.grid = 0 : p2p.datum = indati
        vcdib.SetNull()
        w1 = 0
        jpts = 0
        ncvert = 0
        ' The limits start at opposite extremes so that the first coordinate compared replaces
        ' both bounds.
        minlata = 999999999.0  'init lat/lon limits for display
        minlona = 999999999.0
        maxlata = -999999999.0
        maxlona = -999999999.0
        '
        i = FreeFile() 		'open the file
        FileOpen(i, gfile, OpenMode.Binary, OpenAccess.Read)
        Seek(i, ipspos + 1)	'get the colors
        ReDim llata(2)
        ' Palette slots 1 to 128 are filled from three-byte red, green, blue entries; llata holds
        ' three bytes, so each FileGet consumes one entry, and slot 0 keeps its default.
        For j = 1 To 2 ^ 7
            FileGet(i, llata)
            cpal(j).rgbRed = llata(0)
            cpal(j).rgbGreen = llata(1)
            cpal(j).rgbBlue = llata(2)
            cpal(j).rgbReserved = 255
        Next j
        ' Slot 1 is overwritten with white after the read, and it is also the background colour
        ' passed to AllocateEx below.
        cpal(1).rgbRed = 255            '@@5
        cpal(1).rgbBlue = 255
        cpal(1).rgbGreen = 255
        jpts = 4
        Seek(i, ippos + 1)
        FileGet(i, iwide)
        FileGet(i, ihigh)
        ' Twelve bytes between the dimensions and the datum name are skipped.
        Seek(i, Seek(i) + 12)       'skip reserved fields
        Dim bb As Byte
        FileGet(i, bb)	'pad string here to avoid bug in BASIC
        ' Filling the string with bb placeholder characters sizes the following read to the length
        ' given by the byte just read.
        indatn = StrDup(bb, "*")
        FileGet(i, indatn, , False)
        ' The name read from the file replaces the WGS 84 default set above before it is looked
        ' up.
        finddatum(indatn, indati)
        Seek(i, iwpos + 1)
        Dim lval As Integer
        ' Each corner record holds x and y, each followed by four skipped bytes, then the latitude
        ' and longitude stored in lat(j) and lon(j); jpts was set to 4 to match.
        For j = 1 To 4        'get 4 corners of chart
            FileGet(i, lval)
            pix(j) = lval
            Seek(i, Seek(i) + 4)
            FileGet(i, lval)
            piy(j) = lval
            Seek(i, Seek(i) + 4)
            FileGet(i, lat(j))
            FileGet(i, lon(j))
        Next j
        
        Dim str As String
        FileGet(i, bb)	'pad string here to avoid bug in BASIC
        str = StrDup(bb, "*")
        FileGet(i, str, , False)
        FileClose(i)
        '
        cpal(255).rgbRed = 255 : cpal(255).rgbGreen = 0 : cpal(255).rgbBlue = 0 : cpal(255).rgbReserved = 255
        ' Index 254 takes the preferred transparency colour with alpha 0.
        cpal(254) = preftransrgb : cpal(254).rgbReserved = 0
        '
        fidib = FreeImage.AllocateEx(iwide, ihigh, 8, cpal(1), FREE_IMAGE_COLOR_OPTIONS.FICO_DEFAULT, cpal)
        ' If allocation fails, the message is shown and End stops the whole program, not just this
        ' import.
        If fidib.IsNull = True Then
            lmsgbox("Unable to allocate memory for kap image " & iwide & " x " & ihigh)
            End
        End If
        kapc_dec(gfile, fidib)
        '
        ipath = gfile
        mapchanged = True
        '
        disptt("Map has " & jpts & " calibration points")
        '
    End Sub
    '
    ' ****************************************************************************************
    '
    '   DECODE THE Bitmap
    '
    ' ****************************************************************************************
    '
    Private Sub kapc_dec(ByVal gfile As String, ByVal rdib As FIBITMAP)
        ' Decodes the run-length raster into rdib row by row, seeking first to the row data, then
        ' reading a variable-length row number and colour runs for each row, with the progress bar
        ' advanced per row.
        Dim pdib As FIBITMAP
        Dim pr As Integer
        Dim cr As Byte
        Dim tcol As Byte
        Dim i, j, k, l, r, m, t, ft As Integer
        Dim i80 As Integer
        Dim rrmin, rcmin, rcmax As Integer
        Dim rndxy As Random
        Dim rx, ry As Integer
        Dim rspot As Double
        Dim dcolor As RGBQUAD
        '
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = ihigh
        '
        i = FreeFile() 		'open the file
        FileOpen(i, gfile, OpenMode.Binary, OpenAccess.Read)
        ' The last four bytes give the offset of the row index table, whose first entry is the
        ' offset of the first row; the seek lands two bytes before that row, since Seek counts
        ' from 1.
        ft = sysfunctions.gettlong(i, LOF(i) - 4, "MM")
        ft = sysfunctions.gettlong(i, ft, "MM")
        Seek(i, ft - 1)
        '
        ' initialize get_byte
        '
        gbpos = 0 : gblpos = 0
        k = -1
        ReDim gbline(0 To 255)
        FileGet(i, gbline)
        '
        ' begin actual decode
        '
        t = 0
        ' The two bytes before the first row are read, and the second is kept as the bits per
        ' pixel.
        cr = get_byte(i)
        cr = get_byte(i)
        '
        i80 = 2 ^ (7 - cr)
        ' k stays -1 until the first row number is read, so the bound starts at ihigh - 2 and then
        ' becomes ihigh - 1 + k; with rows numbered from 1, the loop ends once row ihigh has been
        ' decoded.
        Do While j < (ihigh - (1 - k))
            ProgressBar1.Value = j
            Application.DoEvents()
            rrmin = 0
            cr = get_byte(i)
            ' Row numbers take seven bits per byte, most significant first, with the high bit set
            ' on every byte but the last; 0x81 0x05 gives 1*128 + 5 = 133.
            j = cr Mod 128
            Do While cr > 127
                j = j * 128
                cr = get_byte(i)
                j = j + (cr Mod 128)
            Loop
            '
            If k = -1 Then          'first row number, save as base
                k = j
            End If
            ' FreeImage rows run bottom-up, so the first row number maps to line ihigh - 1; with
            ' ihigh = 100 and k = 1, row 1 goes to l = 99 and row 100 to l = 0.
            l = ihigh - 1 - (j - k)    'dibrows start from bottom 
            Do While rrmin < iwide
                cr = get_byte(i)
                Dim br = cr Mod 128 'needs this redim or screws up cr
                tcol = br \ i80
                rcmin = br Mod i80
                Do While cr > 127
                    rcmin = rcmin * 128
                    cr = get_byte(i)
                    rcmin = rcmin + (cr Mod 128)
                Loop
                ' The stored length is one less than the run; rrmin advances by the incremented
                ' value, and the row ends once rrmin reaches iwide.
                rcmin = rcmin + 1
                For r = rrmin To rrmin + rcmin
                    If l >= 0 Then 'ignore glitch at bottom chop
                        FreeImage.SetPixelIndex(rdib, r, l, tcol)
                    End If
                Next r
                rrmin = rrmin + rcmin
            Loop 'rrmin < iwide

            ' Except after the last row, one more byte is consumed so that the next read starts at
            ' a row number.
            If (j < ihigh) Then cr = get_byte(i) 'sync eol to slightly different variant
        Loop 'j<ihigh
        FileClose(i)
        '
        ProgressBar1.Visible = False
        '
        If regok = False Then
            rndxy = New Random()
            For rspot = 1 To (iwide * ihigh) / 4000
                rx = rndxy.Next(0, iwide - 1)
                ry = rndxy.Next(0, ihigh - 1)
                For rrmin = rx - 2 To rx + 2
                    For t = ry - 10 To ry + 10
                        If rrmin >= 0 And rrmin < iwide And t >= 0 And t < ihigh Then cr = FreeImage.SetPixelIndex(fidib, rrmin, t, 255)
                    Next t
                Next rrmin
                For rrmin = rx - 10 To rx + 10
                    For t = ry - 2 To ry + 2
                        If rrmin >= 0 And rrmin < iwide And t >= 0 And t < ihigh Then cr = FreeImage.SetPixelIndex(fidib, rrmin, t, 255)
                    Next t
                Next rrmin
            Next rspot
        End If

    End Sub

    Private Sub putkap(ByVal gfile As String)
        ' Writes a KAP chart in several steps: it builds a palette and decides whether the image
        ' must be warped to a plain grid. It then writes the text header with REF, PLY and
        ' transform records, passes the raster to the run-length encoder on the same path, and
        ' lastly writes a matching .bsb file.
        Dim rbpp As Integer
        Dim rone As Integer
        Dim rgstr As String
        Dim i, j As Integer
        Dim xitop As Byte
        Dim rdclr As Integer
        Dim rofs As Integer
        Dim pdate As String
        Dim uhigh As Integer
        Dim uvers As String
        Dim uresponse As String
        Dim dcolor(256) As RGBQUAD
        Dim ix, iy As Integer
        Dim tdib, tpdib, fdib As FIBITMAP
        Dim wofile As String
        Dim ofile As Integer
        Dim preclng As Double
        Dim rlon, rlat As Double
        Dim errcalc As Boolean
        Dim wkstr(49) As Double
        Dim wkpts(49) As Double
        Dim wkipx(49) As Integer
        Dim wkipy(49) As Integer
        Dim kseq As Integer
        Dim twp As geofunctions.world
        Dim rstr As String
        Dim ralx, raly As Double
        Dim dytsw As Boolean
        Dim glat, glon As Double
        Dim dpm As Integer
        Dim rtmp1 As Double
        Dim kntitle As String
        '
        '

        disptt("Creating KAP")
        '
        pdate = Trim(lformat(d3, "######0.0000"))        'KAP date
        '
        If prefkappal = True Then
            getkappal(dcolor)	'standard pic palette
            prefkapcols = 7
        Else
            disptt("Rebuilding palette - please wait")
            tdib = rescale24(fidib, 2048, 2048, 0)	'big bitmap, fast quantization
            fdib = FreeImage.ColorQuantizeEx(tdib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, prefkapcols, 0, dcolor)
            pixpal = New Palette(fdib)
            dcolor = pixpal.AsArray()
            freeimage_unload(tdib)
            freeimage_unload(fdib)
        End If
        '
        dytsw = False : If p2p.rubber = True Then dytsw = True
        If p2p.grid <> -3 Then dytsw = True
        If p2p.tf1 = 0 Or p2p.tf4 = 0 Then
            dytsw = True
        Else
            If Abs(p2p.tf2 / p2p.tf4) > 0.000001 Then dytsw = True
            If Abs(p2p.tf3 / p2p.tf1) > 0.000001 Then dytsw = True
        End If
        lose_undo()
        make3134()
        If dytsw Or KAPPLY Then       'huge subtraction, clean up
            ' On the warp path, the cut line comes from points 104 and 101 to 103, and the image
            ' is recalculated to grid -3 on WGS 84; xitop, 1 here and 2 otherwise, goes to the
            ' encoder.
            ncvert = 4
            cvlat(1) = lat(104)
            cvlon(1) = lon(104)
            For i = 1 To 3
                cvlat(i + 1) = lat(100 + i)
                cvlon(i + 1) = lon(100 + i)
            Next i
            ma = p2p
            mb.grid = -3
            finddatum("WGS 84", mb.datum)
            warp_calc()
            xitop = 1
        Else                             'use previous trans
            ' Without a warp, the current transform and size are copied to p2pw, highw and widew,
            ' which everything below reads.
            p2pw = p2p
            highw = ihigh : widew = iwide : xitop = 2
        End If
        '
        rdclr = prefkapcols      'colors
        ' The longitude at the left edge, mid-height, rounded to one decimal, becomes the PP and
        ' P2 projection value.
        xy2ll(0, ihigh / 2.0, rlon, rlat, p2pw)     'll from xy
        uresponse = Trim(lformat(rlon, "##0.0")) 'init projection phase ref
        '
        '   if chart seems 2nd-order polynomial, write WPX thru PH record
        '
        If polykap = True Then    '2nd order
            ' The transform is sampled on a 7 x 7 grid at sixths of the width and height, giving
            ' points 1 to 49. jpts is set to 49 only for the fit and then restored, and twp's
            ' coefficients later feed the WPX/2 to PWY/2 records.
            twp.Initialize()
            twp.grid = -6
            '
            kseq = 0
            For i = 0 To 6
                For j = 0 To 6
                    kseq = kseq + 1
                    wkipx(kseq) = i * (widew - 1) / 6
                    wkipy(kseq) = j * (highw - 1) / 6
                    xy2ll(wkipx(kseq), wkipy(kseq), wkstr(kseq), wkpts(kseq), p2pw)
                Next j
            Next i
            rone = jpts
            jpts = 49
            twp.Initialize()
            twp.grid = -6
            fit(wkstr, wkpts, wkipx, wkipy, twp, "K", jpts) 'fit poly reverse
            For i = 1 To 49
                xy2g(wkipx(i), wkipy(i), rlon, rlat, twp)
                g2xy(wkstr(i), wkpts(i), rlat, rlon, twp)
            Next 'i
            jpts = rone
        End If
        '
        '
        ofile = FreeFile()        'write the control KAP extension file
        If prefkapucase = True Then
            ' Only the file name is upper-cased: the folders keep their case where file names are
            ' case-sensitive.
            Dim kapdirlen As Integer = InStrRev(Replace(gfile, "/", "\"), "\")
            gfile = Microsoft.VisualBasic.Left(gfile, kapdirlen) & UCase(Mid(gfile, kapdirlen + 1)) : KAPname = UCase(KAPname)
        End If
        '
        FileOpen(ofile, gfile, OpenMode.Output)
        PrintLine(ofile, "! CREATED BY MAPC2MAPC " & progver & " " & CStr(Now))
        ' Text before the first ^ is skipped because the loop starts at index 1, so "x^a^b" writes
        ' "!a" and "!b".
        If chart_comments <> "" Then
            Dim vstrs() As String
            Dim vsbound As Integer
            vstrs = Split(chart_comments, "^", , CompareMethod.Text)
            vsbound = UBound(vstrs)
            For i = 1 To vsbound
                PrintLine(ofile, "!" & vstrs(i))
            Next i
        End If
        PrintLine(ofile, "VER/3.0")
        'Place appropriate Missing chart comment hooks below
        PrintLine(ofile, "BSB/NA=" & KAPname & ",NU=" & KAPid & ",RA=" & CStr(widew) & "," & CStr(highw) & ",DU=254")
        'Place appropriate chart edition and date-of-edition values below.
        PrintLine(ofile, "CED/SE=" & kaps(2) & ",RE=01,ED=" & kaps(3))
        PrintLine(ofile, "KNP/SC=" & KAPscale & ",GD=WGS84,PR=MERCATOR,PP=" & uresponse & ",SK=0.0")
        PrintLine(ofile, "    TA=90.0000000,UN=" & kaps(0) & ",SD=" & kaps(1) & ",DX=" & CStr(pdate) & ",DY=" & CStr(pdate))
        'New lines needed here for pseudo-standard KAP format
        PrintLine(ofile, "KNQ/EC=RF,GD=NARC,VC=UNKNOWN,SC=MLLW,PC=MC,P1=UNKNOWN,P2=" & CStr(uresponse))
        PrintLine(ofile, "    P3=NOT_APPLICABLE,P4=NOT_APPLICABLE,GC=MI,RM=POLYNOMIAL")
        PrintLine(ofile, "OST/1")
        ' IFM gives the bits per pixel for a count of 2^n - 1 colours, so 127 gives 7; any other
        ' count leaves uhigh at 0.
        If rdclr = 3 Then uhigh = 2
        If rdclr = 7 Then uhigh = 3
        If rdclr = 15 Then uhigh = 4
        If rdclr = 31 Then uhigh = 5
        If rdclr = 63 Then uhigh = 6
        If rdclr = 127 Then uhigh = 7
        PrintLine(ofile, "IFM/" & CStr(uhigh))
        ' RGB records number colours from 1 while dcolor is zero-based, so record j holds dcolor(j
        ' - 1).
        For j = 1 To rdclr
            PrintLine(ofile, "RGB/" & CStr(j) & "," & CStr(dcolor(j - 1).rgbRed) & "," & CStr(dcolor(j - 1).rgbGreen) & "," & CStr(dcolor(j - 1).rgbBlue))
        Next j
        If daydskngt = True Then
            Dim preffrac As Single
            ' Dusk and night scale each channel by 0.5 and 0.3, so red 200 becomes 100 and 60.
            For j = 1 To 3
                If j = 1 Then
                    rgstr = "DAY/" : preffrac = 1.0
                Else
                    If j = 2 Then
                        rgstr = "DSK/" : preffrac = 0.5
                    Else
                        rgstr = "NGT/" : preffrac = 0.3
                    End If
                End If
                For i = 1 To rdclr
                    PrintLine(ofile, rgstr & CStr(i) & "," & CStr(CInt(dcolor(i - 1).rgbRed * preffrac)) & "," & CStr(CInt(dcolor(i - 1).rgbGreen * preffrac)) & "," & CStr(CInt(dcolor(i - 1).rgbBlue * preffrac)))
                Next i
            Next j
        End If
        '
        '
        If LCase(KAPzbase) = "n" Or LCase(KAPzbase) = "r" Then
            rofs = 1
        Else
            rofs = 0
        End If
        rone = 0
        ' Three points down each of the left and right columns give six REF records; highw = 1000
        ' steps iy by 499 through 0, 499 and 998.
        For ix = 0 To widew - 1 Step widew - 1
            For iy = 0 To highw - 1 Step (highw - 2) / 2.0
                xy2ll(ix, iy, rlon, rlat, p2pw)
                rone = rone + 1
                PrintLine(ofile, "REF/" & CStr(rone) & "," & CStr(ix + rofs) & "," & CStr(iy + rofs) & "," & Trim(lstr(rlon)) & "," & Trim(lstr(unaleut(rlat))))
            Next iy
        Next ix
        '
        '
        If ncvert <> 0 Then
            For i = 1 To ncvert
                PrintLine(ofile, "PLY/" & CStr(i) & "," & Trim(lstr(cvlat(i))) & "," & Trim(lstr(cvlon(i))))
            Next i
        Else
            rone = 0
            ix = 0 : iy = highw - 1
            xy2ll(ix, iy, rlon, rlat, p2pw)       'two top corners
            rone = rone + 1
            PrintLine(ofile, "PLY/" & CStr(rone) & "," & Trim(lstr(rlon)) & "," & Trim(lstr(rlat)))
            '
            iy = 0
            xy2ll(ix, iy, rlon, rlat, p2pw)
            preclng = rlon : glat = rlat
            rone = rone + 1
            PrintLine(ofile, "PLY/" & CStr(rone) & "," & Trim(lstr(rlon)) & "," & Trim(lstr(rlat)))
            '
            ix = widew - 1
            xy2ll(ix, iy, rlon, rlat, p2pw)
            ralx = rlon : raly = rlat
            rone = rone + 1
            PrintLine(ofile, "PLY/" & CStr(rone) & "," & Trim(lstr(rlon)) & "," & Trim(lstr(rlat)))
            iy = highw - 1
            xy2ll(ix, iy, rlon, rlat, p2pw)
            rone = rone + 1
            PrintLine(ofile, "PLY/" & CStr(rone) & "," & Trim(lstr(rlon)) & "," & Trim(lstr(rlat)))
        End If
        '
        PrintLine(ofile, "DTM/0.0,0.0")
        PrintLine(ofile, "CPH/0.0")        'no phase--check here: should match PP above
        ix = 0 : iy = 0
        ' The linear records use the opposite corners (0, 0) and (widew-1, highw-1), replacing the
        ' values saved for PLY.
        xy2ll(ix, iy, preclng, glat, p2pw)            'TL X and Y
        ix = widew - 1 : iy = highw - 1
        xy2ll(ix, iy, ralx, raly, p2pw)             'BR X and Y
        '
        '
        rlon = (widew - 1) / (raly - glat)   'calc KAP xy->ll
        rlat = (highw - 1) / (ralx - preclng)
        ' First-order records go out only when the longitudes differ by under 0.6 and no
        ' polynomial was fitted; Replace lower-cases the exponent letters.
        If Abs(preclng - ralx) < 0.6 And polykap = False Then      'no bad wrap 
            PrintLine(ofile, Replace("WPX/1," & lstr(-glat * rlon) & "," & lstr((rlon)) & ",0.0", "E", "e"))
            PrintLine(ofile, Replace("WPY/1," & lstr(-preclng * rlat) & ",0.0," & lstr((rlat)), "E", "e"))
            PrintLine(ofile, Replace("PWX/1," & lstr(glat) & "," & lstr((raly - glat) / (widew - 1)) & ",0.0", "E", "e"))
            PrintLine(ofile, Replace("PWY/1," & lstr(preclng) & ",0.0," & lstr((ralx - preclng) / (highw - 1)), "E", "e"))
        End If
        If polykap = True Then
            ' Only selected fitted coefficients are written, and every other term is written as
            ' 0.0.
            PrintLine(ofile, Replace("WPX/2," & lstr(twp.coeffs(3, 1)) & "," & lstr(twp.coeffs(3, 2)) & ",0.0,0.0,0.0,0.0", "E", "e"))
            PrintLine(ofile, Replace("WPY/2," & lstr(twp.coeffs(4, 1)) & ",0.0," & lstr(twp.coeffs(4, 3)) & ",0.0,0.0," & lstr(twp.coeffs(4, 6)), "E", "e"))
            PrintLine(ofile, Replace("PWX/2," & lstr(twp.coeffs(1, 1)) & "," & lstr(twp.coeffs(1, 2)) & ",0.0,0.0,0.0,0.0", "E", "e"))
            PrintLine(ofile, Replace("PWY/2," & lstr(twp.coeffs(2, 1)) & ",0.0," & lstr(twp.coeffs(2, 3)) & ",0.0,0.0," & lstr(twp.coeffs(2, 6)), "E", "e"))
        End If
        PrintLine(ofile, "!  ")
        FileClose(ofile)
        '
        '
        ' Write out the image
        '
        If prefdither = True Then
            ' The encoder gets the same path after the header file is closed, together with the
            ' colour count, palette and xitop.
            rle_enc(gfile, rdclr, dcolor, xitop)
        Else
            rle_enc_nodither(gfile, rdclr, dcolor, xitop)
        End If
        '
        ofile = FreeFile()     'write the control KAP extension file
        ' The .bsb file sits beside the KAP with the same base name, and prefkapucase upper-cases
        ' its whole file name; K01 always names the KAP in upper case.
        wofile = GetDirectoryName(gfile) & "\" & GetFileNameWithoutExtension(gfile) & ".bsb"
        If prefkapucase = True Then
            wofile = GetDirectoryName(gfile) & "\" & UCase(GetFileName(wofile))
        End If
        FileOpen(ofile, wofile, OpenMode.Output)
        PrintLine(ofile, "CRR/CREATED BY MAPC2MAPC " & progver & " " & CStr(Now))
        PrintLine(ofile, "VER/3.0")
        'Place appropriate Missing chart comment hooks below
        PrintLine(ofile, "CHT/NA=" & KAPname & ",NU=" & KAPid)
        'Place appropriate chart edition and date-of-edition values below.
        PrintLine(ofile, "CED/SE=01,RE=01,ED=" & kaps(3))
        'Place appropriate NTM bulletin date and number but
        PrintLine(ofile, "K01/NA=" & KAPname & ",NU=" & KAPid & ",TY=BASE,FN=" & UCase(GetFileName(gfile)))
        FileClose(ofile)
        '
        '
        cpath = gfile
        disptt("Done KAP")
    End Sub


End Class
