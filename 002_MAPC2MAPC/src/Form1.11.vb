Option Compare Text
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports FreeImageAPI
Imports System.IO
Imports System.Threading.Thread
Imports Ionic.Zip
Imports System.Drawing.Imaging
Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
#Region "Fields"

#End Region
    'GR kapture format in CADRG zones - getqct
    Private Sub getqct(ByVal gfile As String)
        ' Scratch indices and sizes: the header gives iwid and ihgt in 64-pixel tiles, and j, i, k
        ' and l are reused as loop counters in several stages below.
        Dim ifn, j, i, k, mi As Integer
        Dim qtmp(23) As UInt32
        Dim hdrchk(40) As Double
        Dim iwid, ihgt As Integer
        Dim mpatch As UInt32
        Dim trcmp(63) As Byte
        Dim mo As Byte()
        s_jscale = 0
        lose_old()
        ' trcmp maps a row's order inside a tile to its real row by reversing the six bits of
        ' 0..63, so 1 becomes 32, 2 becomes 16 and 3 becomes 48. Tile rows are therefore stored
        ' interleaved, not top to bottom.
        For j = 0 To 63
            trcmp(j) = 0
            If ((j And 1) <> 0) Then trcmp(j) = trcmp(j) + 32
            If ((j And 2) <> 0) Then trcmp(j) = trcmp(j) + 16
            If ((j And 4) <> 0) Then trcmp(j) = trcmp(j) + 8
            If ((j And 8) <> 0) Then trcmp(j) = trcmp(j) + 4
            If ((j And 16) <> 0) Then trcmp(j) = trcmp(j) + 2
            If ((j And 32) <> 0) Then trcmp(j) = trcmp(j) + 1
        Next j

        Dim nbits, pass, l As Integer
        Dim runlen, lenth As Integer
        Dim qbyte As UInt32
        Dim mask, smask, nbuff As Integer
        Dim bitbyte As Integer
        ' Copied so that a failed allocation below can switch this one load to virtual storage
        ' without changing the saved preference.
        Dim vmtmp As Boolean = prefvmread
        'open image file in read mode
        ifn = FreeFile()
        FileOpen(ifn, gfile, OpenMode.Binary, OpenAccess.Read)
        Dim flen As Long = FileLen(gfile)
        j = 0
        'read file header
        p2p.Initialize()
        ' The coefficients read below are loaded into p2p, which is tagged grid -7 with a WGS 84
        ' datum while the image is read. The last step hands it on as p2ll with grid 0.
        p2p.grid = -7
        p2p.datum = wgs84
        indatn = "WGS 84"
        indati = wgs84
        For i = 0 To 23
            qtmp(i) = gettlong(ifn, j, "II")
            ldisptt(qtmp(i))
        Next i
        ' Header words 2 and 3 give the tile counts across and down; words 22 and 23 are used
        ' later for the crop outline.
        iwid = qtmp(2)
        ihgt = qtmp(3)
        ' The pointer table, 4 bytes per tile, starts at byte 17824. For example, 10 by 8 tiles
        ' need 320 bytes after that offset, or the file is rejected before anything is allocated.
        If CLng(iwid) * ihgt * 4 > flen - 17824 Then
            FileClose(ifn)
            Throw New InvalidDataException("Invalid kap file tile count")
        End If
        iwide = iwid * 64
        ihigh = ihgt * 64
        ' This holds one entry more than the tile count, because the extra last slot gets the file
        ' length as an end marker.
        Dim blockstart(iwid * ihgt) As UInt32
        ldisptt(iwide)
        ldisptt(ihigh)
        ldisptt(ncvert)
        ' read coefficients

        For i = 1 To 40
            ' Each FileGet of a Double reads the next 8 bytes in sequence. hdrchk(0) is never
            ' filled, so indices 1 to 40 match the stored order.
            FileGet(ifn, hdrchk(i))
            ldisptt(hdrchk(i))
        Next i


        ' Rows 1 and 2 take header values 31-40 and 21-30 in stored order.
        p2p.coeffs(1, 1) = hdrchk(31)
        p2p.coeffs(1, 2) = hdrchk(32)
        p2p.coeffs(1, 3) = hdrchk(33)
        p2p.coeffs(1, 4) = hdrchk(34)
        p2p.coeffs(1, 5) = hdrchk(35)
        p2p.coeffs(1, 6) = hdrchk(36)
        p2p.coeffs(1, 7) = hdrchk(37)
        p2p.coeffs(1, 8) = hdrchk(38)
        p2p.coeffs(1, 9) = hdrchk(39)
        p2p.coeffs(1, 10) = hdrchk(40)
        p2p.coeffs(2, 1) = hdrchk(21)
        p2p.coeffs(2, 2) = hdrchk(22)
        p2p.coeffs(2, 3) = hdrchk(23)
        p2p.coeffs(2, 4) = hdrchk(24)
        p2p.coeffs(2, 5) = hdrchk(25)
        p2p.coeffs(2, 6) = hdrchk(26)
        p2p.coeffs(2, 7) = hdrchk(27)
        p2p.coeffs(2, 8) = hdrchk(28)
        p2p.coeffs(2, 9) = hdrchk(29)
        p2p.coeffs(2, 10) = hdrchk(30)
        ' Rows 3 and 4 take values 1-10 and 11-20 reordered inside each group. Terms 2 and 3 swap,
        ' 4 to 6 reverse and 7 to 10 reverse, so the layout matches rows 1 and 2.
        p2p.coeffs(3, 1) = hdrchk(1)
        p2p.coeffs(3, 2) = hdrchk(3)
        p2p.coeffs(3, 3) = hdrchk(2)
        p2p.coeffs(3, 4) = hdrchk(6)
        p2p.coeffs(3, 5) = hdrchk(5)
        p2p.coeffs(3, 6) = hdrchk(4)
        p2p.coeffs(3, 7) = hdrchk(10)
        p2p.coeffs(3, 8) = hdrchk(9)
        p2p.coeffs(3, 9) = hdrchk(8)
        p2p.coeffs(3, 10) = hdrchk(7)
        p2p.coeffs(4, 1) = hdrchk(11)
        p2p.coeffs(4, 2) = hdrchk(13)
        p2p.coeffs(4, 3) = hdrchk(12)
        p2p.coeffs(4, 4) = hdrchk(16)
        p2p.coeffs(4, 5) = hdrchk(15)
        p2p.coeffs(4, 6) = hdrchk(14)
        p2p.coeffs(4, 7) = hdrchk(20)
        p2p.coeffs(4, 8) = hdrchk(19)
        p2p.coeffs(4, 9) = hdrchk(18)
        p2p.coeffs(4, 10) = hdrchk(17)
        ' The first three terms of rows 2 and 1 are also kept as y0, tf2, tf4 and x0, tf1, tf3.
        p2p.y0 = p2p.coeffs(2, 1)
        p2p.tf2 = p2p.coeffs(2, 2)
        p2p.tf4 = p2p.coeffs(2, 3)
        p2p.x0 = p2p.coeffs(1, 1)
        p2p.tf1 = p2p.coeffs(1, 2)
        p2p.tf3 = p2p.coeffs(1, 3)


        ' The file stores 128 entries in blue, green, red, reserved order. Alpha is forced to 255,
        ' so every stored colour is opaque whatever byte was read.
        For i = 0 To 127
            FileGet(ifn, pal(i).rgbBlue)
            FileGet(ifn, pal(i).rgbGreen)
            FileGet(ifn, pal(i).rgbRed)
            FileGet(ifn, pal(i).rgbReserved)
            pal(i).rgbReserved = 255 ' #ff
        Next i
        ' Entries 128 to 253 are set to 0 and made opaque. Index 255 is pure red, and index 254
        ' takes the preferred transparency colour with alpha 0.
        For i = 128 To 253
            pal(i) = 0
            pal(i).rgbReserved = 255
        Next i
        pal(255).rgbRed = 255
        pal(255).rgbGreen = 0
        pal(255).rgbBlue = 0
        pal(255).rgbReserved = 255
        pal(254).rgbRed = preftransrgb.rgbRed
        pal(254).rgbGreen = preftransrgb.rgbGreen
        pal(254).rgbBlue = preftransrgb.rgbBlue
        pal(254).rgbReserved = 0


        ' read cropping information
        If CLng(qtmp(22)) * 16 > flen - qtmp(23) Then
            ' The file is closed before each throw here so that a rejected file leaves no handle
            ' open.
            FileClose(ifn)
            Throw New InvalidDataException("Invalid kap file crop outline")
        End If
        ' The outline holds qtmp(22) points of two Doubles (16 bytes) each, starting at file
        ' offset qtmp(23). The size test above ensures they lie inside the file.
        ncvert = qtmp(22)
        ' The outline arrays only grow, never shrink. cvertx and cverty get one extra slot over
        ' cvlat and cvlon.
        If ncvert > UBound(cvlat) Then
            ReDim cvlat(ncvert), cvlon(ncvert), cvertx(ncvert + 1), cverty(ncvert + 1)
        End If
        ' Seek and FileGet positions are 1-based, so zero-based offsets from the file get +1 here
        ' and in the block reads below.
        Seek(ifn, qtmp(23) + 1)
        For i = 1 To ncvert
            FileGet(ifn, cvlat(i))
            FileGet(ifn, cvlon(i))
        Next i

        ' An in-memory 8-bit palette image is tried first. If allocation throws or returns null,
        ' the load falls back to virtual storage.
        If Not vmtmp Then
            Try
                fidib = FreeImage.AllocateEx(iwide, ihigh, 8, pal(1), FREE_IMAGE_COLOR_OPTIONS.FICO_DEFAULT, pal)
            Catch ex As Exception
                fidib.SetNull()
            End Try

            If fidib.IsNull Then
                lmsgbox("Unable to allocate memory for kap image - using virtual storage")
                vmtmp = True
            End If
        End If
        If vmtmp Then
            ' On the virtual path the file is closed here and VMImage builds the image from the
            ' path itself, so none of the tile decoding below runs.
            fidib = VMImage.FIDIBVM
            FileClose(ifn)
            VMImage.vmImage_build(gfile)

        Else
            Dim ibytei, j1, nblocks, vans, jall As Integer
            ibytei = 17824 'ibytef + 256 * 4

            ' read pointers to data blocks
            nblocks = iwid * ihgt
            ' Pointers are read in row-major tile order. Each must be below the file length, or
            ' the whole load fails.
            For j = 1 To nblocks
                blockstart(j - 1) = gettlong(ifn, ibytei, "II")
                If blockstart(j - 1) >= flen Then
                    FileClose(ifn)
                    Throw New InvalidDataException("Invalid kap file block offset")
                End If
            Next j
            ' This end marker lets the last tile's length be computed as the next pointer minus
            ' its own.
            blockstart(nblocks) = FileLen(gfile)
            If batchmode = "" Then
                ProgressBar1.Minimum = 0
                ProgressBar1.Maximum = ihgt
                ProgressBar1.Value = 0
                ProgressBar1.Visible = True
            End If

            Try
            ' Tile rows are walked in chunks of 1024. jall is the row-major tile index: with iwid
            ' = 10, tile row 2 and column 3 (i = 4) give jall = 23.
            For j1 = 0 To ihgt - 1 Step 1024
                For j = 1 To min(1024, ihgt - j1)
                    ProgressBar1.Value = j1 + j
                    Application.DoEvents()
                    For i = 1 To iwid
                        jall = (j1 + j - 1) * iwid + i - 1
                        'read block data
                        'define buffer long enough for largest possible block
                        If blockstart(jall) > blockstart(jall + 1) Then
                            ReDim mo(min(4095, FileLen(gfile) - blockstart(jall) - 1))
                        Else
                            ReDim mo((blockstart(jall + 1) - blockstart(jall)) - 1)
                        End If
                        mpatch = blockstart(jall)
                        ' Filling a byte array reads exactly mo.Length bytes from the 1-based
                        ' position.
                        FileGet(ifn, mo, blockstart(jall) + 1, False, False)
                        ' A leading 0 or FF marks a tile coded as a binary tree. Bytes below 128
                        ' are leaf colours, 128 is a branch followed by a 2-byte offset, and bytes
                        ' above 128 are short branches.
                        If mo(0) = 0 Or mo(0) = &HFF Then
                            nbuff = 0
                            nbits = 0
                            lenth = 0
                            ' The scan stops once leaves outnumber branches, which is when the
                            ' tree is complete. nbuff is left on the tree's last byte, where the
                            ' bit stream begins next.
                            Do While nbits <= lenth
                                nbuff = nbuff + 1
                                If mo(nbuff) < 128 Then
                                    nbits = nbits + 1
                                ElseIf mo(nbuff) = 128 Then
                                    lenth = lenth + 1
                                    nbuff = nbuff + 2
                                Else
                                    lenth = lenth + 1
                                End If
                            Loop
                            ' A tree of a single leaf means the whole 64x64 tile is the colour
                            ' mo(1).
                            If nbuff = 1 Then
                                For l = 0 To 63
                                    For k = 0 To 63
                                        ' FreeImage keeps rows bottom-up, so y counts down from
                                        ' ihigh - 1 by the tile row times 64 plus the bit-reversed
                                        ' row within the tile.
                                        FreeImage.SetPixelIndex(fidib, (i - 1) * 64 + k, ihigh - 1 - (j1 + j - 1) * 64 - trcmp(l), mo(1))
                                    Next k
                                Next l
                            Else
                                ' Setting pass to 8 forces the first bit request to load a fresh
                                ' byte. Bits are then used least significant first, and the stream
                                ' runs on across pixels without resetting.
                                pass = 8
                                For l = 0 To 63
                                    For k = 0 To 63
                                        mi = 1
                                        ' Each pixel walks the tree from its root at mi = 1, using
                                        ' one bit per branch until a leaf (a byte below 128) is
                                        ' reached.
                                        Do While mo(mi) >= 128
                                            If pass >= 8 Then
                                                nbuff = nbuff + 1
                                                pass = 0
                                                bitbyte = mo(nbuff)
                                            End If
                                            pass = pass + 1
                                            smask = bitbyte And 1
                                            bitbyte = bitbyte >> 1
                                            If mo(mi) > 128 Then
                                                If smask = 1 Then
                                                    ' A set bit on a short branch jumps ahead by 257
                                                    ' minus the byte, so 254 jumps 3 bytes. A clear bit
                                                    ' moves on to the next byte.
                                                    mi = mi + 257 - mo(mi)
                                                Else
                                                    mi = mi + 1
                                                End If
                                            ElseIf mo(mi) = 128 Then
                                                If smask = 1 Then
                                                    ' A long branch takes its jump from the next two
                                                    ' bytes, low byte first, as 65537 minus that value
                                                    ' plus 2. A clear bit skips the branch and its two
                                                    ' offset bytes.
                                                    mi = mi + 65537 - (256 * mo(mi + 2) + mo(mi + 1)) + 2
                                                Else
                                                    mi = mi + 3
                                                End If
                                            End If
                                        Loop
                                        FreeImage.SetPixelIndex(fidib, (i - 1) * 64 + k, ihigh - 1 - (j1 + j - 1) * 64 - trcmp(l), mo(mi))
                                    Next k
                                Next l
                            End If
                        Else
                            ' Below 128, mo(0) is the size of a small palette in mo(1..mo(0)).
                            ' nbits is the bits needed to index it: 5 entries need 3 bits.
                            If mo(0) < 128 Then
                                'set bits per pixel
                                nbits = 1
                                mask = mo(0)
                                If mask > 2 Then nbits = 2
                                If mask > 4 Then nbits = 3
                                If mask > 8 Then nbits = 4
                                If mask > 16 Then nbits = 5
                                If mask > 32 Then nbits = 6
                                If mask > 64 Then nbits = 7
                                nbuff = mo(0)
                                l = 0
                                k = 0
                                smask = CInt(2 ^ nbits)
                                Do
                                    nbuff = nbuff + 1
                                    ' Each byte after the palette is a run. The low nbits bits
                                    ' choose the colour and the rest give the count, so 42 with 3
                                    ' bits gives 5 pixels of colour mo(3).
                                    vans = mo(nbuff) Mod smask
                                    runlen = mo(nbuff) \ smask
                                    ' Runs wrap from one tile row to the next. Exit Do leaves only
                                    ' the run loop, and the outer loop then ends because l has
                                    ' reached 64.
                                    Do While runlen <> 0
                                        FreeImage.SetPixelIndex(fidib, (i - 1) * 64 + k, ihigh - 1 - (j1 + j - 1) * 64 - trcmp(l), mo(vans + 1))
                                        k = k + 1
                                        If k = 64 Then
                                            k = 0
                                            l = l + 1
                                            If l = 64 Then Exit Do
                                        End If
                                        runlen = runlen - 1
                                    Loop
                                Loop Until l = 64
                            Else
                                ' From 128 up, the palette has 256 - mo(0) entries and pixels are
                                ' packed into 32-bit words, not runs.
                                mask = 256 - mo(0)
                                nbits = 1
                                If mask > 2 Then nbits = 2
                                If mask > 4 Then nbits = 3
                                If mask > 8 Then nbits = 4
                                If mask > 16 Then nbits = 5
                                If mask > 32 Then nbits = 6
                                If mask > 64 Then nbits = 7
                                smask = CInt(2 ^ nbits)  'set bits per pixel
                                'compute mask for pxlts per word ie nbits
                                nbuff = mask
                                l = 0
                                k = 0
                                Do
                                    nbuff = nbuff + 1
                                    ' Words are built from four bytes, low byte first. The extra
                                    ' +3 plus the +1 at the top of the loop moves 4 bytes per
                                    ' word.
                                    qbyte = mo(nbuff + 3)  '3b
                                    qbyte = qbyte * 256 + mo(nbuff + 2)
                                    qbyte = qbyte * 256 + mo(nbuff + 1)
                                    qbyte = qbyte * 256 + mo(nbuff)
                                    nbuff = nbuff + 3
                                    ' Values are taken least significant first and any bits left
                                    ' over are ignored. With 3 bits, each word gives 10 pixels and
                                    ' its top 2 bits are dropped.
                                    runlen = (32 \ nbits)  'number of values in word
                                    Do While runlen <> 0
                                        vans = qbyte Mod smask
                                        FreeImage.SetPixelIndex(fidib, (i - 1) * 64 + k, ihigh - 1 - (j1 + j - 1) * 64 - trcmp(l), mo(vans + 1))
                                        qbyte = qbyte >> nbits
                                        k = k + 1
                                        If k = 64 Then
                                            k = 0
                                            l = l + 1
                                            If l = 64 Then Exit Do
                                        End If
                                        runlen = runlen - 1
                                    Loop
                                Loop Until l = 64
                            End If
                        End If

                    Next i
                Next j

            Next j1
            Catch
                ' Any decode failure, such as an index past the end of mo, closes the file and
                ' rethrows.
                FileClose(ifn)
                Throw
            End Try
            FileClose(ifn)
            ' finished reading and displaying - restore color
            redcross(fidib, iwide, ihigh)
            ProgressBar1.Visible = False
        End If
        mapchanged = True

        ' The four image corners, in order top-left, top-right, bottom-right and bottom-left in
        ' pixel coordinates, are turned into lat/lon with p2p and saved in both lat/lon and
        ' plat/plon.
        jpts = 4
        pix(1) = 0
        piy(1) = 0
        pix(2) = iwide - 1
        piy(2) = 0
        pix(3) = iwide - 1
        piy(3) = ihigh - 1
        pix(4) = 0
        piy(4) = ihigh - 1
        For j = 1 To jpts
            xy2ll(pix(j), piy(j), lat(j), lon(j), p2p)
            plat(j) = lat(j)
            plon(j) = lon(j)
            ldisptt("lat " & lat(j) & " lon " & lon(j))
        Next j
        ' p2ll takes the reader's transform with grid reset to 0, while p2p keeps -7.
        p2ll = p2p
        p2ll.grid = 0

    End Sub    'done reading GR .kap file (QCT) - ready to display
    ''' <summary>
    ''' Reads a tiled image and builds one 24-bit FreeImage bitmap from it. Tiles are decoded one at
    ''' a time and pasted left to right, then down. Afterwards it sets the same corner and transform
    ''' state as getqct.
    ''' </summary>
    Private Sub getfx4(ByVal gfile As String)
        Dim ifn, j, i, kpos, j1 As Integer
        Dim checks As Boolean
        Dim hdrchk(40) As Double
        Dim lg As Integer
        Dim TJPG, locjpg As FreeImageAPI.FIBITMAP
        Dim jpgmem As FreeImageAPI.FIMEMORY
        Dim iwi, ihi, ymo As Integer
        Dim cbit(64) As Integer
        Dim mo As Byte()
        Dim fileln As Integer
        ' The buffer holds 512 x 512 one-byte palette indices. The 24-bit branch enlarges it to
        ' three bytes per pixel.
        Dim fbuff(262143) As Byte

        Dim llbit As Integer
        Dim locint As Boolean
        s_jscale = 0
        lose_old()
        'open image file in read mode
        ifn = FreeFile()
        FileOpen(ifn, gfile, OpenMode.Binary, OpenAccess.Read)
        fileln = FileLen(gfile)
        'read file header
        p2p.Initialize()
        p2p.grid = -7
        p2p.datum = wgs84
        indatn = "WGS 84"
        indati = wgs84
        j = 0
        ' Width and height are read as 32-bit integers at 1-based positions 21 and 25, and the 40
        ' coefficients start at position 57.
        FileGet(ifn, iwide, 21)
        FileGet(ifn, ihigh, 25)
        disptt("Image is " & iwide & " by " & ihigh)
        ' read coefficients
        Seek(ifn, 57)
        ldisptt(iwide)
        ldisptt(ihigh)
        For i = 1 To 40
            FileGet(ifn, hdrchk(i))
            ldisptt(hdrchk(i))
        Next i
        ' The coefficients use the same reordering into p2p.coeffs as getqct.
        p2p.coeffs(1, 1) = hdrchk(31)
        p2p.coeffs(1, 2) = hdrchk(32)
        p2p.coeffs(1, 3) = hdrchk(33)
        p2p.coeffs(1, 4) = hdrchk(34)
        p2p.coeffs(1, 5) = hdrchk(35)
        p2p.coeffs(1, 6) = hdrchk(36)
        p2p.coeffs(1, 7) = hdrchk(37)
        p2p.coeffs(1, 8) = hdrchk(38)
        p2p.coeffs(1, 9) = hdrchk(39)
        p2p.coeffs(1, 10) = hdrchk(40)
        p2p.coeffs(2, 1) = hdrchk(21)
        p2p.coeffs(2, 2) = hdrchk(22)
        p2p.coeffs(2, 3) = hdrchk(23)
        p2p.coeffs(2, 4) = hdrchk(24)
        p2p.coeffs(2, 5) = hdrchk(25)
        p2p.coeffs(2, 6) = hdrchk(26)
        p2p.coeffs(2, 7) = hdrchk(27)
        p2p.coeffs(2, 8) = hdrchk(28)
        p2p.coeffs(2, 9) = hdrchk(29)
        p2p.coeffs(2, 10) = hdrchk(30)
        p2p.coeffs(3, 1) = hdrchk(1)
        p2p.coeffs(3, 2) = hdrchk(3)
        p2p.coeffs(3, 3) = hdrchk(2)
        p2p.coeffs(3, 4) = hdrchk(6)
        p2p.coeffs(3, 5) = hdrchk(5)
        p2p.coeffs(3, 6) = hdrchk(4)
        p2p.coeffs(3, 7) = hdrchk(10)
        p2p.coeffs(3, 8) = hdrchk(9)
        p2p.coeffs(3, 9) = hdrchk(8)
        p2p.coeffs(3, 10) = hdrchk(7)
        p2p.coeffs(4, 1) = hdrchk(11)
        p2p.coeffs(4, 2) = hdrchk(13)
        p2p.coeffs(4, 3) = hdrchk(12)
        p2p.coeffs(4, 4) = hdrchk(16)
        p2p.coeffs(4, 5) = hdrchk(15)
        p2p.coeffs(4, 6) = hdrchk(14)
        p2p.coeffs(4, 7) = hdrchk(20)
        p2p.coeffs(4, 8) = hdrchk(19)
        p2p.coeffs(4, 9) = hdrchk(18)
        p2p.coeffs(4, 10) = hdrchk(17)
        p2p.y0 = p2p.coeffs(2, 1)
        p2p.tf2 = p2p.coeffs(2, 2)
        p2p.tf4 = p2p.coeffs(2, 3)
        p2p.x0 = p2p.coeffs(1, 1)
        p2p.tf1 = p2p.coeffs(1, 2)
        p2p.tf3 = p2p.coeffs(1, 3)
        i = 0
        checks = True
        ' The position after the coefficients is kept, so the bytes there can be read again as a
        ' palette if they prove not to be an offset table.
        llbit = Seek(ifn)
        FileGet(ifn, cbit(0))
        ' The integers are checked as an offset table. cbit(0) is a lookahead and cbit(1..i)
        ' collect values. If the values rise (or hold level) until one equals the file length,
        ' checks stays True.
        Do   ' block for jpg check in fx4
            i = i + 1
            ' The array grows by 64 when full, so there is no fixed limit on the number of tiles.
            If i = UBound(cbit) Then ReDim Preserve cbit(UBound(cbit) + 64)
            cbit(i) = cbit(0)
            FileGet(ifn, cbit(0))
            If cbit(0) < cbit(i) Then
                checks = False
                Exit Do
            End If
        Loop Until cbit(0) = fileln
        ' A falling value means the bytes were a 1024-byte palette. It is read in red, green, blue
        ' order with alpha 0, and the real offset table that follows is read and range-checked.
        If Not checks Then
            Seek(ifn, llbit)
            For j = 0 To 255
                FileGet(ifn, pal(j).rgbRed)
                FileGet(ifn, pal(j).rgbGreen)
                FileGet(ifn, pal(j).rgbBlue)
                FileGet(ifn, pal(j).rgbReserved)
                pal(j).rgbReserved = 0  'is transparent
            Next j
            i = 0
            FileGet(ifn, cbit(0))
            Do   ' block to bypass alternative ending block in fx4 jpg file
                i = i + 1
                If i = UBound(cbit) Then ReDim Preserve cbit(UBound(cbit) + 64)
                cbit(i) = cbit(0)
                FileGet(ifn, cbit(0))
                If cbit(i) < 0 Or cbit(0) < cbit(i) Or cbit(0) > fileln Then
                    FileClose(ifn)
                    Throw New InvalidDataException("Invalid fx4 file block offset")
                End If
            Loop Until cbit(0) = fileln
        End If
        fidib = FreeImage.Allocate(iwide, ihigh, 24)

        ' The file length is put after the last real offset as an end marker, so tile j1 spans
        ' from cbit(j1) to cbit(j1 + 1).
        Dim numblocks = i + 1
        cbit(numblocks) = cbit(0)

        '  progress bar
        If batchmode = "" Then
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = i
            ProgressBar1.Value = 0
            ProgressBar1.Visible = True
        End If

        kpos = 0
        lg = 0
        Try
        For j1 = 1 To i
            ProgressBar1.Value = j1
            ReDim mo(cbit(j1 + 1) - cbit(j1) - 1)
            FileGet(ifn, mo, cbit(j1) + 1, False, False)

            ' A 24-bit tile starting with FF is decoded as JPEG from a memory stream. Any other
            ' 24-bit tile goes through bzip2 into 512 x 512 pixels.
            If checks Then
                If mo(0) = &HFF Then
                    jpgmem = FreeImage.OpenMemory(0, mo.Length())
                    FreeImage.WriteMemory(mo, mo.Length(), 1, jpgmem)
                    If Not FreeImage.SeekMemory(jpgmem, 0, SeekOrigin.Begin) Then
                        ' If the memory stream cannot be rewound, the application ends at once.
                        lmsgbox("FX4 JPG read failed")
                        End
                    End If
                    TJPG = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_JPEG, jpgmem, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                    FreeImage.CloseMemory(jpgmem)
                Else
                    Dim tmppath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "fx4.tmp")
                    File.WriteAllBytes(tmppath, mo)
                    ReDim fbuff((512 * 512 * 3) - 1)
                    unbzip.unbzip2(tmppath, fbuff)
                    File.Delete(tmppath)
                    Dim transrgb As RGBQUAD
                    TJPG = FreeImage.Allocate(512, 512, 24)
                    transrgb.rgbReserved = 0
                    ' Decoded bytes run blue, green, red per pixel. j \ 3 is the pixel number, so
                    ' j = 1539 is pixel 513, placed at x = 1, y = 1.
                    For j = 0 To (512 * 512 * 3) - 1 Step 3
                        transrgb.rgbRed = fbuff(j + 2)
                        transrgb.rgbGreen = fbuff(j + 1)
                        transrgb.rgbBlue = fbuff(j)
                        FreeImage.SetPixelColor(TJPG, j \ 3 Mod 512, j \ 3 \ 512, transrgb)
                    Next j
                End If
            Else
                Dim tmppath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "fx4.tmp")
                File.WriteAllBytes(tmppath, mo)
                unbzip.unbzip2(tmppath, fbuff)
                File.Delete(tmppath)
                ' Palette tiles use the palette read earlier, with one index byte per pixel,
                ' row-major in 512-pixel rows.
                TJPG = FreeImage.AllocateEx(512, 512, 8, pal(1), FREE_IMAGE_COLOR_OPTIONS.FICO_DEFAULT, pal)
                For j = 0 To 262143
                    FreeImage.SetPixelIndex(TJPG, j Mod 512, j \ 512, fbuff(j))
                Next j
            End If
            ihi = FreeImage.GetHeight(TJPG)
            iwi = FreeImage.GetWidth(TJPG)
            ' A tile reaching the right edge is cropped to the width left. The next tile then
            ' starts at x = 0, one tile height lower (ymo).
            If kpos + iwi >= iwide Then
                'crop TJPG on the right
                locjpg = FreeImage.Copy(TJPG, 0, 0, iwide - kpos, ihi)
                FreeImage.Unload(TJPG)
                TJPG = locjpg
                iwi = FreeImage.GetWidth(TJPG)
                llbit = 0
                ymo = lg + ihi
            Else
                ' Otherwise the next tile goes to the right, and lg keeps the ymo of the last row
                ' break, which stays 0 until the first row ends.
                llbit = kpos + iwi
            End If
            ' Tiles that extend past the image bottom are cut to the remaining height.
            If lg + ihi > ihigh Then
                'crop at the bottom
                locjpg = FreeImage.Copy(TJPG, 0, 0, iwi, ihigh - lg)
                FreeImage.Unload(TJPG)
                TJPG = locjpg
            End If
            ' An alpha of 256, above FreeImage's 0-255 blend range, copies the tile over the
            ' target without blending.
            locint = FreeImage.Paste(fidib, TJPG, kpos, lg, 256)
            freeimage_unload(TJPG)
            If Not locint Then
                disptt("FX4 JPG paste failed" + k.ToString & " " & kpos & " " & lg)
            End If
            kpos = llbit
            lg = ymo
        Next j1
        Catch
            ' A failure in any tile closes the file and rethrows, so no partial result is kept
            ' open.
            FileClose(ifn)
            Throw
        End Try

        FileClose(ifn)
        'jpg image file in bmp format - read completed
        ProgressBar1.Visible = False
        redcross(fidib, iwide, ihigh)
        mapchanged = True
        ' The four image corners are turned into lat/lon as in getqct, and p2ll gets the transform
        ' with grid 0.
        jpts = 4
        pix(1) = 0
        piy(1) = 0
        pix(2) = iwide - 1
        piy(2) = 0
        pix(3) = iwide - 1
        piy(3) = ihigh - 1
        pix(4) = 0
        piy(4) = ihigh - 1
        For j = 1 To jpts
            xy2ll(pix(j), piy(j), lat(j), lon(j), p2p)
            plat(j) = lat(j)
            plon(j) = lon(j)
            ldisptt("lat " & lat(j) & " lon " & lon(j))
        Next j
        p2ll = p2p
        p2ll.grid = 0
    End Sub
End Class
