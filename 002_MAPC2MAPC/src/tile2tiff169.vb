' Builds one 8-bit palette GeoTIFF from a rectangle of 256-pixel PNG map tiles, and can convert
' between a transverse-Mercator grid frame and the tiles' Mercator frame. dotile2tiff169 reads the
' zoom from the tile path and calls setgrids to set the two shared world projections (p2pnz,
' p2pm). It turns the requested bounds into tile ranges and writes the TIFF one scanline at a
' time. fill256 refills the shared strip bitmap dib whenever the output crosses into a new tile
' row. It then records the four corner control points and calls Form1 routines to fit and save the
' georeferencing.
Imports BitMiracle.LibTiff.Classic
Imports FreeImageAPI
Imports System.Math

Module tile2tiff169

    ''' <summary>
    ''' dib holds the current strip, iwide pixels wide and one tile row high; dob and dab hold each
    ''' tile while it is converted.
    ''' </summary>
    Dim dib As FIBITMAP
    Dim dob As FIBITMAP
    Dim dab As FIBITMAP
    Dim xx As Double
    Dim yy As Double
    Dim zz As Integer
    Dim xmin As Integer
    Dim xmax As Integer
    Dim ymin As Integer
    Dim ymax As Integer
    Dim x As Integer
    Dim y As Integer
    ''' <summary>
    ''' Tile row currently loaded into dib; fill256 sets it and the writer compares it to decide
    ''' when to refill.
    ''' </summary>
    Dim yblock As Integer
    Dim ohigh As Integer
    Dim pixpal As Palette
    Dim tstem As String 'location of tiles
    Dim tdib As FIBITMAP
    ''' <summary>
    ''' Blank tile quantized once with the shared palette and pasted wherever a tile file is
    ''' skipped; it is freed only in the Finally block.
    ''' </summary>
    Dim dibempty As FIBITMAP
    ''' <summary>
    ''' p2pnz is the grid frame and p2pm the pixel-scaled Mercator frame; setgrids fills both, and
    ''' nz2merc/merc2nz need them.
    ''' </summary>
    Dim p2pnz As world
    Dim p2pm As world

    Friend Sub dotile2tiff169(ipath As String, opath As String, xn As Double, xs As Double, xe As Double, xw As Double)

        ' For a path like ...\z\x\y.png, the item two places from the end is the zoom level.
        Dim z() As String = Split(Replace(ipath, "/", "\"), "\")
        zz = CInt(Val(z(UBound(z) - 2)))
        osdinit()
        setgrids(zz)
        fstem = IO.Path.GetDirectoryName(opath)
        fname = IO.Path.GetFileNameWithoutExtension(opath)
        ' Going up two directories gives the zoom folder, so fill256 can build tstem\x\y.png.
        tstem = IO.Path.GetDirectoryName(ipath)
        tstem = IO.Path.GetDirectoryName(tstem)
        ldisptt(xn & " " & xs & " " & xe & " " & xw)
        Dim n As Double
        Dim s As Double
        Dim e As Double
        Dim w As Double
        ' Calls with the fixed longitude -3 give north and south latitudes on the -3 meridian; the
        ' longitude outputs are kept as e and w.
        nz2merc(xn, -3, n, e)
        nz2merc(xs, -3, s, w)
        ldisptt(n & " " & s & " " & w & " " & e)
        ' Converts the four bounds in place, so xn..xw are Mercator values from here on.
        nz2merc(xn, xw, xn, xw)
        nz2merc(xs, xe, xs, xe)
        ldisptt(xn & " " & xs & " " & xe & " " & xw)
        ' Each bound becomes a tile index padded by one tile, so the mosaic covers the rectangle
        ' even after CInt rounding.
        ll2xyz(xx, yy, zz, s, e)
        ldisptt(xx & " " & yy)
        ymax = CInt(yy + 1)
        ll2xyz(xx, yy, zz, n, w)
        ldisptt(xx & " " & yy)
        ymin = CInt(yy - 1)
        ll2xyz(xx, yy, zz, xs, xw)
        ldisptt(xx & " " & yy)
        xmin = CInt(xx - 1)
        ll2xyz(xx, yy, zz, xn, xe)
        ldisptt(xx & " " & yy)
        xmax = CInt(xx + 1)
        Form1.disptt(xmin & " " & xmax & " " & ymin & " " & ymax)
        ' Output size in pixels: for example, xmin 10 and xmax 13 give 4 tiles, so 1024 pixels.
        iwide = (xmax - xmin + 1) * 256
        ' One output row, which is reused for every scanline.
        Dim f(0 To iwide - 1) As Byte
        ihigh = (ymax - ymin + 1) * 256

        ' lhs
        pix(1) = 0
        piy(1) = 0
        ' Corner 1 is the top-left tile's origin, turned back into grid latitude and longitude for
        ' the fit.
        xyz2ll(xmin, ymin, zz, lat(1), lon(1))
        ldisptt(lat(1) & " " & lon(1))
        merc2nz(lat(1), lon(1), lat(1), lon(1))
        ldisptt(lat(1) & " " & lon(1))

        ' rhs
        pix(2) = iwide
        piy(2) = 0
        ' Right and bottom edges use xmax+1 and ymax+1 because a tile's origin is its top-left, so
        ' the far edge is the next tile's origin.
        xyz2ll(xmax + 1, ymin, zz, lat(2), lon(2))
        merc2nz(lat(2), lon(2), lat(2), lon(2))
        pix(3) = iwide
        piy(3) = ihigh
        xyz2ll(xmax + 1, ymax + 1, zz, lat(3), lon(3))
        ldisptt(lat(3) & " " & lon(3))
        merc2nz(lat(3), lon(3), lat(3), lon(3))
        ldisptt(lat(3) & " " & lon(3))
        ' llhs
        pix(4) = 0
        piy(4) = ihigh
        xyz2ll(xmin, ymax + 1, zz, lat(4), lon(4))
        merc2nz(lat(4), lon(4), lat(4), lon(4))

        ohigh = ihigh
        piy(3) = ohigh
        piy(4) = ohigh
        Dim k As Integer
        ' Keeps a copy of the four corners in slots 101 to 104.
        For k = 1 To 4
            pix(100 + k) = pix(k)
            piy(100 + k) = piy(k)
            lat(100 + k) = lat(k)
            lon(100 + k) = lon(k)
        Next k


        Dim F1 As Integer
        F1 = FreeFile()
        ' pix.pal holds 256 records of 4 bytes each, in blue, green, red, reserved order; FileGet
        ' positions start at 1.
        FileOpen(F1, My.Application.Info.DirectoryPath & "\" & "pix.pal", OpenMode.Binary, OpenAccess.Read)
        k = 1
        Dim i As Integer

        For i = 0 To 255
            FileGet(F1, pal(i).rgbBlue, k)
            k += 1
            FileGet(F1, pal(i).rgbGreen, k)
            k += 1
            FileGet(F1, pal(i).rgbRed, k)
            k += 1
            FileGet(F1, pal(i).rgbReserved, k)
            ' Whatever byte is read, the reserved channel is set to 255.
            pal(i).rgbReserved = 255
            k += 1
        Next i
        FileClose(F1)

        dob = FreeImage.Allocate(256, 256, 24)
        freeimage_clear(dob)
        ' Quantizing with the fixed palette gives the blank tile the same indices as the real
        ' tiles.
        dibempty = FreeImage.ColorQuantizeEx(dob, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 126, 126, pal)
        FreeImage.Unload(dob)

        yblock = 0
        dib.SetNull()

        ' Writes a single-channel 8-bit palette TIFF with LZW compression.
        Dim tif As Tiff = Tiff.Open(fstem & "\" & fname & ".tif", "w")

        Try
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.IMAGEWIDTH, iwide / 1)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.IMAGELENGTH, ohigh)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.SAMPLESPERPIXEL, 1)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.BITSPERSAMPLE, 8)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.PHOTOMETRIC, Photometric.PALETTE)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.ROWSPERSTRIP, tif.DefaultStripSize(0))
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.XRESOLUTION, 100.0)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.YRESOLUTION, 100.0)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.COMPRESSION, Compression.LZW)
            Dim rb(0 To 255) As UInt16
            Dim gb(0 To 255) As UInt16
            Dim bb(0 To 255) As UInt16
            For i = 0 To 255
                ' TIFF colormaps hold 16-bit values, so each 8-bit channel is scaled by 256: for
                ' example, 255 becomes 65280.
                rb(i) = CUShort(pal(i).rgbRed * 256)
                gb(i) = CUShort(pal(i).rgbGreen * 256)
                bb(i) = CUShort(pal(i).rgbBlue * 256)
            Next

            tif.SetField(BitMiracle.LibTiff.Classic.TiffTag.COLORMAP, rb, gb, bb)


            Form1.ProgressBar1.Minimum = 0
            Form1.ProgressBar1.Maximum = ohigh
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Visible = True
            ' y runs over absolute pixel rows of the tile grid; the TIFF row is y minus ymin*256.
            For y As Integer = ymin * 256 To (((ymax + 1) * 256) - 1)
                Form1.ProgressBar1.Value = (y - (ymin * 256))
                ' The first row of each new tile row triggers a refill of dib; DoEvents keeps the
                ' form responsive.
                If y \ 256 > yblock Then
                    Application.DoEvents()
                    fill256(y \ 256)
                End If

                Dim iscan As Integer = y Mod 256

                ' FreeImage stores rows bottom-up, so row iscan of the tile is at scanline
                ' 255-iscan.
                Dim scanline As IntPtr = FreeImage.GetScanLine(dib, 255 - iscan)

                FreeImage.CopyMemory(f, scanline, iwide)
                tif.WriteScanline(f, y - (ymin * 256))
            Next y
            tif.Close()
            ' After the file is written, the shared globals are set to describe it so Form1 can
            ' save the map and world files.
            jpts = 4
            fext = "tif"
            Form1.ProgressBar1.Visible = False
            ihigh = ohigh
            p2p = p2pnz
            inext = "xxx"
            Form1.putmap("")
            outext = "tif"

            Form1.putjpr()

            Dim j As Integer
            ' Each corner is projected through p2p; ll2xy leaves the results in p2pe/p2pn, which
            ' become the fit's control coordinates.
            For j = 1 To jpts
                Dim lat0 As Double = lat(j)
                Dim lon0 As Double = lon(j)
                Dim x0 As Single = x
                Dim y0 As Single = y
                ll2xy(lat0, lon0, x0, y0, p2p)
                y = CInt(y0)
                x = CInt(x0)
                plon(j) = p2pe
                plat(j) = p2pn

            Next j


            Form1.fit(plat, plon, pix, piy, p2p, "L", jpts)

            Form1.puttfw()
            Form1.disptt("Done tile to tif")
        Finally
            ' Frees the strip and blank bitmaps and disposes the TIFF whether the write succeeded
            ' or not.
            If Not dib.IsNull Then FreeImage.Unload(dib)
            dib.SetNull()
            If Not dibempty.IsNull Then FreeImage.Unload(dibempty)
            dibempty.SetNull()
            If tif IsNot Nothing Then
                DirectCast(tif, IDisposable).Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Builds one strip for tile row yy by pasting each column's tile, from xmin to xmax, into a
    ''' fresh 8-bit bitmap.
    ''' </summary>
    Private Sub fill256(yy As Integer)

        ' Frees the previous strip first, so only one strip is held at a time.
        If Not dib.IsNull Then FreeImage.Unload(dib)
        dib = FreeImage.Allocate(iwide, 256, 8)

        If dib.IsNull Then
            Console.WriteLine("dib null")
            Console.ReadLine()
            End
        End If


        For i As Integer = xmin To xmax
            Dim pngf As String = tstem & "\" & i & "\" & yy & ".png"

            ' Tiles whose file is missing or exactly 562 bytes long are filled with the blank tile
            ' instead.
            If ((IO.File.Exists(pngf)) AndAlso (FileLen(pngf) <> 562)) Then
                ' load the pngf
                tdib = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, pngf, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                If tdib.IsNull Then
                    lmsgbox("load png null")
                    End
                End If
                dob = FreeImage.ConvertTo24Bits(tdib)
                FreeImage.Unload(tdib)
                ' Converting to 24 bits, then quantizing to the fixed palette, makes every tile
                ' share one colour table.
                dab = FreeImage.ColorQuantizeEx(dob, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 126, 126, pal)

                If dab.IsNull Then
                    lmsgbox("dab null")
                    End
                End If
                FreeImage.Unload(dob)
            Else
                ' no tile 
                dab = dibempty

            End If

            ' Alpha 256 makes FreeImage.Paste copy the tile as it is, at column offset
            ' (i-xmin)*256.
            If Not FreeImage.Paste(dib, dab, (i - xmin) * 256, 0, 256) Then
                lmsgbox("unable to paste")
                End
            End If
            ' The shared blank tile must survive for later columns, so only a loaded tile is
            ' freed.
            If dab <> dibempty Then FreeImage.Unload(dab)
        Next i
        yblock = yy
    End Sub
    ''' <summary>
    ''' Computes the Mercator y as atanh(sin lat), then scales it from the top edge. At latitude 0,
    ''' y is 0, so the result is pi*32768/(2pi)*200 = 3276800.
    ''' </summary>
    Private Function tlat2merc(lat As Double) As Double
        Dim radius As Double = 32768
        Dim y As Double = Log((1.0 + Math.Sin(lat * kdeg2rad)) / (1.0 - Math.Sin(lat * kdeg2rad))) / 2

        tlat2merc = ((kpi - y) * (radius / (kpi * 2.0))) * 200
    End Function

    ''' <summary>
    ''' Sets datum and grid slot 2 and both projections; where a field is assigned more than once,
    ''' the last value holds.
    ''' </summary>
    Friend Sub setgrids(z As Integer)

        datums(2).da = 0
        datums(2).df = 0
        datums(2).dx = 0
        datums(2).dy = 0
        datums(2).dz = 0
        datums(2).name = "WGS84"

        datums(2).da = 573
        datums(2).df = 0.00001196002
        datums(2).dx = 375
        datums(2).dy = -111
        datums(2).dz = 431
        datums(2).name = "Ord Srvy Grt Britn"
        grids(2).grt = 1
        grids(2).grtolat = 0
        grids(2).grtolon = -3
        grids(2).grsf = 0.9996
        grids(2).grfe = 500000.0
        grids(2).grfn = 0
        grids(2).grunit = 1

        ' Final values are grid -1, tf1 2.117, tf4 -2.117 and y0 0.
        p2pnz.Initialize()
        p2pnz.zone = 30
        p2pnz.grid = -2
        p2pnz.grid = -1
        p2pnz.datum = 2 ' GB84
        p2pnz.tf1 = 1.27
        p2pnz.tf1 = 2.54
        p2pnz.tf1 = 1.27
        p2pnz.tf1 = 0.4233
        p2pnz.tf1 = 2.117
        p2pnz.tf4 = -p2pnz.tf1
        p2pnz.x0 = 0
        p2pnz.y0 = 5444444.444444444
        p2pnz.y0 = 0
        Dim lat0 As Double
        Dim lon0 As Double
        Dim lat1 As Double


        ' lat0 is the latitude of grid origin (0,0), with the longitude fixed at -3.
        xy2ll(0, 0, lat0, lon0, p2pnz)
        lon0 = -3.0#
        Dim latnz As Double = lat0
        Dim lonnz As Double = lon0
        Dim x As Double
        Dim y As Double
        Dim yb As Double
        Dim ty As Double
        Dim ny As Single
        Dim nx As Single
        Dim sy As Single
        Dim sx As Single
        nx = x
        ny = y
        ll2xy(latnz, lonnz, nx, ny, p2pnz)
        y = ny
        x = nx
        lat1 = 55
        Dim lats As Double = lat1
        Dim lons As Double = lon0
        sy = yb
        sx = x
        ll2xy(lats, lons, sx, sy, p2pnz)
        yb = sy
        x = sx
        lon0 = -2
        ' ty is the zoom-z tile row of the origin latitude.
        ll2xyz(x, ty, z, lat0, -3)
        Dim a As Double = lon0 * kdeg2rad
        Dim lonnzr As Double = Sin(lat0 * kdeg2rad)
        Dim mny As Double = Log((1.0 + lonnzr) / (1.0 - lonnzr)) / 2
        ' Shifts the tile row by the grid y distance from the origin to latitude 55 on the -3
        ' meridian, divided by 256. lat1 is the latitude at that row.
        Dim nls As Double = ty + ((yb - y) / 256)
        Dim lats1 As Double
        Dim lons1 As Double
        xyz2ll(x, nls, z, lat1, lon0)

        Dim lats1r As Double = Sin(lat1 * kdeg2rad)
        Dim mls As Double = Log((1.0 + lats1r) / (1.0 - lats1r)) / 2

        p2pm.Initialize()
        p2pm.grid = -8
        p2pm.datum = 2 ' GB84
        p2pm.tf1 = 0
        p2pm.tf4 = (mls - mny) / (yb - y)
        ' The final tf4 is the change in Mercator y per pixel, taken between the two rows and
        ' divided by 256; tf1 is its negative.
        p2pm.tf4 = ((mls - mny) / (nls - ty)) / 256


        p2pm.tf1 = -p2pm.tf4

        ' Sets the Mercator frame's origin to the Mercator y of lat0 and to longitude -2 in
        ' radians.
        p2pm.y0 = mny
        p2pm.x0 = a
        nz2merc(50, -2, lats1, lons1)
        merc2nz(lats1, lons1, lats1, lons1)
        Dim tyr As Double
        Dim tyb As Double
        nz2merc(55, 3, tyr, tyb)

        Dim tlats As Double
        Dim tlons As Double

        merc2nz(tlats, tlons, tyr, tyb)
    End Sub

    ''' <summary>
    ''' Projects grid latitude and longitude to p2pnz x/y, rounds to integers, then inverts through
    ''' p2pm, so results are snapped to whole units.
    ''' </summary>
    Friend Sub nz2merc(latnz As Double, lonnz As Double, ByRef latm As Double, ByRef lonm As Double)

        Dim nx As Single
        Dim ny As Single
        ll2xy(latnz, lonnz, nx, ny, p2pnz)
        xy2ll(CInt(nx), CInt(ny), latm, lonm, p2pm)
    End Sub
    ''' <summary>
    ''' The inverse of nz2merc: projects through p2pm, rounds to integers, then inverts through
    ''' p2pnz.
    ''' </summary>
    Friend Sub merc2nz(ByRef latnz As Double, ByRef lonnz As Double, latm As Double, lonm As Double)

        Dim nx As Single
        Dim ny As Single
        ll2xy(latm, lonm, nx, ny, p2pm)
        xy2ll(CInt(nx), CInt(ny), latnz, lonnz, p2pnz)
    End Sub


End Module
