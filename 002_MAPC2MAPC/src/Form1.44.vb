' Holds the main form's menu handlers and two export routines. Most handlers first call a guard
' (dont_edit, dont_load or query_icons) that returns True to abort, then log a banner with disptt
' and hand off to a writer or a dialog. putprc warps the current map to a JPEG in a per-log temp
' folder and hands it, with its corner coordinates, to an external converter. huge_map reads a
' large GDAL-readable image in tiles of at most 7680 pixels, calibrates each tile from its world
' file and writes it to the atlas type chosen by mobat. The temp folder and globals such as
' batchmode, prefvmread and tt are shared across these steps.
Option Compare Text

Imports System.IO
Imports FreeImageAPI

Partial Class Form1
    Inherits Form

    ''' <summary>
    ''' Nothing is written unless prefprc holds the converter path. The output path comes from fstem
    ''' and fname, or from a save dialog when either is empty. The picture the converter receives is
    ''' the warped JPEG, not the original image.
    ''' </summary>
    Private Sub putprc()
        If prefprc = "" Then lmsgbox("PWMapConvert.exe is needed to process PRC files" + vbCrLf + "Download it then use Edit>Locate PRCMapConvert" + vbCrLf + "http://pathaway.com/convert.htm") : Exit Sub
        ' The folder name includes logno. Deleting and recreating it means no file from an earlier
        ' run is left for the converter to pick up.
        pdftemp = Path.GetTempPath() + "pdftemp" + logno.ToString + "\"
        If System.IO.Directory.Exists(pdftemp) Then System.IO.Directory.Delete(pdftemp, True)
        System.IO.Directory.CreateDirectory(pdftemp)

        Dim prcdib As FIBITMAP
        Dim pdftempfile As String = pdftemp + "pdftemp.jpg"
        Dim pcfile As String
        ' Asking is skipped when a stem and name are already known. A cancelled dialog returns an
        ' empty string, which ends the export before anything is touched.
        If fstem = "" Or fname = "" Then
            pcfile = putfile("Save Pathaway PRC file", "*.prc", "PRC files (*.prc)|*.prc")
            If pcfile = "" Then Exit Sub
            fname = Path.GetFileNameWithoutExtension(pcfile)
            fstem = Path.GetDirectoryName(pcfile)
        End If
        pcfile = fstem + "\" + fname + ".prc"
        ' The overwrite prompt appears only when the target exists and prefwarnor is set;
        ' otherwise an existing file is replaced without asking.
        If (File.Exists(pcfile) And prefwarnor) Then If MsgBox("OK to overwrite " + pcfile, MsgBoxStyle.OkCancel, Nothing) = MsgBoxResult.Cancel Then Exit Sub
        lose_undo()
        Dim maxlon, maxlat, minlon, minlat As Double
        ' The source of the warp is the current calibration p2p. The target mb gets grid 0 and the
        ' WGS 84 datum. warp_calc sizes the warped image from these two.
        ma = p2p
        mb.grid = 0
        disptt("warp_calc")
        finddatum("WGS 84", mb.datum)
        warp_calc()
        prcdib = fidib
        ' Corners come from p2pw, the calibration of the warped image. Pixel (widew,0) is the
        ' top-right corner and gives the largest longitude and latitude; (0,highw) is the
        ' bottom-left corner and gives the smallest.
        xy2ll(widew, 0, maxlon, maxlat, p2pw)
        xy2ll(0, highw, minlon, minlat, p2pw)
        ' The warp covers the whole warped extent, 0 to widew-1 by 0 to highw-1, as a 24-bit
        ' image. The JPEG saved from it is the file named first in the converter's arguments.
        prcdib = warp_piece(0, widew - 1, 0, highw - 1, 2, 24, preftransrgb, True)
        Cursor.Current = Cursors.WaitCursor
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, prcdib, pdftempfile, FREE_IMAGE_SAVE_FLAGS.JPEG_QUALITYGOOD)

        ' The native bitmap is released once the JPEG is on disk; only the file is used after this
        ' point.
        freeimage_unload(prcdib)

        Dim bitp, data As String
        ' The second converter argument is the bit depth, either 8 or 16 depending on pref8bit.
        If pref8bit Then bitp = "8" Else bitp = "16"
        ' Argument order is the quoted JPEG, bit depth, quoted PRC path, four zeros, 1, an empty
        ' field, then east, south, west and north. With corners 10.5E/50.5N and 10E/50N the tail
        ' reads ",1,,10.5,50,10,50.5,,1,1".
        data = """" & pdftempfile & """," & bitp & ",""" & pcfile + """," & "0,0,0,0" + ",1,," + lstr(maxlon) + "," + lstr(minlat) + "," + lstr(minlon) + "," + lstr(maxlat) + ",,1,1"
        ldisptt("""" & prefprc & """ " & data)
        Try
            ' Passing True as the Wait argument blocks until the converter exits, so "Done PRC" is
            ' logged only after it finishes. An exception from Shell is reported and ends the
            ' method.
            Shell("""" & prefprc & """ " & data, AppWinStyle.MinimizedFocus, True)
        Catch
            lmsgbox("Call to PWMapconvert failed")
            Exit Sub
        End Try
        Cursor.Current = Cursors.Default
        disptt("Done PRC")
    End Sub

    Private Sub WriteMagellanTritonRMPToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteMagellanTritonRMPToolStripMenuItem.Click
        If dont_edit(True) Then Exit Sub
        If query_icons() Then Exit Sub
        disptt("---------- Write RMP")
        putrmp()
    End Sub

    Private Sub AsSimpleSetToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AsSimpleSetToolStripMenuItem.Click
        If query_icons() Then Exit Sub
        disptt("---------- Write Trekbuddy Simple Set")
        putTtiles()
    End Sub

    Private Sub AsATRWithSubzoomsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AsATRWithSubzoomsToolStripMenuItem.Click
        If query_icons() Then Exit Sub
        ' Without a 7-Zip path in pref7z the TAR set cannot be built, so the handler stops before
        ' writing.
        If pref7z = "" Then MsgBox("To create a TAR maps, install and Edit>Locate 7Zip") : Exit Sub
        disptt("---------- Write Trekbuddy TAR Set")
        putTARtiles()
    End Sub

    Private Sub BatchbuilderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BatchbuilderToolStripMenuItem.Click
        ' The batch dialog starts from the saved atlas type. A positive form23exit closes the main
        ' form.
        mobat = prefmobat
        Form23.ShowDialog()
        If form23exit > 0 Then Me.Close()

    End Sub

    Private Sub MapSourcesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MapSourcesToolStripMenuItem.Click
        Form22.ShowDialog()
    End Sub
    Private Sub CheckForUpdatesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckForUpdatesToolStripMenuItem.Click

        ' version() returns "xxx" when nothing could be fetched. Any other value that differs from
        ' progver opens the update dialog, whether it is higher or lower.
        newver = version()
        If newver = "xxx" Then MsgBox("No information available") : Exit Sub
        If newver <> progver Then
            Form25.ShowDialog()
        Else
            MsgBox("No newer version")
        End If
    End Sub

    Private Sub FromAFileOfPointsToolStripMenuItem_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FromAFileOfPointsToolStripMenuItem.Click
        If dont_edit(False) Then Return
        ' The existing calibration is replaced only when the user confirms; Cancel leaves it
        ' untouched.
        If MsgBox("This will remove all existing calibration information", vbOKCancel) = vbOK Then
            form2mode = 3
            calibrate_fileofpoints(False)
        End If
    End Sub
    Private Sub FromAListOfWaypointsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FromAListOfWaypointsToolStripMenuItem.Click
        form2mode = 9
        ' Selection flags 1 to 100 are cleared so the waypoint list starts with nothing chosen;
        ' element 0 is not touched.
        For k As Integer = 1 To 100
            csel(k) = 0
        Next
        calibrate_fileofpoints(True)
    End Sub

    Private Sub DefineWithGeonamesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DefineWithGeonamesToolStripMenuItem.Click
        If dont_load() Then Exit Sub
        load_place("place")
    End Sub

    Private Sub DefineWithGPXToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DefineWithGPXToolStripMenuItem.Click
        If dont_load() Then Exit Sub
        ' The track table is loaded only when no tracks are held yet. If tln is still 0 after
        ' that, there is nothing to build tiles from.
        If tln = 0 Then Form29.load_track_table(False)
        If tln = 0 Then Exit Sub
        load_tiles(1)
    End Sub

    Private Sub DefineWithNorthsoutheastwestToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DefineWithNorthsoutheastwestToolStripMenuItem.Click
        If dont_load() Then Exit Sub
        If Not source_twopoints() Then Exit Sub
        load_tiles(2)
    End Sub

    Private Sub OpenViaGDALToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenViaGDALToolStripMenuItem.Click
        Dim gfile As String
        If dont_load() Then Exit Sub
        If no_gdal() Then Exit Sub
        gfile = getfile("Open via GDAL", "", "Gdal Translate files incl GEOTIF|*.*", map_dir)
        If gfile = "" Then Exit Sub
        disptt("---------- Open via GDAL")
        ' As batch does for .ecw: loadcal converts the file through gdal_translate and reads the
        ' world file it writes. A GeoTIFF is read by loadcal's own GeoTIFF reader instead.
        If Path.GetExtension(gfile) <> ".tif" And Path.GetExtension(gfile) <> ".tiff" Then gft = 2
        ' Because of Option Compare Text, ".TIF" and ".TIFF" also count as GeoTIFF. calccal runs
        ' only when loadcal leaves jpts nonzero.
        loadcal(gfile)
        If jpts = 0 Then Exit Sub
        calccal(True)
    End Sub

    Private Sub PreferencesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreferencesToolStripMenuItem.Click
        Form26.ShowDialog()
        ' set_trans applies the new preferences and putini writes them out, both after the dialog
        ' closes.
        set_trans()
        putini()
    End Sub

    Private Sub PrintToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrintToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        Form21.ShowDialog()

    End Sub

    Private Sub WriteMapsNTraxForIPhoneToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteMapsNTraxForIPhoneToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        disptt("---------- Write Maps-n-Trax")
        putbitmega2012()
    End Sub

    Private Sub ConvertHugeFielToMobileAtlasToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConvertHugeFielToMobileAtlasToolStripMenuItem.Click
        If dont_load() Then Exit Sub
        huge_map()
    End Sub

    ''' <summary>
    ''' Splits a large image into tiles with gdal_translate and writes every tile into the same
    ''' atlas. The zoom range and output path are fixed from the first tile. For mobat 3 it also
    ''' writes an XML tile source and registers a URL template.
    ''' </summary>
    Private Sub huge_map()
        If no_gdal() Then Exit Sub
        Dim maxdim As Integer = 7680
        Dim hugefile, lcwpath, hugefilewd As String
        Dim width, height, w, h, hpieces, wpieces As Integer
        Dim pdftmpw, args, data As String
        Dim selim(5) As String
        Dim st As Integer
        ' batchmode doubles as a "zooms and path already chosen" marker inside the tile loop, so
        ' it must start empty.
        batchmode = ""
        hugefile = getfile("Open huge file", "", "Gdal Translate files incl GEOTIF|*.*", map_dir)
        If hugefile = "" Then Exit Sub

        Form45.ShowDialog()
        If Not form045ok Then Exit Sub
        disptt("---------- Open via GDAL")

        pdftemp = Path.GetTempPath + "\pdftemp" + logno.ToString + "\"
        disptt(pdftemp)
        If System.IO.Directory.Exists(pdftemp) Then System.IO.Directory.Delete(pdftemp, True)
        System.IO.Directory.CreateDirectory(pdftemp)

        pdftmpw = pdftemp + "pdftemp.tif"
        args = " --config GDAL_PDF_DPI 250 " & gdal_config() & """ " & """" & hugefile & """"
        ' gdalinfo is found by replacing "gdal_translate" in the lower-cased prefgdal path. Its
        ' "Size is W, H" line gives the pixel dimensions.
        data = cmdshell("""" & Replace(LCase(prefgdal), "gdal_translate", "gdalinfo") & """", args)
        If InStr(data, "ERROR", CompareMethod.Text) Then disptt(data)

        st = InStr(data, "Size is ", CompareMethod.Text) 'find size
        If st = 0 Then lmsgbox("No size information from GDALINFO") : Exit Sub
        ' prefvmread is switched off while tiles load. It is put back at the end and on the jpts =
        ' 0 exit, but not on the earlier message exits.
        Dim v As Boolean = prefvmread
        prefvmread = False
        ldisptt(data)
        text_parse(Mid(data, st + 8), False, ", ^", selim)
        width = Val(selim(1))
        height = Val(selim(3))
        disptt("Image is " & width & " by " & height)
        ' This is a ceiling division. Width 20000 gives Int(27679/7680) = 3 columns, and height
        ' 9000 gives 2 rows.
        wpieces = Int((width + maxdim - 1) / maxdim)
        hpieces = Int((height + maxdim - 1) / maxdim)
        disptt(wpieces & " " & hpieces)
        ' tt is saved so every tile starts from the same value, whatever the previous pass left in
        ' it.
        Dim ltt As String = tt
        form15trans = True
        'ltt translate options
        For w = 0 To wpieces - 1
            For h = 0 To hpieces - 1

                tt = ltt

                ' Each window is clipped at the image edge. For 20000 by 9000, tile w=2, h=1 is
                ' "-srcwin 15360 7680 4640 1320".
                lcwpath = " -srcwin " & w * maxdim & " " & h * maxdim & " " & min(maxdim, width - w * maxdim) & " " & min(maxdim, height - h * maxdim) & " "

                inext = "tfw"
                ' Every tile is written to the same pdftmpw, with a world file (TFW=yes), so each
                ' pass overwrites the previous tile.
                args = lcwpath & gdal_config() & """ -of GTiff -co ""TFW=yes"" -co compress=lzw -co BIGTIFF=IF_SAFER """ & hugefile & """ """ & pdftmpw & """"
                disptt(prefgdal & args)
                disptt(cmdshell("""" & prefgdal & """", args))

                ' End terminates the whole application, not just this method.
                If Not File.Exists(pdftmpw) Then lmsgbox("No TIF file created from input by GDAL_TRANSLATE") : End

                fext = "tfw"
                ' The world file sits beside the tile with the extension swapped to .tfw; loadcal
                ' calibrates from it.
                hugefilewd = Replace(LCase(pdftmpw), Path.GetExtension(pdftmpw), ".tfw", 1, -1, CompareMethod.Text)
                disptt(hugefilewd)
                If Not File.Exists(hugefilewd) Then lmsgbox("No TFW file created from input by GDAL_TRANSLATE") : End

                loadcal(hugefilewd)
                If jpts = 0 Then batchmode = "" : prefvmread = v : Exit Sub

                calccal(False)

                ' find zooms and output
                If batchmode = "" Then
                    ' The top zoom comes from the cosine of the first point's latitude; at
                    ' latitude 60 calc_zoom receives 0.5. The bottom zoom is four levels lower.
                    mazmax = calc_zoom(Math.Cos(Math.Abs(lat(1)) * kdeg2rad))
                    mazmin = mazmax - 4
                    Dim mywork As String
                    mywork = Path.GetDirectoryName(hugefile) + "\" + Path.GetFileNameWithoutExtension(hugefile)
                    mapath = mywork + "_atlas"

                    If mobat = 1 Then batchmode = "-mm"
                    If mobat = 2 Then batchmode = "-mv"
                    If mobat = 3 Then batchmode = "-ma"
                    If mobat = 4 Then batchmode = "-mb" : mapath = mywork + "_atlas"
                    If mobat = 5 Then batchmode = "-my"
                    If mobat = 7 Then batchmode = "-mt" : mapath = mywork + ".sqlitedb"
                    If mobat = 10 Then batchmode = "-mg" : mapath = mywork + "_mgmaps"
                    If 14 = mobat Then batchmode = "-mi" : mapath = mywork + ".mbtiles"
                End If

                ' huge is True only while write_mobile_atlas runs, so that call can tell it is
                ' writing one tile of a split image.
                huge = True
                write_mobile_atlas()
                huge = False
            Next
        Next
        batchmode = ""
        ' For mobat 3 the temp tiles are deleted. An XML tile source naming mapath is written
        ' beside the input file, and a matching z/x/y template is added to the URL list.
        If mobat = 3 Then
            If System.IO.Directory.Exists(pdftemp) Then System.IO.Directory.Delete(pdftemp, True)
            Dim mf As String = Replace(hugefile, Path.GetExtension(hugefile), ".xml", 1, -1, CompareMethod.Text)
            disptt("Writing MOBAC Mapsource : " & mf)
            Dim ff As Integer = FreeFile()
            FileOpen(ff, mf, OpenMode.Output)
            xmlprint(ff, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            xmlprint(ff, "<localTileFiles>")
            xmlprint(ff, "<name>" & Path.GetFileNameWithoutExtension(hugefile) & "</name>")
            xmlprint(ff, vbTab + "<sourceFolder>" + mapath + "\</sourceFolder>")
            xmlprint(ff, "<backgroundColor>#000000</backgroundColor>")
            xmlprint(ff, "</localTileFiles>")
            FileClose(ff)
            If prefwjpg Then
                add_url(Path.GetFileNameWithoutExtension(hugefile) & "|" & mapath + "\{z}\{x}\{y}.jpg")
            Else
                add_url(Path.GetFileNameWithoutExtension(hugefile) & "|" & mapath + "\{z}\{x}\{y}.png")
            End If
        End If
        disptt("Done Huge map to Mobile Atlas")
        prefvmread = v
    End Sub

    ''' <summary>
    ''' Inserts url at index myturls and shifts entries from there up to nturl one place higher.
    ''' With nturl 5 and myturls 2, both become 6 and 3; old entries 3 to 5 move to 4 to 6, and url
    ''' goes into slot 3.
    ''' </summary>
    Private Sub add_url(ByVal url As String)
        ldisptt(url + "added")
        nturl += 1 : myturls += 1
        For i As Integer = nturl To myturls Step -1
            turl(i) = turl(i - 1)
        Next
        turl(myturls) = url
    End Sub

    Private Sub MapPropertiesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MapPropertiesToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        show_properties()
    End Sub

    ''' <summary>
    ''' Logs the image size, projection, datum and transform coefficients, plus grid parameters when
    ''' p2p.grid is positive. Grid type 1 adds a scale factor, and types 2 or 3 add two standard
    ''' latitudes. The corners come from xy2ll at (0,0) and (iwide,ihigh).
    ''' </summary>
    Private Sub show_properties()
        disptt("=========================================")
        disptt("Map image is " + iwide.ToString + " wide by " + ihigh.ToString + " high")
        disptt("Projection is " + Grid_description(p2p))
        disptt("Datum is " + datums(p2p.datum).name)
        disptt("Transformation matrix TF1, TF2, TF3, TF4, X0, Y0")
        disptt(p2p.tf1.ToString + ", " + p2p.tf2.ToString + ", " + p2p.tf3.ToString + ", " + p2p.tf4.ToString + ", " + p2p.x0.ToString + ", " + p2p.y0.ToString)
        If 0 < p2p.grid Then
            disptt(oziname(grids(p2p.grid).grt))
            disptt("Origin latitude/longitude " + grids(p2p.grid).grtolat.ToString + "/" + grids(p2p.grid).grtolon.ToString)
            disptt("False Easting/Northing (metres) " + grids(p2p.grid).grfe.ToString + "/" + grids(p2p.grid).grfn.ToString)
            If grids(p2p.grid).grt = 1 Then disptt("Scale factor on central meridian " + grids(p2p.grid).grsf.ToString)
            If grids(p2p.grid).grt = 2 Or grids(p2p.grid).grt = 3 Then
                disptt("Latitudes 1/2 " + grids(p2p.grid).grlat1.ToString + "/" + grids(p2p.grid).grlat2.ToString)
            End If
        End If
        xy2ll(0, 0, d1, d2, p2p)
        disptt("NorthWest " + d1.ToString + " / " + d2.ToString)
        xy2ll(iwide, ihigh, d1, d2, p2p)
        disptt("SouthEast " + d1.ToString + " / " + d2.ToString)
        disptt("=========================================")
    End Sub

    Private Sub WithMouseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WithMouseToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        disptt("---------- Crop Map")
        If debug Then ldisptt(form2mode & " crop ")
        crop_map()
    End Sub

    Private Sub ByPixelsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ByPixelsToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        disptt("---------- Crop Map")
        crop_pixels()
    End Sub

    Private Sub ByLatlongToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ByLatlongToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub

        disptt("---------- Crop Map")
        crop_nsew()
    End Sub

    Private Sub CropMapToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CropMapToolStripMenuItem.Click

    End Sub

    Private Sub RemoveReprojectionArtefactsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveReprojectionArtefactsToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        ' Only maps whose grid is 0, -3 or -8 and whose tf2 is zero are accepted as reprojected.
        If (p2p.grid <> 0 And p2p.grid <> -3 And p2p.grid <> -8) Or p2p.tf2 <> 0 Then lmsgbox("Only valid for reprojected maps") : Exit Sub
        disptt("---------- Crop Map")
        crop_reproj()
    End Sub

    Private Sub WriteJNXFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteJNXFileToolStripMenuItem.Click

    End Sub

    Private Sub FromWholeMapToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FromWholeMapToolStripMenuItem.Click
        If query_icons() Then Exit Sub
        disptt("---------- Write JNX")
        ' A 1-by-1 piece count and no crop export the whole map as a single JNX.
        jnxw = 1 : jnxh = 1 : jnxcrop = False
        putjnx()
    End Sub


    Private Sub CropWithLatitudeLongitudeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CropWithLatitudeLongitudeToolStripMenuItem.Click
        If query_icons() Then Exit Sub

        disptt("---------- Write JNX")
        ' Same single piece, but jnxcrop makes putjnx crop by latitude and longitude first.
        jnxw = 1 : jnxh = 1 : jnxcrop = True
        putjnx()
    End Sub

    Private Sub OpenMapSourceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If dont_load() Then Exit Sub
        open_map_source()
    End Sub

    Private Sub TrackManagerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackManagerToolStripMenuItem.Click
        Form29.ShowDialog()
    End Sub

    Private Sub WriteECWToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If dont_edit(True) Then Exit Sub

        If query_icons() Then Exit Sub
        disptt("---------- Write ECW")
        putecw()
    End Sub

    Private Sub PathawayConvertToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PathawayConvertToolStripMenuItem.Click
        ' A cancelled dialog leaves prefprc empty, and putprc then refuses to run.
        prefprc = getfile("Locate PWMapCVonvert", "pwmapconvert.exe", "Exe files (*.exe)|*.exe", prog_dir)
    End Sub

    Private Sub WRoitePathawayPRCToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WRoitePathawayPRCToolStripMenuItem.Click
        If dont_edit(True) Then Exit Sub
        If query_icons() Then Exit Sub
        disptt("---------- Write PRC")
        putprc()
    End Sub
    Private Sub DividedIntoPiecesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DividedIntoPiecesToolStripMenuItem.Click
        If query_icons() Then Exit Sub

        Form31.ShowDialog()
        If form31OK Then
            disptt("---------- Write JNX")
            ' jnxw and jnxh are not reset here; the piece counts come from what the dialog left
            ' set.
            jnxcrop = False

            putjnx()
        End If
    End Sub

    Private Sub ConvertESRICacheToMobileAtlasToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConvertESRICacheToMobileAtlasToolStripMenuItem.Click
        esri2mobat()
    End Sub
End Class
