' Loads a CompeGPS raster map (RMAP) whose tiles are either zlib-compressed 8-bit palette indices
' (type 2) or JPEG images (type 7). getrmap paints the whole map into one FreeImage bitmap in
' fidib. getrmapvif instead assembles larger square tiles and writes each one to its own file,
' then sizes the VMImage paging tables. Both follow the same path: read the header and palette,
' read the block offset table, save the calibration block to a .cal file for rmapcal, call
' lose_old, read the tile index, then decode each 256x256 tile at its stored offset. rmapsizeok
' checks each length read from the file before it is used to size a buffer or array.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.IO.Path
Imports FreeImageAPI
Partial Friend Class Form1
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the RMAP into fidib and sets iwide and ihigh to its size. It sets ipath and mapchanged
    ''' only once every tile has been pasted, so a file rejected part way through leaves both
    ''' unchanged.
    ''' </summary>
    Private Sub getrmap(ByVal gfile As String)
        Dim filno As Integer, ii As Integer, jj As Integer
        Dim astr As String
        Dim bb() As Byte
        Dim bb3 As Byte
        ' Holds block offsets from the header table, using indexes 1 to 20; entries past 20 are
        ' read but dropped, and only loff(1), the tile index block, is used later.
        Dim loff() As Integer = New Integer(20) {}
        Dim icount As Integer, typeimage As Integer, isize As Integer, imagesize As Integer, palsize As Integer
        Dim cstore As Integer, tempsize As Integer, plen As Integer, xused As Integer, yused As Integer
        Dim stream As FreeImageAPI.FIMEMORY
        Dim wbitmap As FreeImageAPI.FIBITMAP, dib3 As FreeImageAPI.FIBITMAP
        Dim pal(255) As FreeImageAPI.RGBQUAD
        Dim colorpalette_count As Integer
        ' Holds one decompressed palette tile; 256 x 256 = 65536 index bytes, so 70000 bytes
        ' leaves room above the 67000 capacity passed to the decompressor.
        Dim bb2(70000) As Byte
        filno = FreeFile()
        FileOpen(filno, gfile, OpenMode.Binary, OpenAccess.Read)
        astr = "CompeGPSRasterImage"
        ' FileGet into a string reads as many bytes as the string already holds, so the preset
        ' text only sets how many signature bytes are skipped; the bytes read are never compared.
        FileGet(filno, astr)
        tempsize = readint(filno)
        typeimage = readint(filno)
        If typeimage <> 7 And typeimage <> 2 Then
            lmsgbox("Only RMAPS of type 2 and 7 are supported")
            FileClose(filno)
            Exit Sub
        End If
        icount = readint(filno)
        iwide = readint(filno)
        ' The height is stored negated, so a stored -2048 gives ihigh = 2048.
        ihigh = -readint(filno)
        disptt(CStr(iwide) & " image " & CStr(ihigh))
        tempsize = readint(filno)
        tempsize = readint(filno)
        palsize = readint(filno)
        tempsize = readint(filno)
        ' Adds 1 because VB file positions start at 1 while the stored offset starts at 0; the
        ' value is used after the offset table to reach the calibration block.
        isize = readint(filno) + 1
        tempsize = readint(filno)
        colorpalette_count = readint(filno)
        ' Each palette entry takes 4 bytes: blue, green, red and an unused byte. Entries past
        ' index 255 are still read so that later reads stay aligned.
        If typeimage = 2 Then
            For ii = 0 To colorpalette_count - 1
                FileGet(filno, bb3)
                If ii <= UBound(pal) Then pal(ii).rgbBlue = bb3
                FileGet(filno, bb3)
                If ii <= UBound(pal) Then pal(ii).rgbGreen = bb3
                FileGet(filno, bb3)
                If ii <= UBound(pal) Then pal(ii).rgbRed = bb3
                FileGet(filno, bb3)
            Next ii
        End If
        icount = readint(filno)
        ' Each table entry is two integers, and only the first, the offset, is kept.
        For ii = 1 To icount
            tempsize = readint(filno)
            If ii <= UBound(loff) Then loff(ii) = tempsize
            tempsize = readint(filno)
        Next ii
        ' Reads at position isize, which puts the following readint calls at the calibration
        ' block.
        readint(filno, isize)
        cstore = readint(filno)
        ' Rejects a negative length or one larger than the whole file before ReDim can allocate
        ' from it.
        If Not rmapsizeok(filno, cstore, 1) Then
            lmsgbox("RMAP calibration size is invalid")
            FileClose(filno)
            Exit Sub
        End If
        ReDim bb(cstore - 1)
        FileGet(filno, bb)
        Dim gfile2 As String
        gfile2 = ChangeExtension(gfile, ".cal")
        ' The calibration block is written unchanged beside the map under the same base name, for
        ' example C:\maps\a.rmap gives C:\maps\a.cal, replacing any file already there.
        File.WriteAllBytes(gfile2, bb)
        Call rmapcal(gfile2)
        ' lose_old runs after calibration and before the new bitmap is allocated, so the old image
        ' is released even if allocation then fails.
        lose_old()
        If typeimage = 2 Then
            ' Type 2 maps get an 8-bit bitmap with the file palette, and pal(1) is passed as the
            ' fill colour; type 7 maps get a 24-bit bitmap for the decoded JPEG tiles.
            fidib = FreeImageAPI.FreeImage.AllocateEx(iwide, ihigh, 8, New Nullable(Of RGBQUAD)(pal(1)), FREE_IMAGE_COLOR_OPTIONS.FICO_DEFAULT, pal)
        Else
            fidib = FreeImageAPI.FreeImage.Allocate(iwide, ihigh, 24)
        End If
        If fidib.IsNull = True Then
            lmsgbox("Unable to allocate memory for RMAP " & CStr(iwide) & " x " & CStr(ihigh))
            jpts = 0
            FileClose(filno)
            Exit Sub
        End If
        freeimage_clear(fidib)
        ProgressBar1.Minimum = 0
        ' Progress is measured in pixel rows and moves forward one 256-row band at a time.
        ProgressBar1.Maximum = ihigh
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        ' loff(1) points to the tile index: an unused integer, the tile counts across and down,
        ' then one pair of integers per tile.
        isize = loff(1) + 1
        readint(filno, isize)
        tempsize = readint(filno)
        xused = readint(filno)
        yused = readint(filno)
        ' Each index entry is 8 bytes, so xused * yused entries must fit in the file. CLng keeps
        ' the product from overflowing Integer, for example 50000 x 50000.
        If xused < 0 Or yused < 0 OrElse Not rmapsizeok(filno, CLng(xused) * yused, 8) Then
            lmsgbox("RMAP tile index is invalid")
            FileClose(filno)
            ProgressBar1.Visible = False
            Exit Sub
        End If
        ' Sized so that tiles use indexes 1 to xused * yused; element 0 is unused.
        Dim xx3(xused * yused) As Integer
        For ii = 1 To UBound(xx3)
            xx3(ii) = readint(filno)
            tempsize = readint(filno)
        Next ii
        plen = 0
        ' plen counts tiles row by row across the image. With iwide = 600 there are 3 tiles per
        ' row, so the tile at jj = 256, ii = 512 is plen 6.
        For jj = 0 To ihigh - 1 Step 256
            ProgressBar1.Value = jj
            Application.DoEvents()
            For ii = 0 To iwide - 1 Step 256
                plen = plen + 1
                ' Stops if the image size needs more tiles than the index lists.
                If plen > UBound(xx3) Then
                    lmsgbox("RMAP tile index is invalid")
                    FileClose(filno)
                    ProgressBar1.Visible = False
                    Exit Sub
                End If
                isize = xx3(plen) + 1
                readint(filno, isize)
                ' Palette tiles have two integers before their compressed length, and these are
                ' skipped.
                If typeimage = 2 Then ' Palletize image
                    tempsize = readint(filno)
                    tempsize = readint(filno)
                End If
                cstore = readint(filno)
                If Not rmapsizeok(filno, cstore, 1) Then
                    lmsgbox("RMAP tile size is invalid")
                    FileClose(filno)
                    ProgressBar1.Visible = False
                    Exit Sub
                End If
                ReDim bb(cstore - 1)
                FileGet(filno, bb)
                If typeimage = 2 Then ' Palletize image
                    imagesize = 67000
                    icount = MelsaLix.DotZLibCompressor.NativeMethods.UncompressByteArray(bb2, imagesize, bb, cstore)
                    For jj2 As Integer = 0 To 255
                        For ii2 As Integer = 0 To 255
                            If ii + ii2 < iwide And jj + jj2 < ihigh Then
                                ' Tile rows run top to bottom but FreeImage rows run bottom to
                                ' top, so y = ihigh - jj - jj2 - 1. With ihigh = 600, the top row
                                ' of the first band lands on row 599. Pixels past the right or
                                ' bottom edge are skipped.
                                bb3 = FreeImageAPI.FreeImage.SetPixelIndex(fidib, ii + ii2, ihigh - jj - jj2 - 1, bb2(jj2 * 256 + ii2))
                            End If
                            ' End stops the whole application at once, without returning to the
                            ' caller.
                            If Not bb3 Then
                                lmsgbox("RMAP setpixelindex failed")
                                End
                            End If
                        Next ii2
                    Next jj2
                Else ' JPG image
                    ' The JPEG bytes are copied into a FreeImage memory stream, and the stream is
                    ' moved back to offset 0 so that LoadFromMemory reads it from the start.
                    stream = FreeImageAPI.FreeImage.OpenMemory(0, UBound(bb) + 1)
                    FreeImageAPI.FreeImage.WriteMemory(bb, UBound(bb) + 1, 1, stream)
                    bb3 = FreeImageAPI.FreeImage.SeekMemory(stream, 0, SeekOrigin.Begin)
                    If Not bb3 Then
                        lmsgbox("RMAP JPG read failed")
                        End
                    End If
                    wbitmap = FreeImageAPI.FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_JPEG, stream)
                    FreeImageAPI.FreeImage.CloseMemory(stream)
                    ' Edge tiles are cropped to the part inside the image. With iwide = 600 and ii
                    ' = 512, only 88 columns are kept.
                    xused = min(iwide - ii, 256)
                    yused = min(ihigh - jj, 256)
                    If xused < 256 Or yused < 256 Then
                        dib3 = FreeImageAPI.FreeImage.Copy(wbitmap, 0, 0, xused, yused)
                        freeimage_unload(wbitmap)
                        wbitmap = dib3
                    End If
                    ' Paste takes top-left coordinates, so no flip is needed here. An alpha above
                    ' 255 makes FreeImage copy the tile rather than blend it.
                    bb3 = FreeImageAPI.FreeImage.Paste(fidib, wbitmap, ii, jj, 256)
                    freeimage_unload(wbitmap)
                    If Not bb3 Then
                        lmsgbox("RMAP JPG paste failed")
                        End
                    End If
                End If
            Next ii
        Next jj
        FileClose(filno)
        ipath = gfile
        mapchanged = True
        ProgressBar1.Visible = False
        ' redcross runs on the finished bitmap.
        redcross(fidib, iwide, ihigh)
    End Sub
    ''' <summary>
    ''' Reads the RMAP like getrmap but never builds the whole image in memory. Each large tile of
    ''' VMImage.vmTilesize pixels is assembled in dib3 from 256-pixel tiles, stored as a raw file in
    ''' vpath, and then the VMImage cache tables are sized for paging.
    ''' </summary>
    Private Sub getrmapvif(ByVal gfile As String)
        Dim filno As Integer, ii As Integer, jj As Integer, iii As Integer, jjj As Integer
        Dim filno_vif As Integer
        Dim astr As String
        Dim bb() As Byte
        Dim bb3 As Byte
        Dim loff() As Integer = New Integer(20) {}
        Dim icount As Integer, typeimage As Integer, isize As Integer, palsize As Integer
        Dim cstore As Integer, tempsize As Integer, xused As Integer, yused As Integer
        Dim stream As FreeImageAPI.FIMEMORY
        Dim wbitmap As FreeImageAPI.FIBITMAP, dib3 As FreeImageAPI.FIBITMAP, dtile3 As FreeImageAPI.FIBITMAP
        Dim rgbquad As FreeImageAPI.RGBQUAD
        Dim pal(255) As FreeImageAPI.RGBQUAD
        Dim colorpalette_count As Integer
        Dim bb2(70000) As Byte
        Dim file_index As Integer
        Dim ixtile As Integer, iytile As Integer
        Dim ixtile256 As Integer, iytile256 As Integer
        ' Holds one large tile as 24-bit colour integers, indexed by column and then row.
        Dim itilepix(VMImage.vmTilesize - 1, VMImage.vmTilesize - 1) As Integer, xpc As Integer
        filno = FreeFile()
        FileOpen(filno, gfile, OpenMode.Binary, OpenAccess.Read)
        astr = "CompeGPSRasterImage"
        FileGet(filno, astr)
        tempsize = readint(filno)
        typeimage = readint(filno)
        If typeimage <> 7 And typeimage <> 2 Then
            lmsgbox("Only RMAPS of type 2 and 7 are supported")
            FileClose(filno)
            Exit Sub
        End If
        icount = readint(filno)
        iwide = readint(filno)
        ihigh = -readint(filno)
        VMImage.vmh = ihigh
        VMImage.vmw = iwide
        ' Rounds tile counts up so that partial edge tiles are included; with iwide = 3000,
        ' ixtile256 = 12.
        ixtile = (iwide + VMImage.vmTilesize - 1) \ VMImage.vmTilesize
        iytile = (ihigh + VMImage.vmTilesize - 1) \ VMImage.vmTilesize
        ixtile256 = (iwide + 256 - 1) \ 256
        iytile256 = (ihigh + 256 - 1) \ 256
        disptt(CStr(iwide) & " image " & CStr(ihigh))
        tempsize = readint(filno)
        tempsize = readint(filno)
        palsize = readint(filno)
        tempsize = readint(filno)
        isize = readint(filno) + 1
        tempsize = readint(filno)
        colorpalette_count = readint(filno)
        If typeimage = 2 Then
            For ii = 0 To colorpalette_count - 1
                FileGet(filno, bb3)
                If ii <= UBound(pal) Then pal(ii).rgbBlue = bb3
                FileGet(filno, bb3)
                If ii <= UBound(pal) Then pal(ii).rgbGreen = bb3
                FileGet(filno, bb3)
                If ii <= UBound(pal) Then pal(ii).rgbRed = bb3
                FileGet(filno, bb3)
            Next ii
        End If
        icount = readint(filno)
        For ii = 1 To icount
            tempsize = readint(filno)
            If ii <= UBound(loff) Then loff(ii) = tempsize
            tempsize = readint(filno)
        Next ii
        readint(filno, isize)
        cstore = readint(filno)
        If Not rmapsizeok(filno, cstore, 1) Then
            lmsgbox("RMAP calibration size is invalid")
            FileClose(filno)
            Exit Sub
        End If
        ReDim bb(cstore - 1)
        FileGet(filno, bb)
        Dim gfile2 As String
        gfile2 = ChangeExtension(gfile, ".cal")
        File.WriteAllBytes(gfile2, bb)
        Call rmapcal(gfile2)
        lose_old()
        ' One scratch bitmap is reused for every large tile and is released on each exit path
        ' below.
        dib3 = FreeImageAPI.FreeImage.Allocate(VMImage.vmTilesize, VMImage.vmTilesize, 24)
        If dib3.IsNull = True Then
            lmsgbox("Unable to allocate VDIB")
            FileClose(filno)
            Exit Sub
        End If
        VMImage.vfile = temppath & "\mapc2mapc" & CStr(logno) & ".vif"
        ' The placeholder file fixes the name, and tiles go in a directory made from it:
        ' ...\mapc2mapc3.vif becomes ...\mapc2mapc3vif.
        File.WriteAllText(VMImage.vfile, "VIF Placeholder")
        vpath = Replace(LCase(VMImage.vfile), ".vif", "vif", , , CompareMethod.Text)
        ' The directory is cleared so that tiles from an earlier load cannot mix with this map.
        If Directory.Exists(vpath) Then Directory.Delete(vpath, True)
        Directory.CreateDirectory(vpath)
        ldisptt("vfile=" & VMImage.vfile & " " & CStr(filno_vif))
        ProgressBar1.Minimum = 0
        ' Progress counts large-tile columns.
        ProgressBar1.Maximum = ixtile
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        isize = loff(1) + 1
        readint(filno, isize)
        tempsize = readint(filno)
        xused = readint(filno)
        yused = readint(filno)
        If xused < 0 Or yused < 0 OrElse Not rmapsizeok(filno, CLng(xused) * yused, 8) Then
            lmsgbox("RMAP tile index is invalid")
            freeimage_unload(dib3)
            FileClose(filno)
            ProgressBar1.Visible = False
            Exit Sub
        End If
        Dim xx3(xused * yused) As Integer
        For ii = 1 To UBound(xx3)
            xx3(ii) = readint(filno)
            tempsize = readint(filno)
        Next ii
        file_index = 0
        For ii = 0 To ixtile - 1
            ProgressBar1.Value = ii
            For jj = 0 To iytile - 1
                For iii = 0 To VMImage.vmTilesize - 1 Step 256
                    Application.DoEvents()
                    For jjj = 0 To VMImage.vmTilesize - 1 Step 256
                        ' Maps a 256-pixel tile inside the large tile to its row-major place in
                        ' the index. The factor 4 steps four small tiles per large tile. With
                        ' ixtile256 = 12, ii = 1, jj = 0, iii = 512 and jjj = 256, the result is 2
                        ' + 4 + 12 + 0 + 1 = 19, which is row 1, column 6.
                        file_index = ((iii \ 256) + ((ii * 4))) + ((jjj \ 256) * ixtile256) + (jj * 4 * ixtile256) + 1
                        ' Positions past the end of the index are skipped, and that part of dib3
                        ' keeps whatever it already holds.
                        If file_index <= UBound(xx3) Then
                            isize = xx3(file_index) + 1
                            readint(filno, isize)
                            If typeimage = 2 Then ' Palletize image
                                tempsize = readint(filno)
                                tempsize = readint(filno)
                            End If
                            cstore = readint(filno)
                            If Not rmapsizeok(filno, cstore, 1) Then
                                lmsgbox("RMAP tile size is invalid")
                                freeimage_unload(dib3)
                                FileClose(filno)
                                ProgressBar1.Visible = False
                                Exit Sub
                            End If
                            ReDim bb(cstore - 1)
                            FileGet(filno, bb)
                            If typeimage = 2 Then ' Palletize image
                                xpc = 67000
                                ' Each palette tile is built in its own 256x256 8-bit bitmap, then
                                ' pasted into dib3 at its offset inside the large tile.
                                wbitmap = FreeImageAPI.FreeImage.AllocateEx(256, 256, 8, New Nullable(Of RGBQUAD)(pal(1)), FREE_IMAGE_COLOR_OPTIONS.FICO_DEFAULT, pal)
                                icount = MelsaLix.DotZLibCompressor.NativeMethods.UncompressByteArray(bb2, xpc, bb, cstore)
                                For jj2 As Integer = 0 To 255
                                    For ii2 As Integer = 0 To 255
                                        If iii + ii2 < iwide And jjj + jj2 < ihigh Then
                                            ' Flips rows within the small tile only, so row jj2
                                            ' goes to 255 - jj2.
                                            bb3 = FreeImageAPI.FreeImage.SetPixelIndex(wbitmap, ii2, 255 - jj2, bb2(jj2 * 256 + ii2))
                                        End If
                                        If Not bb3 Then
                                            lmsgbox("RMAP setpixelindex failed")
                                            End
                                        End If
                                    Next ii2
                                Next jj2
                                bb3 = FreeImageAPI.FreeImage.Paste(dib3, wbitmap, iii, jjj, 256)
                                freeimage_unload(wbitmap)
                            Else ' JPG image
                                stream = FreeImageAPI.FreeImage.OpenMemory(0, UBound(bb) + 1)
                                FreeImageAPI.FreeImage.WriteMemory(bb, UBound(bb) + 1, 1, stream)
                                bb3 = FreeImageAPI.FreeImage.SeekMemory(stream, 0, SeekOrigin.Begin)
                                If Not bb3 Then
                                    lmsgbox("RMAP JPG read failed")
                                    End
                                End If
                                wbitmap = FreeImageAPI.FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_JPEG, stream)
                                FreeImageAPI.FreeImage.CloseMemory(stream)
                                ' The crop uses the offset inside the large tile, iii and jjj,
                                ' rather than the position in the whole map.
                                xused = min(iwide - iii, 256)
                                yused = min(ihigh - jjj, 256)
                                If xused < 256 Or yused < 256 Then
                                    dtile3 = FreeImageAPI.FreeImage.Copy(wbitmap, 0, 0, xused, yused)
                                    freeimage_unload(wbitmap)
                                    wbitmap = dtile3
                                End If
                                bb3 = FreeImageAPI.FreeImage.Paste(dib3, wbitmap, iii, jjj, 256)
                                freeimage_unload(wbitmap)
                                If Not bb3 Then
                                    lmsgbox("RMAP JPG paste failed")
                                    End
                                End If
                            End If
                        End If
                    Next jjj
                Next iii
                redcross(dib3, VMImage.vmTilesize, VMImage.vmTilesize)
                For iii = 0 To VMImage.vmTilesize - 1
                    For jjj = 0 To VMImage.vmTilesize - 1
                        ' Reads the pixels back with a vertical flip so that itilepix row 0 is the
                        ' top row. The mask keeps blue, green and red and drops the fourth byte.
                        bb3 = FreeImageAPI.FreeImage.GetPixelColor(dib3, iii, VMImage.vmTilesize - jjj - 1, rgbquad)
                        icount = CInt(rgbquad)
                        icount = icount And &HFFFFFF 'AND DESIRED BITS
                        itilepix(iii, jjj) = icount
                    Next jjj
                Next iii
                filno_vif = FreeFile()
                ' The file name gives the pixel row and then the pixel column of the tile's
                ' top-left corner.
                FileOpen(filno_vif, vpath & "\vif_1_" & CStr(jj * VMImage.vmTilesize) & "_" & CStr(ii * VMImage.vmTilesize) & ".vif", OpenMode.Binary, OpenAccess.Write)
                ' The whole array is written in one call, which gives each tile file a fixed size.
                FilePut(filno_vif, itilepix)
                FileClose(filno_vif)
            Next jj
        Next ii
        freeimage_unload(dib3)
        FileClose(filno)
        ipath = gfile
        mapchanged = True
        ProgressBar1.Visible = False
        ' From here the rest of the form draws from the paged image in VMImage.FIDIBVM rather than
        ' a loaded bitmap.
        fidib = VMImage.FIDIBVM
        ldisptt("height " & CStr(ihigh))
        ldisptt("wide " & CStr(iwide))
        ' ntilex and ntiley hold the last tile index, the count minus one; ntiley1 holds the row
        ' count.
        VMImage.ntilex = (iwide + VMImage.vmTilesize - 1) \ VMImage.vmTilesize - 1
        ldisptt("ntilex=" & CStr(VMImage.ntilex + 1))
        VMImage.ntiley = (ihigh + VMImage.vmTilesize - 1) \ VMImage.vmTilesize - 1
        ldisptt("ntiley=" & CStr(VMImage.ntiley + 1))
        VMImage.ntiley1 = VMImage.ntiley + 1
        ' notilestore sets the number of cache slots: the larger tile count plus 4. The arrays run
        ' from 0 to notilestore, and vmTileTable holds one full tile of pixels per slot.
        VMImage.notilestore = max(VMImage.ntilex, VMImage.ntiley) + 4
        ' The offset and length tables have one entry per tile across the whole map.
        ReDim VMImage.vmtileoff((VMImage.ntilex + 1) * (VMImage.ntiley + 1) - 1)
        ReDim VMImage.vmtilelen((VMImage.ntilex + 1) * (VMImage.ntiley + 1) - 1)
        ReDim VMImage.vmtiletime(VMImage.notilestore)
        ReDim VMImage.vmtilemem(VMImage.notilestore)
        ReDim VMImage.vmTileTable(VMImage.notilestore, VMImage.vmTilesize - 1, VMImage.vmTilesize - 1)
        ReDim VMImage.vmtilemod(VMImage.notilestore)
        ' Each cache slot starts at -1 with the current time and a modified flag of 0, and
        ' last_tile is set to -1.
        For ii = 0 To UBound(VMImage.vmtilemem)
            VMImage.vmtilemem(ii) = -1
            VMImage.vmtiletime(ii) = TimeOfDay
            VMImage.vmtilemod(ii) = 0
        Next ii
        VMImage.last_tile = -1
        VMImage.rr = New Random
    End Sub
    ''' <summary>
    ''' Returns True only if count is not negative and count * unit bytes fit within the file
    ''' length; the check is against the whole file, not the bytes left after the current position.
    ''' For example, a 3 x 2 tile index needs 48 bytes.
    ''' </summary>
    Private Function rmapsizeok(ByVal filno As Integer, ByVal count As Long, ByVal unit As Long) As Boolean
        Return count >= 0 AndAlso count * unit <= LOF(filno)
    End Function
End Class
