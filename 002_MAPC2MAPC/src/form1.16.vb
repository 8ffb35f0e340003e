Option Compare Text
Imports Ionic.Zip

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
#Region "Load KAP"

    ''' <summary>
    ''' Reads a KAP chart in two passes: the first pass reads the text header as lines, filling
    ''' size, palette, projection, calibration points, border polygon and polynomial coefficients.
    ''' Then, after grid setup, rle_dec reopens the file in binary to unpack the raster into a newly
    ''' allocated 8-bit FreeImage bitmap.
    ''' </summary>
    Private Sub getkap(ByVal gfile As String)

        Dim bline, comline As String
        Dim ldum As Boolean
        Dim iftype, i, j, k, m, jpc As Integer


        Dim tlat, tlon As Double
        Dim mypw As New geofunctions.world
        Dim dfname As String
        Dim unlock_flag As Boolean
        Dim packet(20) As String
        Dim ln As String
        Dim fihand As Integer
        Dim pal(256) As FreeImageAPI.RGBQUAD
        Dim rn As New System.Random()
        Dim plat1, plon1 As Double

        ' The file's first byte is read as a one-character string; if it is already the 0x1A
        ' marker there is no text header to parse, and the file goes to getkapc instead.
        fihand = FreeFile()
        FileOpen(fihand, gfile, OpenMode.Binary, OpenAccess.Read)
        ln = "x"
        FileGet(fihand, ln, , False)
        FileClose(fihand)
        If ln = Chr(26) Then
            getkapc(gfile)
            Exit Sub
        End If

        disptt("Map name is " & fname)

        indatn = "WGS 84"
        vcdib.SetNull()
        plon1 = 0
        plat1 = 0

        ' Counters and bounds are reset before parsing; the min/max pairs start at opposite
        ' extremes so that the first real value replaces both.
        w1 = 0
        jpts = 0
        ncvert = 0
        minlata = 999999999
        minlona = 999999999
        maxlata = -999999999
        maxlona = -999999999

        fihand = FreeFile()
        FileOpen(fihand, gfile, OpenMode.Input)
        dfname = ""

        ldum = False
        unlock_flag = False

        mypw.Initialize

        ' This grid value is set on the local world before its coefficients are filled; only the
        ' wpx/wpy/pwx/pwy branches and the later xy2g/g2xy calls use this object.
        mypw.grid = -6

        Dim eof_flag As Boolean = False
        bline = LCase(RTrim(getline(dfname, fihand, ldum)))

        ' Index 0 gets the preferred transparent colour with reserved 0; rgb records set reserved
        ' 255 on the entries they define.
        pal(0).rgbRed = preftransrgb.rgbRed
        pal(0).rgbGreen = preftransrgb.rgbGreen
        pal(0).rgbBlue = preftransrgb.rgbBlue
        pal(0).rgbReserved = 0
        ' When KAPzbase is n or w, ref pixel coordinates are shifted down by one, e.g. a ref at
        ' pixel 100,50 is stored as 99,49.
        If LCase(KAPzbase) = "n" Or LCase(KAPzbase) = "w" Then
            jpc = 1
        Else
            jpc = 0
        End If
        ' Each pass holds one logical header record in comline while bline already holds the next
        ' physical line, so a record can absorb following continuation lines before it is
        ' processed.
        Do

            comline = bline

            ' A 0x1A in the current line means the header ends early, so the loop stops after
            ' handling this record.
            If InStr(bline, Chr(26), CompareMethod.Text) <> 0 Then
                disptt("short eog")
                ldum = True
            End If
            eof_flag = ldum
            If Not ldum Then bline = LCase(RTrim(getline(dfname, fihand, ldum)))
            If InStr(bline, Chr(26), CompareMethod.Text) <> 0 Then
                eof_flag = True
                Exit Do
            End If

            ' Lines starting with four spaces continue the previous record and are joined to it
            ' with a comma, so their fields parse like the first line's.
            Do
                If Microsoft.VisualBasic.Left(bline, 4) <> Space(4) Then Exit Do

                comline = comline & "," & LTrim(bline)
                bline = LCase(RTrim(getline(dfname, fihand, ldum)))
                If InStr(bline, Chr(26), CompareMethod.Text) <> 0 Then
                    eof_flag = True
                    Exit Do
                End If
            Loop
            ' Reaching the 0x1A marker ends header parsing without handling the record gathered in
            ' comline.
            If InStr(bline, Chr(26), CompareMethod.Text) <> 0 Then Exit Do

            ' Record tags are matched on the first three characters of the lowercased line; fields
            ' start at packet(2).
            If Microsoft.VisualBasic.Left(comline, 3) = "knp" Then
                j = text_parse(comline, True, "/,,,,,,,,,,,,", packet)
                For i = 2 To j
                    If Microsoft.VisualBasic.Left(packet(i), 3) = "gd=" Then indatn = UCase(Mid(packet(i), 4))
                    If Microsoft.VisualBasic.Left(packet(i), 3) = "pr=" Then inproj = Mid(packet(i), 4)
                    If Microsoft.VisualBasic.Left(packet(i), 3) = "pp=" Then plon1 = Val(Mid(packet(i), 4))
                    If Microsoft.VisualBasic.Left(packet(i), 3) = "pi=" Then plat1 = Val(Mid(packet(i), 4))
                Next i
            End If

            If Microsoft.VisualBasic.Left(comline, 3) = "knq" Then
                j = text_parse(comline, True, "/,,,,,,,,,,,,", packet)
                For i = 2 To j
                    If Microsoft.VisualBasic.Left(packet(i), 3) = "p4=" Then p2p.zone = Val(Mid(packet(i), 4))
                Next i
            End If

            ' The RA= value is the width, and the next field holds the height, so the index skips
            ' past it.
            If Microsoft.VisualBasic.Left(comline, 3) = "bsb" Then
                j = text_parse(comline, False, "/,,,,,,,,,,,,", packet)
                For i = 2 To j
                    If Microsoft.VisualBasic.Left(packet(i), 3) = "ra=" Then
                        iwide = Val(Mid(packet(i), 4))
                        ihigh = Val(packet(i + 1))
                        i = i + 1
                    End If
                Next i
            End If

            If Microsoft.VisualBasic.Left(comline, 3) = "rgb" Then
                m = text_parse(comline, False, "/,,,,,", packet)
                ' Only indices inside pal are accepted; CByte throws on component text outside 0
                ' to 255.
                If Val(packet(2)) >= 0 And Val(packet(2)) <= UBound(pal) Then
                    j = Val(packet(2))
                    pal(j).rgbRed = CByte(packet(3))
                    pal(j).rgbGreen = CByte(packet(4))
                    pal(j).rgbBlue = CByte(packet(5))
                    pal(j).rgbReserved = CLng(255)
                End If
            End If

            ' Reference points are kept in slots 1 to 95; jpts becomes the highest slot used, not
            ' the count of records. An index above 95 is moved to a random slot from 1 to 94 (Next
            ' excludes its upper bound), which can overwrite an earlier point.
            If Microsoft.VisualBasic.Left(comline, 3) = "ref" Then
                j = text_parse(comline, False, "/,,,,,", packet)
                k = Val(packet(2))
                If k > 95 Then
                    k = rn.Next(1, 95)
                End If
                If k > 0 And k <= 95 Then
                    jpts = max(jpts, k)
                    ' lat/lon keep the geographic position, while plat/plon start with the same
                    ' values and are replaced by projected coordinates for the projections handled
                    ' after parsing.
                    pix(k) = Val(packet(3)) - jpc
                    piy(k) = Val(packet(4)) - jpc
                    lat(k) = Val(packet(5))
                    lon(k) = Val(packet(6))
                    plat(k) = Val(packet(5))
                    plon(k) = Val(packet(6))
                End If
            End If

            If Microsoft.VisualBasic.Left(comline, 3) = "ply" Then
                m = text_parse(comline, False, "/,,,,,", packet)
                tlat = Val(packet(3))
                tlon = Val(packet(4))
                ncvert = ncvert + 1
                ' The border arrays grow by about 100 entries when full, using cvlat's bound for
                ' all four, so they keep matching lengths.
                If ncvert > UBound(cvlat) Then
                    ReDim Preserve cvertx(UBound(cvlat) + 101)
                    ReDim Preserve cverty(UBound(cvlat) + 101)
                    ReDim Preserve cvlon(UBound(cvlat) + 100)
                    ReDim Preserve cvlat(UBound(cvlat) + 100)
                End If
                cvlat(ncvert) = tlat
                cvlon(ncvert) = tlon
            End If
            ' Comment lines are gathered into chart_comments, each one starting with a caret.
            If Microsoft.VisualBasic.Left(comline, 1) = "!" Then chart_comments = chart_comments & "^" & Mid(comline, 2)

            ' A packet(2) of 1 reads three coefficients, anything else six, taken from packet(3)
            ' onward; wpx and wpy fill rows 3 and 4 of coeffs, pwx and pwy rows 1 and 2. Only wpx
            ' sets unlock_flag.
            If Microsoft.VisualBasic.Left(comline, 3) = "wpx" Then
                unlock_flag = True
                j = text_parse(comline, False, "/,,,,,,,,", packet)
                If packet(2) = "1" Then iftype = 3 Else iftype = 6
                For i = 1 To iftype
                    mypw.coeffs(3, i) = Val(Trim(packet(i + 2)))
                Next i
            End If

            If Microsoft.VisualBasic.Left(comline, 3) = "wpy" Then
                j = text_parse(comline, False, "/,,,,,,,,", packet)
                If packet(2) = "1" Then iftype = 3 Else iftype = 6
                For i = 1 To iftype
                    mypw.coeffs(4, i) = Val(Trim(packet(i + 2)))
                Next i
            End If

            If Microsoft.VisualBasic.Left(comline, 3) = "pwx" Then
                j = text_parse(comline, False, "/,,,,,,,,", packet)
                If packet(2) = "1" Then iftype = 3 Else iftype = 6
                For i = 1 To iftype
                    mypw.coeffs(1, i) = Val(Trim(packet(i + 2)))
                Next i
            End If

            If Microsoft.VisualBasic.Left(comline, 3) = "pwy" Then
                j = text_parse(comline, False, "/,,,,,,,,", packet)
                If packet(2) = "1" Then iftype = 3 Else iftype = 6
                For i = 1 To iftype
                    mypw.coeffs(2, i) = Val(Trim(packet(i + 2)))
                Next i
            End If


        Loop Until eof_flag
        FileClose(fihand)

        ' With polynomial coefficients present, each calibration point is passed through xy2g and
        ' g2xy using mypw.
        If unlock_flag Then
            For i = 1 To jpts
                geofunctions.xy2g(pix(i), piy(i), tlat, tlon, mypw)
                geofunctions.g2xy(lat(i), lon(i), tlat, tlon, mypw)
            Next i
        End If

        disptt(iwide & " wh " & ihigh)
        ' The datum name is normalised to the spelling with a space before finddatum resolves it
        ' to the index indati.
        If indatn = "WGS84" Then indatn = "WGS 84"
        finddatum(indatn, indati)

        ' With no calibration points nothing more is done, and no image is loaded.
        If jpts = 0 Then Exit Sub
        ' Polyconic and transverse mercator each take the next free grid slot, with origin from
        ' PI/PP, and convert every point's lat/lon into plat/plon grid coordinates. If the slot
        ' exceeds the grids array, the program ends.
        If inproj = "polyconic" Then
            grno = grcount + 1
            If grno > UBound(grids) Then
                lmsgbox("Too many grids for setup")
                End
            End If
            p2p.grid = grno
            grids(grno).grt = 4
            grids(grno).grmade = True
            grids(grno).grdatum = datums(indati)
            grids(grno).grtolat = plat1
            grids(grno).grtolon = plon1
            grids(grno).grsf = 0
            grids(grno).grfe = 0
            grids(grno).grfn = 0
            grids(grno).grname = "Polyconic"
            p2p.datum = indati
            For i = 1 To jpts
                Call geofunctions.ll2g(grids(grno), lat(i), lon(i), plat(i), plon(i), False)
            Next i
        ElseIf LCase(inproj) = "transverse mercator" Then
            grno = grcount + 1
            If grno > UBound(grids) Then
                lmsgbox("Too many grids for setup")
                End
            End If
            p2p.grid = grno
            grids(grno).grt = 1
            grids(grno).grmade = True
            grids(grno).grdatum = datums(indati)
            grids(grno).grtolat = plat1
            grids(grno).grtolon = plon1
            grids(grno).grsf = 1
            grids(grno).grfe = 0
            grids(grno).grfn = 0
            grids(grno).grname = "Transverse Mercator"
            p2p.datum = indati
            For i = 1 To jpts
                Call geofunctions.ll2g(grids(grno), lat(i), lon(i), plat(i), plon(i), False)
            Next i
        ElseIf inproj = "universal transverse mercator" Then
            ' UTM uses grid -2; if no zone came from a KNQ P4 field it is derived from the first
            ' point, e.g. longitude -3 gives Int(183/6) = 30.
            p2p.grid = -2
            If p2p.zone = 0 Then
                p2p.zone = Int((lon(1) + 186) / 6)
            End If
            p2p.datum = indati
            For i = 1 To jpts
                Call geofunctions.ll2utmx(lat(i), lon(i), datums(indati).da, datums(indati).df, p2p.zone, plat(i), plon(i))
            Next i
        ElseIf inproj <> "mercator" And jpts < 7 Then
            jpts = 0
            lmsgbox("Unsupported KAP projection " & inproj)
            Exit Sub

        End If

        lose_old()
        ' Index 255 is set to opaque red, and index 254 to the transparent colour, after the
        ' file's own rgb entries, so these override any file values at those indices.
        pal(255).rgbRed = 255
        pal(255).rgbGreen = 0
        pal(255).rgbBlue = 0
        pal(255).rgbReserved = 255

        pal(254).rgbRed = preftransrgb.rgbRed
        pal(254).rgbGreen = preftransrgb.rgbGreen
        pal(254).rgbBlue = preftransrgb.rgbBlue
        pal(254).rgbReserved = 0

        fidib = FreeImageAPI.FreeImage.AllocateEx(iwide, ihigh, 8, pal(1), FreeImageAPI.FREE_IMAGE_COLOR_OPTIONS.FICO_DEFAULT, pal)

        If fidib.IsNull Then
            lmsgbox("Unable to allocate memory for kap image " & iwide & " x " & ihigh)
            End
        End If
        ' The bitmap must exist before decoding, since rle_dec writes pixel indices straight into
        ' it.
        rle_dec(gfile, fidib)


        ipath = gfile
        mapchanged = True
        disptt("Map has " & jpts & " calibration points")

    End Sub
#End Region



#Region "map kapload"
    ''' <summary>
    ''' Rereads a KAP header only for image size and palette, filling the form-level pal. It uses
    ''' the same record gathering as getkap but no calibration, projection or image data.
    ''' </summary>
    Private Sub getmapkap(ByVal gfile As String)

        Dim bline, comline As String
        Dim ldum As Boolean
        Dim i, j, m As Integer

        Dim dfname As String
        Dim packet(20) As String
        Dim rn As New System.Random()
        Dim fihand As Integer

        fihand = FreeFile()
        FileOpen(fihand, gfile, OpenMode.Input)
        dfname = ""

        pal(0) = preftransrgb
        pal(0).rgbReserved = 0
        ldum = False
        Dim eof_flag As Boolean = False
        bline = LCase(RTrim(getline(dfname, fihand, ldum)))

        Do While Not eof_flag

            comline = bline
            If InStr(bline, Chr(26), CompareMethod.Text) <> 0 Then
                disptt("short eog")
                ldum = True
            End If
            eof_flag = ldum
            If Not ldum Then bline = LCase(RTrim(getline(dfname, fihand, ldum)))
            If InStr(bline, Chr(26), CompareMethod.Text) <> 0 Then
                eof_flag = True
                Exit Do
            End If

            Do
                If Microsoft.VisualBasic.Left(bline, 4) <> Space(4) Then Exit Do

                comline = comline & "," & LTrim(bline)
                bline = LCase(RTrim(getline(dfname, fihand, ldum)))
                If InStr(bline, Chr(26), CompareMethod.Text) <> 0 Then
                    eof_flag = True
                    Exit Do
                End If
            Loop
            If InStr(bline, Chr(26), CompareMethod.Text) <> 0 Then Exit Do


            If Microsoft.VisualBasic.Left(comline, 3) = "bsb" Then
                j = text_parse(comline, False, "/,,,,,,,,,,,,", packet)
                For i = 2 To j
                    If Microsoft.VisualBasic.Left(packet(i), 3) = "ra=" Then
                        iwide = Val(Mid(packet(i), 4))
                        ihigh = Val(packet(i + 1))
                        i = i + 1
                    End If
                Next i
            End If

            If Microsoft.VisualBasic.Left(comline, 3) = "rgb" Then
                m = text_parse(comline, False, "/,,,,,", packet)
                If Val(packet(2)) >= 0 And Val(packet(2)) <= UBound(pal) Then
                    j = Val(packet(2))
                    pal(j).rgbRed = CByte(packet(3))
                    pal(j).rgbGreen = CByte(packet(4))
                    pal(j).rgbBlue = CByte(packet(5))
                    pal(j).rgbReserved = CLng(255)
                End If
            End If
        Loop
        FileClose(fihand)
        pal(255).rgbRed = 255
        pal(255).rgbGreen = 0
        pal(255).rgbBlue = 0
        pal(255).rgbReserved = 255

        pal(254) = preftransrgb
        pal(254).rgbReserved = 0
    End Sub
#End Region

    ''' <summary>
    ''' Returns the next byte through a 256-byte buffer: gblpos indexes the buffer and gbpos counts
    ''' bytes already consumed. The caller must fill gbline and zero both counters first; when the
    ''' buffer runs out it is refilled, and it is shrunk to the remaining length near the end of the
    ''' file.
    ''' </summary>
    Private Function get_byte(ByVal filenog As Integer) As Byte

        If gblpos > 255 Then

            If ((gbpos + 256) > LOF(filenog)) Then
                ReDim gbline(LOF(filenog) - gbpos)
            End If

            FileGet(filenog, gbline)
            gbpos = gbpos + 256
            gblpos = 0
        End If

        get_byte = gbline(gblpos)
        gblpos = gblpos + 1

    End Function
#Region "RLEdec"
    Private Sub rle_dec(ByVal gfile As String, ByVal rdib As FreeImageAPI.FIBITMAP)
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = ihigh
        Dim filenog As Integer
        Dim [char], color As Byte
        Dim i, j, k, ncnt, xi, topindex As Integer

        filenog = FreeFile()
        FileOpen(filenog, gfile, OpenMode.Binary, OpenAccess.Read)
        gbpos = 0
        gblpos = 0


        Dim yi As Integer = -1
        ReDim gbline(255)
        ' The first 256 bytes are loaded at file position 1 so get_byte starts from a full buffer.
        FileGet(filenog, gbline, 1)

        i = 0
        ' Bytes are skipped up to and including the 0x1A header terminator.
        Do While [char] <> 26
            i = i + 1
            [char] = get_byte(filenog)

        Loop
        [char] = get_byte(filenog)
        [char] = get_byte(filenog)
        ' The second byte after the terminator is taken as the bit depth. Each run byte then holds
        ' the colour in its top depth bits of seven and the count in the rest, e.g. depth 4 gives
        ' topindex 8.
        topindex = 2 ^ (7 - [char])
        Do While xi < (ihigh - (1 - yi))
            ProgressBar1.Value = xi
            Application.DoEvents()
            k = 0
            [char] = get_byte(filenog)
            ' The row number is a variable-length value with seven bits per byte, continued while
            ' the high bit is set; e.g. bytes 0x81 0x05 give 1*128+5 = 133.
            xi = [char] Mod 128
            Do While [char] > 127
                xi = xi * 128
                [char] = get_byte(filenog)
                xi = xi + ([char] Mod 128)
            Loop
            If yi = -1 Then yi = xi
            j = (ihigh - 1 - (xi - yi))

            Do While k < iwide

                [char] = get_byte(filenog)
                ' With topindex 8, byte 0x25 (37) gives colour 37\8 = 4 and count 37 mod 8 = 5.
                ' Continuation bytes extend the count, and 1 is added, so this run covers 6
                ' pixels.
                i = [char] Mod 128
                color = i \ topindex
                ncnt = i Mod topindex
                Do While [char] > 127
                    ncnt = ncnt * 128
                    [char] = get_byte(filenog)
                    ncnt = ncnt + ([char] Mod 128)

                Loop
                ncnt = ncnt + 1
                For i = k To k + ncnt
                    ' Rows that map above the bitmap (j below 0) are decoded but not drawn,
                    ' keeping the byte stream aligned.
                    If j >= 0 Then FreeImageAPI.FreeImage.SetPixelIndex(rdib, i, j, color)

                Next i

                k = k + ncnt

            Loop
            ' One byte after each row's runs is consumed, except after the last row.
            If xi < ihigh Then
                [char] = get_byte(filenog)
            End If
        Loop

        FileClose(filenog)
        ProgressBar1.Visible = False
        ' Without registration, about one cross per 4000 pixels is drawn at random positions, each
        ' a 5x21 and a 21x5 block of palette index 255 (red), clipped to the image bounds.
        If Not regok Then
            Dim t As New System.Random()
            Dim r, s As Integer
            Dim q As Double
            For q = 1 To (iwide * ihigh) / 4000
                r = t.Next(0, iwide - 1)
                s = t.Next(0, ihigh - 1)
                For j = r - 2 To r + 2
                    For k = s - 10 To s + 10
                        If j >= 0 And j < iwide And k >= 0 And k < ihigh Then _
                        [char] = FreeImageAPI.FreeImage.SetPixelIndex(fidib, j, k, &HFF)
                    Next k
                Next j
                For j = r - 10 To r + 10
                    For k = s - 2 To s + 2
                        If j >= 0 And j < iwide And k >= 0 And k < ihigh Then _
                        [char] = FreeImageAPI.FreeImage.SetPixelIndex(fidib, j, k, &HFF)
                    Next k
                Next j
            Next q

        End If


    End Sub
#End Region

End Class
