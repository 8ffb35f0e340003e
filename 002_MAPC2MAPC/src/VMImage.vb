Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' The virtual memory image: a map too big for memory is held as a .vif file (an Int64 position,
''' then the height and width as Int32) and a folder of tile files beside it, named
''' vif_1_(top pixel row)_(left pixel column).vif. A tile is a stream of Int32 words, each
''' &amp;H00RRGGBB plus the extra repeats shifted 24 bits up, filling rows of vmTilesize pixels from
''' the top. FIDIBVM stands for the map wherever a FIBITMAP is expected, and its pixels are read and
''' written through a cache of whole tiles, vmTileTable(slot, x, y).
''' </summary>
Module VMImage

    Friend FIDIBVM As FIBITMAP
    Friend vfile As String = ""
    Friend vmTilesize As Integer = 1024
    Friend vmh, vmw As Integer
    ' ntilex and ntiley are the last tile indexes, not counts; tile number is tx * ntiley1 + ty.
    Friend ntilex, ntiley, ntiley1 As Integer
    ' The cache has notilestore + 1 slots.
    Friend notilestore As Integer
    ' The slot used last, or -1.
    Friend last_tile As Integer = -1
    Friend rr As Random
    Friend vmTileTable(,,) As Integer
    ' Tile number held in each slot (-1 for none), changed flag and time of last use.
    Friend vmtilemem() As Integer
    Friend vmtilemod() As Integer
    Friend vmtiletime() As Date
    Friend vmtileoff() As Long
    Friend vmtilelen() As Integer

    ''' <summary>
    ''' Converts gfile (.tif, .qct or .rmp) to tiles with its writer, takes iwide and ihigh from the
    ''' .vif header and sets the tile cache up as getrmapvif does.
    ''' </summary>
    Friend Sub vmImage_build(ByVal gfile As String)
        Dim ok As Boolean
        Dim i As Integer

        vfile = temppath & "\mapc2mapc" & logno & ".vif"
        Select Case LCase(Microsoft.VisualBasic.Right(gfile, 3))
            Case "tif"
                ok = tif2vif(gfile, vfile, vmTilesize, regok)
            Case "qct"
                ok = qct2vif(gfile, vfile, vmTilesize, regok)
            Case "rmp"
                ok = rmp2vif(vfile, vmTilesize, regok)
        End Select
        If Not ok Then Exit Sub

        Using br As New BinaryReader(File.OpenRead(vfile))
            br.ReadInt64()
            vmh = br.ReadInt32()
            vmw = br.ReadInt32()
        End Using
        iwide = vmw
        ihigh = vmh
        ntilex = (vmw + vmTilesize - 1) \ vmTilesize - 1
        ntiley = (vmh + vmTilesize - 1) \ vmTilesize - 1
        ntiley1 = ntiley + 1
        notilestore = Math.Max(ntilex, ntiley) + 4
        ReDim vmtileoff((ntilex + 1) * (ntiley + 1) - 1)
        ReDim vmtilelen((ntilex + 1) * (ntiley + 1) - 1)
        ReDim vmtiletime(notilestore)
        ReDim vmtilemem(notilestore)
        ReDim vmTileTable(notilestore, vmTilesize - 1, vmTilesize - 1)
        ReDim vmtilemod(notilestore)
        For i = 0 To notilestore
            vmtilemem(i) = -1
            vmtiletime(i) = TimeOfDay
            vmtilemod(i) = 0
        Next
        last_tile = -1
        rr = New Random
    End Sub

    ''' <summary>
    ''' File of tile column tx, tile row ty.
    ''' </summary>
    Private Function vmtilename(ByVal tx As Integer, ByVal ty As Integer) As String
        Return Replace(LCase(vfile), ".vif", "vif") & "\vif_1_" & ty * vmTilesize & "_" & tx * vmTilesize & ".vif"
    End Function

    ''' <summary>
    ''' Cache slot holding tile number tile. A tile not held is read into a free slot or, failing
    ''' that, into the least recently used one other than last_tile (ties broken at random), whose
    ''' tile is first written back if changed.
    ''' </summary>
    Private Function vmslot(ByVal tile As Integer) As Integer
        Dim i, j, n, slot As Integer

        If last_tile >= 0 AndAlso vmtilemem(last_tile) = tile Then Return last_tile
        n = notilestore + 1
        slot = -1
        For i = 0 To notilestore
            If vmtilemem(i) = tile Then slot = i : Exit For
        Next
        If slot < 0 Then
            j = rr.Next(n)
            For i = 0 To notilestore
                j = (j + 1) Mod n
                If vmtilemem(j) = -1 Then slot = j : Exit For
                If j <> last_tile AndAlso (slot < 0 OrElse vmtiletime(j) < vmtiletime(slot)) Then slot = j
            Next
            If vmtilemem(slot) <> -1 AndAlso vmtilemod(slot) <> 0 Then vmtile_save(slot)
            vmtile_load(slot, tile)
        End If
        vmtiletime(slot) = TimeOfDay
        last_tile = slot
        Return slot
    End Function

    ''' <summary>
    ''' Reads tile number tile into slot. Every word gives one pixel plus its top byte of repeats;
    ''' words after a full tile are ignored, and a short or missing tile is filled up with the
    ''' transparent colour.
    ''' </summary>
    Private Sub vmtile_load(ByVal slot As Integer, ByVal tile As Integer)
        Dim x, y, k, c, rep As Integer
        Dim words() As Integer
        Dim bytes() As Byte
        Dim tname As String = vmtilename(tile \ ntiley1, tile Mod ntiley1)

        x = 0
        y = 0
        If File.Exists(tname) Then
            bytes = File.ReadAllBytes(tname)
            ReDim words(bytes.Length \ 4 - 1)
            Buffer.BlockCopy(bytes, 0, words, 0, words.Length * 4)
            For Each w As Integer In words
                c = w And &HFFFFFF
                rep = (w >> 24) And &HFF
                For k = 0 To rep
                    vmTileTable(slot, x, y) = c
                    x = x + 1
                    If x = vmTilesize Then
                        x = 0
                        y = y + 1
                        If y = vmTilesize Then Exit For
                    End If
                Next
                If y = vmTilesize Then Exit For
            Next
        End If
        c = CInt(preftransrgb.uintValue And &HFFFFFFUI)
        While y < vmTilesize
            vmTileTable(slot, x, y) = c
            x = x + 1
            If x = vmTilesize Then
                x = 0
                y = y + 1
            End If
        End While
        vmtilemem(slot) = tile
        vmtilemod(slot) = 0
    End Sub

    ''' <summary>
    ''' Writes the tile in slot back to its file, runs of up to 127 pixels to a word.
    ''' </summary>
    Private Sub vmtile_save(ByVal slot As Integer)
        Dim x, y, n, c, run, v As Integer
        Dim words(vmTilesize * vmTilesize - 1) As Integer
        Dim bytes() As Byte
        Dim tile As Integer = vmtilemem(slot)

        n = 0
        c = -1
        run = 0
        For y = 0 To vmTilesize - 1
            For x = 0 To vmTilesize - 1
                v = vmTileTable(slot, x, y)
                If v = c AndAlso run < 126 Then
                    run = run + 1
                Else
                    If c <> -1 Then
                        words(n) = c + (run << 24)
                        n = n + 1
                    End If
                    c = v
                    run = 0
                End If
            Next
        Next
        words(n) = c + (run << 24)
        n = n + 1
        ReDim bytes(n * 4 - 1)
        Buffer.BlockCopy(words, 0, bytes, 0, n * 4)
        File.WriteAllBytes(vmtilename(tile \ ntiley1, tile Mod ntiley1), bytes)
        vmtilemod(slot) = 0
    End Sub

    ''' <summary>
    ''' Colour of pixel x, y (y from the bottom of the whole map, crop offsets already applied).
    ''' Outside the map it is the transparent colour and the result False.
    ''' </summary>
    Friend Function vmImage_Pixelcolour(ByVal x As Integer, ByVal y As Integer, ByRef pc As RGBQUAD) As Boolean
        Dim slot As Integer
        If x < 0 Or y < 0 Or x >= vmw Or y >= vmh Then
            pc = preftransrgb
            pc.rgbReserved = 0
            Return False
        End If
        y = vmh - 1 - y
        slot = vmslot((x \ vmTilesize) * ntiley1 + y \ vmTilesize)
        pc.uintValue = CUInt(vmTileTable(slot, x Mod vmTilesize, y Mod vmTilesize)) Or &HFF000000UI
        Return True
    End Function

    ''' <summary>
    ''' Sets pixel x, y (as vmImage_Pixelcolour) and marks its tile changed. False outside the map.
    ''' </summary>
    Friend Function vmImage_SetPixelcolour(ByVal x As Integer, ByVal y As Integer, ByVal pc As RGBQUAD) As Boolean
        Dim slot As Integer
        If x < 0 Or y < 0 Or x >= vmw Or y >= vmh Then Return False
        y = vmh - 1 - y
        slot = vmslot((x \ vmTilesize) * ntiley1 + y \ vmTilesize)
        vmTileTable(slot, x Mod vmTilesize, y Mod vmTilesize) = CInt(pc.uintValue And &HFFFFFFUI)
        vmtilemod(slot) = 1
        Return True
    End Function

    ''' <summary>
    ''' Copy of the rectangle x1, y1 (top left, rows from the top) to x2, y2 (exclusive), as
    ''' FreeImage.Copy. A rectangle running past the edge keeps its full size, the part outside
    ''' being the transparent colour. For FIDIBVM the pixels come from the tiles, with the crop
    ''' offsets, into a 24-bit bitmap. A null bitmap is returned when there is no memory for it.
    ''' </summary>
    Friend Function Image_copy(ByVal dib As FIBITMAP, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As FIBITMAP
        Dim ndib, pdib, cdib As FIBITMAP
        Dim w, h, bpp, bw, r, c, sx, sy, xo, yo, slot, tx, ty, v As Integer
        Dim blank(), sline() As Byte

        If dib <> FIDIBVM Then
            w = FreeImage.GetWidth(dib)
            h = FreeImage.GetHeight(dib)
            If x1 >= 0 And y1 >= 0 And x2 <= w And y2 <= h Then Return FreeImage.Copy(dib, x1, y1, x2, y2)
            bpp = If(FreeImage.GetBPP(dib) = 32, 32, 24)
        Else
            bpp = 24
        End If
        bw = bpp \ 8
        Try
            ndib = FreeImage.Allocate(x2 - x1, y2 - y1, bpp)
            If ndib.IsNull Then Return ndib
            ReDim blank((x2 - x1) * bw - 1)
            ReDim sline((x2 - x1) * bw - 1)
        Catch ex As OutOfMemoryException
            If Not ndib.IsNull Then FreeImage.Unload(ndib)
            ndib.SetNull()
            Return ndib
        End Try
        For c = 0 To x2 - x1 - 1
            blank(c * bw) = preftransrgb.rgbBlue
            blank(c * bw + 1) = preftransrgb.rgbGreen
            blank(c * bw + 2) = preftransrgb.rgbRed
        Next

        If dib <> FIDIBVM Then
            For r = 0 To y2 - y1 - 1
                Marshal.Copy(blank, 0, FreeImage.GetScanLine(ndib, r), blank.Length)
            Next
            xo = Math.Max(x1, 0)
            yo = Math.Max(y1, 0)
            If xo < Math.Min(x2, w) And yo < Math.Min(y2, h) Then
                pdib = FreeImage.Copy(dib, xo, yo, Math.Min(x2, w), Math.Min(y2, h))
                If FreeImage.GetBPP(pdib) <> bpp Then
                    cdib = If(bpp = 32, FreeImage.ConvertTo32Bits(pdib), FreeImage.ConvertTo24Bits(pdib))
                    FreeImage.Unload(pdib)
                    pdib = cdib
                End If
                FreeImage.Paste(ndib, pdib, xo - x1, yo - y1, 256)
                FreeImage.Unload(pdib)
            End If
            Return ndib
        End If

        ' Whole-map column and top row of the rectangle's first pixel.
        xo = x1 + cropoffx
        yo = vmh - ihigh + cropoffy + y1
        For r = 0 To y2 - y1 - 1
            Buffer.BlockCopy(blank, 0, sline, 0, blank.Length)
            sy = yo + r
            If sy >= 0 And sy < vmh Then
                ty = sy Mod vmTilesize
                c = Math.Max(0, -xo)
                While c < x2 - x1 AndAlso xo + c < vmw
                    sx = xo + c
                    slot = vmslot((sx \ vmTilesize) * ntiley1 + sy \ vmTilesize)
                    For tx = sx Mod vmTilesize To vmTilesize - 1
                        If c >= x2 - x1 OrElse xo + c >= vmw Then Exit For
                        v = vmTileTable(slot, tx, ty)
                        sline(c * 3) = v And &HFF
                        sline(c * 3 + 1) = (v >> 8) And &HFF
                        sline(c * 3 + 2) = (v >> 16) And &HFF
                        c = c + 1
                    Next
                End While
            End If
            Marshal.Copy(sline, 0, FreeImage.GetScanLine(ndib, y2 - y1 - 1 - r), sline.Length)
        Next
        Return ndib
    End Function

    ''' <summary>
    ''' Image_copy as a 24-bit bitmap, for colour quantizing.
    ''' </summary>
    Friend Function vmImage_copy(ByVal dib As FIBITMAP, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As FIBITMAP
        Dim vdib, cdib As FIBITMAP
        vdib = Image_copy(dib, x1, y1, x2, y2)
        If vdib.IsNull OrElse FreeImage.GetBPP(vdib) = 24 Then Return vdib
        cdib = FreeImage.ConvertTo24Bits(vdib)
        FreeImage.Unload(vdib)
        Return cdib
    End Function

    ''' <summary>
    ''' A 24-bit nw x nh copy of the whole map (iwide x ihigh, crop offsets applied), by nearest
    ''' pixel or, with by_square, interpolated by pixelsquare.
    ''' </summary>
    Friend Function vmrescale24(ByVal nw As Integer, ByVal nh As Integer, ByVal by_square As Boolean) As FIBITMAP
        Dim rdib As FIBITMAP
        Dim x, y As Integer
        Dim pc As RGBQUAD

        rdib = FreeImage.Allocate(nw, nh, 24)
        If rdib.IsNull Then Return rdib
        For y = 0 To nh - 1
            For x = 0 To nw - 1
                If by_square Then
                    pixelsquare(FIDIBVM, x * ((iwide - 1) / (nw - 1)), y * ((ihigh - 1) / (nh - 1)), pc)
                Else
                    pixel_colour(FIDIBVM, x * ((iwide - 1) / (nw - 1)), y * ((ihigh - 1) / (nh - 1)), pc)
                End If
                FreeImage.SetPixelColor(rdib, x, y, pc)
            Next
        Next
        Return rdib
    End Function

    ''' <summary>
    ''' On closing: drops the cache and deletes the .vif file and its tile folder.
    ''' </summary>
    Friend Sub vmImage_end()
        Dim vpath As String
        vmTileTable = Nothing
        vmtilemem = Nothing
        vmtilemod = Nothing
        vmtiletime = Nothing
        last_tile = -1
        If vfile = "" Then Exit Sub
        vpath = Replace(LCase(vfile), ".vif", "vif")
        Try
            If File.Exists(vfile) Then File.Delete(vfile)
            If Directory.Exists(vpath) Then Directory.Delete(vpath, True)
        Catch ex As Exception

        End Try
    End Sub

End Module
