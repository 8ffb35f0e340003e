Option Compare Text

Imports System.IO
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ' Set while seadir converts a folder, so a chart image is saved into the output folder as in
    ' batch instead of asking for a file name for each chart.
    Private seaconv As Boolean

#Region "Calibration in and out"

    ''' <summary>
    ''' The writers name the image fname.fext, so where the loaded image exists both are taken
    ''' from it, not from the calibration file it was loaded from.
    ''' </summary>
    Private Sub names_from_image()
        If Path.GetExtension(ipath) = "" OrElse Not File.Exists(ipath) Then Exit Sub
        fext = LCase(Mid(Path.GetExtension(ipath), 2))
        fname = Path.GetFileNameWithoutExtension(ipath)
    End Sub

    ''' <summary>
    ''' Writes the calibration of the loaded map in every format chosen under Output, beside the
    ''' image. A changed image is saved first and the calibration then names the saved file.
    ''' </summary>
    Private Sub write_cals()
        If fidib.IsNull Or mapsource = 1 Then
            lmsgbox("No map loaded - no calibration written")
            Exit Sub
        End If
        If mapchanged Then
            If Not save_cal_image() Then Exit Sub
        Else
            names_from_image()
        End If
        make3134()
        putmap("")
        If prefwtfw Then puttfw()
        If prefwjpr Then putjpr()
        If prefwcal Then putcal()
        If prefwgmi Then putgmi()
        If prefwimp Then putimp()
        If prefwcsv Then putcsv()
        If prefwkml Then putkml()
        If prefwtab Then puttab()
        If prefwclb Then putclb()
        If prefwgeo Then putgeo()
        Dim f As Integer = FreeFile()
        If prefwtxt Then
            ' As gettxt reads it: X1/Y1 the south west and X2/Y2 the north east corner.
            FileOpen(f, fstem & "\" & fname & ".txt", OpenMode.Output)
            PrintLine(f, "X1=" & lformat(lon(101), "###0.0000000") & vbCrLf & "Y1=" & lformat(lat(103), "###0.0000000"))
            PrintLine(f, "X2=" & lformat(lon(103), "###0.0000000") & vbCrLf & "Y2=" & lformat(lat(101), "###0.0000000"))
            FileClose(f)
        End If
        If prefwmcd Then
            ' As getmcd reads it: the short 6, then three corners, each as doubles: a spare, y from
            ' the bottom, x, a spare, latitude and longitude.
            FileOpen(f, fstem & "\" & fname & ".mcd", OpenMode.Binary)
            FilePut(f, CShort(6))
            For j As Integer = 101 To 103
                FilePut(f, 0.0) : FilePut(f, CDbl(ihigh - piy(j))) : FilePut(f, CDbl(pix(j))) : FilePut(f, 0.0) : FilePut(f, lat(j)) : FilePut(f, lon(j))
            Next
            FileClose(f)
        End If
        mapchanged = False
        calchanged = False
        disptt("Calibrations written for " & fstem & "\" & fname & "." & fext)
    End Sub

    ''' <summary>
    ''' Saves the changed image: in batch (and for seadir) as fname.png (.jpg with the write JPEG
    ''' preference) in fstem\output, as putgeotiff does; interactively where putfile says. A
    ''' virtual-memory map is written as TIFF through tiffwrite. fstem, fname, fext and ipath then
    ''' name the saved file. False when cancelled or not saved.
    ''' </summary>
    Private Function save_cal_image() As Boolean
        Dim spath As String
        Dim ext As String
        Dim sfif As FREE_IMAGE_FORMAT
        Dim sflags As FREE_IMAGE_SAVE_FLAGS
        Dim sdib As FIBITMAP
        Dim saved As Boolean

        If fidib = VMImage.FIDIBVM Then
            ext = "tif"
        ElseIf prefwjpg Then
            ext = "jpg"
        Else
            ext = "png"
        End If
        If batchmode <> "" Or seaconv Then
            If Not Directory.Exists(fstem & "\output") Then Directory.CreateDirectory(fstem & "\output")
            spath = fstem & "\output\" & fname & "." & ext
        ElseIf fidib = VMImage.FIDIBVM Then
            spath = putfile("Save changed map image", fname & ".tif", "Tiff files|*.tif")
        Else
            spath = putfile("Save changed map image", fname & "." & ext, "PNG files (*.png)|*.png|JPEG files (*.jpg)|*.jpg|TIFF files (*.tif)|*.tif|BMP files (*.bmp)|*.bmp")
        End If
        If spath = "" Then Return False
        ext = LCase(Mid(Path.GetExtension(spath), 2))

        Cursor.Current = Cursors.WaitCursor
        If fidib = VMImage.FIDIBVM Then
            tiffwrite.tfile = spath
            tiffwrite.write_tiff(2)
            saved = File.Exists(spath)
        Else
            sflags = FREE_IMAGE_SAVE_FLAGS.DEFAULT
            If ext = "jpg" Or ext = "jpeg" Then
                sfif = FREE_IMAGE_FORMAT.FIF_JPEG
                sflags = setjq()
            ElseIf ext = "tif" Or ext = "tiff" Then
                sfif = FREE_IMAGE_FORMAT.FIF_TIFF
                If preflzw Then sflags = FREE_IMAGE_SAVE_FLAGS.TIFF_LZW
            ElseIf ext = "bmp" Then
                sfif = FREE_IMAGE_FORMAT.FIF_BMP
            Else
                sfif = FREE_IMAGE_FORMAT.FIF_PNG
            End If
            ' JPEG holds 24 bits only, so palette and 32-bit maps are saved from a 24-bit copy.
            If sfif = FREE_IMAGE_FORMAT.FIF_JPEG And FreeImage.GetBPP(fidib) <> 24 Then
                sdib = FreeImage.ConvertTo24Bits(fidib)
                saved = FreeImage.Save(sfif, sdib, spath, sflags)
                freeimage_unload(sdib)
            Else
                saved = FreeImage.Save(sfif, fidib, spath, sflags)
            End If
        End If
        Cursor.Current = Cursors.Default
        If Not saved Then
            lmsgbox("Unable to save map image " & spath)
            Return False
        End If
        disptt("Map image saved as " & spath)

        If batchmode <> "" Or seaconv Then
            fstem = fstem & "\output"
        Else
            fstem = Path.GetDirectoryName(spath)
            fname = Path.GetFileNameWithoutExtension(spath)
        End If
        fext = ext
        outext = ext
        ipath = spath
        fipath = spath
        ' The calibration now belongs to the saved image, not to the file it was loaded from, so
        ' the writers that keep an input file of their own kind write this one too.
        inext = "xxx"
        mapchanged = False
        Return True
    End Function

    ''' <summary>
    ''' File › Load Calibrated Map. True when a map is loaded and calibrated.
    ''' </summary>
    Private Function open_calibration() As Boolean
        If dont_load() Then Return False
        Dim s As String = getmapcal("Open calibration file")
        If s = "" Then Return False
        disptt("---------- Load Calibrated Map")
        state = 0
        loadcal(s)
        ' sqlitedb and mbtiles are built and calibrated inside loadcal.
        If inext <> "sqlitedb" And inext <> "mbtiles" Then
            If jpts = 0 Then Return False
            calccal(True)
        End If
        Return state = 1 And Not fidib.IsNull And mapsource = 0
    End Function

    ''' <summary>
    ''' Reads a Glopus .kal calibration: an INI file with [Calibration Point n] sections
    ''' (Longitude, Latitude, Pixel = POINT(x,y)), [Map] (Bitmap, Size = SIZE(w,h)) and
    ''' [Projection].
    ''' </summary>
    Private Sub getkal(ByVal gfile As String)
        Dim kfn As Integer
        Dim buffer, tline, section, key, kval, bitmap As String
        Dim eoi As Boolean
        Dim p As Integer
        Dim s() As String

        disptt("Map name is " & fname)
        indatn = "WGS 84"
        inproj = "lat/long"
        bitmap = ""
        section = ""
        w1 = 0.0
        jpts = 0

        kfn = FreeFile()
        FileOpen(kfn, gfile, OpenMode.Input)
        buffer = ""
        eoi = False
        Do Until eoi
            tline = Trim(getline(buffer, kfn, eoi))
            If Strings.Left(tline, 1) = "[" Then
                section = Trim(Replace(Replace(tline, "[", ""), "]", ""))
                ' Each point section starts a new point, whatever number it carries.
                If Strings.Left(section, 17) = "Calibration Point" And jpts < 100 Then
                    jpts = jpts + 1
                    lat(jpts) = 0 : lon(jpts) = 0 : pix(jpts) = 0 : piy(jpts) = 0
                End If
            Else
                p = InStr(tline, "=")
                If p > 0 Then
                    key = Trim(Strings.Left(tline, p - 1))
                    kval = Trim(Mid(tline, p + 1))
                    If Strings.Left(section, 17) = "Calibration Point" And jpts > 0 Then
                        ' Degrees may carry a decimal comma.
                        If key = "Longitude" Then lon(jpts) = Val(Replace(kval, ",", "."))
                        If key = "Latitude" Then lat(jpts) = Val(Replace(kval, ",", "."))
                        If key = "Pixel" Then
                            s = Split(kval_in_brackets(kval), ",")
                            If UBound(s) >= 1 Then
                                pix(jpts) = CInt(Val(s(0)))
                                piy(jpts) = CInt(Val(s(1)))
                            End If
                        End If
                    End If
                    If section = "Map" Then
                        If key = "Bitmap" Then bitmap = kval
                        If key = "Size" Then
                            s = Split(kval_in_brackets(kval), ",")
                            If UBound(s) >= 1 Then
                                inw = CInt(Val(s(0)))
                                inh = CInt(Val(s(1)))
                            End If
                        End If
                    End If
                    If key = "Datum" And kval <> "" Then indatn = kval
                    If section = "Projection" And (key = "Projection" Or key = "Name") Then
                        ' Only Mercator changes the fit; any other projection is taken as
                        ' latitude/longitude.
                        If InStr(kval, "mercator") <> 0 And InStr(kval, "transverse") = 0 And InStr(kval, "utm") = 0 Then
                            inproj = "mercator"
                        End If
                    End If
                End If
            End If
        Loop
        FileClose(kfn)

        If indatn = "WGS84" Then indatn = "WGS 84"
        finddatum(indatn, indati)
        If bitmap = "" Then bitmap = fname & ".jpg"
        ' A bare image name is taken to sit beside the .kal file.
        If InStr(bitmap, ":") = 0 And Strings.Left(bitmap, 1) <> "\" Then
            ipath = fstem & "\" & bitmap
        Else
            ipath = bitmap
        End If
        fname = Path.GetFileNameWithoutExtension(ipath)
        fext = LCase(Mid(Path.GetExtension(ipath), 2))
        disptt("Map has " & jpts & " calibration points")
    End Sub

    ''' <summary>
    ''' The text between the brackets of POINT(x,y) or SIZE(w,h); the whole value when it has none.
    ''' </summary>
    Private Function kval_in_brackets(ByVal kval As String) As String
        Dim p1 As Integer = InStr(kval, "(")
        Dim p2 As Integer = InStr(kval, ")")
        If p1 = 0 Or p2 <= p1 Then Return kval
        Return Mid(kval, p1 + 1, p2 - p1 - 1)
    End Function

    ''' <summary>
    ''' Converts every SEAClear chart (.wci) in the folder of gfile: each is loaded, calibrated and
    ''' written with write_cals without the overwrite prompt. A chart without calibration points is
    ''' skipped and logged.
    ''' </summary>
    Private Sub seadir(ByVal gfile As String)
        Dim sdir, wfile As String
        Dim nconv As Integer = 0
        Dim wasw As Boolean = prefwarnor

        sdir = Path.GetDirectoryName(gfile)
        disptt("---------- Convert SEAClear charts in " & sdir)
        prefwarnor = False
        seaconv = True
        For Each wfile In Directory.GetFiles(sdir)
            If LCase(Path.GetExtension(wfile)) = ".wci" Then
                loadcal(wfile)
                If jpts = 0 Then
                    disptt("No calibration points - skipped " & wfile)
                Else
                    calccal(True)
                    write_cals()
                    nconv = nconv + 1
                End If
            End If
        Next
        seaconv = False
        prefwarnor = wasw
        disptt(nconv & " SEAClear charts converted")
    End Sub

    ''' <summary>
    ''' Fills slots 101 to 104 with the image corners, clockwise from top-left, and their
    ''' positions through p2p.
    ''' </summary>
    Friend Sub make3134()
        Dim j As Integer
        pix(101) = 0
        piy(101) = 0
        pix(102) = iwide - 1
        piy(102) = 0
        pix(103) = iwide - 1
        piy(103) = ihigh - 1
        pix(104) = 0
        piy(104) = ihigh - 1
        For j = 101 To 104
            xy2ll(pix(j), piy(j), lat(j), lon(j), p2p)
        Next j
    End Sub

    ''' <summary>
    ''' Reads the standard chart palette from mapckappal.txt in LocalApplicationData (Form1_Load
    ''' copies it there from kap.pal). One colour a line, as a KAP header gives it: RGB/n,r,g,b,
    ''' where the RGB/n part may be left out. Lines without three numbers are skipped.
    ''' </summary>
    Private Sub getkappal(ByRef kpal() As RGBQUAD)
        Dim kfile As String
        Dim kfn, n As Integer
        Dim kline As String
        Dim s() As String

        kfile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapckappal.txt"
        If Not File.Exists(kfile) Then
            lmsgbox("Missing chart palette " & kfile)
            Exit Sub
        End If
        n = 0
        kfn = FreeFile()
        FileOpen(kfn, kfile, OpenMode.Input)
        Do Until EOF(kfn) Or n > UBound(kpal)
            kline = Trim(LineInput(kfn))
            s = Split(kline, ",")
            If UBound(s) >= 2 Then
                kpal(n).rgbRed = CByte(Val(s(UBound(s) - 2)))
                kpal(n).rgbGreen = CByte(Val(s(UBound(s) - 1)))
                kpal(n).rgbBlue = CByte(Val(s(UBound(s))))
                kpal(n).rgbReserved = 0
                n = n + 1
            End If
        Loop
        FileClose(kfn)
        disptt("Chart palette of " & n & " colours")
    End Sub

#End Region

#Region "Map from tiles"

    ''' <summary>
    ''' Builds one bitmap from the tiles x ax to bx, y ay to by at zoom preftzl of the current
    ''' source, 24-bit (32 with the transparency preference). Missing tiles are left in the
    ''' transparent colour. A null handle is returned when no tile loads or memory runs out.
    ''' </summary>
    Private Function load_from_tiles(ByVal ax As Integer, ByVal bx As Integer, ByVal ay As Integer, ByVal by As Integer) As FIBITMAP
        Dim tdib, tile, tile2 As FIBITMAP
        Dim tx, ty, bpp, nloaded As Integer
        Dim ww, hh As Integer

        ww = (bx - ax + 1) * 256
        hh = (by - ay + 1) * 256
        If prefmaptrans Then bpp = 32 Else bpp = 24
        tdib = FreeImage.Allocate(ww, hh, bpp)
        If tdib.IsNull Then
            ldisptt("Unable to allocate " & ww & " x " & hh & " for tiles")
            Return tdib
        End If
        freeimage_clear(tdib)

        nloaded = 0
        load_init()
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = bx - ax + 1
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        For tx = ax To bx
            ProgressBar1.Value = tx - ax
            Application.DoEvents()
            For ty = ay To by
                tile = source_get_tile(preftzl, tx, ty)
                If Not tile.IsNull Then
                    If FreeImage.GetWidth(tile) <> 256 Or FreeImage.GetHeight(tile) <> 256 Then
                        tile2 = FreeImage.Rescale(tile, 256, 256, FREE_IMAGE_FILTER.FILTER_BOX)
                        FreeImage.Unload(tile)
                        tile = tile2
                    End If
                    ' Paste needs the same depth on both sides.
                    If FreeImage.GetBPP(tile) <> bpp Then
                        If bpp = 32 Then tile2 = FreeImage.ConvertTo32Bits(tile) Else tile2 = FreeImage.ConvertTo24Bits(tile)
                        FreeImage.Unload(tile)
                        tile = tile2
                    End If
                    ' An alpha above 255 copies the tile without blending.
                    If FreeImage.Paste(tdib, tile, (tx - ax) * 256, (ty - ay) * 256, 256) Then nloaded = nloaded + 1
                    FreeImage.Unload(tile)
                End If
            Next ty
        Next tx
        load_end()
        ProgressBar1.Visible = False

        If nloaded = 0 Then
            disptt("No tiles found at zoom " & preftzl)
            freeimage_unload(tdib)
            Return tdib
        End If
        disptt(nloaded & " tiles loaded")
        redcross(tdib, ww, hh)
        Return tdib
    End Function

#End Region

End Class
