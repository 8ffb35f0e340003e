' Reprojects a calibrated raster map onto a new grid or projection, and also renders a map into
' 256-pixel tiles with an OruxTracker calibration XML. In the main path, warp_map first calls
' warp_calc, which samples the source map through ma to find its lat/lon and grid extents and
' builds the output calibration p2pw and its size widew/highw. warp_map then has warp_piece fill a
' bitmap row by row, mapping each output pixel back into fidib, and swaps the result in as the
' current map before refitting p2ll from its corners. All of this shares form- and module-level
' state (ma, mb, p2p, p2pw, fidib, iwide/ihigh, widew/highw and the minlata..maxlona box), so
' warp_calc must run before warp_piece. mobat13 reads the same box and the current fidib/p2p to
' build one zoom level of tiles.
Option Compare Text
Imports System.IO
Imports System.Math
Imports MAPC2MAPC.vars
Imports MAPC2MAPC.Module1
Imports MAPC2MAPC.geofunctions
Imports MAPC2MAPC.sysfunctions
Imports MAPC2MAPC.drawfunctions
Imports MAPC2MAPC.VMImage

Imports FreeImageAPI
Imports BitMiracle.LibTiff.Classic

Partial Friend Class Form1
    Inherits Form

    ''' <summary>
    ''' Renders zoom level z in three steps: it resamples the whole extent into one 24-bit bitmap in
    ''' mb(z)'s projection, writes the calibration XML to ofileno, then cuts the bitmap into tiles.
    ''' Each tile goes to sqorux.sqxputdib with sqlz/sqlx/sqly set to its level and tile position.
    ''' minlona/maxlona/minlata/maxlata and p2p must already describe the source map.
    ''' </summary>
    Private Sub mobat13(ByVal z As Integer, ByVal mb() As world)
        ' The width is the longitude span scaled by kdeg2rad over tf1. The height is the lat2sph
        ' difference of the latitudes over tf4, so rows follow lat2sph's spacing rather than equal
        ' latitude steps.
        widew = (maxlona - minlona) * kdeg2rad / mb(z).tf1
        highw = (lat2sph(minlata) - lat2sph(maxlata)) / mb(z).tf4
        Dim fibit, fibit1 As FIBITMAP
        Dim ix, iy, iw, ih As Integer
        ' Tile counts round up so a partial edge is still covered: a width of 600 gives
        ' (600+255)\256 = 3 columns, and the last column is 88 pixels wide.
        iw = (widew + 255) \ 256
        ih = (highw + 255) \ 256
        fibit = FreeImage.Allocate(widew, highw, 24)
        If fibit.IsNull Then
            MsgBox("Unable to allocate for warped map " & widew & " x " & highw)
            End
        End If
        ' Interactive runs (batchmode empty) and huge jobs report on this form's bar; other batch
        ' runs report on Form38's bar.
        If batchmode = "" Or huge Then
            Application.DoEvents()
            ProgressBar1.Visible = True
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = widew
        Else
            Form38.ProgressBar1.Value = 1
            Form38.ProgressBar1.Visible = True
            Form38.ProgressBar1.Minimum = 0
            Form38.ProgressBar1.Maximum = widew
        End If

        Dim nwla, nwlo As Double
        Dim p1x, p1y As Single
        Dim c1 As RGBQUAD
        For ix = 0 To widew - 1
            ' The bar updated for each column is picked by whether Form38's bar is showing, which
            ' matches the choice made above.
            If Form38.ProgressBar1.Visible Then
                Form38.ProgressBar1.Value = ix
            Else
                ProgressBar1.Value = ix
            End If
            For iy = 0 To highw - 1
                ' Each output pixel is mapped to lat/lon through mb(z), then to a source pixel
                ' through p2p. Both the source and output y are flipped because FreeImage stores
                ' rows bottom-up. Where pixelsquare returns False, the pixel gets colour ee.
                xy2ll(ix, iy, nwla, nwlo, mb(z))
                ll2xy(nwla, nwlo, p1x, p1y, p2p)
                If pixelsquare(fidib, p1x, ihigh - p1y - 1, c1) Then
                    FreeImage.SetPixelColor(fibit, ix, highw - iy - 1, c1)
                Else
                    FreeImage.SetPixelColor(fibit, ix, highw - iy - 1, ee)
                End If
            Next
        Next

        ' The calibration gives a grid of iw by ih chunks of 256×256, the full pixel size, the
        ' bounding box and four corner points, with the top at maxlata and the left at minlona.
        xmlprint(ofileno, "<OruxTracker xmlns=" & Chr(34) & "http://oruxtracker.com/app/res/calibration" & Chr(34) & "  versionCode=" & Chr(34) & "2.1" & Chr(34) & ">")
        xmlprint(ofileno, "<MapCalibration layers=" & Chr(34) & "false" & Chr(34) & " layerLevel=" & Chr(34) & zlc & Chr(34) & ">")
        xmlprint(ofileno, "<MapName><![CDATA[" & fname & " " & zlc & "]]></MapName>")

        xmlprint(ofileno, "<MapChunks xMax=" & Chr(34) & iw & Chr(34) & " yMax=" & Chr(34) & ih & Chr(34) & " datum=" & Chr(34) & "WGS84" & Chr(34) & " projection=" & Chr(34) & "Mercator" & Chr(34) & _
             " img_height=" & Chr(34) & "256" & Chr(34) & " img_width=" & Chr(34) & "256" & Chr(34) & " file_name=" & Chr(34) & fname & " " & zlc & Chr(34) & " />")
        xmlprint(ofileno, "<MapDimensions height=" & Chr(34) & highw & Chr(34) & " width=" & Chr(34) & widew & Chr(34) & " />")
        xmlprint(ofileno, "<MapBounds minLat=" & Chr(34) & lformat(minlata, "###.00000000") & Chr(34) & " maxLat=" & Chr(34) & lformat(maxlata, "###.00000000") & Chr(34) & " minLon=" & Chr(34) & lformat(minlona, "###.00000000") & Chr(34) & " maxLon=" & Chr(34) & lformat(maxlona, "###.00000000") & Chr(34) & " />")
        xmlprint(ofileno, "<CalibrationPoints>")
        xmlprint(ofileno, "<CalibrationPoint corner=" & Chr(34) & "TL" & Chr(34) & " lon=" & Chr(34) & lformat(minlona, "###.00000000") & Chr(34) & " lat=" & Chr(34) & lformat(maxlata, "###.00000000") & Chr(34) & " />")
        xmlprint(ofileno, "<CalibrationPoint corner=" & Chr(34) & "BR" & Chr(34) & " lon=" & Chr(34) & lformat(maxlona, "###.00000000") & Chr(34) & " lat=" & Chr(34) & lformat(minlata, "###.00000000") & Chr(34) & " />")
        xmlprint(ofileno, "<CalibrationPoint corner=" & Chr(34) & "TR" & Chr(34) & " lon=" & Chr(34) & lformat(maxlona, "###.00000000") & Chr(34) & " lat=" & Chr(34) & lformat(maxlata, "###.00000000") & Chr(34) & " />")
        xmlprint(ofileno, "<CalibrationPoint corner=" & Chr(34) & "BL" & Chr(34) & " lon=" & Chr(34) & lformat(minlona, "###.00000000") & Chr(34) & " lat=" & Chr(34) & lformat(minlata, "###.00000000") & "0" & Chr(34) & " />")
        xmlprint(ofileno, "</CalibrationPoints>")
        xmlprint(ofileno, "</MapCalibration>")
        xmlprint(ofileno, "</OruxTracker>")
        ' Tiles are taken column by column. FreeImage.Copy takes left, top, right, bottom, and
        ' Math.Min clips the last row and column to the bitmap edge. Each copy is unloaded once
        ' sqxputdib has been given it.
        For ix = 0 To iw - 1
            For iy = 0 To ih - 1
                sqlz = z
                sqlx = ix
                sqly = iy
                fibit1 = FreeImage.Copy(fibit, ix * 256, iy * 256, Math.Min(ix * 256 + 256, widew), Math.Min(iy * 256 + 256, highw))
                sqorux.sqxputdib(fibit1)
                FreeImage.Unload(fibit1)
            Next
        Next
        FreeImage.Unload(fibit)
        ProgressBar1.Visible = False

    End Sub
    ''' <summary>
    ''' Warps the current map into the projection described by mb. A virtual-map source is streamed
    ''' straight to a TIFF file the user chooses; any other source is rebuilt in memory by one
    ''' full-size warp_piece call and replaces fidib. Afterwards p2pw becomes the working
    ''' calibration, and p2ll is refitted to lat/lon from the new map's corners.
    ''' </summary>
    Private Sub warp_map()
        Dim pa, plo As Double

        Dim iksw As Integer
        Dim suix, suiy As Int64
        ' A value of 16 makes warp_piece interpolate across 16-pixel spans; only 1 turns the spans
        ' off.
        iksw = 16
        s_jscale = 0 'let it work out most efficent scale

        warp_calc()
        ' warp_calc has already shown the message for this case; repeating its test here stops
        ' anything from being written. Zones come from Int((lon+186)/6): longitude 3 gives 31 and
        ' longitude 9 gives 32, so a map spanning both is refused.
        If mb.grid = -2 And Not (Int((maxlona + 186) / 6) = Int((minlona + 186) / 6)) Then Exit Sub
        ' For a virtual-map source, tiffwrite writes the warp to disk, and fname and ipath take
        ' the chosen file's name.
        If fidib = VMImage.FIDIBVM Then
            tiffwrite.tfile = putfile("Save warped map", fname & "_w", "Tiff files|*.tif")
            If tiffwrite.tfile = "" Then Exit Sub
            fname = Path.GetFileNameWithoutExtension(tiffwrite.tfile)
            ipath = tiffwrite.tfile
            tiffwrite.write_tiff(1)
        Else

            ' Managed memory is collected before the full-size allocation. The old bitmap is freed
            ' once the warp has read it, unless save_undo keeps it for Undo.
            GC.Collect()
            Cursor.Current = Cursors.WaitCursor

            Dim oldfib As FIBITMAP = fidib
            ' The warp covers the whole output, 0..widew-1 by 0..highw-1, at 24 bits, using the
            ' preferred transparent colour and showing progress.
            fidib = warp_piece(0, widew - 1, 0, highw - 1, iksw, 24, preftransrgb, True)
            If oldfib <> undodib Then freeimage_unload(oldfib)

            Cursor.Current = Cursors.Default
            FreeImage.SetTransparent(fidib, True)

            If fidib.IsNull Then
                lmsgbox("Unable to allocate memory for new warp map " & widew & " x " & highw)
                End
            End If

        End If
        ' From here on, the new size and the p2pw calibration are the current ones, so later
        ' pixel-to-coordinate calls use the warped geometry.
        ihigh = highw
        iwide = widew
        p2p = p2pw
        Dim jpt As Integer
        jpt = 0
        ' Stepping by iwide-1 and ihigh-1 visits only index 0 and the last index, so the loops
        ' yield the four corners as points 1 to 4. Each point keeps its pixel position, its
        ' lat/lon, and the p2pn/p2pe values left after xy2ll.
        For suix = 0 To iwide - 1 Step iwide - 1
            For suiy = 0 To ihigh - 1 Step ihigh - 1
                xy2ll(suix, suiy, pa, plo, p2p)
                jpt = jpt + 1
                pix(jpt) = suix
                piy(jpt) = suiy
                lat(jpt) = pa
                lon(jpt) = plo
                plat(jpt) = p2pn
                plon(jpt) = p2pe
            Next
        Next

        jpts = jpt

        ' p2ll is reset to grid 0 and fitted to the four corners, so it converts between pixels
        ' and lat/lon on the new map; it then takes p2p's datum.
        p2ll.Initialize()
        p2ll.grid = 0
        fit(lat, lon, pix, piy, p2ll, "L", jpts)


        p2ll.datum = p2p.datum

        ldisptt(p2ll.tf1 & " tf " & p2ll.tf4)

        If Not (vcdib.IsNull) Then

            freeimage_unload(vcdib)

        End If
        ' An in-memory warp has no file behind it, so the path fields are set to placeholder
        ' values.
        If fidib <> VMImage.FIDIBVM Then
            inext = "xxx"
            ipath = "blank.map"
            fipath = ipath
        End If
        '----------------------
        icons_xy()
        disptt("Done warping")
        ' A virtual-map result is already on disk, so only its calibration counts as changed. For
        ' that case the calibration is always written and the form closes.
        mapchanged = True
        If fidib = VMImage.FIDIBVM Then mapchanged = False
        calchanged = True
        If prefeditsave Or fidib = VMImage.FIDIBVM Then write_cals() 'save calibration changes
        If fidib = VMImage.FIDIBVM Then Close()
    End Sub
    ''' <summary>
    ''' Works out the extent and calibration of the warped map without touching any pixels. Six
    ''' source points are converted through ma to lat/lon and through mb to grid coordinates. Their
    ''' lat/lon box goes to minlata..maxlona and their grid box to minn..maxe. From these it sets
    ''' widew/highw and fills p2pw with a north-up transform whose origin is the box's top-left.
    ''' Only those six points are sampled, so the box takes in nothing that lies between them.
    ''' </summary>
    Friend Sub warp_calc()
        Dim iside As Integer
        Dim xside(3) As Long
        ' inproja keeps the current projection name before inproj may be changed to
        ' Latitude/Longitude below.
        inproja = inproj
        ' Before the ll2xy calls below, mb is given a plain north-up transform of d3 units per
        ' pixel with no rotation or shear.
        mb.x0 = 0
        mb.y0 = 0
        mb.tf2 = 0
        mb.tf3 = 0
        mb.tf1 = d3
        mb.tf4 = -mb.tf1
        mb.tfxy = 0
        mb.tfyx = 0
        ' These sentinels are beaten by any real coordinate, so the first sample sets every bound.
        minlata = 99999999999.0
        minlona = 99999999999.0
        maxlata = -99999999999.0
        maxlona = -99999999999.0
        Dim maxn As Double
        Dim minn As Double = 99999999999.0
        Dim maxe As Double
        Dim mine As Double = 99999999999.0
        maxn = -99999999999.0
        maxe = -99999999999.0
        'sample the left, middle and right edges of the source map
        xside(1) = 0
        xside(2) = CLng(iwide / 2)
        xside(3) = iwide
        Dim pla, plo As Double
        Dim ix, iy As Long
        Dim px, py As Single
        Dim clat, clon, latscale, lonscale As Double
        For iside = 1 To 3
            ix = xside(iside)
            For iy = 0 To ihigh Step ihigh
                xy2ll(ix, iy, pla, plo, ma)
                ' The zone is set from each point's own longitude before projecting, so every
                ' sample's grid value is computed in its own zone.
                mb.zone = CStr(Int((plo + 186) / 6))
                ll2xy(pla, plo, px, py, mb)
                minlata = min(pla, minlata)
                maxlata = max(pla, maxlata)
                minlona = min(plo, minlona)
                maxlona = max(plo, maxlona)
                ldisptt(p2pe & " grid " & p2pn)
                ' The grid box comes from p2pn/p2pe as left by ll2xy into mb.
                minn = min(p2pn, minn)
                maxn = max(p2pn, maxn)
                mine = min(p2pe, mine)
                maxe = max(p2pe, maxe)
            Next
        Next
        If mb.grid = -2 And Not (Int((maxlona + 186) / 6) = Int((minlona + 186) / 6)) Then
            lmsgbox("Can't warp across UTM zones")
            Exit Sub
        End If
        ' The final zone is taken from maxlona; after the test above it equals the zone of
        ' minlona.
        If mb.grid = -2 Then mb.zone = CStr(Int((maxlona + 186) / 6))
        disptt(Grid_description(ma) & " to " & Grid_description(mb))
        ldisptt(maxlata & " wmaxa  " & maxlona)
        ldisptt(minlata & " wmina  " & minlona)
        ldisptt(maxn & " wmaxb  " & maxe)
        ldisptt(minn & " wminb  " & mine)
        ' The pixel scales come from aspect at the centre of the box, with unaleut applied to the
        ' centre longitude first.
        clat = (minlata + maxlata) / 2
        clon = (minlona + maxlona) / 2
        aspect(clat, unaleut(clon), lonscale, latscale)
        ' For lat/lon output, tf1 = d3/lonscale is degrees per pixel, and widew is the longitude
        ' span divided by that. tf4 is negative, so y grows southward from y0 = maxlata.
        If mb.grid = 0 Then
            widew = (maxlona - minlona) * lonscale / d3
            highw = (maxlata - minlata) * latscale / d3
            inproj = "Latitude/Longitude"
            p2pw.grid = mb.grid
            p2pw.x0 = minlona
            p2pw.y0 = maxlata
            p2pw.tf1 = d3 / lonscale
            p2pw.tf2 = 0
            p2pw.tf3 = 0
            p2pw.tf4 = -d3 / latscale
            finddatum("WGS 84", p2pw.datum)
        ElseIf mb.grid = -3 Or mb.grid = -8 Then
            p2pw.grid = mb.grid
            p2pw.zone = mb.zone
            p2pw.datum = mb.datum
            p2pw.x0 = mine
            p2pw.y0 = maxn
            p2pw.tf1 = PI / 180 / lonscale * d3
            ldisptt(p2pw.tf1)
            p2pw.tf2 = 0
            p2pw.tf3 = 0
            p2pw.tf4 = -p2pw.tf1
            If ma.grid = mb.grid And Abs(ma.tf2) < 1.0E-16 Then
                p2pw = ma
            End If
            ' g2xy on the bottom-right grid corner (minn, maxe) gives its pixel position. Because
            ' the origin is the top-left (mine, maxn), that position is the output width and
            ' height. When ma was reused, the size is measured from ma's origin instead.
            g2xy(minn, maxe, px, py, p2pw)
            widew = px
            highw = py
        Else
            p2pw.grid = mb.grid
            p2pw.zone = mb.zone
            p2pw.datum = mb.datum
            p2pw.x0 = mine
            p2pw.y0 = maxn
            p2pw.tf1 = d3
            p2pw.tf2 = 0
            p2pw.tf3 = 0
            p2pw.tf4 = -p2pw.tf1
            g2xy(minn, maxe, px, py, p2pw)
            widew = px
            highw = py
        End If
        ' The final transform has no shear and no rubber-sheeting, and wide/high record the
        ' computed size.
        p2pw.rubber = False
        p2pw.wide = widew
        p2pw.high = highw
        p2pw.tfxy = 0
        p2pw.tfyx = 0
        ldisptt("Warp " & Grid_description(p2pw) & " " & p2pw.x0 & " " & p2pw.y0 & " " & p2pw.tf1 & " " & p2pw.tf4)
        disptt("Warped Map would be " & widew & " pixels wide by " & highw & " high.")
    End Sub
    ''' <summary>
    ''' Builds the rectangle pxmin..pxmax by pymin..pymax of the warped map, in p2pw pixel
    ''' coordinates, by mapping each output pixel back into fidib through ma. Pixels that are not
    ''' filled get ctransrgb with alpha 0. Any cdepth other than 24 is written at four bytes a
    ''' pixel. nowt ends False only if at least one pixel came from the source, so a caller can tell
    ''' when a piece is empty.
    ''' </summary>
    Friend Function warp_piece(ByVal pxmin As Integer, ByVal pxmax As Integer, ByVal pymin As Integer, ByVal pymax As Integer, ByVal ispan As Integer, ByVal cdepth As Integer, ByVal ctransrgb As RGBQUAD, ByVal show_progress As Boolean) As FIBITMAP
        Dim usegrid, samescale As Boolean
        ' tol widens the lat/lon box slightly for span ends and exact samples; the test at a
        ' span's start uses the box without it.
        Dim tol As Double = 0.000001
        Dim pla, plo As Double
        Dim ix, iy, sx, sy As Long
        Dim srcx, srcy As Single
        Dim colour, transc As RGBQUAD
        Dim filled, got As Boolean
        Dim rgbval As UInteger
        Dim endx, endy As Single
        Dim spanok As Boolean
        Dim startx, starty As Single
        Dim inbounds As Boolean
        Dim slowcount, fastcount As Long
        Dim istep As Integer
        Dim opaquec As RGBQUAD
        Dim wdib As FIBITMAP
        Dim scan24(pxmax - pxmin + 1) As RGBTRIPLE
        Dim scanq(pxmax - pxmin + 1) As RGBQUAD
        Dim pline As IntPtr
        nowt = True
        slowcount = 0
        fastcount = 0
        ' Any ispan other than 1 gives spans of 16 pixels.
        If ispan = 1 Then
            istep = 1
        Else
            istep = 16
        End If
        ' A 256×256 or 520×520 request at 24 bits reuses the shared dibtile or dib520 bitmap
        ' rather than allocating. The result of such a call is therefore overwritten by the next
        ' call of the same size.
        If pxmax - pxmin + 1 = 256 AndAlso pymax - pymin + 1 = 256 AndAlso cdepth = 24 Then
            wdib = dibtile
        ElseIf pxmax - pxmin + 1 = 520 AndAlso pymax - pymin + 1 = 520 AndAlso cdepth = 24 Then
            wdib = dib520
        Else
            wdib = FreeImage.Allocate(pxmax - pxmin + 1, pymax - pymin + 1, cdepth)
        End If
        If wdib.IsNull Then
            lmsgbox("Unable to allocate memory for new map")
            End
        End If
        FreeImage.SetTransparent(wdib, True)
        transc = ctransrgb
        transc.rgbReserved = 0
        opaquec = transc
        opaquec.rgbReserved = 255
        'same grid and scale: copy pixels directly
        If (p2p.grid = p2pw.grid AndAlso Abs(p2p.tf1 / p2pw.tf1 - 1) < 0.00001) And Abs(p2p.tf4 / p2pw.tf4 - 1) < 0.00001 Then
            samescale = True
        Else
            samescale = False
        End If
        ' When output and source share grid, datum and zone, pixels are mapped through grid
        ' coordinates with xy2g/g2xy and the lat/lon box check is skipped. Grids 0, -3 and -8
        ' always go through lat/lon.
        If p2pw.grid = ma.grid And p2pw.datum = ma.datum And p2pw.zone = ma.zone Then
            usegrid = True
        Else
            usegrid = False
        End If
        If p2pw.grid = 0 Or p2pw.grid = -3 Or p2pw.grid = -8 Then usegrid = False
        If show_progress Then
            ProgressBar1.Visible = True
            ProgressBar1.Minimum = pymin
            ProgressBar1.Maximum = pymax
        End If
        ' At each ix divisible by istep, exact source points are found for ix and ix+istep. If
        ' both lie in the box, the pixels up to the next multiple are placed on the line between
        ' them. With istep 16 and an anchor at 32, pixel 40 takes start+(end-start)*8/16, the
        ' midpoint. Anchors follow absolute ix, so a piece whose pxmin is not a multiple of 16
        ' computes its first pixels exactly.
        For iy = pymin To pymax
            spanok = False
            If show_progress And iy Mod 10 = 0 Then
                ProgressBar1.Value = iy
                Application.DoEvents()
            End If
            For ix = pxmin To pxmax
                filled = False
                If ix Mod istep <> 0 And spanok Then
                    'interpolate within the span
                    srcx = startx + (endx - startx) * (ix Mod istep) / istep
                    srcy = starty + (endy - starty) * (ix Mod istep) / istep
                    fastcount = fastcount + 1
                ElseIf ix Mod istep = 0 Then
                    spanok = False
                    If usegrid Then
                        xy2g(ix, iy, pla, plo, p2pw)
                    Else
                        xy2ll(ix, iy, pla, plo, p2pw)
                    End If
                    If usegrid OrElse (pla >= minlata AndAlso pla <= maxlata AndAlso plo >= minlona AndAlso plo <= maxlona) Then
                        inbounds = True
                    Else
                        inbounds = False
                    End If
                    If inbounds Then
                        If usegrid Then
                            g2xy(pla, plo, srcx, srcy, ma)
                        Else
                            ll2xy(pla, plo, srcx, srcy, ma)
                        End If
                        If usegrid Then
                            xy2g(ix + istep, iy, pla, plo, p2pw)
                        Else
                            xy2ll(ix + istep, iy, pla, plo, p2pw)
                        End If
                        If usegrid OrElse (pla >= minlata - tol AndAlso pla <= maxlata + tol AndAlso plo >= minlona - tol AndAlso plo <= maxlona + tol) Then
                            spanok = True
                        Else
                            spanok = False
                        End If
                        If spanok Then
                            If usegrid Then
                                g2xy(pla, plo, endx, endy, ma)
                            Else
                                ll2xy(pla, plo, endx, endy, ma)
                            End If
                            startx = srcx
                            starty = srcy
                        End If
                    End If
                End If
                ' This is the exact path for any pixel without a valid span, including an anchor
                ' whose span end fell outside the box; inbounds is recomputed here with the
                ' tolerance.
                If Not spanok Then
                    slowcount = slowcount + 1
                    If usegrid Then
                        xy2g(ix, iy, pla, plo, p2pw)
                    Else
                        xy2ll(ix, iy, pla, plo, p2pw)
                    End If
                    If usegrid OrElse (pla >= minlata - tol AndAlso pla <= maxlata + tol AndAlso plo >= minlona - tol AndAlso plo <= maxlona + tol) Then
                        inbounds = True
                    Else
                        inbounds = False
                    End If
                    If inbounds Then
                        If usegrid Then
                            g2xy(pla, plo, srcx, srcy, ma)
                        Else
                            ll2xy(pla, plo, srcx, srcy, ma)
                        End If
                    End If
                End If
                If inbounds Then
                    ' The 0.1 bias lifts positions just below an integer: 11.95 gives pixel 12,
                    ' while 11.85 gives 11. Source rows are flipped because FreeImage stores them
                    ' bottom-up.
                    sx = Int(srcx + 0.1)
                    sy = Int(srcy + 0.1)
                    If sy >= 0 AndAlso sy < ihigh AndAlso sx >= 0 AndAlso sx < iwide Then
                        If samescale Then
                            got = pixel_colour(fidib, sx, ihigh - sy - 1, colour)
                        Else
                            got = pixelsquare(fidib, srcx + 0.001, ihigh - srcy - 1.001, colour)
                        End If
                        If got Then
                            ' Only the RGB bits are compared with tp0. A matching pixel is
                            ' replaced by tp(1) unless prefmaptrans or croptrans is set.
                            rgbval = CUInt(colour)
                            rgbval = rgbval And &HFFFFFFUI
                            If rgbval = tp0 Then
                                If Not (prefmaptrans Or croptrans) Then
                                    colour = tp(1)
                                End If
                            End If
                            scanq(ix - pxmin) = colour
                            filled = True
                            nowt = False
                        End If
                    End If
                End If
                If Not filled Then
                    scanq(ix - pxmin) = transc
                End If
            Next
            ' Row iy goes to scanline pymax-iy, so pymin lands on the highest scanline, which is
            ' the top of a FreeImage bitmap.
            pline = FreeImage.GetScanLine(wdib, pymax - iy)
            ' At 24 bits each RGBQUAD is cut to its low three bytes and a row copies width*3
            ' bytes; at other depths it copies width*4.
            If cdepth = 24 Then
                For ix = 0 To pxmax - pxmin + 1
                    rgbval = CUInt(scanq(ix))
                    scan24(ix) = CType(rgbval And &HFFFFFFUI, RGBTRIPLE)
                Next
                FreeImage.CopyMemory(pline, scan24, (pxmax - pxmin + 1) * 3)
            Else
                FreeImage.CopyMemory(pline, scanq, (pxmax - pxmin + 1) * 4)
            End If
        Next
        If show_progress Then
            ProgressBar1.Visible = False
        End If
        warp_piece = wdib
    End Function
    Private Sub warpVM2VM()
    End Sub
End Class
