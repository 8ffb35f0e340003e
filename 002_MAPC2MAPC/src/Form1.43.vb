' Writes the current map image out in three georeferenced forms: a tiled RMP container, a GeoTIFF,
' and an ECW made by running GDAL on a temporary tagged TIFF. Each routine takes its output folder
' and name from the shared fstem and fname, asking for them when either is blank. The RMP and ECW
' routines set the target projection mb to WGS 84 and call warp_calc before reading the warped
' extent from p2pw, widew and highw, then fetch pixels through warp_piece. The RMP routine instead
' copies tiles straight from fidib when no warp is needed. The RMP and GeoTIFF routines leave the
' written path in cpath.
Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.IO
Imports FreeImageAPI
Imports FreeImageAPI.Metadata
Imports System.IO.Compression
Imports BitMiracle.LibTiff.Classic

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the RMP in one pass: a 128-byte directory plus checksum at the front, the tile index
    ''' (tlm) at uoff, the tile images (a00) after it, then the ICS and MSF blobs, a MAGELLAN
    ''' trailer and a body checksum. Directory offsets are zero-based while FilePut positions are
    ''' one-based, which is where the many +1 and -1 adjustments come from.
    ''' </summary>
    Private Sub putrmp()

        'save map
        Dim bb As Boolean
        Dim p As Int32
        Dim o As Integer
        Dim em(2) As world
        Dim mem As FIMEMORY
        Dim tx, ty, ih, ii, il, ntiles As Integer
        Dim bytes() As Byte
        Dim sz, mz As Integer
        Dim mbyte As Byte
        Dim hname As String
        Dim rmpfile As String
        Dim b As String
        Dim bm, bn, bo As Integer
        Dim s, v, w As Integer
        Dim az() As Byte
        Dim saveflag As FREE_IMAGE_SAVE_FLAGS
        Dim soff, eoff, tsz As Integer
        Dim dib As FIBITMAP
        Dim dib1 As FIBITMAP
        Dim pxoff, pyoff As Single
        Dim saveresult As Boolean
        Dim latn, lone As Double
        Dim lats, lonw As Double
        If fstem = "" Or fname = "" Then
            hname = putfile("Save RMP file", "*.rmp", "RMP files (*.rmp)|*.rmp")
            If hname = "" Then Return
            Module1.fname = IO.Path.GetFileNameWithoutExtension(hname)
            Module1.fstem = IO.Path.GetDirectoryName(hname)
        End If
        ldisptt(p2p.grid)
        ldisptt(p2ll.y0)
        ' bb is set when the source has a grid, a zero scale term, or a rotation term whose ratio
        ' to the scale exceeds 1e-6; only an unrotated, grid-free image is cut straight into
        ' tiles.
        If p2p.grid <> 0 Then bb = True
        If p2p.tf1 = 0 Or p2p.tf4 = 0 Then
            bb = True
        Else
            If Math.Abs(p2p.tf2 / p2p.tf4) > 0.000001 Then bb = True
            If Math.Abs(p2p.tf3 / p2p.tf1) > 0.000001 Then bb = True
        End If

        ' ma and mb are the source and target projections for warp_calc; the target is plain
        ' lat/long on WGS 84.
        ma = p2p
        mb.grid = 0
        finddatum("WGS 84", mb.datum)
        If bb Then
            warp_calc()
            Dim fi As FIBITMAP = fidib
        Else
            ' With no warp, the existing transform and pixel size stand in for the warped ones, so
            ' later code reads p2pw, widew and highw either way.
            p2pw = p2ll
            widew = iwide
            highw = ihigh
        End If
        ' The top-right and bottom-left pixel corners give the north/east and south/west bounds
        ' used for tile numbering and the tlm header.
        Call xy2ll(widew, 0, latn, lone, p2pw)
        Call xy2ll(0, highw, lats, lonw, p2pw)

        Dim sl As Int32
        ' The template is read whole into a string of the file's length, its placeholders are
        ' filled in, and sl keeps the final length for the directory.
        b = StrDup(CInt(FileLen(My.Application.Info.DirectoryPath & "\template.msf")), "X")
        p = FreeFile()
        FileOpen(p, My.Application.Info.DirectoryPath & "\template.msf", OpenMode.Binary, OpenAccess.Read)
        FileGet(p, b)
        FileClose(p)
        b = Replace(b, "aaa", prefrmpprov, , , CompareMethod.Text)

        b = Replace(b, "bbb", prefrmpgroup, , , CompareMethod.Text)
        b = Replace(b, "ddd", Now, , , CompareMethod.Text)
        b = Replace(b, "ccc", Module1.fname, , , CompareMethod.Text)
        sl = Len(b)


        Dim ns, ew As Double
        ' Degrees spanned by one 256-pixel tile; with tf4 = -0.0001, ns comes out as 0.0256.
        ns = -256 * p2pw.tf4
        ew = 256 * p2pw.tf1
        ldisptt(ns & " td " & ew)



        zl = 1
        Dim nt As Integer = 10164
        Dim tlmsize As Integer
        Dim tlmtiles As Integer = 150
        Dim mapmstart As Integer = 168
        Dim uoff As Integer = 190
        Dim pb As Int32

        ' Tiles are numbered on a global grid anchored at 90N, 180W. For example, latn = 51.5 and
        ' ns = 0.0256 give floor(38.5 / 0.0256) = 1503.
        atiley(zl) = Math.Floor((90 - latn) / ns)
        atilex(zl) = Math.Floor((180 + lonw) / ew)
        btiley(zl) = Math.Floor((90 - lats) / ns)
        btilex(zl) = Math.Floor((180 + lone) / ew)

        ' top and left maybe should be bigger than the minimum
        If batchmode = "" Then disptt(atilex(zl) & " atilexy " & atiley(zl))

        If batchmode = "" Then disptt(btilex(zl) & " btilexy " & btiley(zl))

        ' The warped origin is moved onto the tile grid, so tile (atilex, atiley) starts at pixel
        ' 0,0 of the output raster.
        p2pw.y0 = 90 - (atiley(zl) * ns)
        p2pw.x0 = (atilex(zl) * ew) - 180
        Dim cutx, cuty As Integer
        If Not bb Then
            ' cutx and cuty shift each copy window so it lines up with the aligned grid. A
            ' positive shift is clamped to 0 below.
            cutx = (p2pw.x0 - p2ll.x0) / ew * 256
            cuty = (p2ll.y0 - p2pw.y0) / ns * 256
            ldisptt(cutx & " image offsets " & cuty)
            Call ll2xy(latn, lonw, pxoff, pyoff, p2pw)
            ldisptt(pxoff & " pixel offsets " & pyoff)
            If cutx > 0 Then cutx = 0
            If cuty > 0 Then cuty = 0
        End If
        If batchmode = "" Then ldisptt("New image is " & btilex(zl) - atilex(zl) + 1 & " tiles wide by " & btiley(zl) - atiley(zl) + 1 & " high")

        If batchmode = "" Then ldisptt("Tile coordinates of top left + " & p2pw.x0 & " xy " & p2pw.y0)
        ' Both ranges are inclusive; for example, x 1503..1506 and y 900..902 give 4 * 3 = 12
        ' tiles.
        ntiles = (btilex(zl) - atilex(zl) + 1) * (btiley(zl) - atiley(zl) + 1)
        disptt("no of tiles = " & ntiles)
        ' At ntiles + 1 the block-switch test in the loop never fires, so a small map keeps every
        ' entry in the first block at uoff + 4188.
        tlmtiles = ntiles + 1
        ' Above 140 tiles the index is split into 1992-byte blocks. For 200 tiles, tlmsize is
        ' ceil(200 / 80) = 3, tlmtiles is 200 \ 4 + 1 = 51, and nt is 10164 + 1992 * 4 = 18132.
        If ntiles > 140 Then
            tlmsize = (ntiles + 79) \ 80
            ldisptt(tlmsize & " index entries")
            tlmtiles = (ntiles \ (tlmsize + 1)) + 1
            ldisptt(tlmtiles & " index blocksize")
            nt = 10164 + (1992 * (tlmsize + 1))
            ldisptt(nt & " tlm size")
            ' ih and ii both start at the second block. ih is the cursor for later leaf blocks, ii
            ' writes entries into this top block, and il = ii + 1592 is where the list of leaf
            ' offsets goes.
            ih = uoff + 4188 + 1992 + 1
            ii = uoff + 4188 + 1992 + 1
            il = ii + 1592
        End If
        rmpfile = fstem & "\" & fname & ".rmp"
        cpath = rmpfile
        saveflag = setjq()
        ' The old file is removed first because binary FilePut overwrites in place and would leave
        ' stale bytes past the new end.
        If IO.File.Exists(rmpfile) Then Kill(rmpfile)

        o = FreeFile()

        FileOpen(o, rmpfile, OpenMode.Binary, OpenAccess.ReadWrite)
        hname = "MAGELLAN"
        ' Position 131 is zero-based offset 130, right after the 128-byte directory and its 2-byte
        ' checksum.
        FilePut(o, hname, 131)
        hname = "[T_layers]" & vbNewLine & "0=TOPO1" & vbNewLine & vbNullChar
        ' This is the rmp.ini body: 10 + 2 + 7 + 2 + 1 = 22 bytes, matching the length written to
        ' the directory.
        FilePut(o, hname, mapmstart + 1)
        'end of usual headers
        FilePut(o, ntiles, nt + uoff + 1)
        ' soff is the one-based write position for tile data, just past the a00 tile count at
        ' zero-based uoff + nt.
        soff = uoff + nt + 4 + 1
        FilePut(o, 1, uoff + 1)
        FilePut(o, ntiles, uoff + 5)
        Dim tilepix As Short = 256

        Dim pointint As Integer
        FilePut(o, tilepix, uoff + 9)
        FilePut(o, tilepix, uoff + 11)
        FilePut(o, 1, uoff + 13)
        FilePut(o, ns, uoff + 17)
        FilePut(o, ew, uoff + 25)
        FilePut(o, lonw, uoff + 33)
        ' Latitudes are stored negated in the bounds.
        FilePut(o, -latn, uoff + 41)
        FilePut(o, lone, uoff + 49)
        FilePut(o, -lats, uoff + 57)
        FilePut(o, 256, uoff + 152 + 1) 'rtblockper tile 8*4

        FilePut(o, nt, uoff + 156 + 1)
        FilePut(o, 1, uoff + 256 + 1) 'vcourse
        FilePut(o, 99, uoff + 260 + 1) 'has grid

        ' These are the first leaf's two counts, written in the same pair form that the loop uses
        ' for each later leaf.
        pointint = tlmtiles - 1
        FilePut(o, pointint, uoff + 4188 + 1)
        pointint = tlmtiles - 1 + 65536
        FilePut(o, pointint, uoff + 4192 + 1)
        If ntiles > 140 Then
            FilePut(o, ntiles, ii)
            ii = ii + 4
            FilePut(o, tlmsize, ii)
            ii = ii + 4
            ' Index pointers are relative to uoff + 256. 3932 is the first leaf (uoff + 4188) and
            ' 5924 = 3932 + 1992 is the top block.
            FilePut(o, 5924, uoff + 264 + 1)
        Else
            FilePut(o, 3932, uoff + 264 + 1)
        End If

        ' eoff is the entry cursor in the current leaf, starting after its two 4-byte counts.
        eoff = uoff + 4188 + 4 + 4 + 1

        ProgressBar1.Minimum = 0
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = btilex(zl) + 1 - atilex(zl)
        ProgressBar1.Visible = True
        bm = 0
        ' X is the outer loop, so bm numbers tiles column by column and index entries follow that
        ' order.
        For tx = atilex(zl) To btilex(zl)
            ProgressBar1.Value = tx - atilex(zl)
            For ty = atiley(zl) To btiley(zl)
                bm = bm + 1
                bn = (tx - atilex(zl)) * 256
                bo = (ty - atiley(zl)) * 256

                ' Warped tiles are resampled directly into a 256-pixel square; unwarped tiles are
                ' cut from fidib with the cutx and cuty shift.
                If bb Then
                    dib = warp_piece(bn, bn + 256 - 1, bo, bo + 256 - 1, 2, 24, Module1.preftransrgb, False)
                    ' sharpen
                    If prefsharp Then Call unsharp(dib, 0.6, False)
                Else
                    dib = Image_copy(fidib, bn + cutx, bo + cuty, bn + 256 + cutx, bo + 256 + cuty)
                    If FreeImageAPI.FreeImage.GetBPP(dib) = 32 Then
                        dib1 = FreeImageAPI.FreeImage.ConvertTo24Bits(dib)
                        Call freeimage_unload(dib)
                        dib = dib1
                    End If
                End If
                ' The memory stream's position after saving gives the encoded size tsz. The stream
                ' is then rewound, copied into bytes and closed.
                mem = FreeImageAPI.FreeImage.OpenMemory(0, 0)
                If prefrmppng Then
                    dib1 = FreeImage.ColorQuantizeEx(dib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
                    Call MakeTrans(dib1, dib, ee)
                    Call freeimage_unload(dib)
                    saveresult = FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, dib1, mem, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                    Call freeimage_unload(dib1)
                Else
                    saveresult = FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, dib, mem, saveflag)
                    Call freeimage_unload(dib)
                End If
                ' A failed encode ends the whole program via End.
                If saveresult = False Then
                    lmsgbox("Unable to save to memory")
                    End
                End If
                tsz = FreeImageAPI.FreeImage.TellMemory(mem)

                ReDim bytes(tsz - 1)
                FreeImageAPI.FreeImage.SeekMemory(mem, 0, SeekOrigin.Begin)

                FreeImageAPI.FreeImage.ReadMemory(bytes, tsz, tsz, mem)
                FreeImageAPI.FreeImage.CloseMemory(mem)

                ' Multiples of tlmtiles go to the top block, all others to the current leaf. With
                ' 200 tiles: 1-50 go to leaf 1, 51 to top, 52-101 to leaf 2, 102 to top, 103-152
                ' to leaf 3, 153 to top, and 154-200 to leaf 4.
                If bm Mod tlmtiles <> 0 Then

                    'don't write index
                    If (bm Mod tlmtiles = 1) And ntiles > 140 Then
                        ' The first tile of each leaf records that leaf's offset, relative to uoff
                        ' + 256, in the list at il.
                        If bm = 1 Then
                            FilePut(o, 3932, il)
                            il = il + 4
                        Else
                            FilePut(o, (ih - 256 - uoff - 1), il)
                            il = il + 4
                        End If
                    End If
                    ' Each entry is x, y, a zero and the tile's offset within a00; the first
                    ' tile's offset is 4, just after the count.
                    writeint(o, tx, eoff)
                    writeint(o, ty, eoff)
                    writeint(o, 0, eoff)
                    'offset = 1 then 0
                    writeint(o, soff - 1 - uoff - nt, eoff)
                Else
                    writeint(o, tx, ii)
                    writeint(o, ty, ii)
                    writeint(o, 0, ii)
                    'offset = 1 then 0
                    writeint(o, soff - 1 - uoff - nt, ii)
                    ' put number of records in record

                    ih = ih + 1992
                    ' For example, the last leaf gets min(50, 200 - 153) = 47.
                    pb = min(tlmtiles - 1, ntiles - bm)

                    writeint(o, pb, ih)
                    writeint(o, pb + 65536, ih)
                    ' Writing the two counts moved ih on 8 bytes, so entries start there and ih is
                    ' wound back to the block start for the next 1992 step.
                    eoff = ih
                    ih = ih - 8

                End If
                ' Each tile is stored as a 4-byte length followed by its encoded bytes.
                writeint(o, tsz, soff)
                FilePut(o, bytes, soff)
                soff = soff + tsz
            Next ty
        Next tx


        'write bmp header

        mz = soff - nt - uoff - 1

        ' s, v and w record zero-based offsets and the ICS length for the directory; mz above is
        ' the a00 length including its tile count.
        s = soff - 1
        bytes = System.IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\bmp4bit.ics")

        FilePut(o, bytes, soff)
        soff = soff + bytes.Length
        v = soff - 1
        w = bytes.Length
        FilePut(o, b, soff, False)
        soff = soff + sl


        hname = "MAGELLAN"
        FilePut(o, hname, soff)
        soff = soff + 8

        ' The body checksum covers position 131 up to soff - 1 in 256-byte chunks. The loop stops
        ' with fewer than 300 bytes left, and the final chunk of soff - sz bytes ends just before
        ' soff.
        checksum_clear()
        az = New Byte(255) {}

        sz = 131
        Do While sz <= soff - 300
            FileGet(o, az, sz)
            checksum_calc_bytes(az)

            sz = sz + 256
        Loop
        ReDim az(soff - sz - 1)
        FileGet(o, az, sz)
        checksum_calc_bytes(az)
        ' The checksum is stored as two bytes, high byte first.
        mbyte = (checksum \ 256) Mod 256
        FilePut(o, mbyte, soff)
        mbyte = (checksum Mod 256)
        FilePut(o, mbyte, soff + 1)
        checksum_clear()

        ' The directory holds a count of 5 at offsets 0 and 4, then five 24-byte entries from
        ' offset 8: a 12-byte null-padded name, a zero, an offset and a length. In total 8 + 5 *
        ' 24 = 128 bytes.
        FilePut(o, 5, 1)
        FilePut(o, 5, 5)


        ' Asterisks become nulls, padding the name to nine bytes before its three-byte extension.
        hname = Replace("rmp******ini", "*", vbNullChar, , , CompareMethod.Text)
        FilePut(o, hname, 1 + 8)
        FilePut(o, 0, 1 + 20)
        FilePut(o, mapmstart, 1 + 24)
        FilePut(o, 22, 1 + 28)
        hname = Replace("topo1****tlm", "*", vbNullChar, , , CompareMethod.Text)
        FilePut(o, hname, 1 + 32)
        FilePut(o, 0, 1 + 44)
        FilePut(o, uoff, 1 + 48)
        FilePut(o, nt, 1 + 52)
        hname = Replace("topo1****a00", "*", vbNullChar, , , CompareMethod.Text)
        FilePut(o, hname, 1 + 56)
        FilePut(o, 0, 1 + 68)
        ' a00 starts right after the tlm section.
        FilePut(o, uoff + nt, 1 + 72)
        FilePut(o, mz, 1 + 76)

        hname = Replace("BMP4BIT**ICS", "*", vbNullChar, , , CompareMethod.Text)
        FilePut(o, hname, 1 + 80)
        FilePut(o, 0, 1 + 92)
        FilePut(o, s, 1 + 96)
        FilePut(o, w, 1 + 100)
        hname = Replace("cvg_map**msf", "*", vbNullChar, , , CompareMethod.Text)
        FilePut(o, hname, 1 + 104)
        FilePut(o, 0, 1 + 116)
        FilePut(o, v, 1 + 120)
        FilePut(o, sl, 1 + 124)
        'checksum 128 bytes
        ReDim az(127)
        ' A fresh checksum over the first 128 bytes is stored at zero-based 128 and 129, just
        ' before the MAGELLAN at 130.
        FileGet(o, az, 0 + 1)
        checksum_calc_bytes(az)

        mbyte = (checksum \ 256) Mod 256
        FilePut(o, mbyte, 128 + 1)
        mbyte = (checksum Mod 256)
        FilePut(o, mbyte, 128 + 2)
        FileClose(o)

        ProgressBar1.Visible = False
        disptt("Done RMP")

    End Sub

    ''' <summary>
    ''' Batch mode writes into an output subfolder of fstem; otherwise the user picks the path, and
    ''' a cancel skips both the write and the cpath update.
    ''' </summary>
    Private Sub putgeotiff(ByVal wtmode As Integer)

        tiffwrite.tfile = fstem & "\" & fname & ".tif"
        If batchmode <> "" Then
            ' fstem itself is changed, so code that runs afterwards sees the output folder.
            fstem = fstem & "\output"
            If Not IO.Directory.Exists(fstem) Then
                IO.Directory.CreateDirectory(fstem)
            End If
            tiffwrite.tfile = fstem & "\" & fname & ".tif"
        Else
            tiffwrite.tfile = putfile("Save GEOTIFF", fname, "Tiff files|*.tif")
            If tiffwrite.tfile = "" Then GoTo cancelled
        End If

        tiffwrite.write_tiff(wtmode)

        disptt("Done GEOTIFF")
        cpath = tiffwrite.tfile
cancelled:


    End Sub

    ''' <summary>
    ''' Warps the whole image to WGS 84, saves it as an LZW GeoTIFF with hand-built keys in a temp
    ''' folder, then runs the tool at prefgdal to convert it to ECW.
    ''' </summary>
    Private Sub putecw()

        Dim fpath As String
        Dim ecwfile As String
        Dim ecwtemp As String
        Dim gsx, gsy, fex, fey As Double
        Dim proj As Double
        Dim cargs As String
        Dim dib0 As FIBITMAP
        Dim ss As String

        Dim modelPixelScale As Double() = New Double(2) {}
        Dim tiePoints As Double() = New Double(5) {}
        Dim doubleParams As Double() = New Double(1) {}

        Dim geoKeys As UShort() = New UShort() {1, 1, 0, 7, 1024, 0, 1, _
                                                1, 1025, 0, 1, 1, _
                                                3075, 0, 1, 7, _
                                                2049, 34737, 7, 0, _
                                                2054, 0, 1, 9102, _
                                                2057, 34736, 1, 1, _
                                                2059, 34736, 1, 0}

        Dim geoKeyswgs As UShort() = New UShort() {1, 1, 0, 7, 1024, 0, 1, _
                                                2, 1025, 0, 1, 1, _
                                                2048, 0, 1, 4326, _
                                                2049, 34737, 7, 0, _
                                                2054, 0, 1, 9102, _
                                                2057, 34736, 1, 1, _
                                                2059, 34736, 1, 0}


        If no_gdal() Then
            Exit Sub
        End If
        ' The per-logno temp folder is emptied each run, so an earlier pdftemp.tif is never
        ' reused.
        pdftemp = IO.Path.GetTempPath & "pdftemp" & logno & "\"
        If Directory.Exists(pdftemp) Then Directory.Delete(pdftemp, True)
        Directory.CreateDirectory(pdftemp)

        fpath = pdftemp & "pdftemp.tif"
        If fstem = "" Or fname = "" Then
            ecwfile = putfile("Save ECW file", "*.ecw", "ECW files (*.ecw)|*.ecw")
            If ecwfile = "" Then GoTo cancelled
            Module1.fname = IO.Path.GetFileNameWithoutExtension(ecwfile)
            Module1.fstem = IO.Path.GetDirectoryName(ecwfile)
        End If

        ecwfile = fstem & "\" & fname & ".ecw"
        ' An existing ECW is overwritten without asking unless prefwarnor is set.
        If IO.File.Exists(ecwfile) And prefwarnor Then
            If MsgBox("OK to overwrite " & ecwfile, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                GoTo cancelled
            End If

        End If


        lose_undo()
        ma = p2p
        'sort out proj stuff
        If ma.grid = -3 Then
            ' Grids -3 and -8 keep their grid and the projected key set. proj = 6378137, the WGS
            ' 84 semi-major axis in metres, scales the pixel size and tie point; any other grid
            ' uses lat/long with proj = 1.
            mb.grid = -3
            geoKeyswgs = geoKeys
            proj = 6378137
            cargs = " -co ""Proj=MRWORLD"" -co ""Datum=WGS84"" "
        ElseIf ma.grid = -8 Then
            mb.grid = -8
            geoKeyswgs = geoKeys
            proj = 6378137
            cargs = " -co ""Proj=MRSPHERIC"" -co ""Datum=WGS84"" "
        Else
            mb.grid = 0
            proj = 1
            cargs = " -co ""Proj=GEODETIC"" -co ""Datum=WGS84"" "
        End If
        disptt("warp_calc")
        finddatum("WGS 84", mb.datum)
        warp_calc()
        dib0 = fidib
        Call xy2ll(widew, 0, gsx, gsy, p2pw)
        Call xy2ll(0, highw, fex, fey, p2pw)
        ' The full warped extent is rendered as one bitmap.
        dib0 = warp_piece(0, widew - 1, 0, highw - 1, 2, 24, Module1.preftransrgb, True)
        Cursor.Current = Cursors.WaitCursor

        geo = New MDM_GEOTIFF(dib0)
        ' The Y scale negates tf4, and the tie point maps raster 0,0 to the warped origin.
        modelPixelScale(0) = p2pw.tf1 * proj
        modelPixelScale(1) = -p2pw.tf4 * proj
        modelPixelScale(2) = 0
        geo.ModelPixelScale = modelPixelScale
        tiePoints(0) = 0
        tiePoints(1) = 0
        tiePoints(2) = 0
        tiePoints(3) = p2pw.x0 * proj
        tiePoints(4) = p2pw.y0 * proj
        tiePoints(5) = 0
        geo.ModelTiePoints = tiePoints

        ' Key 2059 reads index 0 (inverse flattening) and key 2057 reads index 1 (semi-major
        ' axis).
        doubleParams(0) = 298.257223563
        doubleParams(1) = 6378137
        geo.GeoDoubleParams = doubleParams

        geo.GeoASCIIParams = "WGS 84|"
        ' The key header declares version 1, revision 1.0 and seven keys. In geoKeyswgs, key 1024
        ' is 2 (geographic) with 2048 = 4326; in geoKeys it is 1 with 3075 set.
        geo.GeoKeyDirectory = geoKeyswgs

        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_TIFF, dib0, fpath, FREE_IMAGE_SAVE_FLAGS.TIFF_LZW)
        Call freeimage_unload(dib0)
        ' cargs carries the ECW projection and datum options; both paths are quoted.
        ecwtemp = " -of ECW " & cargs & " """ & fpath & """  """ & ecwfile & """"
        ldisptt("""" & prefgdal & """ " & ecwtemp)
        disptt("Converting with GDAL")
        ss = cmdshell("""" & prefgdal & """", ecwtemp)
        ' Output containing "error" in any case goes to disptt; anything else goes only to
        ' ldisptt.
        If InStr(LCase(ss), "error", CompareMethod.Text) <> 0 Then
            disptt(ss)
        Else
            ldisptt(ss)
        End If
        Cursor.Current = Cursors.Default

        disptt("Done ECW")
cancelled:


    End Sub

End Class
