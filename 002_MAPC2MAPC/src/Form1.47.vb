' Writes an image, or a grid of map tiles, to an .ozf2 file. The file holds a header, then the
' picture cut into 64 by 64 tiles of 8-bit palette indices, each compressed at level 9 by
' NativeMethods.CompressByteArray, then two small overview levels sampled into ra and rb while the
' main tiles are read. Each level is followed by its size, its tile counts, the 256-entry palette
' and a table of tile offsets, and four final offsets point at those three trailers and at the
' last table. ozmode picks the pixel source: tiles from sqxgettile (1), tiles from load_do (3), or
' the in-memory fidib (any other value). The shared iwide and ihigh are overwritten for the
' overview levels and restored before make3134 and putmap write the companion map file.
Option Compare Text

Imports FreeImageAPI
Imports System.IO
Imports MAPC2MAPC.MelsaLix.DotZLibCompressor

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' ozzoom is used only in mode 1, as the zoom passed to sqxgettile through sqlZ.
    ''' </summary>
    Private Sub putozf2(ByVal ozmode As Integer, ByVal ozzoom As Integer)
        'ozmode 1 is tpc, otm, ozf2
        'ozmode 2 is puttile console "ozf2"
        'ozmode 3 is putozf2 . putshentuvm8 putgst
        'ozmode 4 is puttpc3

        Dim fi, fi1, fi2 As Integer
        Dim reply, reply1, reply2 As UInteger
        Dim cbit(10) As UInteger
        Dim missingtiles As UInteger
        Dim ofilename As String
        Dim vdib, tdib, ndib As FIBITMAP
        Dim p, q, r, c, f As UInteger
        Dim len As Short
        Dim tbyte, tbyte2, rdx As Byte
        Dim lenf As Single
        Dim nxf, nyf As Single
        Dim str, stmp As String             'stmp临时用
        Dim str2, str3 As String
        Dim k, kstart As Integer
        Dim x, y As UInteger
        Dim i, j As Integer
        Dim ofimdib As FIBITMAP
        Dim ordvdib As FIBITMAP
        Dim ii, jj, nx, ny, nz, nw, mz, mw, z As Integer
        Dim iiwide, iihigh As Integer
        Dim mm As UInteger
        Dim ra(,), rb(,) As Byte
        Dim cinbuf() As Byte
        Dim cinbufa(5000) As Byte
        Dim coutbufa(5000) As Byte
        Dim incount As UInteger
        Dim outcount As Integer

        ' iwide and ihigh are reassigned to the overview sizes further down, so the originals are
        ' kept here and put back after the file is closed.
        iiwide = iwide
        iihigh = ihigh


        ' pal is the palette that every tile is quantized against and that is written after each
        ' level; it comes either from inpal or from pix.pal beside the executable.
        If no_inpals = 1 Then
            pal = inpal
        Else
            If Not File.Exists(My.Application.Info.DirectoryPath & "\pix.pal") Then
                ' End stops the whole application, not just this method.
                MsgBox("missing palette file")
                End
            End If
            fi = FreeFile()
            FileOpen(fi, My.Application.Info.DirectoryPath & "\pix.pal", OpenMode.Binary, OpenAccess.Read, OpenShare.Default, -1)
            Seek(fi, 1)
            ' pix.pal is read from position 1 as 256 four-byte entries in blue, green, red,
            ' reserved order, and the reserved byte is forced to 0.
            For k = 0 To 255
                FileGet(fi, pal(k).rgbBlue)
                FileGet(fi, pal(k).rgbGreen)
                FileGet(fi, pal(k).rgbRed)
                FileGet(fi, pal(k).rgbReserved)
                pal(k).rgbReserved = 0
            Next
            FileClose(fi)
        End If

        missingtiles = 0
        disptt("Doing OZF2 file")
        ' Only mode 2 replaces pal from the image itself. A palettized image lends its own
        ' palette. Otherwise a 1024 by 1024 rescale of the image is NN-quantized and that result's
        ' palette is taken.
        If ozmode = 2 Then

            If fidib.Equals(VMImage.FIDIBVM) Then
                Cursor.Current = Cursors.WaitCursor
                ofimdib = rescale24(fidib, 1024, 1024, False)
                vdib = FreeImage.ColorQuantize(ofimdib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)
                Cursor.Current = Cursors.Default
                pixpal = New Palette(vdib)
                pal = pixpal.AsArray
                freeimage_unload(ofimdib)
                freeimage_unload(vdib)
            Else
                If FreeImage.GetColorsUsed(fidib) <> 0 Then
                    vdib = fidib
                    pixpal = New Palette(vdib)
                    pal = pixpal.AsArray
                Else
                    Cursor.Current = Cursors.WaitCursor
                    ' A 32-bit fidib is converted to 24 bits and replaces fidib, so the per-tile
                    ' quantizing later also sees 24-bit data.
                    If FreeImage.GetBPP(fidib) = 32 Then
                        vdib = FreeImage.ConvertTo24Bits(fidib)
                        FreeImage.Unload(fidib)
                        fidib = vdib
                    End If
                    Cursor.Current = Cursors.WaitCursor
                    ofimdib = rescale24(fidib, 1024, 1024, False)
                    vdib = FreeImage.ColorQuantize(ofimdib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)

                    Cursor.Current = Cursors.Default
                    pixpal = New Palette(vdib)
                    pal = pixpal.AsArray
                    freeimage_unload(ofimdib)
                    freeimage_unload(vdib)
                End If
            End If

        End If


        str = fstem & "\" & fname & ".ozf2"
        ' And binds tighter than Or, so mode 3 always asks for a file name, mode 2 asks only when
        ' batchmode is empty, and the other modes write to fstem\fname.ozf2 without asking.
        If batchmode = "" And ozmode = 2 Or ozmode = 3 Then
            DlgFileSave.FileName = str
            str = putfile("Save image file", "", "OZF2 files(*.ozf2)|*.ozf2")
            ' A cancelled dialog jumps to the end, and nothing is written.
            If str = "" Then GoTo putozf22
            If File.Exists(str) And prefwarnor Then If MsgBox("OK to overwrite " & str, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then GoTo putozf22
            If ozmode = 3 Then fstem = Path.GetDirectoryName(str)
        End If

        fi = FreeFile()
        ' An existing file is deleted first, because opening it in Binary mode does not truncate
        ' it and old bytes past the new end would remain.
        If File.Exists(str) Then Kill(str)
        FileOpen(fi, str, OpenMode.Binary, OpenAccess.Write)

        ' VB file positions start at 1, so Seek to 1 begins the header at the first byte.
        p = 1
        Seek(fi, p)
        stmp = "xw" : FilePut(fi, stmp, , False)
        k = 1 : FilePut(fi, k)
        len = 64 : FilePut(fi, len) 'iver++
        len = 1 : FilePut(fi, len) 'irev++
        ' 1078 is written as the header size, followed by the values 40, width, height, 1 plane
        ' and 8 bits per pixel.
        k = 1078 : FilePut(fi, k) 'set headersize
        writeint(fi, 40)
        writeint(fi, iwide)
        writeint(fi, ihigh)
        len = 1 : FilePut(fi, len)
        len = 8 : FilePut(fi, len) 'nbit
        writeint(fi, 0)
        ' The pixel count is taken modulo 2^32 so that it fits the four-byte field; for example,
        ' 70000 by 70000 gives 4900000000 - 4294967296 = 605032704.
        q = (CLng(ihigh) * iwide) Mod (2 ^ 32) : writeint(fi, q) 'filesize
        writeint(fi, 0)
        writeint(fi, 0)
        writeint(fi, 256)
        writeint(fi, 256)
        writeint(fi, 2004318071)
        ' Three zoom levels, whose percentages follow: 100, nxf and nyf.
        len = 3 : FilePut(fi, len)
        lenf = 100 : FilePut(fi, lenf)


        ' The longer side is scaled to 130 pixels for ra and 300 for rb, and nxf and nyf are those
        ' sizes as percentages. For 2600 by 1300, nxf = 5, nyf is about 11.54, ra is (130, 65) and
        ' rb is (300, 150).
        If iwide > ihigh Then
            nxf = 13000 / iwide
            nyf = 30000 / iwide
            ReDim ra(130, 130 * ihigh / iwide)
            ReDim rb(300, 300 * ihigh / iwide)
        Else
            nxf = 13000 / ihigh
            nyf = 30000 / ihigh
            ReDim ra(130 * iwide / ihigh, 130)
            ReDim rb(300 * iwide / ihigh, 300)
        End If


        ' These are the sampling steps in source pixels between overview samples. For 2600 by
        ' 1300, 1300 / 65 + 0.5 = 20.5, which the Integer conversion rounds to even, giving nz =
        ' 20; nw is also 20.
        nz = ihigh / UBound(ra, 2) + 0.5
        nw = iwide / UBound(ra, 1) + 0.5
        mz = ihigh / UBound(rb, 2) + 0.5
        mw = iwide / UBound(rb, 1) + 0.5

        FilePut(fi, nxf)
        FilePut(fi, nyf)
        writeint(fi, 2004318071)

        ' q is the 1-based position where the next tile will go; the offsets in aindex are stored
        ' as q - 1, that is 0-based.
        q = Seek(fi)
        r = 0

        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temp" & logno & ".png"

        ' The tile counts are ceilings: 2600 wide gives (2600 + 63) \ 64 = 41 columns, and 1300
        ' high gives 21 rows.
        nx = (iwide + 63) \ 64 : ny = (ihigh + 63) \ 64
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 1
        ProgressBar1.Maximum = ny
        ' aindex gets one offset per tile plus one end offset, and it is reused for both overview
        ' levels, which have fewer tiles.
        Dim aindex(nx * ny + 100) As UInteger
        For y = 1 To ny
            ProgressBar1.Value = y
            Application.DoEvents()
            For x = 1 To nx
                ' The pixel loops below use q for the pixel row, so the file position waits in c.
                c = q
                ' Modes 1 and 3 cut each 64 pixel block out of a larger source tile, tdib. A new
                ' tdib is loaded at the first block of each group of orxt/64 columns, in every
                ' tile row.
                If ozmode = 1 Or ozmode = 3 Then
                    f = 0
                    If ozmode = 1 Then
                        ' With orxt = 256 there are 4 blocks per tile: x = 6 gives ii = 64, and a
                        ' new tile is loaded at x = 1, 5, 9 and so on.
                        ii = ((x - 1) Mod (orxt / 64)) * 64
                        jj = ((y - 1) Mod (orxt / 64)) * 64
                        If (x - 1) Mod (orxt / 64) = 0 Then
                            sqlX = (x - 1) \ (orxt / 64) : sqlY = (y - 1) \ (orxt / 64) : sqlZ = ozzoom
                            ' On success the tile is read back from the file at sqltemptile. On
                            ' failure, or when that file won't load, a cleared orxt-square tile
                            ' keeps the grid in place.
                            If sqxgettile() Then
                                tdib = FreeImage.Load(FreeImage.GetFileType(sqltemptile, 0), sqltemptile, 0)
                                If tdib.IsNull Then
                                    ldisptt("no tile0 " & sqlX & " " & sqlY & " " & sqlZ)
                                    tdib = FreeImage.Allocate(orxt, orxt, 24) : freeimage_clear(tdib)
                                End If
                            Else
                                ldisptt("no tile1 " & sqlX & " " & sqlY & " " & sqlZ)
                                tdib = FreeImage.Allocate(orxt, orxt, 24) : freeimage_clear(tdib)
                            End If
                        End If
                    ElseIf ozmode = 3 Then
                        ' orxt is fixed at 256 here so that the unload test after each block frees
                        ' tdib after every fourth column.
                        orxt = 256
                        ii = ((x - 1) Mod 4) * 64
                        jj = ((y - 1) Mod 4) * 64
                        If (x - 1) Mod 4 = 0 Then
                            ' The tile address is offset by oatilex and oatiley, and it reuses the
                            ' current sqlZ.
                            sqlX = (x - 1) \ 4 + oatilex : sqlY = (y - 1) \ 4 + oatiley
                            sqltemptile = load_do(sqlZ, sqlX, sqlY, prefturl, "")
                            If sqltemptile <> "" Then
                                tdib = FreeImage.Load(FreeImage.GetFileType(sqltemptile, 0), sqltemptile, 0)
                                If tdib.IsNull Then
                                    lmsgbox("tdib null") : End
                                End If
                                redcross(tdib, 256, 256)
                            Else
                                ' Tiles that could not be fetched are counted for the report at
                                ' the end and replaced by a cleared 256 by 256 tile.
                                missingtiles += 1
                                tdib = FreeImage.Allocate(256, 256, 24) : freeimage_clear(tdib)
                            End If
                        End If
                    End If


                    ' A tile of any other size is pasted at the top left of a cleared 256 by 256
                    ' canvas, so the 64 pixel copy below stays inside it.
                    If FreeImage.GetWidth(tdib) <> 256 Or FreeImage.GetHeight(tdib) <> 256 Then
                        ndib = FreeImage.Allocate(256, 256, 24) : freeimage_clear(ndib)
                        FreeImage.Paste(ndib, tdib, 0, 0, 256)
                        FreeImage.Unload(tdib)
                        tdib = ndib
                    End If
                    vdib = FreeImage.Copy(tdib, ii, jj, ii + 64, jj + 64)
                    If vdib.IsNull Then
                        lmsgbox("vdib1 1 null") : End
                    End If

                    ndib = FreeImage.ConvertTo24Bits(vdib)
                    If ndib.IsNull Then
                        lmsgbox("vdib2 1 null") : End
                    End If
                    freeimage_unload(vdib)
                    vdib = ndib
                    ' Quantizing with pal as the reserve palette maps each block's pixels onto the
                    ' indices written in the palette tables.
                    ndib = FreeImage.ColorQuantizeEx(vdib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 255, 255, pal)
                    If ndib.IsNull Then
                        lmsgbox("vdib2 2 null") : End
                    End If
                    'output raw buffer
                    For j = 0 To 63
                        For i = 0 To 63
                            ' FreeImage stores scanlines bottom-up, so j = 0 is the block's bottom
                            ' row, and cinbufa receives the 4096 indices in that order.
                            tbyte = FreeImage.GetPixelIndex(ndib, i, j, cinbufa(f))
                            p = (x - 1) * 64 + i : q = (y - 1) * 64 + j
                            ' Row 63 - j flips the sample so ra and rb are stored top row first.
                            tbyte2 = FreeImage.GetPixelIndex(ndib, i, (63 - j), rdx)
                            Try
                                ' Source pixel p lands at column p * 130 / 2600 of ra; for
                                ' example, p = 40 goes to column 2. Any index out of range is
                                ' dropped by the empty Catch.
                                If (p Mod nw = 0 And q Mod nz = 0) Then ra((p * UBound(ra, 1) / iwide), (q * UBound(ra, 2) / ihigh)) = rdx
                                If (p Mod mw = 0 And q Mod mz = 0) Then rb((p * UBound(rb, 1) / iwide), (q * UBound(rb, 2) / ihigh)) = rdx
                            Catch
                            End Try
                            f = f + 1
                        Next
                    Next


                    freeimage_unload(vdib)
                    freeimage_unload(ndib)
                Else
                    ' Other modes read block (x, y) straight from the whole fidib.
                    ii = (x - 1) * 64
                    jj = (y - 1) * 64
                    f = 0
                    ' Unpalettized or VM images are copied block by block and quantized against
                    ' pal.
                    If fidib = VMImage.FIDIBVM Or FreeImage.GetColorsUsed(fidib) = 0 Then
                        vdib = VMImage.vmImage_copy(fidib, ii, jj, ii + 64, jj + 64)
                        ndib = FreeImage.ColorQuantizeEx(vdib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 255, 255, pal)
                        For j = 0 To 63
                            For i = 0 To 63
                                If ii + i < iwide Then
                                    tbyte = FreeImage.GetPixelIndex(ndib, i, j, cinbufa(f))
                                    ' Rows below the image bottom are zeroed. For example, with
                                    ' ihigh = 100 and jj = 64, j = 0 maps to row 127 and becomes
                                    ' 0.
                                    If jj + 63 - j >= ihigh Then cinbufa(f) = 0
                                    p = (ii + i) : q = (jj + j)
                                    ' rdx is fetched only on sampling columns, since only those
                                    ' can be stored in ra or rb.
                                    If p Mod nw = 0 OrElse p Mod mw = 0 Then tbyte2 = FreeImage.GetPixelIndex(ndib, i, (63 - j), rdx)
                                    If (p Mod nw = 0 AndAlso q Mod nz = 0 AndAlso q <= ihigh) Then ra((p * UBound(ra, 1) / iwide), (q * UBound(ra, 2) / ihigh)) = rdx
                                    If (p Mod mw = 0 AndAlso q Mod mz = 0 AndAlso q <= ihigh) Then rb((p * UBound(rb, 1) / iwide), (q * UBound(rb, 2) / ihigh)) = rdx
                                Else
                                    cinbufa(f) = 0
                                End If
                                f = f + 1
                            Next
                        Next
                        freeimage_unload(vdib)
                        freeimage_unload(ndib)
                    Else
                        vdib = fidib
                        For j = 0 To 63
                            For i = 0 To 63
                                If (ii + i < iwide And jj + 64 - j <= ihigh) Then

                                    ' A palettized fidib is read in place with the y axis flipped.
                                    ' With ihigh = 100, jj = 64 and j = 28, the y is 100 - 100 =
                                    ' 0, which is the bottom scanline, that is, image row 99 from
                                    ' the top.
                                    tbyte = FreeImage.GetPixelIndex(vdib, ii + i, ihigh - (jj + 64 - j), cinbufa(f))
                                    p = ii + i : q = jj + j
                                    If (jj + j) < ihigh Then
                                        If p Mod nw = 0 OrElse p Mod mw = 0 Then tbyte2 = FreeImage.GetPixelIndex(vdib, ii + i, ihigh - 1 - (jj + j), rdx)
                                    End If
                                    If (p Mod nw = 0 AndAlso q Mod nz = 0 AndAlso q <= ihigh) Then ra((p * UBound(ra, 1) / iwide), (q * UBound(ra, 2) / ihigh)) = rdx
                                    If (p Mod mw = 0 AndAlso q Mod mz = 0 AndAlso q <= ihigh) Then rb((p * UBound(rb, 1) / iwide), (q * UBound(rb, 2) / ihigh)) = rdx

                                Else
                                    cinbufa(f) = 0
                                End If
                                f = f + 1
                            Next
                        Next
                    End If
                End If

                'now do the output.  bypass writetile
                q = c
                outcount = 5000
                ' The 4096 indices are compressed at level 9 into coutbufa. outcount goes in as
                ' the 5000-byte capacity, and the lines after use it as the compressed length.
                incount = NativeMethods.CompressByteArray(coutbufa, outcount, cinbufa, 4096, 9)

                ' Copying exactly outcount bytes means FilePut writes only the compressed data.
                ReDim cinbuf(outcount - 1)
                For i = 0 To outcount - 1 : cinbuf(i) = coutbufa(i) : Next

                r += 1 : aindex(r) = q - 1

                FilePut(fi, cinbuf, q) : q = q + outcount

                'end of write out
                If (((x - 1) Mod (orxt / 64)) = ((orxt / 64) - 1)) And (ozmode = 1 Or ozmode = 3) Then freeimage_unload(tdib)

            Next x
        Next y

        ' Write index

        r += 1 : aindex(r) = q - 1
        ' The extra aindex entry marks where the last tile ends, so each tile's length is the next
        ' offset minus its own. reply keeps the 0-based position of this level's trailer for the
        ' final pointer block.
        reply = q - 1
        Seek(fi, q)


        writeint(fi, iwide)
        writeint(fi, ihigh)
        len = CShort(nx) : FilePut(fi, len)
        len = CShort(ny) : FilePut(fi, len)
        For k = 0 To 255
            FilePut(fi, pal(k).rgbBlue)
            FilePut(fi, pal(k).rgbGreen)
            FilePut(fi, pal(k).rgbRed)
            FilePut(fi, pal(k).rgbReserved)
        Next
        ' The table holds nx * ny + 1 four-byte offsets: one per tile plus the end marker.
        For k = 1 To nx * ny + 1
            writeint(fi, aindex(k))

        Next
        q = Seek(fi)
        r = 0
        'now do mipmap
        iwide = UBound(ra, 1)
        ihigh = UBound(ra, 2)
        nx = (iwide + 63) \ 64 : ny = (ihigh + 63) \ 64

        For y = 1 To ny
            For x = 1 To nx

                ii = (x - 1) * 64
                jj = (y - 1) * 64
                f = 0
                ' ra is stored top row first, so j runs from 63 down to 0 to emit each block
                ' bottom row first, like the main tiles.
                For j = 63 To 0 Step -1
                    For i = 0 To 63
                        ' Cells past ra's bounds are padded with 0, so every tile is a full 4096
                        ' bytes.
                        If ii + i <= UBound(ra, 1) And jj + j <= UBound(ra, 2) Then
                            cinbufa(f) = ra(ii + i, jj + j)
                        Else
                            cinbufa(f) = 0
                        End If
                        f = f + 1
                    Next
                Next

                outcount = 5000
                incount = NativeMethods.CompressByteArray(coutbufa, outcount, cinbufa, 4096, 9)

                ReDim cinbuf(outcount - 1)
                For i = 0 To outcount - 1 : cinbuf(i) = coutbufa(i) : Next

                r += 1 : aindex(r) = q - 1

                FilePut(fi, cinbuf, q) : q = q + outcount


            Next x
        Next y
        r += 1 : aindex(r) = q - 1
        ' mm is the 0-based start of the first overview's trailer.
        mm = q - 1
        writeint(fi, iwide, q)
        writeint(fi, ihigh, q)
        len = CShort(nx) : FilePut(fi, len, q) : q = q + 2
        len = CShort(ny) : FilePut(fi, len, q) : q = q + 2
        Seek(fi, q)
        For k = 0 To 255
            FilePut(fi, pal(k).rgbBlue)
            FilePut(fi, pal(k).rgbGreen)
            FilePut(fi, pal(k).rgbRed)
            FilePut(fi, pal(k).rgbReserved)
        Next
        q = Seek(fi)
        For k = 1 To nx * ny + 1
            writeint(fi, aindex(k), q)

        Next

        ' r is reset so that the second overview's offsets overwrite aindex from its first entry.
        r = 0
        ' 2nd mipmap

        iwide = UBound(rb, 1)
        ihigh = UBound(rb, 2)
        nx = (iwide + 63) \ 64 : ny = (ihigh + 63) \ 64
        For y = 1 To ny
            For x = 1 To nx
                ii = (x - 1) * 64
                jj = (y - 1) * 64
                f = 0
                For j = 63 To 0 Step -1
                    For i = 0 To 63
                        If ii + i <= UBound(rb, 1) And jj + j <= UBound(rb, 2) Then
                            ' rb is emitted the same way as ra.
                            cinbufa(f) = rb(ii + i, jj + j)
                        Else
                            cinbufa(f) = 0
                        End If
                        f = f + 1
                    Next
                Next

                outcount = 5000
                incount = NativeMethods.CompressByteArray(coutbufa, outcount, cinbufa, 4096, 9)

                ReDim cinbuf(outcount - 1)
                For i = 0 To outcount - 1 : cinbuf(i) = coutbufa(i) : Next

                r += 1 : aindex(r) = q - 1

                FilePut(fi, cinbuf, q) : q = q + outcount


            Next x
        Next y
        r += 1 : aindex(r) = q - 1
        ' reply1 is the 0-based start of the second overview's trailer.
        reply1 = q - 1
        writeint(fi, iwide, q)
        writeint(fi, ihigh, q)
        len = CShort(nx) : FilePut(fi, len, q) : q = q + 2
        len = CShort(ny) : FilePut(fi, len, q) : q = q + 2
        Seek(fi, q)
        For k = 0 To 255
            FilePut(fi, pal(k).rgbBlue)
            FilePut(fi, pal(k).rgbGreen)
            FilePut(fi, pal(k).rgbRed)
            FilePut(fi, pal(k).rgbReserved)
        Next
        q = Seek(fi)
        For k = 1 To nx * ny + 1
            writeint(fi, aindex(k), q)

        Next
        ' reply2 is the position of the closing block of four offsets: the main trailer, the first
        ' overview trailer, the second overview trailer, and this block itself.
        reply2 = q - 1
        writeint(fi, reply, q)
        writeint(fi, mm, q)
        writeint(fi, reply1, q)
        writeint(fi, reply2, q)


        FileClose(fi)

        ProgressBar1.Visible = False
        ' The shared size fields go back to the full image before make3134 and putmap use them.
        iwide = iiwide
        ihigh = iihigh
        make3134()


        ' fext and fname are swapped so that putmap writes beside the .ozf2 file under its base
        ' name plus _ozf, and both are restored afterwards.
        str2 = fext
        fext = "ozf2"
        str3 = fname
        fname = Path.GetFileNameWithoutExtension(str) & "_ozf"

        Dim wgs As Boolean = prefwgs84
        ' When p2p.grid is 0, the map is written with prefwgs84 forced to True, and the user's
        ' setting is restored afterwards.
        If p2p.grid = 0 Then prefwgs84 = True
        putmap(Path.GetDirectoryName(str))
        prefwgs84 = wgs
        fext = str2
        fname = str3
        If ozmode = 2 Then
            If Not ndib.Equals(fidib) And Not fidib.Equals(VMImage.FIDIBVM) Then freeimage_unload(ndib)
        End If
        ' missingtiles is only incremented in mode 3.
        If missingtiles Then
            disptt(CStr(missingtiles) & " missing tiles")
        End If
        If ozmode = 2 Or ozmode = 3 Then disptt("Done OZF2 file")
        ' cpath reports both written files.
        cpath = str & " and  .map"
putozf22:

    End Sub

End Class
