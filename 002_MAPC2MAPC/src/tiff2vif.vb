' Converts a TIFF image into a 16-byte header file plus a directory of run-length encoded tile
' files. tif2vif prepares the header file and the tile directory, then vmImage_fromTIF reads the
' TIFF one strip or one row of TIFF tiles at a time into the shared raster. It hands each group of
' lines to dumpraster, which encodes every tile column into its obuff row. Full 4096-entry buffers
' are copied by makeoobuff into oobuff and written to that column's open tile file. buildswap must
' fill clswap before dumpraster runs, and a new set of tile files is opened every vmTilesize
' output lines.
Imports BitMiracle.LibTiff.Classic

Module tiff2vif
    Friend rr As Random
    Friend c1, c2, c3 As Int64
    Private t32 As Long = 4294967296 '2^32

    Private vmtilefile() As Integer 'array of vmtilefile numbers for each tile
    Private vmtilefileopen() As Boolean
    ''' <summary>
    ''' Holds exactly the entries about to be written, so FilePut writes only the filled part of an
    ''' obuff row.
    ''' </summary>
    Friend oobuff(1) As Integer
    Friend filenov As Integer
    Friend filenow As Integer
    Private vpath As String
    Friend ntilex As Integer
    Friend ntiley As Integer
    Friend ntiley1 As Integer
    Friend last_tile, last_index As Integer
    ''' <summary>
    ''' One row per tile column with 4096 packed entries each; s(x) holds how many of them are
    ''' filled.
    ''' </summary>
    Friend obuff(,) As Integer  'array of output buffers;
    Friend vmh, vmw, vmx, vmy As Integer
    Private raster() As Integer
    Private s() As Integer
    Private tx As Integer
    Private ty As Integer
    Private notilestore As Integer
    Private l As Integer
    Private b As Boolean

    Friend Function tif2vif(ByVal ifile As String, ByVal vfile As String, ByVal vmtilesize As Integer, ByVal regok As Boolean) As Boolean
        filenov = FreeFile()

        ldisptt("vfile=" & vfile)

        ' Deleting first keeps leftover bytes from an older, longer file from surviving the binary
        ' writes.
        If System.IO.File.Exists(vfile) Then Kill(vfile)
        If Not System.IO.File.Exists(ifile) Then
            lmsgbox("Missing input file : " & ifile)
            Return False
        Else
            ldisptt("Input file size : " & FileLen(ifile))
        End If
        ' The tile directory name comes from the output path, e.g. "c:\maps\a.vif" gives
        ' "c:\maps\avif". It is recreated empty so tile files from an earlier run don't remain.
        vpath = Replace(LCase(vfile), ".vif", "vif")
        If System.IO.Directory.Exists(vpath) Then System.IO.Directory.Delete(vpath, True)
        System.IO.Directory.CreateDirectory(vpath)
        FileOpen(filenov, vfile, OpenMode.Binary, OpenAccess.ReadWrite)

        b = vmImage_fromTIF(filenov, ifile)
        FileClose(filenov)

        ' The shared arrays are shrunk after every conversion, successful or not, to release their
        ' memory.
        ReDim raster(1)
        ReDim vmtilefile(1)
        ReDim vmtilefileopen(1)
        ReDim obuff(1, 1)
        ReDim s(1)

        tif2vif = b

    End Function



    Friend Function vmImage_fromTIF(ByVal filenov As Integer, ByVal ifile As String) As Boolean
        Dim k1 As Integer
        Dim counter As Integer
        Dim offbase As Integer
        Dim ntilewide As Integer
        Dim tilerow As Integer
        Dim i, j As Integer
        Dim counter1, counter2, counter3 As Integer
        Dim pixelx As Integer
        Dim tilew, tileh As Integer
        Dim pos As Long
        Dim nstrips As Integer
        Dim tif_raster() As Integer

        Dim ss As Integer
        Dim striplen As Integer
        Dim slpersample As Single
        Dim yinblock As Integer
        Dim ck As Integer
        Dim repeat_tile As Integer

        ' dumpraster looks up clswap, so the table must be filled before any pixels are encoded.
        buildswap()

        Using image As Tiff = Tiff.Open(ifile, "r")
            If image Is Nothing Then
                MsgBox("Could not open incoming image")
                vmImage_fromTIF = False
                GoTo 3
            End If

            iwide = image.GetField(TiffTag.IMAGEWIDTH)(0).ToInt
            ihigh = image.GetField(TiffTag.IMAGELENGTH)(0).ToInt
            ' Tile counts are later rounded up by adding vmTilesize, so width and height plus one
            ' tile must still fit in an Integer.
            If iwide <= 0 OrElse ihigh <= 0 OrElse CLng(iwide) + VMImage.vmTilesize > Integer.MaxValue OrElse CLng(ihigh) + VMImage.vmTilesize > Integer.MaxValue Then
                MsgBox("Invalid image dimensions")
                vmImage_fromTIF = False
                GoTo 3
            End If
            vmh = ihigh
            vmw = iwide
            ' The Long (8 bytes) plus height and width (4 bytes each) fill 16 bytes, so 17 is the
            ' first 1-based byte after the header.
            pos = 17

            FilePut(filenov, pos)
            FilePut(filenov, vmh)
            FilePut(filenov, vmw)
            ldisptt("height " & ihigh)
            ldisptt("wide " & iwide)

            If image.IsTiled Then
                ldisptt("Tiled image")
                ldisptt("Tile size =" & image.TileSize)
                ldisptt("Number of tiles =" & image.NumberOfTiles)
                ldisptt("Tile row size =" & image.TileRowSize)

                tileh = image.GetField(TiffTag.TILELENGTH)(0).ToInt   'GetField returns an array - each field has an array
                'note in .net the 0 base array can contain one element  and so isn't really an array 
                'in .net GetField returns an array containing one element - the first for a 2 or more element
                'array you get the next element with "image.GetField(TiffTag.TILELENGTH)(1).ToInt"
                tilew = image.GetField(TiffTag.TILEWIDTH)(0).ToInt

                ldisptt("Tile high =" & tileh)
                ldisptt("Tile wide =" & tilew)
                If tileh <= 0 OrElse tilew <= 0 OrElse CLng(tileh) * tilew > Integer.MaxValue OrElse CLng(tileh) * iwide > Integer.MaxValue OrElse CLng(iwide) + tilew > Integer.MaxValue OrElse CLng(ihigh) + tileh > Integer.MaxValue Then
                    MsgBox("Invalid image dimensions")
                    vmImage_fromTIF = False
                    GoTo 3
                End If

                ntilewide = (iwide + tilew - 1) \ tilew
                nstrips = (ihigh + tileh - 1) \ tileh
                ldisptt("Number of tiles wide = " & ntilewide)
                ' Each pass reads a whole row of TIFF tiles, so one block is tileh lines high.
                yinblock = tileh
                ReDim tif_raster((tileh * tilew) - 1)
            Else
                nstrips = image.NumberOfStrips
                ss = image.StripSize
                ldisptt("Stripsize=" & ss)
                striplen = image.ScanlineSize
                ldisptt("Raw scanline=" & striplen)   ' "Length of a scan line, in bytes in an image raster."
                If ss <= 0 OrElse striplen <= 0 Then
                    MsgBox("Invalid image dimensions")
                    vmImage_fromTIF = False
                    GoTo 3
                End If
                ' slpersample is bytes per pixel, and yinblock works out to lines per strip. For
                ' example, a strip size of 24000, a scanline of 3000 bytes and a width of 1000
                ' give 3 and then 8.
                slpersample = striplen / iwide
                ldisptt("Pixels per sample=" & slpersample)
                yinblock = ss / slpersample / iwide
                ldisptt("Stripcount=" & yinblock)
                If yinblock < 0 OrElse CLng(yinblock) * iwide > Integer.MaxValue Then
                    MsgBox("Invalid image dimensions")
                    vmImage_fromTIF = False
                    GoTo 3
                End If

            End If

            ldisptt("Number of strips = " & nstrips)
            counter3 = 0
            l = 0
            ntiley = 0
            ' ntilex and ntiley are the highest tile indexes, not counts: a width of 1000 with a
            ' tile size of 256 gives 1255\256-1 = 3, so columns 0 to 3.
            ntilex = (iwide + VMImage.vmTilesize - 1) \ VMImage.vmTilesize - 1
            ldisptt("ntilex=" & ntilex + 1)
            ntiley = (ihigh + VMImage.vmTilesize - 1) \ VMImage.vmTilesize - 1
            ldisptt("ntiley=" & ntiley + 1)
            ntiley1 = ntiley + 1

            notilestore = ntilex
            Try
                ReDim vmtilefile(ntilex)
                ReDim vmtilefileopen(ntilex)
                ' The 4096 entries per column match the flush threshold in dumpraster.
                ReDim obuff(ntilex, 4095)
                ReDim s(ntilex)
                For i = 0 To ntilex
                    vmtilefileopen(i) = False
                    s(i) = 0
                Next
            Catch
                MsgBox("Unable to create tilestore - image too large")
                vmImage_fromTIF = False
                GoTo 3
            End Try

            last_tile = -1
            ty = 0
            counter2 = 0
            Form1.ProgressBar1.Minimum = 0
            Form1.ProgressBar1.Maximum = ihigh
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Visible = True
            ReDim raster(0 To yinblock * iwide - 1)
            For counter = 1 To nstrips   ' Loop until end of file.
                ' Shortens the final block to the lines that remain. For example, 1003 lines in
                ' 8-line strips reach 1008 at strip 126, so yinblock becomes 1003-1000 = 3.
                If counter * yinblock > ihigh Then
                    yinblock = ihigh - counter3
                End If
                If image.IsTiled Then
                    For tilerow = 0 To ntilewide - 1
                        If Not image.ReadRGBATile(tilerow * tilew, counter3, tif_raster) Then
                            MsgBox("Could not read image")
                            vmImage_fromTIF = False
                            GoTo 3
                        End If
                        ' A short last tile row fills only the tile's top rows (the last ones).
                        For j = tileh - yinblock To tileh - 1
                            ' counter1 maps the used tile rows onto raster rows 0..yinblock-1, and
                            ' pixels past the image width are dropped.
                            For k1 = 0 To tilew - 1
                                counter1 = j - tileh + yinblock
                                pixelx = tilerow * tilew + k1
                                If pixelx < iwide Then
                                    raster(counter1 * iwide + pixelx) = tif_raster(j * tilew + k1)
                                End If
                            Next
                        Next
                    Next
                Else
                    If Not image.ReadRGBAStrip(counter3, raster) Then
                        MsgBox("Could not read image")
                        vmImage_fromTIF = False
                        GoTo 3
                    End If
                End If

                Form1.ProgressBar1.Value = counter3

                ' Lets the form repaint during long conversions.
                If counter3 Mod 50 = 0 Then Application.DoEvents()

                counter3 = counter3 + yinblock

                'move to lines

                For j = 0 To yinblock - 1
                    ' Rows are taken from the end of the block backwards, so block line j=0 comes
                    ' from the raster's last row.
                    offbase = ((yinblock - j - 1) * iwide)
                    ' At each band boundary, every column's current tile file is flushed and
                    ' closed and a new one is opened. The new file is named after the starting
                    ' line and x, e.g. counter2 512 and column 2 with size 256 give
                    ' vif_1_512_512.vif.
                    If counter2 Mod VMImage.vmTilesize = 0 Then
                        For ck = 0 To ntilex
                            If vmtilefileopen(ck) Then
                                ' With ArrayIsDynamic False, FilePut writes the raw Integers
                                ' without an array descriptor.
                                If makeoobuff(ck) Then FilePut(vmtilefile(ck), oobuff, , False)
                                FileClose(vmtilefile(ck))
                                vmtilefileopen(ck) = False
                            End If
                            vmtilefile(ck) = FreeFile()
                            FileOpen(vmtilefile(ck), vpath & "\vif_1_" & counter2 & "_" & ck * VMImage.vmTilesize & ".vif", OpenMode.Binary, OpenAccess.Write)
                            vmtilefileopen(ck) = True
                            s(ck) = 0
                        Next
                    End If
                    ' Counts how many lines from j onward stay in the current tile band, so they
                    ' are encoded in one call and runs can continue across line ends. For example,
                    ' with size 256, counter2 250 and 16 lines, the count is 6. j then skips ahead
                    ' and the next loop opens new files at 256.
                    repeat_tile = 1
                    If j < yinblock - 1 Then
                        For ck = j + 1 To yinblock - 1
                            If counter2 \ VMImage.vmTilesize = (counter2 + ck - j) \ VMImage.vmTilesize Then
                                repeat_tile = repeat_tile + 1
                            End If
                        Next
                        j = j + (repeat_tile - 1)
                    End If

                    dumpraster(offbase, repeat_tile)
                    l = l + 1

                    counter2 = counter2 + repeat_tile
                Next j   ' end from line
            Next counter   ' Loop until end of file.
            ' The last partly filled buffers are written out before the files close.
            For ck = 0 To ntilex
                If vmtilefileopen(ck) Then
                    If makeoobuff(ck) Then FilePut(vmtilefile(ck), oobuff, , False)
                    FileClose(vmtilefile(ck))
                    vmtilefileopen(ck) = False
                End If
            Next
            image.Close()
            ldisptt(ntilex * ntiley1 + ty & "$" & pos)

            ' Rewrites the Long at byte 1; pos still holds 17 here.
            FilePut(filenov, pos, 1)

            Form1.ProgressBar1.Visible = False
            vmImage_fromTIF = True
        End Using
3:
    End Function

    ''' <summary>
    ''' Copies the first si entries of column i, reusing oobuff when its length already matches. It
    ''' returns False when there is nothing to write.
    ''' </summary>
    Private Function makeoobuff(ByVal i As Integer, ByVal si As Integer) As Boolean
        Dim j As Integer
        If si = 0 Then Return False

        If UBound(oobuff) <> si - 1 Then
            ReDim oobuff(si - 1)
        End If
        For j = 0 To si - 1
            oobuff(j) = obuff(i, j)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same as the other makeoobuff overload but takes the count from s(i) and always reallocates
    ''' oobuff.
    ''' </summary>
    Private Function makeoobuff(ByVal i As Integer) As Boolean
        Dim j As Integer
        Dim si As Integer
        si = s(i)
        If si = 0 Then Return False

        ReDim oobuff(si - 1)
        For j = 0 To si - 1
            oobuff(j) = obuff(i, j)
        Next
        Return True
    End Function
    ''' <summary>
    ''' One entry for every 24-bit colour value.
    ''' </summary>
    Private clswap(16777215) As Integer

    Public Sub buildswap()
        Dim i As Integer
        For i = 0 To &HFFFFFF
            ' Swaps the low and high bytes, so &H123456 becomes &H563412.
            clswap(i) = (i And &HFF) * &H10000 + (i And &HFF00) + ((i And &HFF0000) >> 16)
        Next
    End Sub

    ''' <summary>
    ''' Run-length encodes nolines lines for each tile column into obuff. Each entry is the colour
    ''' plus the run in the top byte, where run counts extra repeats, so 0 means a single pixel.
    ''' Because a new entry is forced once run passes 125, run never exceeds 126 and a run covers at
    ''' most 127 pixels.
    ''' </summary>
    Private Sub dumpraster(ByVal offbase As Integer, ByVal nolines As Integer)
        Dim c0 As Integer
        Dim l0 As Integer
        Dim sample As Integer
        Dim run, val As Integer
        Dim p As Integer
        Dim k As Integer
        Dim x As Integer
        Dim lastpix As Integer
        Dim lineoff As Integer

        p = UBound(raster)
        For x = 0 To ntilex
            k = s(x)
            run = 0
            val = -1
            filenow = vmtilefile(x)
            lastpix = VMImage.vmTilesize - 1
            For l0 = 1 To nolines
                ' Successive lines step backwards through the raster to match the reversed row
                ' order.
                lineoff = offbase - (l0 - 1) * iwide
                For c0 = 0 To lastpix
                    ' Reads past the end of the raster are encoded as 0.
                    If lineoff + c0 > p Then
                        sample = 0
                    Else
                        ' Masking drops alpha before the lookup turns the low-byte-red pixel into
                        ' the R*65536+G*256+B order.
                        sample = clswap(raster(lineoff + c0) And &HFFFFFF)
                    End If
                    If val = -1 Then
                        val = sample
                    ElseIf sample <> val OrElse run > 125 Then
                        ' The buffer is flushed before writing into a full row, so k stays within
                        ' 0..4095.
                        If k = 4096 Then
                            If makeoobuff(x, k) Then FilePut(filenow, oobuff, , False)
                            k = 0
                        End If
                        obuff(x, k) = val + (run << 24)
                        k = k + 1
                        val = sample
                        run = 0
                    Else
                        run = run + 1
                    End If
                Next
            Next
            If k = 4096 Then
                If makeoobuff(x, k) Then FilePut(filenow, oobuff, , False)
                k = 0
            End If
            ' Every call ends each column with one entry, so runs never span separate calls.
            obuff(x, k) = val + (run << 24)
            k = k + 1
            If k = 4096 Then
                If makeoobuff(x, k) Then FilePut(filenow, oobuff, , False)
                k = 0
            End If
            ' Moves to the same line in the next tile column.
            offbase = offbase + VMImage.vmTilesize
            ' Keeps the fill count so the next call appends after these entries.
            s(x) = k
        Next
    End Sub

    ''' <summary>
    ''' Packs the red, green and blue of an RGBA value as R*65536+G*256+B. This gives the same
    ''' result as clswap(rgba And &amp;HFFFFFF).
    ''' </summary>
    Private Function getSample(ByVal offset As Integer, ByVal raster() As Integer) As Integer
        Dim sample As Integer
        Dim rgba As Integer

        rgba = raster(offset)
        sample = Tiff.GetR(rgba) * 65536 + Tiff.GetG(rgba) * 256 + Tiff.GetB(rgba)
        Return sample

    End Function
End Module
