Imports System
Imports System.IO
Imports FreeImageAPI

Module rmp_2vif

    Private vmtilefile() As Integer, vmtilefileopen() As Boolean
    Friend filenov, filenow As Integer
    Friend ntilex, ntiley, ntiley1, last_tile, last_index As Integer
    Private vpath, rpath As String
    Friend c1, c2, c3 As Int64
    Dim t32 As Int64 = &H10000L * &H10000L
    Friend obuff(,), oobuff(1), vmh, vmw, vmx, vmy As Integer
    Private raster(), s() As Integer
    Friend rr As System.Random
    Private tx, ty, notilestore, l As Integer
    Private b As Boolean
    Private sdib, jdib As FIBITMAP
    ''' <summary>
    ''' Rebuilds the image from the JPEG tiles under rmptemp into run-length tile files. They go in
    ''' a folder beside vfile whose name drops the dot, so "a.vif" gives folder "avif". The folder
    ''' is emptied first.
    ''' </summary>
    Friend Function rmp2vif(vfile As String, vmtilesize As Integer, regok As Boolean) As Boolean
        filenov = FreeFile()
        ldisptt("vfile=" & vfile)
        If File.Exists(vfile) Then Kill(vfile)
        rpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        If Not Directory.Exists(rpath & "\rmptemp\") Then
            lmsgbox("Missing input tiles from RMP")
            Return False
        End If
        vpath = Replace(LCase(vfile), ".vif", "vif")

        If Directory.Exists(vpath) Then Directory.Delete(vpath, True)
        Directory.CreateDirectory(vpath)
        'set up the .vif file 
        FileOpen(filenov, vfile, OpenMode.Binary, OpenAccess.ReadWrite)
        b = vmImage_fromRMP(rpath, filenov)
        FileClose(filenov)
        ' Shrinking the arrays releases the large per-run buffers.
        ReDim raster(1), vmtilefile(1), vmtilefileopen(1), obuff(1, 1), s(1)
        Return b
    End Function


    ''' <summary>
    ''' The header is a Long (8 bytes) followed by height and width (4 bytes each), so data starts
    ''' at byte 17. That value is written first so the header holds a usable value even if the run
    ''' stops early.
    ''' </summary>
    Friend Function vmImage_fromRMP(ByVal rpath As String, filenov As Integer) As Boolean
        Dim tl As Integer, po As Long
        Dim i, j, i2, no, q As Integer
        Dim stripsize, numstrips, numtiles, lineno, oline, stripno As Integer
        Dim data As RGBQUAD

        vmh = ihigh  'height of input image
        vmw = iwide   'width of output image
        'put up a safe value for the last index in case program terminates early
        po = 17
        FilePut(filenov, po)
        FilePut(filenov, vmh)
        FilePut(filenov, vmw)

        ldisptt("height " & ihigh)
        ldisptt("wide " & iwide)
        ldisptt("Tile high =" & ihigh / 256)
        ldisptt("Tile wide =" & iwide / 256)
        'it's going to be done in strips
        'the RMP image will be kept in strips across the whole image
        numtiles = CInt(iwide / 256)
        'work out the number of strips input
        '  and therefore output. They must match
        numstrips = CInt(ihigh / 256)
        ldisptt("Number of tiles wide = " & numtiles)
        stripsize = 256
        ldisptt("Number of strips = " & numstrips)
        lineno = 0
        l = 0
        ntiley = 0
        ' ntilex and ntiley are the highest tile indices, not counts. Width 1000 with tile size
        ' 256 gives 4 columns, so ntilex is 3.
        ntilex = ((iwide + vmTilesize - 1) \ vmTilesize - 1)
        ldisptt("ntilex=" & ntilex + 1)
        ntiley = (ihigh + vmTilesize - 1) \ vmTilesize - 1
        ldisptt("ntiley=" & ntiley + 1)
        ntiley1 = ntiley + 1

        notilestore = ntilex
        Try
            ' Each tile column gets a buffer of 4096 run entries. A failed allocation ends the
            ' run.
            ReDim vmtilefile(ntilex), vmtilefileopen(ntilex), obuff(ntilex, 4095), s(ntilex)
            'create a databuffer for each tile file
            For tl = 0 To ntilex
                vmtilefileopen(tl) = False
                s(tl) = 0
            Next
        Catch ex As Exception
            MsgBox("Unable to create tilestore - image too large")
            Return False
        End Try
        last_tile = -1
        ty = 0
        oline = 0
        Form1.ProgressBar1.Minimum = 0
        Form1.ProgressBar1.Maximum = ihigh
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = True
        ' raster holds one 256-row strip across the full width.
        ReDim raster((stripsize * iwide) - 1)
        For stripno = 1 To numstrips

            If stripno * stripsize > ihigh Then stripsize = ihigh - lineno

            sdib = FreeImage.Allocate(iwide, 256, 24)
            For j = 0 To iwide \ 256 - 1
                ' Each tile is deleted as soon as it is read, so an interrupted run cannot be
                ' repeated from the same tiles.
                jdib = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_JPEG, rpath & "\rmptemp\" & stripno - 1 & "\" & j & ".jpg", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                'delete tile here to save space
                Kill(rpath & "\rmptemp\" & stripno - 1 & "\" & j & ".jpg")
                ' An alpha above 255 makes Paste copy the tile without blending.
                b = FreeImage.Paste(sdib, jdib, j * 256, 0, 256)
                If Not b Then lmsgbox("Unable to paste RMP2VIF")
                FreeImage.Unload(jdib)
            Next
            For i = 0 To 255
                For j = 0 To iwide - 1
                    ' FreeImage counts rows from the bottom, so raster row 0 is the strip's bottom
                    ' line. The row offset below and the backward step in dumpraster read it top
                    ' down.
                    b = FreeImage.GetPixelColor(sdib, j, i, data)
                    If Not b Then lmsgbox("No pixelcolour rmp2vif")
                    raster(i * iwide + j) = CType(data, UInt32)
                Next
            Next
            FreeImage.Unload(sdib)
            Form1.ProgressBar1.Value = lineno
            ' lineno grows by 256, so this is true only every 6400 lines (25 strips).
            If (lineno Mod 50 = 0) Then Application.DoEvents()
            lineno += stripsize
            For i = 0 To stripsize - 1
                no = (stripsize - i - 1) * iwide
                If oline Mod vmTilesize = 0 Then
                    For tl = 0 To ntilex

                        If vmtilefileopen(tl) = True Then
                            If makeoobuff(tl) Then FilePut(vmtilefile(tl), oobuff)
                            FileClose(vmtilefile(tl))
                            vmtilefileopen(tl) = False
                        End If

                        'open the output tile
                        vmtilefile(tl) = FreeFile()
                        FileOpen(vmtilefile(tl), vpath & "\vif_1_" & oline & "_" & (tl * vmTilesize) & ".vif", OpenMode.Binary, OpenAccess.Write)
                        vmtilefileopen(tl) = True
                        s(tl) = 0
                    Next tl
                End If
                ' q counts the rows left in this strip that stay in the current band, so they are
                ' encoded in one call and skipped by the loop. For example, oline 100, size 256
                ' and a full strip give q 156.
                q = 1
                If i < stripsize - 1 Then
                    For i2 = i + 1 To stripsize - 1
                        If oline \ vmTilesize = (oline + i2 - i) \ vmTilesize Then q += 1
                    Next
                    i = i + q - 1
                End If
                'now process each tile
                dumpraster(no, q)
                l += 1
                oline += q
            Next
        Next

        ' Flushes the pending entries of the last band.
        For tl = 0 To ntilex
            If vmtilefileopen(tl) Then
                If makeoobuff(tl) Then FilePut(vmtilefile(tl), oobuff)
                FileClose(vmtilefile(tl))
                vmtilefileopen(tl) = False
            End If
        Next
        ldisptt(ntilex * ntiley1 + ty & "$" & po)
        ' Rewrites the header Long at byte 1 with po.
        FilePut(filenov, po, 1)
        Form1.ProgressBar1.Visible = False
        vmImage_fromRMP = True
    End Function
    ''' <summary>
    ''' Copies the first si entries of column i's buffer to oobuff, resizing only when the length
    ''' changes. It returns False for zero, so nothing is written.
    ''' </summary>
    Private Function makeoobuff(ByVal i As Integer, ByVal si As Integer) As Boolean
        'put the data from the i'th obuff to the oobuff array
        If si = 0 Then Return False
        If Not UBound(oobuff) = si - 1 Then ReDim oobuff(si - 1)
        For j = 0 To si - 1
            oobuff(j) = obuff(i, j)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same as the two-argument form, using the count kept in s(i). This is used when a tile file
    ''' is closed.
    ''' </summary>
    Private Function makeoobuff(ByVal i As Integer) As Boolean
        'put the data from the i'th obuff to the oobuff array
        Dim si As Integer = s(i)
        If si = 0 Then Return False
        ReDim oobuff(si - 1)
        For j = 0 To si - 1
            oobuff(j) = obuff(i, j)
        Next
        Return True
    End Function


    ''' <summary>
    ''' Encodes nolines rows for every tile column as 32-bit entries: the low 24 bits hold the
    ''' colour and the high byte holds the run length minus one. Runs carry across rows within a
    ''' tile and end after 127 pixels, so the top byte is at most 126 and the entry stays positive.
    ''' </summary>
    Private Sub dumpraster(ByVal offbase As Integer, nolines As Integer)
        'dealing with nolines of one tile
        'each tilesize long
        'and all in the same file tile to avoid having to deal one pixel at a time
        Dim lcount As Integer, lcolor As Integer, is1 As Integer
        Dim ll As Integer, lli As Integer
        Dim tilesize1 As Integer
        'data comes in from this as a series of new formed tiles
        'each exactly wide*tilesize as they cross each tile separately
        tilesize1 = UBound(raster)
        For tq As Integer = 0 To ntilex
            'tq is the index for the tile being dealt with
            is1 = s(tq)

            lcount = 0
            ' Masked colours are never negative, so -1 marks that no run has started yet.
            lcolor = -1
            filenow = vmtilefile(tq)

            For line = 1 To nolines
                lli = offbase - (line - 1) * iwide
                For lj = 0 To vmTilesize - 1
                    ' Indexes past the end of raster read as colour 0.
                    If lli + lj > tilesize1 Then
                        ll = 0
                    Else
                        ll = raster(lli + lj) And 16777215
                    End If
                    If lcolor = -1 Then
                        lcolor = ll
                    Else
                        If ll <> lcolor OrElse lcount > 125 Then
                            'write the current color out to the tile buffer
                            If is1 = 4096 Then
                                If makeoobuff(tq, is1) Then FilePut(filenow, oobuff)
                                is1 = 0
                            End If
                            obuff(tq, is1) = lcolor + (lcount << 24)
                            is1 += 1
                            lcolor = ll
                            lcount = 0
                        Else
                            lcount += 1
                        End If
                    End If

                Next lj
            Next

            If is1 = 4096 Then
                If makeoobuff(tq, is1) Then FilePut(filenow, oobuff)
                is1 = 0
            End If
            ' The final run of each call is always stored. Its count is kept in s(tq), so the next
            ' call or the file close continues the same buffer.
            obuff(tq, is1) = lcolor + (lcount << 24)
            is1 += 1
            'one buffer ready to go
            If is1 = 4096 Then
                If makeoobuff(tq, is1) Then FilePut(filenow, oobuff)
                is1 = 0
            End If
            ' Moves to the next tile column in the same rows.
            offbase += vmTilesize
            s(tq) = is1
        Next
    End Sub

End Module
