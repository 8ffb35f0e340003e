' Writes georeferenced TIFF images and 256×256 RGB tile TIFFs through LibTiff, and reads such
' tiles back into a pixel cache. write_tiff picks the source georeference and output grid for the
' mode, runs the grid warp calculation when the mode needs one, then calls mainmain and, if
' enabled, puttiftfw. mainmain builds the GeoTIFF tags from p2pw, sets up the palette, and writes
' the image one scanline at a time, taking each row from a copy of fidib (mode 2) or from
' Form1.warp_piece. The module fields tbuffer and f are shared: tbuffer is the scanline buffer
' reused by every writer and reader here, and f is set by mainmain before puttiftfw reads it.
Imports FreeImageAPI
Imports BitMiracle.LibTiff.Classic
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO.FileSystem
Module tiffwrite
    ''' <summary>
    ''' Scanline buffer, resized by each writer or reader before use; holds widew*palp bytes for
    ''' full images and 768 bytes for tiles.
    ''' </summary>
    Private tbuffer() As Byte
    ''' <summary>
    ''' Scale factor set by mainmain (1, or 6378137 for modes 4 and 5) and applied to pixel scale,
    ''' tie point and world-file values.
    ''' </summary>
    Private f As Double
  Friend tfile As String

#Region "non-MB"
    ''' <summary>
    ''' Current 256-entry palette, loaded from inpal, pix.pal or a quantised sample of fidib;
    ''' ColorQuantizeEx maps each row onto it.
    ''' </summary>
    Dim pal(255) As RGBQUAD
    Const TIFFTAG_ASCIITAG As TiffTag = CType(666, TiffTag)
    Const TIFFTAG_modelpixelscale As TiffTag = CType(33550, TiffTag)
    Const TIFFTAG_modeltiepoints As TiffTag = CType(33922, TiffTag)
    Const TIFFTAG_asciiparam As TiffTag = CType(34737, TiffTag)
    Const TIFFTAG_geodouble As TiffTag = CType(34736, TiffTag)
    Const TIFFTAG_geokey As TiffTag = CType(34735, TiffTag)
    ''' <summary>
    ''' Tag extender that was installed before TagExtender, kept so TagExtender can call it after
    ''' merging its own fields.
    ''' </summary>
    Private m_parentExtender As Tiff.TiffExtendProc

    <DllImport("kernel32", EntryPoint:="RtlCopyMemory", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Public Sub CopyMemoryRead(ByRef Destination As Byte, ByVal Source As RGBTRIPLE, ByVal Length As Integer)
    End Sub
#End Region

    ''' <summary>
    ''' Mode 2 writes p2p at the input size; modes 3, 4 and 5 warp p2p onto grid 0, -3 or -8 on
    ''' wgs84 before writing.
    ''' </summary>
    Friend Sub write_tiff(ByVal wtmode As Integer)
        If wtmode = 2 Then
            p2pw = p2p
            widew = iwide
            highw = ihigh
        End If
        If wtmode = 3 Then 'E-W OS grid
            ma = p2p
            mb.grid = 0 ' change output grid to N GRID
            mb.datum = wgs84
            Form1.warp_calc()
        End If
        If wtmode = 4 Then 'Ire grid tiff
            ma = p2p
            mb.grid = -3 ' change to IRE 65 grid
            mb.datum = wgs84
            Form1.warp_calc()
        End If
        If wtmode = 5 Then 'Pseudo-Mercator grid tiff
            ma = p2p
            mb.grid = -8 ' change to Pseudo-Mercator grid
            mb.datum = wgs84
            Form1.warp_calc()
        End If
        ' puttiftfw must run after mainmain, because mainmain sets the f value that scales the
        ' world-file lines.
        mainmain(wtmode)
        If prefwtfw Then
            puttiftfw(tfile, f)
        End If
    End Sub

    Sub mainmain(ByVal wtmode As Integer)
        Dim fp As Integer
        Dim fd As Integer
        Dim fx As Integer
        Dim ird As RGBQUAD
        Dim scc As Integer
        Dim pscale(2) As Double
        Dim tie(5) As Double
        Dim par(3) As Double
        Dim dib As FIBITMAP
        Dim dbx As FIBITMAP
        Dim pref(28) As UInt16
        Dim oref(9) As UInt16
        Dim orefs(29) As UInt16
        f = 1
        ' Example: with tf1 = 0.0001, mode 5 gives a pixel scale of 0.0001 * 6378137 = 637.8137,
        ' while other modes keep 0.0001.
        If wtmode = 4 Or wtmode = 5 Then f = 6378137

        ' GeoKey directory arrays: the first four values are a header whose fourth value is the
        ' number of four-value key entries, so pref and oref hold 4 + 7*4 = 32 values and orefs
        ' holds 4 + 11*4 = 48, matching the counts passed to SetField.
        pref = {1, 1, 0, 7, 1024, 0, 1, 2, 1025, 0, 1, 1, 2048, 0, 1, 4326, 2049, 34737, 7, 0, 2054, 0, 1, 9102, 2057, 34736, 1, 0, 2059, 34736, 1, 1}
        orefs = {1, 1, 0, 11, 1024, 0, 1, 1, 1025, 0, 1, 1, 2048, 0, 1, 4326, 2054, 0, 1, 9102, 2056, 0, 1, 7030, 2057, 34736, 1, 0, 2058, 34736, 1, 2, 2059, 34736, 1, 1, 3072, 0, 1, 3395, 3075, 0, 1, 7, 3076, 0, 1, 9001}
        oref = {1, 1, 0, 7, 1024, 0, 1, 1, 1025, 0, 1, 1, 1026, 34737, 25, 0, 2049, 34737, 7, 25, 2054, 0, 1, 9102, 3072, 0, 1, 3857, 3076, 0, 1, 9001}
        pscale(0) = p2pw.tf1 * f
        ' tf4 is negated here, so a negative tf4 (as tile2OS sets) is written as a positive Y
        ' scale.
        pscale(1) = -p2pw.tf4 * f
        pscale(2) = 0
        ' The tie point maps raster position (0,0,0) to model position (x0*f, y0*f, 0).
        tie(0) = 0 : tie(1) = 0 : tie(2) = 0 : tie(3) = p2pw.x0 * f : tie(4) = p2pw.y0 * f : tie(5) = 0

        par(1) = 298.257223563
        par(0) = 6378137
        par(2) = 6356752.3141
        par(3) = 0
        Dim palp As Integer

        If no_inpals = 1 Then
            pal = inpal
        Else ' create palette
            fp = FreeFile()
            ' pix.pal is read as 256 four-byte entries in blue, green, red, reserved order, with
            ' reserved then forced to 255.
            FileOpen(fp, My.Application.Info.DirectoryPath & "\pix.pal", OpenMode.Binary, OpenAccess.Read)
            Seek(fp, 1)
            For fx = 0 To 255
                FileGet(fp, pal(fx).rgbBlue)
                FileGet(fp, pal(fx).rgbGreen)
                FileGet(fp, pal(fx).rgbRed)
                FileGet(fp, pal(fx).rgbReserved)
                pal(fx).rgbReserved = 255
            Next fx
            FileClose(fp)
        End If

        ' Samples per pixel: 1 for palette output, 3 for RGB, 4 for RGB plus an alpha sample when
        ' map transparency is on.
        palp = 1
        Dim e(0) As UShort
        e(0) = 1
        If pref8bit = False Then
            If prefmaptrans Then
                palp = 4
            Else
                palp = 3
            End If
        End If
        ' Example: widew = 1000 with palp = 4 gives a 4000-byte buffer, indices 0 to 3999.
        ReDim tbuffer(widew * palp - 1)
        ' Any existing output is deleted first, so a new file is always started.
        If IO.File.Exists(tfile) Then Kill(tfile)
        Using output As Tiff = Tiff.Open(tfile, "w")
            ' Tiff.Open returns Nothing when the file cannot be created; nothing is written in
            ' that case.
            If output Is Nothing Then
                lmsgbox("Unable to open output file - locked or read/only?")
                Return
            End If

            ' Registers the GeoTIFF and ASCII tags on this handle so the custom SetField calls
            ' below are accepted.
            TagExtender(output)
            output.SetField(TiffTag.SUBFILETYPE, 0)
            output.SetField(TiffTag.IMAGEWIDTH, widew)
            output.SetField(TiffTag.IMAGELENGTH, highw)
            output.SetField(TiffTag.SAMPLESPERPIXEL, palp)
            output.SetField(TiffTag.BITSPERSAMPLE, 8)
            output.SetField(TiffTag.ORIENTATION, Orientation.TOPLEFT)
            output.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
            output.SetField(TiffTag.PHOTOMETRIC, Photometric.PALETTE)
            ' This choice replaces the PALETTE value set on the line above.
            If pref8bit Then
                output.SetField(TiffTag.PHOTOMETRIC, Photometric.PALETTE)
            Else
                output.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
            End If
            ' Declares the fourth sample as extra sample type 1, which is what makes readers treat
            ' it as alpha.
            If prefmaptrans And pref8bit = False Then output.SetField(TiffTag.EXTRASAMPLES, 1, e)
            output.SetField(TiffTag.ROWSPERSTRIP, output.DefaultStripSize(0))
            output.SetField(TiffTag.XRESOLUTION, 100.0)
            output.SetField(TiffTag.YRESOLUTION, 100.0)
            output.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            If preflzw Then
                output.SetField(TiffTag.COMPRESSION, Compression.LZW)
            Else
                output.SetField(TiffTag.COMPRESSION, Compression.NONE)
            End If
            Dim red(255) As UInt16
            Dim green(255) As UInt16
            Dim blue(255) As UInt16


            If pref8bit Then
                ' build colour table
                Dim mydib, qft As FIBITMAP
                Cursor.Current = Cursors.WaitCursor
                ' The palette comes from quantising a 1024×1024 rescale of fidib, so one palette
                ' serves the whole image rather than each row.
                mydib = rescale24(fidib, 1024, 1024, False)
                qft = FreeImage.ColorQuantize(mydib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)

                Cursor.Current = Cursors.Default

                pixpal = New FreeImageAPI.Palette(qft)

                pal = pixpal.AsArray
                freeimage_unload(mydib)
                freeimage_unload(qft)

                For fx = 0 To 255
                    pal(fx).rgbReserved = 255
                    ' TIFF colormap entries are 16-bit, so each 8-bit value is multiplied by 256:
                    ' 255 becomes 65280.
                    red(fx) = pal(fx).rgbRed * 256
                    green(fx) = pal(fx).rgbGreen * 256
                    blue(fx) = pal(fx).rgbBlue * 256
                    output.SetField(TiffTag.COLORMAP, red, green, blue)
                Next fx
            End If

            ' Pixel scale and tie point are written only for grid 0 output or modes 4 and 5; the
            ' GeoKey and ASCII tags are written in every mode.
            If p2pw.grid = 0 Or wtmode = 4 Or wtmode = 5 Then
                output.SetField(TiffTag_modelpixelscale, 3, pscale)
                output.SetField(TiffTag_modeltiepoints, 6, tie)
            End If
            If wtmode = 4 Then
                output.SetField(TiffTag_geokey, 48, orefs)
                ' Mode 4 writes three values from par; other non-5 modes write two, and mode 5
                ' writes none.
                output.SetField(TiffTag_geodouble, 3, par)
            ElseIf wtmode = 5 Then
                output.SetField(TiffTag_geokey, 32, oref)
            Else
                output.SetField(TiffTag_geokey, 32, pref)
                output.SetField(TiffTag_geodouble, 2, par)
            End If
            If wtmode = 5 Then
                output.SetField(TiffTag_asciiparam, 1, "WGS 84 / Pseudo-Mercator|WGS 84|")
            Else
                output.SetField(TiffTag_asciiparam, 1, "WGS 84|")
            End If
            Form1.ProgressBar1.Minimum = 0
            Form1.ProgressBar1.Maximum = highw
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Visible = True
            For fd = 0 To highw - 1
                Form1.ProgressBar1.Value = fd
                ' DoEvents every 10 rows keeps the form responsive and the progress bar repainted
                ' during long writes.
                If fd Mod 10 = 0 Then Application.DoEvents()
                If wtmode = 2 Then
                    dib = Image_copy(fidib, 0I, fd, widew, fd + 1)
                Else
                    If (prefmaptrans And pref8bit = False) Then
                        ' A 32-bit piece is requested only when an alpha sample is written, so
                        ' rgbReserved carries alpha into the buffer.
                        dib = Form1.warp_piece(0, widew, fd, fd, 1, 32, preftransrgb, False)
                    Else
                        dib = Form1.warp_piece(0, widew, fd, fd, 1, 24, preftransrgb, False)
                    End If
                End If
                If pref8bit Then
                    ' get pixel index for the pixel colour 
                    dbx = FreeImage.ColorQuantizeEx(dib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 255, 255, pal)
                End If
                scc = 0
                For fx = 0 To widew - 1
                    If pref8bit Then
                        FreeImage.GetPixelIndex(dbx, fx, 0, tbuffer(fx))
                    Else
                        pixel_colour(dib, fx, 0, ird)
                        tbuffer(scc) = ird.rgbRed
                        scc += 1
                        tbuffer(scc) = ird.rgbGreen
                        scc += 1
                        tbuffer(scc) = ird.rgbBlue
                        scc += 1
                        If prefmaptrans Then
                            ' Alpha above 16 becomes fully opaque; a pixel exactly matching
                            ' preftransrgb becomes fully transparent whatever its alpha. Example:
                            ' alpha 10 on a non-matching pixel stays 10.
                            If ird.rgbReserved > 16 Then ird.rgbReserved = 255
                            If ird.rgbRed = preftransrgb.rgbRed AndAlso ird.rgbGreen = preftransrgb.rgbGreen AndAlso ird.rgbBlue = preftransrgb.rgbBlue Then
                                ird.rgbReserved = 0
                            End If
                            tbuffer(scc) = ird.rgbReserved
                            scc += 1
                        End If
                    End If


                Next fx
                output.WriteScanline(tbuffer, fd)
                ' Each row's bitmaps are unloaded after writing, so only one row is held in memory
                ' at a time.
                FreeImage.Unload(dib)


                If pref8bit Then FreeImage.Unload(dbx)
            Next fd
            Form1.ProgressBar1.Visible = False

            output.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Writes a six-line world file next to the TIFF: tf1 to tf4, then x0 and y0, each multiplied
    ''' by f.
    ''' </summary>
    Friend Sub puttiftfw(ByVal tfile As String, ByVal f As Single)
        Dim tfs As String
        Dim rar As Integer
        ' The extension is replaced case-insensitively, so map.TIF gives map.tfw.
        tfs = Replace(tfile, ".tif", ".tfw", 1, -1, CompareMethod.Text)
        rar = FreeFile()
        FileOpen(rar, tfs, OpenMode.Output)
        PrintLine(rar, lformat(p2pw.tf1 * f, "###0.0000000000"))
        PrintLine(rar, lformat(p2pw.tf2 * f, "###0.0000000000"))
        PrintLine(rar, lformat(p2pw.tf3 * f, "###0.0000000000"))
        PrintLine(rar, lformat(p2pw.tf4 * f, "###0.0000000000"))
        PrintLine(rar, lformat(p2pw.x0 * f, "###0.0000000"))
        PrintLine(rar, lformat(p2pw.y0 * f, "###0.0000000"))
        FileClose(rar)
    End Sub

    ''' <summary>
    ''' Adds six custom field definitions (ASCII, pixel scale, tie points, ASCII params, double
    ''' params, GeoKeys), with variable counts, then passes the handle to any earlier extender.
    ''' </summary>
    Sub TagExtender(ByVal tif As Tiff)
        Dim ti(5) As TiffFieldInfo
        ti(0) = New TiffFieldInfo(CType(666, TiffTag), -1, -1, TiffType.ASCII, FieldBit.Custom, True, False, "MyTag")
        ti(1) = New TiffFieldInfo(TiffTag_modelpixelscale, -1, -1, TiffType.DOUBLE, FieldBit.Custom, False, True, "pixelscale")
        ti(2) = New TiffFieldInfo(TiffTag_modeltiepoints, -1, -1, TiffType.DOUBLE, FieldBit.Custom, False, True, "tiepoints")
        ti(3) = New TiffFieldInfo(TiffTag_asciiparam, -1, -1, TiffType.ASCII, FieldBit.Custom, False, True, "asciiparam")
        ti(4) = New TiffFieldInfo(TiffTag_geodouble, -1, -1, TiffType.DOUBLE, FieldBit.Custom, False, True, "geodouble")
        ti(5) = New TiffFieldInfo(TiffTag_geokey, -1, -1, TiffType.SHORT, FieldBit.Custom, False, True, "geokey")
        tif.MergeFieldInfo(ti, ti.Length)
        If Not m_parentExtender Is Nothing Then
            m_parentExtender(tif)
        End If
    End Sub
    Sub extendit(ByVal ttiiff As BitMiracle.LibTiff.Classic.Tiff)
        ' SetTagExtender returns the extender it replaces; that one is kept in m_parentExtender
        ' and then reinstalled.
        m_parentExtender = Tiff.SetTagExtender(AddressOf TagExtender)
        Tiff.SetTagExtender(m_parentExtender)
    End Sub

    ''' <summary>
    ''' Writes one 256×256 RGB tile from tifcache, reading 65536 entries in row order starting at
    ''' tpos.
    ''' </summary>
    Sub tifftilew(ByVal tifcache() As RGBTRIPLE, ByVal tpos As Long, ByVal tifpath As String)
        Dim tix As Integer
        Dim row As Integer
        Dim rx As Integer
        Dim fx As Integer
        Dim tf As RGBTRIPLE
        Dim mSamples As Integer
        mSamples = 3
        ' One row is 256 pixels × 3 bytes = 768 bytes, indices 0 to 767.
        ReDim tbuffer(767)
        Using outputtile As Tiff = Tiff.Open(tifpath, "w")
            outputtile.SetField(TiffTag.SUBFILETYPE, 1)
            outputtile.SetField(TiffTag.IMAGEWIDTH, 256)
            outputtile.SetField(TiffTag.IMAGELENGTH, 256)
            outputtile.SetField(TiffTag.SAMPLESPERPIXEL, mSamples)
            outputtile.SetField(TiffTag.BITSPERSAMPLE, 8)
            outputtile.SetField(TiffTag.ORIENTATION, Orientation.TOPLEFT)
            outputtile.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
            outputtile.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
            outputtile.SetField(TiffTag.ROWSPERSTRIP, outputtile.DefaultStripSize(0))
            outputtile.SetField(TiffTag.XRESOLUTION, 100.0)
            outputtile.SetField(TiffTag.YRESOLUTION, 100.0)
            outputtile.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            If preflzw Then
                outputtile.SetField(TiffTag.COMPRESSION, Compression.LZW)
            Else
                outputtile.SetField(TiffTag.COMPRESSION, Compression.NONE)
            End If
            tix = tpos
            For row = 0 To 255
                rx = 0
                For fx = 0 To 255
                    tf = tifcache(tix)
                    tbuffer(rx) = tf.rgbtRed
                    rx += 1
                    tbuffer(rx) = tf.rgbtGreen
                    rx += 1
                    tbuffer(rx) = tf.rgbtBlue
                    rx += 1
                    tix += 1
                Next fx
                outputtile.WriteScanline(tbuffer, row)
            Next row
            outputtile.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Reads a 256×256 RGB tile, as written by tifftilew, into tifcache from tpos onwards, 65536
    ''' entries in row order.
    ''' </summary>
    Friend Sub tifftiler(ByVal tifcache() As RGBTRIPLE, ByVal tpos As Long, ByVal tifpath As String)
        ReDim tbuffer(767)
        Dim row As Integer
        Dim tix As Integer
        Dim rx As Integer
        Dim fx As Integer
        Dim tf As RGBTRIPLE
        Using outputtile As Tiff = Tiff.Open(tifpath, "r")
            tix = tpos
            For row = 0 To 255
                outputtile.ReadScanline(tbuffer, row)
                rx = 0
                For fx = 0 To 255
                    tf.rgbtRed = tbuffer(rx)
                    rx += 1
                    tf.rgbtGreen = tbuffer(rx)
                    rx += 1
                    tf.rgbtBlue = tbuffer(rx)
                    rx += 1

                    tifcache(tix) = tf
                    tix += 1
                Next fx
            Next row
            outputtile.Close()
        End Using
    End Sub


End Module
