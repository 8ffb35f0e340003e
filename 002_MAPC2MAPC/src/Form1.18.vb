' Converts raster data and map archives into forms the rest of the form works with. Three encoders
' append a BSB-style run-length raster to the end of an existing file. Each one writes a header,
' then one record per row, then a table of row offsets. Each row is taken from fidib or built with
' warp_piece, sized by widew and highw, and reduced to prefkapcols colours. The loaders unpack a
' KMZ zip, unpack a tar through 7-Zip, or rebuild a PNG from a .map file. They then repoint the
' shared fstem, fname, fext and gfile values at the extracted data.
Option Compare Text
Option Strict Off
Option Explicit On

Imports BitMiracle.LibTiff.Classic
Imports FreeImageAPI
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Partial Friend Class Form1
	Inherits System.Windows.Forms.Form

#Region "RLE"

    ''' <summary>
    ''' Appends the raster after the bytes already in gfile: a byte 26, a version byte, a width-mask
    ''' byte, the row records, four zero bytes, one offset per row, and finally the offset of that
    ''' table. Each row is quantized separately. Every run uses the two-byte form. Bytes go straight
    ''' to the file, so LOF gives each row's offset.
    ''' </summary>
    Private Sub rle_enc_open(ByVal gfile As String, ByVal cols As Integer, ByVal pal() As RGBQUAD, wtmode As Byte)

        'necessary RLE encoded file format

        '       byte        ;version (not currently checked)
        '       byte        ;usable screen width
        '       byte        ;usable screen height
        '       byte        ;# of color bits | # of trans bits when BSB v.2.x style
        '                   ;Pieces/#bit planes | Flags | width (3bits) when BSB v1.x style
        '       byte[5*#]   ;image offsets	 
        '       seq. {
        '                   ;if streams 0-15 flag, >15 are always BSB v2.x style
        '         byte      ;Pieces/#bit planes | Flags | width (3bits) 
        '         byte      ;expand | count (7 bits)
        '       }
        'seq.row} 

        Dim colorbits, transbits, byptr As Byte
        Dim col, seg, cntmax, widthmax, stream, highstream As Integer
        Dim i As Integer

        Dim newfilen, iii, prevenc As Integer

        Dim fo As FIBITMAP
        Dim c, ctrans As RGBQUAD

        Dim outline(4) As Byte

        ' fix(i) gets the file length when row i starts, which is the zero-based offset of that
        ' row's first byte.
        Dim fix(highw) As Integer

        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = highw

        ' Binary positions are 1-based, so writing at prevenc+1 puts the 26 byte right after the
        ' existing content. Later unpositioned writes follow it.
        prevenc = FileLen(gfile)

        stream = FreeFile()

        FileOpen(stream, gfile, OpenMode.Binary, OpenAccess.ReadWrite)

        highstream = 0

        col = 1

        byptr = 26
        FilePut(stream, byptr, prevenc + 1)

        byptr = 0
        FilePut(stream, byptr)             'version

        ' The cols argument is replaced by prefkapcols. byptr becomes the bit count of a colour
        ' index (3 gives 2, 127 gives 7). Any other value leaves byptr at 0 from the version byte.
        cols = prefkapcols
        If cols = 3 Then byptr = 2
        If cols = 7 Then byptr = 3
        If cols = 15 Then byptr = 4
        If cols = 31 Then byptr = 5
        If cols = 63 Then byptr = 6
        If cols = 127 Then byptr = 7

        'width mask
        FilePut(stream, byptr)

        ' widthmax shifts the colour index above the count bits. For example, 15 colours give
        ' byptr 4 and widthmax 8, leaving 3 low bits for the count. 127 colours give widthmax 1.
        widthmax = 2 ^ (7 - byptr)

        Do While col <= highw
            ProgressBar1.Value = col
            Application.DoEvents()

            seg = 0

            fix(col) = LOF(stream)

            ' The row number is written in 7-bit groups with the high bit set on every byte but
            ' the last. Col 300 gives 130, 44. Col 20000 gives 129, 156, 32. Here rows below 128
            ' still take two bytes: col 5 gives 128, 5.
            If col < 16384 Then
                byptr = col \ 128 + 128
                FilePut(stream, byptr)  'line num high
                byptr = col Mod 128
                FilePut(stream, byptr)  'line num low
            Else
                byptr = col \ 16384 + 128
                FilePut(stream, byptr)  'line num high
                byptr = ((col Mod 16384) \ 128) + 128
                FilePut(stream, byptr)  'line num mid
                byptr = col Mod 128
                FilePut(stream, byptr)  'line num low
            End If

            ' wtmode 2 copies the one-row strip col-1 from fidib. Any other mode builds that row
            ' with warp_piece as a 24-bit bitmap.
            If wtmode = 2 Then
                fo = VMImage.Image_copy(fidib, 0, col - 1, widew, col)
            Else
                fo = warp_piece(0, widew, col - 1, col - 1, 1, 24, preftransrgb, False)
            End If

            Dim fquant As FIBITMAP
            ' Palette size and reserve size are both prefkapcols, with pal as the reserve palette.
            ' The resulting 8-bit indices are read per pixel below.
            fquant = FreeImage.ColorQuantizeEx(fo, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, prefkapcols, prefkapcols, pal)

            seg = 0
            Do While seg < widew

                'RGB mode FreeImage.GetPixelColor never raises an error
                If Not (FreeImage.GetPixelColor(fo, seg, 0, c)) Then
                    MsgBox("No KAP pixel")
                    End
                End If
                c.rgbReserved = 255
                'RGB mode FreeImage.GetPixelIndex raises an error !!
                If c = preftransrgb Then
                    colorbits = 0
                Else
                    If Not (FreeImage.GetPixelIndex(fquant, seg, 0, colorbits)) Then
                        MsgBox("No KAP pixel")
                        End
                    End If
                    colorbits = CType(colorbits + 1, Byte)
                End If

                ' Counts how many following pixels share this index. Counting stops at the first
                ' change or when cntmax reaches 126, so a run covers at most 127 pixels and the
                ' count fits the second byte.
                cntmax = 0

                For iii = seg + 1 To widew - 1

                    If FreeImage.GetPixelColor(fo, iii, 0, ctrans) Then
                    End If

                    ctrans.rgbReserved = 255
                    If ctrans = preftransrgb Then
                        transbits = 0
                    Else
                        FreeImage.GetPixelIndex(fquant, iii, 0, transbits)
                        transbits = CType(transbits + 1, Byte)
                    End If

                    If transbits <> colorbits Then Exit For
                    cntmax = cntmax + 1

                    If cntmax > 125 Then Exit For

                Next iii

                ' With 15 colours and index 3, the first byte is 128 + 3*8 = 152. The second byte
                ' carries the whole count, because cntmax never exceeds 126. seg then skips the
                ' cntmax+1 pixels just coded.
                If colorbits > cols Then colorbits = 1
                byptr = 128 + colorbits * widthmax
                FilePut(stream, byptr)
                byptr = cntmax Mod 128
                FilePut(stream, byptr)
                seg = seg + cntmax + 1

            Loop

            ' A zero byte closes each row record.
            byptr = 0
            FilePut(stream, byptr)

            freeimage_unload(fo)
            freeimage_unload(fquant)

            col = col + 1
        Loop

        ' highstream is an Integer holding 0, so four zero bytes separate the rows from the offset
        ' table.
        FilePut(stream, highstream)

        ' The table's own offset is written last, so a reader can locate the table from the file's
        ' end.
        newfilen = LOF(stream)

        ' Each row offset is written as the four bytes outline(1) to outline(4) that bigendb
        ' fills.
        For i = 1 To highw
            bigendb(CType(fix(i), UInt32), outline)
            FilePut(stream, outline(1))
            FilePut(stream, outline(2))
            FilePut(stream, outline(3))
            FilePut(stream, outline(4))
        Next i

        bigendb(newfilen, outline)
        FilePut(stream, outline(1))
        FilePut(stream, outline(2))
        FilePut(stream, outline(3))
        FilePut(stream, outline(4))


        FileClose(stream)

        ProgressBar1.Visible = False

    End Sub

    ''' <summary>
    ''' Buffers output bytes in kapkap, which has slots 0 to 4000. Once slot 4000 is filled, the
    ''' next call writes the whole array and restarts at slot 0. The caller must start kptr at -1
    ''' and write kapkap(0..kptr) itself at the end. rptr counts every byte, because LOF cannot see
    ''' bytes that are still buffered.
    ''' </summary>
    Private Sub addkap(filenog As Integer, ByVal b As Byte, ByRef kptr As Integer, ByRef kapkap() As Byte, ByRef rptr As Long)

        If kptr = 4000 Then
            FilePut(filenog, kapkap)
            kptr = -1
        End If
        kptr += 1
        kapkap(kptr) = b
        rptr += 1
    End Sub
    ''' <summary>
    ''' Writes the same layout as rle_enc_open. Here colour indices come from a dither object
    ''' prepared once for the whole image, and bytes pass through addkap. Runs of up to 4002 pixels
    ''' are coded in one, two or three bytes. Transparent pixels get no special index.
    ''' </summary>
    Private Sub rle_enc(ByVal gfile As String, ByVal cols As Integer, ByVal pal() As RGBQUAD, wtmode As Byte)

        'necessary RLE encoded file format

        '       byte        ;version (not currently checked)
        '       byte        ;usable screen width
        '       byte        ;usable screen height
        '       byte        ;# of color bits | # of trans bits when BSB v.2.x style
        '                   ;Pieces/#bit planes | Flags | width (3bits) when BSB v1.x style
        '       byte[5*#]   ;image offsets	 
        '       seq. {
        '                   ;if streams 0-15 flag, >15 are always BSB v2.x style
        '         byte      ;Pieces/#bit planes | Flags | width (3bits) 
        '         byte      ;expand | count (7 bits)
        '       }
        'seq.row} 

        Dim colorbits, byptr As Byte
        Dim col, seg, cntmax, widthmax, stream, highstream As Integer

        Dim i, ii As Integer

        Dim iii, prevenc As Integer

        Dim fo, fquant As FIBITMAP

        Dim outline(4) As Byte

        ' fix has slots up to highw+1, because row col accumulates the start offset of row col+1.
        Dim fix(highw + 1) As Long

        Dim longfile As Long

        Dim nkp As Integer

        Dim kapstream(4000) As Byte

        Dim fd(widew - 1) As Byte
        Dim fc(widew - 1) As RGBQUAD

        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = highw

        prevenc = FileLen(gfile)

        stream = FreeFile()

        FileOpen(stream, gfile, OpenMode.Binary, OpenAccess.ReadWrite)


        highstream = 0

        col = 1

        byptr = 26
        FilePut(stream, byptr, prevenc + 1)

        byptr = 0
        nkp = -1
        FilePut(stream, byptr)             'version

        cols = prefkapcols
        If cols = 3 Then byptr = 2
        If cols = 7 Then byptr = 3
        If cols = 15 Then byptr = 4
        If cols = 31 Then byptr = 5
        If cols = 63 Then byptr = 6
        If cols = 127 Then byptr = 7

        'width mask

        FilePut(stream, byptr)

        widthmax = 2 ^ (7 - byptr)

        ' Nothing is buffered yet, so LOF here is the true offset of the first row.
        fix(1) = LOF(stream)

        ' setdither runs once before the rows and enddither after them. In between, ditherline
        ' turns each RGB row in fc into one byte per pixel in fd, used as a palette index.
        dither.setdither(widew - 1, pal, prefkapcols)

        Do While col <= highw
            ProgressBar1.Value = col
            If col Mod 10 = 0 Then Application.DoEvents()

            seg = 0

            ' fix(col+1) starts at this row's offset. addkap adds one for each byte of the row, so
            ' it ends as the next row's offset.
            fix(col + 1) = fix(col)

            ' Rows below 128 take a single byte here (col 5 gives 5). Larger rows use the same
            ' 7-bit groups as rle_enc_open.
            If col < 128 Then
                byptr = col
                addkap(stream, byptr, nkp, kapstream, fix(col + 1))
            Else
                If col < 16384 Then
                    byptr = col \ 128 + 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    byptr = col Mod 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                Else
                    byptr = col \ 16384 + 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    byptr = ((col Mod 16384) \ 128) + 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    byptr = col Mod 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                End If
            End If
            If wtmode = 2 Then
                fo = VMImage.Image_copy(fidib, 0, col - 1, widew, col)
            Else
                fo = warp_piece(0, widew, col - 1, col - 1, 1, 24, preftransrgb, False)
            End If

            seg = 0

            ' Reads the row's colours pixel by pixel into fc for the ditherer.
            For ii = 0 To widew - 1
                FreeImage.GetPixelColor(fo, ii, 0, fc(ii))
            Next
            dither.ditherline(fc, fd)

            Do While seg < widew

                colorbits = CType(fd(seg) + 1, Byte)

                cntmax = 0
                For iii = seg + 1 To widew - 1
                    ' A run ends at a different index or once cntmax has passed 4000, so cntmax is
                    ' at most 4001.
                    If CType(fd(iii) + 1, Byte) <> colorbits Or cntmax > 4000 Then Exit For
                    cntmax = cntmax + 1

                Next iii

                If colorbits > cols Then colorbits = 1
                ' Worked examples with widthmax 8 and index 3. If cntmax is 5, the single byte is
                ' 24 + 5 = 29, with its high bit clear. If cntmax is 300, the bytes are 128 + 24 +
                ' 2 = 154, then 300 Mod 128 = 44.
                If cntmax < (widthmax) Then
                    byptr = colorbits * widthmax + cntmax
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                Else
                    If cntmax < widthmax * 128 Then
                        byptr = 128 + colorbits * widthmax + cntmax \ 128
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                        byptr = cntmax Mod 128
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    Else
                        byptr = 128 + colorbits * widthmax + cntmax \ 16384
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                        byptr = 128 + ((cntmax \ 128) Mod 128)
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                        byptr = cntmax Mod 128
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    End If
                End If
                seg = seg + cntmax + 1

            Loop

            ' The row terminator goes through the buffer, so it is counted in fix(col+1).
            byptr = 0
            addkap(stream, byptr, nkp, kapstream, fix(col + 1))

            freeimage_unload(fo)
            freeimage_unload(fquant)

            col = col + 1
        Loop

        dither.enddither()

        ' Shrinks the buffer to the nkp+1 bytes actually filled. These must be flushed before
        ' highstream and the table, which go directly to the file.
        ReDim Preserve kapstream(nkp)
        FilePut(stream, kapstream)
        FilePut(stream, highstream)

        ' Everything is flushed at this point, so LOF is the offset of the row table.
        longfile = LOF(stream)

        For i = 1 To highw
            bigendb(CType(fix(i), UInt32), outline)
            FilePut(stream, outline(1))
            FilePut(stream, outline(2))
            FilePut(stream, outline(3))
            FilePut(stream, outline(4))
        Next i

        bigendb(longfile, outline)

        FilePut(stream, outline(1))
        FilePut(stream, outline(2))
        FilePut(stream, outline(3))
        FilePut(stream, outline(4))

        FileClose(stream)

        ProgressBar1.Visible = False

    End Sub
    ''' <summary>
    ''' Same output as rle_enc, but each row is quantized on its own with FreeImage instead of
    ''' dithered. No transparent index is assigned.
    ''' </summary>
    Private Sub rle_enc_nodither(ByVal gfile As String, ByVal cols As Integer, ByVal pal() As RGBQUAD, wtmode As Byte)

        'necessary RLE encoded file format

        '       byte        ;version (not currently checked)
        '       byte        ;usable screen width
        '       byte        ;usable screen height
        '       byte        ;# of color bits | # of trans bits when BSB v.2.x style
        '                   ;Pieces/#bit planes | Flags | width (3bits) when BSB v1.x style
        '       byte[5*#]   ;image offsets	 
        '       seq. {
        '                   ;if streams 0-15 flag, >15 are always BSB v2.x style
        '         byte      ;Pieces/#bit planes | Flags | width (3bits) 
        '         byte      ;expand | count (7 bits)
        '       }
        'seq.row} 

        Dim colorbits, byptr As Byte
        Dim col, seg, cntmax, widthmax, stream, highstream As Integer

        Dim i As Integer

        Dim iii, prevenc As Integer

        Dim fo, fquant As FIBITMAP

        Dim outline(4) As Byte

        Dim fix(highw + 1) As Long

        Dim longfile As Long

        Dim nkp As Integer

        Dim kapstream(4000) As Byte

        Dim fi As IntPtr
        Dim fd(widew - 1) As Byte

        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = highw

        prevenc = FileLen(gfile)

        stream = FreeFile()

        FileOpen(stream, gfile, OpenMode.Binary, OpenAccess.ReadWrite)


        highstream = 0

        col = 1

        byptr = 26
        FilePut(stream, byptr, prevenc + 1)

        byptr = 0
        nkp = -1
        FilePut(stream, byptr)             'version

        cols = prefkapcols
        If cols = 3 Then byptr = 2
        If cols = 7 Then byptr = 3
        If cols = 15 Then byptr = 4
        If cols = 31 Then byptr = 5
        If cols = 63 Then byptr = 6
        If cols = 127 Then byptr = 7

        'width mask

        FilePut(stream, byptr)

        widthmax = 2 ^ (7 - byptr)

        fix(1) = LOF(stream)

        Do While col <= highw
            ProgressBar1.Value = col
            If col Mod 10 = 0 Then Application.DoEvents()

            seg = 0

            fix(col + 1) = fix(col)

            If col < 128 Then
                byptr = col
                addkap(stream, byptr, nkp, kapstream, fix(col + 1))
            Else
                If col < 16384 Then
                    byptr = col \ 128 + 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    byptr = col Mod 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                Else
                    byptr = col \ 16384 + 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    byptr = ((col Mod 16384) \ 128) + 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    byptr = col Mod 128
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                End If
            End If
            If wtmode = 2 Then
                fo = VMImage.Image_copy(fidib, 0, col - 1, widew, col)
            Else
                fo = warp_piece(0, widew, col - 1, col - 1, 1, 24, preftransrgb, False)
            End If
            ' Quantizing to an 8-bit bitmap gives one byte per pixel. Copying widew bytes of
            ' scanline 0 into fd therefore yields one palette index per pixel.
            fquant = FreeImage.ColorQuantizeEx(fo, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, prefkapcols, prefkapcols, pal)

            seg = 0

            fi = FreeImage.GetScanLine(fquant, 0)

            FreeImage.CopyMemory(fd, fi, widew)

            Do While seg < widew

                colorbits = CType(fd(seg) + 1, Byte)

                cntmax = 0
                For iii = seg + 1 To widew - 1
                    If CType(fd(iii) + 1, Byte) <> colorbits Or cntmax > 4000 Then Exit For
                    cntmax = cntmax + 1

                Next iii

                If colorbits > cols Then colorbits = 1
                If cntmax < (widthmax) Then
                    byptr = colorbits * widthmax + cntmax
                    addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                Else
                    If cntmax < widthmax * 128 Then
                        byptr = 128 + colorbits * widthmax + cntmax \ 128
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                        byptr = cntmax Mod 128
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    Else
                        byptr = 128 + colorbits * widthmax + cntmax \ 16384
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                        byptr = 128 + ((cntmax \ 128) Mod 128)
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                        byptr = cntmax Mod 128
                        addkap(stream, byptr, nkp, kapstream, fix(col + 1))
                    End If
                End If
                seg = seg + cntmax + 1

            Loop

            byptr = 0
            addkap(stream, byptr, nkp, kapstream, fix(col + 1))

            freeimage_unload(fo)
            freeimage_unload(fquant)

            col = col + 1
        Loop

        ReDim Preserve kapstream(nkp)
        FilePut(stream, kapstream)
        FilePut(stream, highstream)

        longfile = LOF(stream)

        For i = 1 To highw
            bigendb(CType(fix(i), UInt32), outline)
            FilePut(stream, outline(1))
            FilePut(stream, outline(2))
            FilePut(stream, outline(3))
            FilePut(stream, outline(4))
        Next i

        bigendb(longfile, outline)

        FilePut(stream, outline(1))
        FilePut(stream, outline(2))
        FilePut(stream, outline(3))
        FilePut(stream, outline(4))

        FileClose(stream)

        ProgressBar1.Visible = False

    End Sub

#End Region

    ''' <summary>
    ''' Extracts the zip archive at fstem\fname.fext into a sibling folder named fname plus "kmz".
    ''' It then repoints fstem, fname and fext at doc.kml inside that folder, keeping the old folder
    ''' and name in kmzfstem and kmzfname.
    ''' </summary>
    Private Sub getkmz(ByRef gfile As String)
        'copied function from getzip
        'does not need parallels

        Dim ZipFile1 As Ionic.Zip.ZipFile

        ZipFile1 = New Ionic.Zip.ZipFile()

        ' Removes any earlier extraction first. Otherwise ExtractExistingFileAction.Throw would
        ' fail on the leftover files.
        If Directory.Exists(fstem & "\" & fname & "kmz") Then
            Directory.Delete(fstem & "\" & fname & "kmz", True)
        End If

        Try
            ZipFile1.Initialize(fstem & "\" & fname & "." & fext)
            ZipFile1.ExtractAll(fstem & "\" & fname & "kmz", Ionic.Zip.ExtractExistingFileAction.Throw)
        Finally
            ' Dispose sits in Finally, so the zip is released even when extraction throws.
            ZipFile1.Dispose()
        End Try

        kmzfstem = fstem
        fstem = fstem & "\" & fname & "kmz"
        kmzfname = fname
        fname = "doc"
        fext = "kml"

        ' gfile becomes the extraction folder with a trailing backslash, not a file name.
        gfile = fstem & "\"

        If batchmode = "" Then
            disptt("Files extracted to : " & fstem)
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds a PNG from a .map file. It writes the PNG signature to gmap.png in a per-log temp
    ''' folder, walks past the .map header while taking its four corner coordinates, and copies
    ''' every remaining byte after the signature. It then pairs the image corners with those
    ''' coordinates and sets the datum.
    ''' </summary>
    Private Sub getgmap(ByRef gfile As String)

        'opens the .map file,
        '    writes a PNG replacement to the temp folder

        'note  http://www.adobe.com/devnet/fireworks/articles/png_alpha_transparency.html
        'presumes no stream

        Dim pngsig() As Byte = {137, 80, 78, 71, 13, 10, 26, 10}

        Dim outmap As String

        Dim width As Integer

        Dim infilestream() As Byte

        Dim filestream, pngstream As Integer

        Dim framez, latn, newfilen As Integer

        Dim ichar As Byte

        Dim instring As String

        Dim lonn As Double

        If (temppath = "") Then
            ' With no temp path set, the local application data folder is used.
            temppath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)


        End If

        'set up path for temp files
        outmap = temppath & "\mapc2mapc_" & logno

        If (Not System.IO.Directory.Exists(outmap)) Then
            System.IO.Directory.CreateDirectory(outmap)
        End If

        outmap = outmap & "\gmap.png"

        ' The old file is deleted first. Binary FileOpen does not truncate, so bytes from a longer
        ' earlier file would otherwise remain.
        If File.Exists(outmap) Then
            Kill(outmap)
        End If

        pngstream = FreeFile()

        FileOpen(pngstream, outmap, OpenMode.Binary, OpenAccess.Write)

        FilePut(pngstream, pngsig)

        Try
        filestream = FreeFile()
        FileOpen(filestream, gfile, OpenMode.Binary, OpenAccess.Read)

        ' The first string's length is a single byte. The later strings have Integer lengths that
        ' maplen checks against the bytes left.
        FileGet(filestream, ichar)
        instring = StrDup(ichar, " ")
        FileGet(filestream, instring)
        disptt(instring)

        FileGet(filestream, width)
        instring = StrDup(maplen(filestream, width), " ")
        FileGet(filestream, instring)
        disptt(instring)

        FileGet(filestream, width)
        instring = StrDup(maplen(filestream, width), " ")
        FileGet(filestream, instring)
        disptt(instring)

        ' This Double is read only to move past it, and lonn is overwritten later.
        FileGet(filestream, lonn)

        jpts = 4

        ' The four corner latitude and longitude pairs are kept both in plat/plon and in lat/lon.
        ' jpts records that there are four reference points.
        For latn = 1 To 4
            FileGet(filestream, plat(latn))
            lat(latn) = plat(latn)
            FileGet(filestream, plon(latn))
            lon(latn) = plon(latn)
        Next latn

        FileGet(filestream, lonn)
        FileGet(filestream, ichar)
        FileGet(filestream, framez)
        instring = StrDup(maplen(filestream, framez), " ")
        FileGet(filestream, instring)
        disptt(instring)

        FileGet(filestream, framez)
        instring = StrDup(maplen(filestream, framez), " ")
        FileGet(filestream, instring)
        disptt(instring)

        FileGet(filestream, framez)
        instring = StrDup(maplen(filestream, framez), " ")
        FileGet(filestream, instring)
        disptt(instring)

        ' After this 72-byte block, Seek gives the 1-based position of the first image byte.
        instring = StrDup(72, " ")
        FileGet(filestream, instring)

        newfilen = Seek(filestream)

        'get past III = 
        If InStr(instring, "tile", CompareMethod.Text) = 64 Then newfilen = newfilen - 1

        ' An upper bound of LOF - newfilen gives exactly the bytes from newfilen to the end. For
        ' example, LOF 1000 and newfilen 901 give 100 bytes.
        ReDim infilestream(LOF(filestream) - newfilen)

        FileGet(filestream, infilestream, newfilen)
        FilePut(pngstream, infilestream)

        FileClose(filestream)
        FileClose(pngstream)
        Catch
            ' Only the PNG stream is closed here, because maplen closes the .map stream itself
            ' before throwing.
            FileClose(pngstream)
            Throw
        End Try

        'read header data
        getidata(outmap, iwide, ihigh)

        ' Pixel corners 1 to 4 are top-left, bottom-left, bottom-right and top-right (y grows
        ' downward). They match corners 1 to 4 of lat/lon read above.
        pix(1) = 0
        piy(1) = 0
        pix(2) = 0
        piy(2) = ihigh
        pix(3) = iwide
        piy(3) = ihigh
        pix(4) = iwide
        piy(4) = 0

        'ignore header datum

        indatn = "WGS84"

        'dialec doesnt like WGS84
        ' also make sure that it is CAPITALS WGS 84 or WGS84
        If indatn = "WGS84" Then indatn = "WGS 84"

        ' finddatum looks up the datum name and returns its index in indati.
        finddatum(indatn, indati)
    End Sub

    ''' <summary>
    ''' Seek is the 1-based position of the next byte, so LOF - Seek + 1 bytes remain. For example,
    ''' LOF 100 and Seek 91 allow n from 0 to 10. On failure the file is closed before throwing.
    ''' </summary>
    Private Function maplen(ByVal fs As Integer, ByVal n As Integer) As Integer
        'string length read from the .map file must fit in the rest of the file
        If n < 0 OrElse n > LOF(fs) - Seek(fs) + 1 Then
            FileClose(fs)
            Throw New InvalidDataException("Invalid string length in .map file")
        End If
        Return n
    End Function

    ''' <summary>
    ''' Runs 7-Zip's extract command on gfile into a folder named fname plus "tar", waiting for it
    ''' to finish. If Shell throws, a message is shown and all paths are left unchanged.
    ''' </summary>
    Private Sub gettar(ByRef gfile As String)

        'open path specified in the routine
        'call 7zip

        If pref7z = "" Then
            MsgBox("To create a TAR maps, install and Edit>Locate 7Zip")
            Exit Sub
        End If


        If Directory.Exists(fstem & "\" & fname & "tar") Then
            Directory.Delete(fstem & "\" & fname & "tar", True)
        End If

        ' The executable, archive and output folder are each quoted so paths with spaces survive.
        ' The output folder is joined directly to the -o switch.
        Dim cmd7 As String = """" & pref7z & """ x  """ & gfile & """ -o""" & fstem & "\" & fname & "tar"""

        disptt((cmd7))

        Try
            Shell(cmd7, AppWinStyle.MinimizedFocus, True)
        Catch
            lmsgbox("Call to 7-Zip failed")
            Exit Sub
        End Try

        fstem = fstem & "\" & fname & "tar"

        ' The first .map file found, lowercased, becomes fname. If none exists, fname keeps its
        ' earlier value.
        For Each sFile As String In System.IO.Directory.GetFiles(fstem)
            If Path.GetExtension(LCase(sFile)) = ".map" Then
                fname = (Path.GetFileNameWithoutExtension(LCase(sFile)))
                Exit For
            End If
        Next

        ' Unlike getkmz, kmzfstem is set to the extraction folder itself. gfile then names the
        ' .map file inside it.
        kmzfstem = fstem
        fext = "map"
        gfile = fstem & "\" & fname & "." & fext

        If batchmode = "" Then
            disptt("Files extracted to : " & fstem)
        End If
    End Sub


End Class
