' Joins a block of 256-pixel map tiles, stored as x\y.png under a zoom folder, into one
' palettized, LZW-compressed GeoTIFF that covers a given lat/lon box. dotile2tiff works out the
' tile range and the output size, and reads a 256-entry palette from pix.pal. It then writes the
' image one row at a time, with rows spaced evenly in latitude. For each row, tlat2merc finds the
' matching global tile-pixel row, and fill256 refills the shared strip dib only when that row
' enters a new tile row (tracked in yblock). At the end, the corner and p2p data are left in
' shared state for Form1.putmap and putjpr, and TagExtender registers the custom tags before they
' are set.
Imports System.IO
Imports FreeImageAPI
Imports BitMiracle.LibTiff.Classic
Module tile2tiff

    ''' <summary>
    ''' Holds one strip of tiles, iwide pixels wide and 256 rows high at 8 bits per pixel, for the
    ''' tile row stored in yblock.
    ''' </summary>
    Private dib As FIBITMAP
    Private dob As FIBITMAP
    Private dab As FIBITMAP
    Private xx, yy, coslat As Double
    Private zz, xmin, xmax, ymin, ymax, x, y As Integer
    Private yblock As Integer, f As Double, ohigh As Integer
    Private pixpal As Palette
    Private tstem As String
    Private tdib As FIBITMAP
    ''' <summary>
    ''' A quantized blank tile that fill256 pastes for missing or blank tiles; fill256 never unloads
    ''' it.
    ''' </summary>
    Private dibempty As FIBITMAP

    Private Const TIFFTAG_ASCIITAG As TiffTag = CType(666, TiffTag)
    Private Const TIFFTAG_modelpixelscale As TiffTag = CType(33550, TiffTag)
    Private Const TIFFTAG_modeltiepoints As TiffTag = CType(33922, TiffTag)
    Private Const TIFFTAG_asciiparam As TiffTag = CType(34737, TiffTag)
    Private Const TIFFTAG_geodouble As TiffTag = CType(34736, TiffTag)
    Private Const TIFFTAG_geokey As TiffTag = CType(34735, TiffTag)

    Private m_parentExtender As Tiff.TiffExtendProc

    Friend Sub dotile2tiff(ByVal ipath As String, ByVal opath As String, ByVal xn As Double, ByVal xs As Double, _
                           ByVal xe As Double, ByVal xw As Double)
        Dim i, j As Integer
        Dim dtemp As Double
        Dim tcolor As IntPtr
        Dim geo() As UShort = {1, 1, 0, 6, 1024, 0, 1, 1, 1025, _
                               0, 1, 1, 2049, 34737, 7, 25, 2054, _
                               0, 1, 9102, 3072, 0, 1, 3857, 3076, _
                               0, 1, 9001}

        Dim matrix(2) As Double
        Dim tiepoints(5) As Double
        Dim gdparams(3) As Double

        'params are ipath, opath, xn, xs, xe, xw

        Dim tpathss() As String
        tpathss = Split(Replace(ipath, "/", "\"), "\")
        ' The zoom is the path part two levels above the file, so "...\12\2048\1361.png" gives zz
        ' = 12, and tstem ends up as the zoom folder.
        zz = Val(tpathss(UBound(tpathss) - 2))
        fstem = Path.GetDirectoryName(opath)  'its shared so write here
        fname = Path.GetFileNameWithoutExtension(opath)
        tstem = Path.GetDirectoryName(ipath) 'were going up one level
        tstem = Path.GetDirectoryName(tstem)

        'do center coordinates for converting from global tiles to even lats/lons
        ll2xyz(xx, yy, zz, xs, xw) 'center of lower left
        ' One extra tile is added on each side; the south corner sets ymax because tile rows grow
        ' southward, as tlat2merc shows.
        xmin = xx - 1
        ymax = yy + 1
        ll2xyz(xx, yy, zz, xn, xe)
        xmax = xx + 1
        ymin = yy - 1

        ' For example, xmin = 10 and xmax = 14 give 5 tiles, so 1280 pixels; bufData holds one
        ' 8-bit row of that width.
        iwide = (xmax - xmin + 1) * 256
        Dim bufData(iwide - 1) As Byte
        ihigh = (ymax - ymin + 1) * 256

        ' The corners run from top-left, clockwise; the right and bottom edges use xmax + 1 and
        ' ymax + 1 so that they fall on the far edge of the last tile.
        pix(1) = 0
        piy(1) = 0
        xyz2ll(xmin, ymin, zz, lat(1), lon(1))
        pix(2) = iwide
        piy(2) = 0
        xyz2ll(xmax + 1, ymin, zz, lat(2), lon(2))
        pix(3) = iwide
        piy(3) = ihigh
        xyz2ll(xmax + 1, ymax + 1, zz, lat(3), lon(3))
        pix(4) = 0
        piy(4) = ihigh
        xyz2ll(xmin, ymax + 1, zz, lat(4), lon(4))

        ' Scales the height so that pixels are square at the mid latitude: for a 2° latitude span,
        ' a 4° longitude span, 1280 columns and coslat 0.8, ohigh = 2*1280/4/0.8 = 800. Boxes with
        ' xn below -30 use a fixed 0.75 instead.
        coslat = Math.Cos((CDbl(lat(1)) + CDbl(lat(3))) / 2 * kdeg2rad)
        If (xn < -30) Then coslat = 0.75 ' antarctica
        ohigh = ((CDbl(lat(1)) - CDbl(lat(3))) * iwide) / (CDbl(lon(2)) - CDbl(lon(1))) / coslat
        piy(3) = ohigh
        piy(4) = ohigh

        xn = lat2sph(CDbl(lat(1))) 'sinusoidal top
        xs = lat2sph(CDbl(lat(3))) 'sinusoidal bottom
        p2p.y0 = xn
        p2p.x0 = CDbl(lon(1)) * kdeg2rad
        p2p.tf1 = (xn - xs) / ohigh
        p2p.tf4 = -p2p.tf1

        For i = 1 To 4
            Console.WriteLine(pix(i) & " " & piy(i) & " " & lat(i) & " " & lon(i))
            pix(30 + i) = pix(i)
            piy(30 + i) = piy(i)
            lat(30 + i) = lat(i)
            lon(30 + i) = lon(i)

        Next

        'initialize grayscale global palette
        Dim pf As Integer
        pf = FreeFile()
        FileOpen(pf, My.Application.Info.DirectoryPath & "\pix.pal", OpenMode.Binary, OpenAccess.Read)
        'initialize grayscale global palette
        j = 0
        ' pix.pal stores 4 bytes per entry in blue, green, red, reserved order; FileGet positions
        ' start at 1, hence j + 1.
        For i = 0 To 255
            FileGet(pf, pal(i).rgbBlue, j + 1)
            j += 1
            FileGet(pf, pal(i).rgbGreen, j + 1)
            j += 1
            FileGet(pf, pal(i).rgbRed, j + 1)
            j += 1
            FileGet(pf, pal(i).rgbReserved, j + 1)
            pal(i).rgbReserved = 255
            j += 1
        Next i
        FileClose(pf)

        ' The blank tile is quantized with the same palette, so its indices agree with the real
        ' tiles.
        dob = FreeImage.Allocate(256, 256, 24) ' empty tile
        freeimage_clear(dob)
        If Not dibempty.IsNull Then FreeImage.Unload(dibempty)
        dibempty = FreeImage.ColorQuantizeEx(dob, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 126, 126, pal)
        FreeImage.Unload(dob)
        yblock = 0
        If Not dib.IsNull Then FreeImage.Unload(dib)
        ' With dib null and yblock at 0, the first row that crosses into a later tile row loads a
        ' fresh strip.
        dib.SetNull()  ' this bitmap un-allocated

        f = 6378137
        ' The pixel scale and the tiepoint come from p2p scaled by f; the tiepoint ties pixel
        ' (0,0) to (x0*f, y0*f).
        matrix(0) = p2p.tf1 * f : matrix(1) = -p2p.tf4 * f : matrix(2) = 0
        tiepoints(0) = 0 : tiepoints(1) = 0 : tiepoints(2) = 0 : tiepoints(3) = p2p.x0 * f : tiepoints(4) = p2p.y0 * f : tiepoints(5) = 0
        gdparams(1) = 298.257223563 : gdparams(0) = 6378137 : gdparams(2) = 6356752.3141 : gdparams(3) = 0
        ' TagExtender runs first so that SetField accepts the custom tag numbers set below.
        Using tifile As Tiff = Tiff.Open(fstem + "\" + fname + ".tif", "w")
            TagExtender(tifile)

            tifile.SetField(TiffTag.IMAGEWIDTH, iwide / 1)
            tifile.SetField(TiffTag.IMAGELENGTH, ohigh)
            tifile.SetField(TiffTag.SAMPLESPERPIXEL, 1)
            tifile.SetField(TiffTag.BITSPERSAMPLE, 8)
            tifile.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
            tifile.SetField(TiffTag.PHOTOMETRIC, Photometric.PALETTE)
            tifile.SetField(TiffTag.ROWSPERSTRIP, tifile.DefaultStripSize(0))
            tifile.SetField(TiffTag.XRESOLUTION, 100.0)
            tifile.SetField(TiffTag.YRESOLUTION, 100.0)
            tifile.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            tifile.SetField(TiffTag.COMPRESSION, Compression.LZW)

            tifile.SetField(TIFFTAG_modelpixelscale, 3, matrix)
            tifile.SetField(TIFFTAG_modeltiepoints, 6, tiepoints)
            tifile.SetField(TIFFTAG_geokey, 28, geo)
            tifile.SetField(TIFFTAG_asciiparam, 1, "WGS 84 / Pseudo-Mercator|WGS 84|")


            ' TIFF colormap entries are 16-bit, so each 8-bit component is multiplied by 256: 255
            ' becomes 65280.
            Dim redc(255) As UInt16
            Dim greenc(255) As UInt16
            Dim bluec(255) As UInt16
            For i = 0 To 255
                redc(i) = CType((pal(i).rgbRed * 256), UInt16)
                greenc(i) = CType((pal(i).rgbGreen * 256), UInt16)
                bluec(i) = CType((pal(i).rgbBlue * 256), UInt16)
            Next
            tifile.SetField(TiffTag.COLORMAP, redc, greenc, bluec)

            Form1.ProgressBar1.Minimum = 0
            Form1.ProgressBar1.Maximum = ohigh
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Visible = True
            For y As Integer = 0 To ohigh - 1
                Form1.ProgressBar1.Value = y
                'do lat/lon to image coordinates
                'which lat lon
                'cartesian
                dtemp = tlat2merc(y * (CDbl(lat(3)) - CDbl(lat(1))) / ohigh + CDbl(lat(1)))

                dtemp = dtemp / (2 ^ (15 - zz))
                ' This is the global coordinate in pixels
                If (dtemp \ 256 > yblock) Then
                    Application.DoEvents() ' give CPU a chance to do other things
                    fill256(dtemp \ 256) 'read in 256 images across and fill this bitmap
                End If
                ' FreeImage stores bitmaps bottom-up, so local row i is read from scanline 255 -
                ' i.
                i = CInt(dtemp) Mod 256  ' this is the local y coordinate
                tcolor = FreeImage.GetScanLine(dib, 255 - i) ' read in the actual data from bitmap

                FreeImage.CopyMemory(bufData, tcolor, iwide)  'copy the line over
                tifile.WriteScanline(bufData, y)
            Next
            tifile.Close()
            jpts = 4
            fext = "tif"
            outext = "tif"
            Form1.ProgressBar1.Visible = False
            ihigh = ohigh  ' so we dont jump to polar branches in pixjpr2latlon
            p2p.grid = 0
            ' The world file is written while p2p still holds the sinusoidal values, before they
            ' are overwritten.
            If prefwtfw = True Then
                p2pw = p2p
                puttiftfw(fstem + "\" + fname + ".tif", CSng(f))
            End If
            ' The rows are evenly spaced in latitude, so the .map corners come from degrees.
            p2p.x0 = lon(1) : p2p.y0 = lat(1) : p2p.tf1 = (lon(2) - lon(1)) / iwide : p2p.tf4 = (lat(3) - lat(1)) / ohigh

            inext = "xxx"
            Form1.putmap("")
            Form1.putjpr()
            Form1.disptt("Done tile to tif")
        End Using


    End Sub
    ''' <summary>
    ''' Builds the strip for tile row yy: each tile from column xmin to xmax is pasted at (x -
    ''' xmin)*256. A missing file, or one of exactly 562 bytes, gets dibempty instead. Any
    ''' allocation, load, quantize or paste failure ends the program.
    ''' </summary>
    Private Sub fill256(ByVal yy As Integer)
        Dim sfile As String
        Dim x As Integer

        If (Not dib.IsNull) Then FreeImage.Unload(dib) 'we need a new bitmap here
        dib = FreeImage.Allocate(iwide, 256, 8)
        If (dib.IsNull = True) Then
            Console.WriteLine("dib null")
            Console.ReadLine()
            End
        End If
        For x = xmin To xmax

            sfile = tstem + "\" + CStr(x) + "\" + CStr(yy) + ".png"
            If File.Exists(sfile) AndAlso FileLen(sfile) <> 562 Then
                tdib = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, sfile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                If (tdib.IsNull = True) Then
                    lmsgbox("load png null")
                    End
                End If
                ' Converting to 24 bits before quantizing against pal makes every tile use the
                ' indices of the written colormap.
                dob = FreeImage.ConvertTo24Bits(tdib)
                FreeImage.Unload(tdib)
                dab = FreeImage.ColorQuantizeEx(dob, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 126, 126, pal)
                If (dab.IsNull()) Then
                    lmsgbox("dab null")
                    End
                End If
                FreeImage.Unload(dob)
            Else
                'blank png or no file
                dab = dibempty
            End If

            If Not FreeImage.Paste(dib, dab, (x - xmin) * 256, 0, 256) Then
                lmsgbox("unable to paste")
                End
            End If
            ' dibempty is shared across tiles and calls, so only a tile quantized here is
            ' unloaded.
            If (dab <> dibempty) Then FreeImage.Unload(dab)
        Next x

        yblock = yy ' we have this one
    End Sub


    ''' <summary>
    ''' Returns the Mercator row measured from the north edge, with 2^15 tiles of 256 pixels across
    ''' the full scale; at the equator the log term is 0, giving pi*32768/(2*pi)*256 = 4194304,
    ''' which is half the height.
    ''' </summary>
    Private Function tlat2merc(ByVal lat As Double) As Double
        Dim rang As Double
        rang = 32768 ' esp for timages full scale (-32768 to 32767)

        Return ((kpi - (Math.Log((1 + Math.Sin(lat * kdeg2rad)) / (1 - Math.Sin(lat * kdeg2rad))) / 2)) * (rang / (kpi * 2))) * 256 'to give full res
    End Function
    ''' <summary>
    ''' Merges six field definitions, custom tag 666 and the five geo tags, into the open file, then
    ''' calls any previous extender so that its tags still register.
    ''' </summary>
    Public Sub TagExtender(ByVal tif As Tiff)
        Dim tiffFieldInfo() As TiffFieldInfo = { _
            New TiffFieldInfo(CType(666, TiffTag), -1, -1, TiffType.ASCII, 65, True, False, _
                "MyTag"), _
            New TiffFieldInfo(CType(33550, TiffTag), -1, -1, TiffType.DOUBLE, 65, False, True, _
                "pixelscale"), _
            New TiffFieldInfo(CType(33922, TiffTag), -1, -1, TiffType.DOUBLE, 65, False, True, _
                "tiepoints"), _
            New TiffFieldInfo(CType(34737, TiffTag), -1, -1, TiffType.ASCII, 65, False, True, _
                "asciiparam"), _
            New TiffFieldInfo(CType(34736, TiffTag), -1, -1, TiffType.DOUBLE, 65, False, True, _
                "geodouble"), _
                New TiffFieldInfo(CType(34735, TiffTag), -1, -1, TiffType.SHORT, 65, False, True, _
                "geokey")}


        tif.MergeFieldInfo(tiffFieldInfo, tiffFieldInfo.Length)
        If (Not m_parentExtender Is Nothing) Then
            m_parentExtender(tif)
        End If
    End Sub

    Public Sub extendit(ByVal ttiiff As Tiff)
        ' SetTagExtender returns the extender that was installed before, and it is kept in
        ' m_parentExtender for TagExtender to chain.
        m_parentExtender = Tiff.SetTagExtender(AddressOf TagExtender)
        Tiff.SetTagExtender(m_parentExtender)
    End Sub

End Module
