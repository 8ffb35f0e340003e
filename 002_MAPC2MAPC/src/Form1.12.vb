' Reads a tiled RMP map container and rebuilds it as one georeferenced image. getrmp first walks
' the item directory and each "tlm" header to find every layer's tile grid, geographic bounds and
' tile order. It keeps only the layers with the smallest tile width in degrees. Their JPEG tiles
' from the matching "a00" items go either into one 24-bit bitmap or into per-row files on disk. It
' then sets the WGS 84 projection values, the corner coordinates and the crop rectangle from the
' same bounds. Option Compare Text makes the "tlm"/"a00" name tests case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports FreeImageAPI
Imports System.Math
Imports BitMiracle.LibTiff.Classic

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

#Region "mapbase"

    Private Sub getrmp(ByVal gfile As String)
        Dim i, j, k4, q, np As Integer
        Dim a3, idatx3 As String
        Dim fx As FIBITMAP
        Dim firstx As Boolean
        Dim ckm, ct, xc, x4, jx, jy, yc, j4, cptiles As Integer
        Dim ll() As Byte
        Dim dx, dy As Integer
        ' Per-item tables are indexed by directory position 1..np, so np is bounded by their upper
        ' bound of 1000 below.
        Dim xt(1000), yt(1000), rmpi(1000) As Integer
        Dim dirxt, diryt As Integer
        Dim firstxm(1000) As Boolean
        Dim iname() As String
        Dim north, west1, south, east1, dw, dh As Double
        Dim xt1(1000), yt1(1000), xt2(1000), yt2(1000) As Double
        Const lone As Double = 180
        Dim dwsc As Double

        Dim ffilei As Integer
        Dim xbase(1000), ybase(1000) As Integer

        Dim jp, jpy0, iw, ih, ibest As Integer

        Dim cktfn, cp2shft As String

        ' The 100000-element arrays are far larger than the 1000-item limit, and only the first
        ' np+1 entries are used.
        Dim ib(100000), il(100000), xm(100000), ym(100000), xs(100000), ys(100000) As Integer
        Dim px, py As Single

        'Procedure to read and draw an RMP file

        ffilei = FreeFile()

        ' The previous undo image and the current image are released before a new fidib is built,
        ' but fidib is freed only when diba is null.
        If undodib.IsNull = False Then
            freeimage_unload(undodib)
        End If
        If fidib.IsNull = False And diba.IsNull = True Then freeimage_unload(fidib)
        FileOpen(ffilei, gfile, OpenMode.Binary, OpenAccess.Read)
        Try
        ' "II" selects little-endian reading, and gettlong reads at offset i and moves i past the
        ' value, so consecutive calls walk a record field by field.
        a3 = "II"
        i = 0
        k4 = gettlong(ffilei, i, a3)
        np = k4
        If np < 0 OrElse np > UBound(xt) Then
            FileClose(ffilei)
            lmsgbox("Invalid RMP item count " & np)
            Exit Sub
        End If

        ReDim iname(np)
        ldisptt("no items=" + Str(k4))
        ckm = gettlong(ffilei, i, a3)
        ldisptt("more items=" + Str(ckm))
        ' Each directory entry is a name followed by three longs; il(j) is used later as the byte
        ' offset of the item's data.
        For j = 1 To np
            iname(j) = "filename.ext"
            iname(j) = gettstr(ffilei, i, iname(j))
            iname(j) = Replace(iname(j), vbNullChar, " ")
            idatx3 = iname(j)
            ReDim ll(Len(idatx3) - 1)
            For q = 0 To UBound(ll)
                ll(q) = Asc(Mid(idatx3, q + 1, 1))
            Next q

            ib(j) = gettlong(ffilei, i, a3)
            il(j) = gettlong(ffilei, i, a3)
            ym(j) = gettlong(ffilei, i, a3)
            ldisptt(iname(j) + " s " & ib(j) & " " & il(j) & " " & ym(j))
        Next

        p2p.grid = 0
        p2p.tf2 = 0
        p2p.tf3 = 0
        jx = 0
        jy = 0
        ' Starts above any real tile width, so the first "tlm" layer always becomes the best
        ' resolution so far.
        dwsc = 99999999
        cp2shft = ""
        firstx = True

        'get dimensions of each map in the RMP file and offset in the RMP file to start
        For j = 1 To np
            ' Only "tlm" items carry the grid header, and rmpi links each same-named "a00" tile
            ' item back to its header index.
            If Strings.Right(iname(j), 3) = "tlm" Then
                For k4 = 1 To np
                    If Replace(iname(j), "tlm", "a00") = iname(k4) Then rmpi(k4) = j
                Next
                xc = 0
                i = il(j)
                i = il(j)
                k4 = gettlong(ffilei, i, a3)
                ldisptt(k4)

                ct = gettlong(ffilei, i, a3)
                ldisptt("Total tiles = " & ct)

                ldisptt("tile width = " & gettint(ffilei, i, a3))
                ldisptt("tile height = " & gettint(ffilei, i, a3))

                k4 = gettlong(ffilei, i, a3)
                ldisptt(k4)
                ' The header stores dh before dw, then west, north, east and south as doubles;
                ' FileGet positions are 1-based, hence i + 1.
                FileGet(ffilei, dh, i + 1)
                ldisptt("dh =" & dh)
                i += 8

                FileGet(ffilei, dw, i + 1)
                ldisptt("dw =" & dw)
                i += 8

                FileGet(ffilei, west1, i + 1)
                ldisptt("west =" & west1)
                i += 8
                FileGet(ffilei, north, i + 1)
                ldisptt("north =" & north)
                i += 8
                FileGet(ffilei, east1, i + 1)
                ldisptt("east =" & east1)
                i += 8
                FileGet(ffilei, south, i + 1)
                ldisptt("south =" & south)

                ' Converts bounds to fractional tile indices counted from 180°W and from the
                ' north/south term, e.g. west 10.3 with dw 0.5 gives (10.3+180)/0.5 = 380.6.
                xt1(j) = (west1 + lone) / dw
                yt1(j) = (90 + north) / dh
                xt2(j) = (east1 + lone) / dw
                yt2(j) = (90 + south) / dh
                ldisptt("start x y " & xt1(j) & " " & xt2(j) & " " & yt1(j) & " " & yt2(j))

                ' Tile counts include partly covered tiles, e.g. xt1 380.6 and xt2 383.2 give
                ' Ceiling 384 − Floor 380 = 4 columns.
                xt(j) = Ceiling(xt2(j)) - Floor(xt1(j))
                yt(j) = Ceiling(yt2(j)) - Floor(yt1(j))
                ldisptt(xt(j) & " tiles " & yt(j) & " " & iname(j))

                ' When the bound-derived grid is one short of the stored tile total ct, the
                ' missing column and/or row is added, e.g. 4×3 grid with ct 20 becomes 5×4.
                If (xt(j) + 1) * (yt(j) + 1) = ct Then
                    xt(j) += 1
                    yt(j) += 1
                    ldisptt(xt(j) & " xtiles " & yt(j))
                ElseIf (xt(j) + 1) * yt(j) = ct Then
                    xt(j) += 1
                    ldisptt(xt(j) & " xtiles " & yt(j))
                ElseIf (yt(j) + 1) * xt(j) = ct Then
                    yt(j) += 1
                    ldisptt(xt(j) & " xtiles " & yt(j))
                End If

                ' Layers with the same finest width enlarge the union of corners and tile range;
                ' cvlat stores latitudes negated.
                If dw = dwsc Then
                    cp2shft &= Strings.Left(iname(j), 8)
                    cvlat(1) = max(cvlat(1), -north)
                    cvlon(1) = min(cvlon(1), west1)
                    cvlat(2) = max(cvlat(2), -north)
                    cvlon(2) = max(cvlon(2), east1)
                    cvlat(3) = min(cvlat(3), -south)
                    cvlon(3) = max(cvlon(3), east1)
                    cvlat(4) = min(cvlat(4), -south)
                    cvlon(4) = min(cvlon(4), west1)
                    xt1(0) = min(xt1(j), xt1(0))
                    xt2(0) = max(xt2(j), xt2(0))
                    yt1(0) = min(yt1(j), yt1(0))
                    yt2(0) = max(yt2(j), yt2(0))
                ElseIf dw < dwsc Then
                    dwsc = dw
                    ibest = j
                    cp2shft = Strings.Left(iname(j), 8)
                    cvlat(1) = -north
                    cvlon(1) = west1
                    cvlat(2) = -north
                    cvlon(2) = east1
                    cvlat(3) = -south
                    cvlon(3) = east1
                    cvlat(4) = -south
                    cvlon(4) = west1
                    xt1(0) = xt1(j)
                    xt2(0) = xt2(j)
                    yt1(0) = yt1(j)
                    yt2(0) = yt2(j)
                End If

                ' The tile index table sits at a fixed 4188-byte offset into the "tlm" item.
                i = il(j) + 4188

                cptiles = gettlong(ffilei, i, a3)
                xc += cptiles
                ldisptt("no tiles " & cptiles & "  " & xc)

                'byte offset to start of tiles
                i += 4
                dirxt = 0
                diryt = 0
                For q = 1 To cptiles
                    k4 = gettlong(ffilei, i, a3)
                    dx = gettlong(ffilei, i, a3)
                    yc = gettlong(ffilei, i, a3)
                    dy = gettlong(ffilei, i, a3)
                    ' Each index record is four longs; the fourth value of the tile just below the
                    ' first tile is compared with that of the tile just right of it.
                    If k4 = Floor(xt1(j)) And dx = Floor(yt1(j)) + 1 Then dirxt = dy
                    If k4 = Floor(xt1(j)) + 1 And dx = Floor(yt1(j)) Then diryt = dy
                Next
                ' If the tile below comes first, the tiles are stored column by column, and the
                ' placement loop steps jy before jx.
                firstx = dirxt < diryt
                firstxm(j) = firstx


                ' Larger "tlm" items hold a second index table; it is read only to add its count
                ' to xc.
                If ym(j) > 10164 Then
                    i = il(j) + 4188 + 1992
                    i += 4
                    cptiles = gettlong(ffilei, i, a3)
                    xc += cptiles
                    ldisptt("noind tiles " & cptiles & "  " & xc)
                    For q = 1 To cptiles
                        k4 = gettlong(ffilei, i, a3)
                        dx = gettlong(ffilei, i, a3)
                        yc = gettlong(ffilei, i, a3)
                        dy = gettlong(ffilei, i, a3)
                    Next
                End If

            End If

        Next

        jp = Floor(xt1(ibest))
        jpy0 = Floor(yt1(ibest))
        xbase(ibest) = 0
        ybase(ibest) = 0


        ' Layout assumes layers sit two directory entries apart, starting at ibest, and the first
        ' row band begins at y 0.
        For k4 = ibest To np Step 2
            ybase(k4) = 0
        Next
        iw = xt(ibest)
        ih = yt(ibest)
        For k4 = ibest + 2 To np
            ' Entries never handled as "tlm" keep xt1 of zero and are skipped.
            If xt1(k4) Then
                iw = Math.Max(iw, Ceiling(xt2(k4)) - jp)

                ' A layer that does not start east of the one two entries earlier opens a new
                ' band: it and every later entry move down by the current height, which then grows
                ' by this layer's rows.
                If xt1(k4) <= xt1(k4 - 2) Then
                    For j = k4 To np
                        ybase(j) = ih
                    Next

                    ih += yt(k4)
                End If

                ' Column offsets are measured in tiles from the best layer's first column.
                xbase(k4) = Floor(xt1(k4)) - jp
                ldisptt(k4 & " " & xbase(k4) & " base " & ybase(k4))
            End If
        Next

        iwide = iw * 256
        ihigh = ih * 256

        Dim largeRMP As Boolean
        Dim tmpparent As String
        ' Above 4096 tiles of 256×256 pixels, tiles are written as files in a fresh per-row folder
        ' tree instead of one in-memory bitmap.
        If (iw * ih) > 4096 Then

            largeRMP = True
            disptt("Large map - using virtual storage")
            tmpparent = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If Directory.Exists(tmpparent + "\rmptemp\") Then
                Directory.Delete(tmpparent + "\rmptemp\", True)
            End If
            Directory.CreateDirectory(tmpparent + "\rmptemp\")
            For x4 = 0 To ih - 1
                Directory.CreateDirectory(tmpparent + "\rmptemp\" & x4 & "\")
            Next
        Else
            largeRMP = False
            fidib = FreeImage.Allocate(iw * 256, ih * 256, 24)
            If fidib.IsNull Then
                lmsgbox("Unable to allocate space for RMP " & iw & " " & ih)
                End
            End If
            freeimage_clear(fidib)
        End If
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = np
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True

        For j = 1 To np
            ' InStr returns a nonzero position when the item's 8-character prefix belongs to a
            ' finest-resolution layer, so coarser layers are never drawn.
            If InStr(cp2shft, Strings.Left(iname(j), 8), CompareMethod.Text) Then
                If (Strings.Right(iname(j), 3) = "a00") Then
                    i = il(j)
                    ProgressBar1.Value = min(j, ProgressBar1.Maximum)
                    cptiles = gettlong(ffilei, i, a3)
                    disptt(iname(j) & " : No of tiles = " & cptiles)
                    jx = 0
                    jy = 0
                    For j4 = 1 To cptiles
                        x4 = gettlong(ffilei, i, a3)
                        ' Each tile is a length-prefixed blob; the read stops if the length is
                        ' under 2 bytes or runs past the end of the file.
                        If x4 < 2 OrElse i < 0 OrElse CLng(i) + x4 > LOF(ffilei) Then
                            FileClose(ffilei)
                            ProgressBar1.Visible = False
                            lmsgbox("RMP JPG read failed")
                            Exit Sub
                        End If
                        ReDim ll(x4 - 1)

                        FileGet(ffilei, ll, i + 1)
                        ' A JPEG stream begins with the bytes FF D8, which are checked here; a
                        ' mismatch only warns, and the tile is still used.
                        If ll(0) <> 255 OrElse ll(1) <> 216 Then
                            MsgBox("Not a JPG")
                        End If
                        If largeRMP Then
                            ' Files are named row\column.jpg in whole-image tile coordinates, with
                            ' the layer's base offsets added.
                            File.WriteAllBytes(tmpparent & "\rmptemp\" & jy + ybase(rmpi(j)) & "\" & jx + xbase(rmpi(j)) & ".jpg", ll)
                        Else
                            'paste jpeg into rmp
                            Dim stream As FIMEMORY
                            Dim rmpim As Boolean

                            ' The tile bytes are decoded through a FreeImage memory stream,
                            ' rewound before loading, and then pasted at 256-pixel steps.
                            stream = FreeImage.OpenMemory(0, UBound(ll) + 1)
                            FreeImage.WriteMemory(ll, UBound(ll) + 1, 1, stream)

                            rmpim = FreeImage.SeekMemory(stream, 0, SeekOrigin.Begin)
                            If rmpim = False Then
                                lmsgbox("RMP JPG read failed")
                                End
                            End If

                            fx = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_JPEG, stream, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                            FreeImage.CloseMemory(stream)
                            rmpim = FreeImage.Paste(fidib, fx, (jx + xbase(rmpi(j))) * 256, (jy + ybase(rmpi(j))) * 256, 256)
                            freeimage_unload(fx)
                            If rmpim = False Then
                                cktfn = "RMP JPG paste failed" & j4 & " " & jx * 256 & " " & jy * 256
                                disptt(cktfn)
                            End If

                        End If
                        ' Steps through the grid in the tile order found from the index, wrapping
                        ' at the layer's row or column count.
                        If firstxm(rmpi(j)) Then
                            jy += 1
                            If jy >= yt(rmpi(j)) Then
                                jy = 0
                                jx += 1
                                Application.DoEvents()
                            End If
                        Else
                            jx += 1
                            If jx >= xt(rmpi(j)) Then
                                jx = 0
                                jy += 1
                                Application.DoEvents()
                            End If
                        End If
                        ' Skips past this tile's bytes to the next length prefix.
                        i += x4
                    Next
                    i = il(j)
                End If
            End If
        Next
        FileClose(ffilei)

        If largeRMP Then
            'map image return
            fidib = VMImage.FIDIBVM
            ' For large maps the working image comes from VMImage, built from the tile tree for
            ' this file.
            VMImage.vmImage_build(gfile)
        End If

        ncvert = 0
        indatn = "WGS 84"
        finddatum(indatn, indati)
        s_jscale = 0.0!
        p2p.datum = indati
        p2ll = p2p
        p2p.grid = -8

        ' The origin is snapped back to the edge of the first whole tile, e.g. west 10.3, dw 0.5,
        ' xt1 380.6 gives 10.3 − 0.5×0.6 = 10.0.
        p2p.x0 = (cvlon(1) - dw * (xt1(ibest) - Floor(xt1(ibest)))) * kdeg2rad
        p2p.y0 = lat2sph(cvlat(1) + dh * (yt1(ibest) - Floor(yt1(ibest))))

        ' Union longitude span over union tile span equals dw, so this is radians per pixel, and
        ' the y scale is its negative.
        p2p.tf1 = (cvlon(3) - cvlon(1)) * kdeg2rad / (xt2(0) - xt1(0)) / 256
        p2p.tf4 = -p2p.tf1

        'convert corner lat/lons to plat/lons
        jpts = 4
        ' The four image corner pixels are run through xy2ll to give the outline in lat/lon and
        ' projected units.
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
            ldisptt("lat " & lat(j) & " lon " & lon(j))
            plat(j) = lat2sph(lat(j))
            plon(j) = lon(j) * kdeg2rad
        Next
        ' The crop rectangle runs from the union's first corner to its third corner, clamped to
        ' the last pixel.
        ll2xy(cvlat(1), cvlon(1), px, py, p2p)
        crx1 = px
        cry1 = py
        ll2xy(cvlat(3), cvlon(3), px, py, p2p)
        crx2 = min(px, iwide - 1)
        cry2 = min(py, ihigh - 1)

        ipath = gfile

        cropstate = 1
        ' Crop and the red-cross overlay run only on an in-memory bitmap.
        If largeRMP = False Then do_crop()
        If vcdib.IsNull = False Then
            freeimage_unload(vcdib)
        End If

        mapchanged = True
        ProgressBar1.Visible = False
        If largeRMP = False Then
            redcross(fidib, CInt(iwide), CInt(ihigh))
        End If

        Finally
            ' Also runs after the early exits, which have already closed the file.
            FileClose(ffilei)
        End Try
    End Sub


#End Region  'select from pages
End Class
