' Builds a palettized, LZW-compressed TIFF from a folder of 256-pixel PNG map tiles covering a
' rectangle given in the grid that setgrids sets up, then registers it through Form1.
' dotile2tiff200 turns the four bounds into tile indices through nz2merc and computes the mosaic
' size and corner control points. It then loads pix.pal and writes the image one scanline at a
' time. Whenever the tile row changes it calls fill256, which pastes one row of tiles into the
' shared strip bitmap dib. Module fields carry state between these calls, so setgrids must run
' before any nz2merc or merc2nz call.
Imports System.IO
Imports FreeImageAPI
Imports BitMiracle.LibTiff.Classic
Module tile2tiff200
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
    ''' Tile row currently held in dib; fill256 sets it, and dotile2tiff200 rebuilds the strip when
    ''' a line's tile row exceeds it.
    ''' </summary>
    Dim yblock As Integer
    Dim ohigh As Integer
    Dim pixpal As Palette
    Dim tstem As String
    Dim tdib As FIBITMAP
    ''' <summary>
    ''' Palettized blank 256x256 tile pasted wherever a PNG is missing or empty; it is shared, so
    ''' fill256 never unloads it.
    ''' </summary>
    Dim dibempty As FIBITMAP
    ''' <summary>
    ''' p2pnz converts through the grid added by setgrids; p2pm converts through the Mercator
    ''' scaling derived from it there.
    ''' </summary>
    Dim p2pnz As world
    Dim p2pm As world
    ''' <summary>
    ''' ipath is any tile inside a zoom\x\y.png tree, and opath names the output, whose extension is
    ''' replaced by .tif. xn and xs are used as latitudes and xe and xw as longitudes; all four are
    ''' converted in place to Mercator lat/lon.
    ''' </summary>
    Friend Sub dotile2tiff200(ByVal ipath As String, ByVal opath As String, ByVal xn As Double, ByVal xs As Double, ByVal xe As Double, ByVal xw As Double)
        Dim s() As String
        setgrids()
        s = Split(Replace(ipath, "/", "\"), "\")
        ' The folder two levels above the tile file is read as the zoom level, e.g. ...\15\x\y.png
        ' gives zz = 15; tstem below becomes that folder.
        zz = Val(s(UBound(s) - 2))
        fstem = Path.GetDirectoryName(opath)
        fname = Path.GetFileNameWithoutExtension(opath)
        tstem = Path.GetDirectoryName(ipath)
        tstem = Path.GetDirectoryName(tstem)
        ldisptt(xn & " " & xs & " " & xe & " " & xw)
        Dim a1 As Double
        Dim a2 As Double
        Dim a3 As Double
        Dim a4 As Double
        ' The north and south bounds are also converted on the 173 meridian, and ymin and ymax
        ' come from these points rather than from the corners.
        nz2merc(xn, 173, a1, a3)
        nz2merc(xs, 173, a2, a4)
        ldisptt(a1 & " " & a2 & " " & a4 & " " & a3)
        nz2merc(xn, xw, xn, xw)
        nz2merc(xs, xe, xs, xe)
        ldisptt(xn & " " & xs & " " & xe & " " & xw)
        ll2xyz(xx, yy, zz, a2, a3)
        ldisptt(xx & " " & yy)
        ' yy is a Double, so each assignment to an Integer bound rounds to nearest; every bound is
        ' widened by one tile as a margin.
        ymax = yy + 1
        ll2xyz(xx, yy, zz, a1, a4)
        ldisptt(xx & " " & yy)
        ymin = yy - 1
        ll2xyz(xx, yy, zz, xs, xw)
        ldisptt(xx & " " & yy)
        xmin = xx - 1
        ll2xyz(xx, yy, zz, xn, xe)
        ldisptt(xx & " " & yy)
        xmax = xx + 1

        Form1.disptt(xmin & " " & xmax & " " & ymin & " " & ymax)

        ' Mosaic size is 256 pixels per tile, e.g. xmin 10 and xmax 12 give 3 tiles and iwide 768;
        ' b holds one 8-bit scanline.
        iwide = (xmax - xmin + 1) * 256 : Dim b(iwide - 1) As Byte
        ihigh = (ymax - ymin + 1) * 256
        pix(1) = 0
        piy(1) = 0
        ' Corners 1 to 4 run clockwise from top-left. The right and bottom edges use xmax+1 and
        ' ymax+1 because a tile index names its top-left corner. Each corner pairs a pixel
        ' position with a lat/lon converted back into the p2pnz system.
        xyz2ll(xmin, ymin, zz, lat(1), lon(1))
        ldisptt(lat(1) & " " & lon(1))
        merc2nz(lat(1), lon(1), lat(1), lon(1))
        ldisptt(lat(1) & " " & lon(1))
        pix(2) = iwide
        piy(2) = 0
        xyz2ll(xmax + 1, ymin, zz, lat(2), lon(2))
        merc2nz(lat(2), lon(2), lat(2), lon(2))
        pix(3) = iwide
        piy(3) = ihigh
        xyz2ll(xmax + 1, ymax + 1, zz, lat(3), lon(3))
        ldisptt(lat(3) & " " & lon(3))
        merc2nz(lat(3), lon(3), lat(3), lon(3))
        ldisptt(lat(3) & " " & lon(3))
        pix(4) = 0
        piy(4) = ihigh
        xyz2ll(xmin, ymax + 1, zz, lat(4), lon(4))

        merc2nz(lat(4), lon(4), lat(4), lon(4))
        ohigh = ihigh
        piy(3) = ohigh
        piy(4) = ohigh
        Dim i As Integer
        Dim nr As Integer
        For i = 1 To 4
            ' Slots 101 to 104 keep a copy of the four control points.
            pix(100 + i) = pix(i)
            piy(100 + i) = piy(i)
            lat(100 + i) = lat(i)
            lon(100 + i) = lon(i)
        Next
        nr = FreeFile()
        Dim n As Integer
        ' pix.pal beside the executable holds 256 four-byte entries in blue, green, red, reserved
        ' order; FileGet positions are 1-based, so i steps from 1 to 1024, and the reserved byte
        ' is forced to 255.
        FileOpen(nr, My.Application.Info.DirectoryPath & "\pix.pal", OpenMode.Binary, OpenAccess.Read)
        i = 1
        For n = 0 To 255
            FileGet(nr, pal(n).rgbBlue, i)
            i = i + 1
            FileGet(nr, pal(n).rgbGreen, i)
            i = i + 1
            FileGet(nr, pal(n).rgbRed, i)
            i = i + 1
            FileGet(nr, pal(n).rgbReserved, i)
            pal(n).rgbReserved = 255
            i = i + 1
        Next
        FileClose(nr)
        ' A cleared 24-bit tile quantized against pal gives the palettized blank tile reused for
        ' every missing tile.
        dob = FreeImage.Allocate(256, 256, 24)
        freeimage_clear(dob)
        If Not dibempty.IsNull Then FreeImage.Unload(dibempty)
        dibempty = FreeImage.ColorQuantizeEx(dob, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 126, 126, pal)
        FreeImage.Unload(dob)
        yblock = 0
        ' dib is released and nulled and yblock reset, so the first scanline triggers a strip fill
        ' when ymin is above 0.
        If Not dib.IsNull Then FreeImage.Unload(dib)
        dib.SetNull()
        Using image As Tiff = Tiff.Open(fstem & "\" & fname & ".tif", "w")
            image.SetField(TiffTag.IMAGEWIDTH, iwide / 1)
            image.SetField(TiffTag.IMAGELENGTH, ohigh)
            image.SetField(TiffTag.SAMPLESPERPIXEL, 1)
            image.SetField(TiffTag.BITSPERSAMPLE, 8)
            image.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
            image.SetField(TiffTag.PHOTOMETRIC, Photometric.PALETTE)
            image.SetField(TiffTag.ROWSPERSTRIP, image.DefaultStripSize(0))
            image.SetField(TiffTag.XRESOLUTION, 100.0)
            image.SetField(TiffTag.YRESOLUTION, 100.0)
            image.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            image.SetField(TiffTag.COMPRESSION, Compression.LZW)

            Dim red(255) As UInt16
            Dim green(255) As UInt16
            Dim blue(255) As UInt16
            Dim k As Integer
            For k = 0 To 255
                ' TIFF colormaps are 16-bit, so each 8-bit channel is scaled by 256, e.g. 255
                ' becomes 65280.
                red(k) = pal(k).rgbRed * 256
                green(k) = pal(k).rgbGreen * 256
                blue(k) = pal(k).rgbBlue * 256
            Next
            image.SetField(TiffTag.COLORMAP, red, green, blue)

            Form1.ProgressBar1.Minimum = 0
            Form1.ProgressBar1.Maximum = ohigh
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Visible = True

            Dim line As Integer
            Dim scanline As IntPtr
            ' line is a global pixel row at zoom zz, and the TIFF row is its offset from ymin*256;
            ' e.g. ymin 5 and ymax 6 write global rows 1280 to 1791 as rows 0 to 511.
            For line = (ymin * 256) To ((ymax + 1) * 256) - 1
                Form1.ProgressBar1.Value = line - (ymin * 256)
                Dim tyy As Integer
                tyy = line \ 256
                ' A new tile row begins every 256 lines; fill256 rebuilds the strip for it, and
                ' DoEvents keeps the form responsive meanwhile.
                If tyy > yblock Then
                    System.Windows.Forms.Application.DoEvents()
                    fill256(tyy)
                End If
                Dim lry As Integer
                lry = line Mod 256
                ' FreeImage stores rows bottom-up, so strip row lry is scanline 255 - lry; iwide
                ' bytes is a full row at 8 bits per pixel.
                scanline = FreeImage.GetScanLine(dib, 255 - lry)
                FreeImage.CopyMemory(b, scanline, iwide)
                image.WriteScanline(b, line - (ymin * 256))
            Next
            image.Close()
            ' Once writing is done, the file is registered as a four-point tif using the p2pnz
            ' projection.
            jpts = 4
            fext = "tif"
            Form1.ProgressBar1.Visible = False
            ihigh = ohigh
            p2p = p2pnz
            inext = "xxx"
            Form1.putmap("")
            outext = "tif"
            Form1.putjpr()

            Dim i1 As Integer
            ' Each corner's lat/lon goes through ll2xy with p2p; the p2pe and p2pn values after
            ' the call become plon and plat, which fit matches against pix and piy.
            For i1 = 1 To jpts
                Dim ta As Double
                Dim tb As Double
                Dim tc As Single
                Dim td As Single
                ta = lat(i1)
                tb = lon(i1)


                ' The module's x and y are passed through ll2xy as tc and td and written back
                ' afterwards.
                tc = x
                td = y
                ll2xy(ta, tb, tc, td, p2p)
                y = td
                x = tc
                plon(i1) = p2pe
                plat(i1) = p2pn
            Next
            Form1.fit(plat, plon, pix, piy, p2p, "L", jpts)
            Form1.puttfw()
            Form1.disptt("Done tile to tif")
        End Using
    End Sub

    ''' <summary>
    ''' Builds one 8-bit strip, iwide by 256, holding tile row yy. Each column's PNG is converted to
    ''' 24 bits, quantized against pal and pasted at x offset (xx - xmin) * 256. An alpha of 256
    ''' makes Paste copy without blending. Any failure to allocate, load, quantize or paste ends the
    ''' program.
    ''' </summary>
    Private Sub fill256(ByVal yy As Integer)
        If Not dib.IsNull Then FreeImage.Unload(dib)
        dib = FreeImage.Allocate(iwide, 256, 8)
        If dib.IsNull Then
            Console.WriteLine("dib null")
            Console.ReadLine()
            End
        End If
        Dim xx As Integer
        Dim fin As String
        For xx = xmin To xmax
            fin = tstem & "\" & xx & "\" & yy & ".png"
            ' A missing PNG, or one exactly 562 bytes long, is replaced by dibempty.
            If File.Exists(fin) AndAlso FileLen(fin) <> 562 Then
                tdib = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, fin, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                If tdib.IsNull Then
                    lmsgbox("load png null")
                    End
                End If
                dob = FreeImage.ConvertTo24Bits(tdib)
                FreeImage.Unload(tdib)
                dab = FreeImage.ColorQuantizeEx(dob, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 126, 126, pal)
                If dab.IsNull Then
                    lmsgbox("dab null")
                    End
                End If
                FreeImage.Unload(dob)
            Else
                dab = dibempty
            End If
            If Not FreeImage.Paste(dib, dab, (xx - xmin) * 256, 0, 256) Then
                lmsgbox("unable to paste")
                End
            End If
            ' dibempty is shared across columns and calls, so only freshly quantized tiles are
            ' unloaded.
            If dab <> dibempty Then FreeImage.Unload(dab)
        Next
        yblock = yy
    End Sub
    ''' <summary>
    ''' ts is ln((1+sin)/(1-sin))/2, zh scales (kpi - ts) by 32768/(2*kpi), and the result is
    ''' 200*zh; at latitude 0, ts is 0, zh is 16384 and the result is 3,276,800.
    ''' </summary>
    Private Function tlat2merc(ByVal lat As Double) As Double
        Dim xh As Double
        Dim ts As Double
        Dim zh As Double
        xh = &H8000
        ts = Math.Log((1 + Math.Sin(lat * kdeg2rad)) / (1 - Math.Sin(lat * kdeg2rad))) / 2
        zh = (kpi - ts) * (xh / (kpi * 2))
        tlat2merc = 200 * zh

    End Function
    ''' <summary>
    ''' Adds a transverse Mercator grid at slot grno+1 on datum 3 and binds it to p2pnz. The grid
    ''' has origin latitude 0, central meridian 173, scale 0.9996, false easting 1,600,000 and false
    ''' northing 10,000,000. It then derives p2pm: y0 and x0 are the origin's Mercator ordinate and
    ''' its longitude in radians.
    ''' </summary>
    Friend Sub setgrids()
        Dim grid2 As Integer
        Dim nlat As Double
        Dim nlon As Double
        Dim mlat1 As Double
        Dim mlon1 As Double
        Dim mx1 As Double
        Dim my1 As Double
        Dim mlat2 As Double
        Dim mlon2 As Double
        Dim my2 As Double
        Dim gsy As Double
        Dim my As Integer
        Dim mscale As Double
        Dim mlat3 As Double
        Dim mlon3 As Double
        Dim mlat4 As Double

        grid2 = grno + 1
        datums(2).da = 0.0
        datums(2).df = 0.0
        datums(2).dx = 0.0
        datums(2).dy = 0.0
        datums(2).dz = 0.0
        datums(2).name = "WGS84"
        datums(3).da = 0.0
        datums(3).df = -0.000000000016434838
        datums(3).dx = 0.0
        datums(3).dy = 0.0
        datums(3).dz = 0.0
        datums(3).name = "NZGD200"
        grids(grid2).grt = 1
        grids(grid2).grtolat = 0.0
        grids(grid2).grtolon = 173
        grids(grid2).grsf = 0.9996
        grids(grid2).grfe = 1600000
        grids(grid2).grfn = 10000000
        grids(grid2).grunit = 1.0
        grids(grid2).grdatum = datums(3)
        p2pnz.Initialize()
        p2pnz.grid = grid2
        p2pnz.datum = 3
        p2pnz.tf1 = 2.0
        p2pnz.tf4 = -2.0
        p2pnz.x0 = 1600000
        p2pnz.y0 = 6222222.222222222
        ' The p2pnz origin is moved onto the 173 meridian; my1 and my2 are its y and the y at
        ' latitude -47.5 on that meridian.
        xy2ll(0, 0, nlat, nlon, p2pnz)
        nlon = 173
        ll2xy(nlat, nlon, mx1, my1, p2pnz)
        mlat1 = -47.5
        ll2xy(mlat1, nlon, mx1, my2, p2pnz)
        my = 16
        nlon = 173
        ll2xyz(mx1, gsy, my, nlat, 173)
        mlon1 = nlon * kdeg2rad
        mscale = Math.Sin(nlat * kdeg2rad)
        mlat2 = Math.Log((1 + mscale) / (1 - mscale)) / 2
        ' The p2pnz y span is treated as zoom-16 tile pixels: dividing by 256 gives a tile offset,
        ' and that offset's latitude yields the second Mercator ordinate mlat3.
        mlat4 = gsy + ((my2 - my1) / 256)
        xyz2ll(mx1, mlat4, my, mlat1, nlon)
        mlon2 = mlat1 * kdeg2rad
        mscale = Math.Sin(mlat1 * kdeg2rad)
        mlat3 = Math.Log((1 + mscale) / (1 - mscale)) / 2
        p2pm.Initialize()
        p2pm.grid = -8
        p2pm.datum = 2
        p2pm.tf1 = 0.0
        p2pm.tf4 = (mlat3 - mlat2) / (my2 - my1)
        ' Replaces the value above: the ordinate change divided by the tile offset and by 256
        ' pixels per tile; tf1 is its negative.
        p2pm.tf4 = ((mlat3 - mlat2) / (mlat4 - gsy)) / 256
        p2pm.tf1 = -p2pm.tf4
        p2pm.y0 = mlat2
        p2pm.x0 = mlon1
        nz2merc(-45.73763000000000000, 168.4416000000000000, mlat1, nlon)
        merc2nz(mlat1, nlon, mlat1, nlon)
        nz2merc(-40.00000000000000000, 172.0000000000000000, mlat3, mlon3)
        merc2nz(mlat2, mlon2, mlat3, mlon3)
    End Sub
    ''' <summary>
    ''' Converts through a p2pnz x/y pair held as Single into p2pm lat/lon. Inputs are ByVal, so
    ''' calls such as nz2merc(xn, xw, xn, xw) convert in place; merc2nz takes its outputs first
    ''' instead.
    ''' </summary>
    Friend Sub nz2merc(ByVal latnz As Double, ByVal lonnz As Double, ByRef latm As Double, ByRef lonm As Double)
        Dim x As Single
        Dim y As Single
        ll2xy(latnz, lonnz, x, y, p2pnz)
        xy2ll(x, y, latm, lonm, p2pm)
    End Sub
    Friend Sub merc2nz(ByRef latnz As Double, ByRef lonnz As Double, ByVal latm As Double, ByVal lonm As Double)
        Dim x, y As Single
        ll2xy(latm, lonm, x, y, p2pm)
        xy2ll(x, y, latnz, lonnz, p2pnz)

    End Sub
End Module
