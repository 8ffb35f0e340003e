' Saves the program's preferences to an ini file and handles several map menu commands: opening
' the viewer, choosing helper programs, loading overlays and ornaments, shifting the calibration
' and rescaling the loaded image. putini writes every setting as a Key=Value line to mapc2mapc.ini
' in the user's local application data folder and clears prefchange afterwards; the shift handler
' calls it at once so a new shift is kept. view_map, the shift handler and do_rescale all change
' the shared calibration state (p2ll, p2p, pix, piy, iwide, ihigh) and then set calchanged so
' later saves and redraws use the new values.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports FreeImageAPI
Imports System.Math
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports Ionic.Zip
Imports System.Data.SQLite
Imports System.Runtime.CompilerServices

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rewrites the whole ini file on each call rather than updating single keys, so any key it
    ''' does not print is gone from the file afterwards.
    ''' </summary>
    Private Sub putini()
        Dim fnum As Integer = 0
        Dim a, b, c, j As Integer
        ' Nothing is written when preftw is zero or when a batch run is active (batchmode not
        ' empty); the existing file is then left as it is.
        If preftw = 0 Then Exit Sub
        If batchmode <> "" Then Exit Sub

        ' keyoked is cleared when regok is false, so the "Rotated=True" line near the end is
        ' written only while regok is true.
        If regok = False Then keyoked = False
        Dim ppath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapc2mapc.ini"
        fnum = FreeFile()
        FileOpen(fnum, ppath, OpenMode.Output)
        PrintLine(fnum, "'Calibration conversion preferences file")

        If debug = True Then PrintLine(fnum, "Debug=" & "True")
        PrintLine(fnum, "Version=" & progver)
        PrintLine(fnum, "Warnoverwrite=" & prefwarnor.ToString)
        PrintLine(fnum, "WriteWGS84=" & prefwgs84.ToString)

        PrintLine(fnum, "stretchnotrotate=" & prefstretch.ToString)
        PrintLine(fnum, "ShowGrid=" & prefgrid.ToString)
        PrintLine(fnum, "ShorterGarminTileNames=" & prefshortt)

        PrintLine(fnum, "7zip=" & pref7z)
        PrintLine(fnum, "FWTools=" & preffwtools)
        PrintLine(fnum, "GDAL=" & prefgdal)
        PrintLine(fnum, "PRC=" & prefprc)
        PrintLine(fnum, "EXIF=" & prefexif)
        PrintLine(fnum, "7WR=" & pref7wr)
        PrintLine(fnum, "degreeformat=" & degf)

        ' Each datum match is written as matchdatum=first=second, and only when the two names
        ' differ ignoring case, so a match of a datum to itself is never stored.
        For a = 1 To nmd
            If LCase(md1(a)) <> LCase(md2(a)) Then PrintLine(fnum, "matchdatum=" & md1(a) & "=" & md2(a))
        Next

        PrintLine(fnum, "tilewidth=" & preftw)
        PrintLine(fnum, "tileheight=" & prefth)
        PrintLine(fnum, "GarminDrawOrder=" & prefgdo)
        PrintLine(fnum, "GarminJpegQuality=" & prefgjq)
        PrintLine(fnum, "GarminJpegSubSample=" & prefgjs)
        PrintLine(fnum, "AdvancedGarminMapping=" & prefagm.ToString)
        PrintLine(fnum, "KMZTransparency=" & preftrans)

        PrintLine(fnum, "PutTFW=" & prefwtfw.ToString)
        PrintLine(fnum, "PutCAL=" & prefwcal.ToString)
        PrintLine(fnum, "PutJPR=" & prefwjpr.ToString)
        PrintLine(fnum, "PutGMI=" & prefwgmi.ToString)
        PrintLine(fnum, "PutTXT=" & prefwtxt.ToString)
        PrintLine(fnum, "PutMCD=" & prefwmcd.ToString)
        PrintLine(fnum, "PutCSV=" & prefwcsv.ToString)
        PrintLine(fnum, "PutIMP=" & prefwimp.ToString)
        PrintLine(fnum, "PutKML=" & prefwkml.ToString)
        PrintLine(fnum, "PutJGW=" & prefwjgw.ToString)
        PrintLine(fnum, "PutCLB=" & prefwclb.ToString)
        PrintLine(fnum, "PutGEO=" & prefwgeo.ToString)
        ' PutTAB is written only when true, unlike the other Put flags, which are always written.
        If prefwtab = True Then PrintLine(fnum, "PutTAB=" & prefwtab.ToString)

        PrintLine(fnum, "KeepCache=" & prefkeepcache.ToString)
        PrintLine(fnum, "Save8bit=" & pref8bit.ToString)
        PrintLine(fnum, "Thumbnail=" & prefthumb.ToString)
        PrintLine(fnum, "JNXThumbnail=" & prefjnxthumb.ToString)
        PrintLine(fnum, "SaveafterEdit=" & prefeditsave.ToString)
        PrintLine(fnum, "KMZAsk=" & prefkmzask.ToString)
        PrintLine(fnum, "GarminNameCheck=" & prefgncheck.ToString)

        PrintLine(fnum, "ImageKML=" & prefkml)

        PrintLine(fnum, "TFZ=" & preftfz)
        PrintLine(fnum, "TFX=" & preftfx)
        PrintLine(fnum, "MOBAT=" & prefmobat)
        PrintLine(fnum, "KAPCOLS=" & prefkapcols)
        ' Numbers that may hold fractions go through lstr, while plain integer and string settings
        ' are joined directly.
        PrintLine(fnum, "JNXScale=" & lstr(prefjnxscale))
        PrintLine(fnum, "JNXLevel=" & prefjnxlevel)
        PrintLine(fnum, "JNXPID=" & lstr(prefjnxpid))

        PrintLine(fnum, "JNXCopy=" & prefjnxcopy)
        PrintLine(fnum, "JNXgtitle=" & prefjnxgtitle)
        PrintLine(fnum, "JNXmapname=" & prefjnxmapname)
        PrintLine(fnum, "JNXOutChoice=" & prefjnxout.ToString)
        PrintLine(fnum, "JNXask=" & prefjnxask.ToString)
        PrintLine(fnum, "JNXscaleask=" & prefjnxsask.ToString)
        PrintLine(fnum, "cropkap=" & prefcropkap.ToString)
        PrintLine(fnum, "cropmap=" & prefcropmap.ToString)
        PrintLine(fnum, "cropmpl=" & prefcropmpl.ToString)
        PrintLine(fnum, "cropmpx=" & prefcropmpx.ToString)
        PrintLine(fnum, "cropmpc=" & prefcropmpc.ToString)
        PrintLine(fnum, "VMRead=" & prefvmread.ToString)
        PrintLine(fnum, "WriteJpeg=" & prefwjpg.ToString)
        PrintLine(fnum, "Sharpen=" & prefsharp.ToString)
        PrintLine(fnum, "SRTM=" & prefsrtm)
        PrintLine(fnum, "POIImage=" & prefpoi)
        PrintLine(fnum, "VMTileSize=" & vmTilesize)
        PrintLine(fnum, "CalZone=" & prefcalzone)
        PrintLine(fnum, "Ext=" & prefext)
        ' The RegistrationKey line is written only when regok is true.
        If regok = True Then PrintLine(fnum, "RegistrationKey=" & regkey)
        PrintLine(fnum, "TileZoom=" & preftzl)
        PrintLine(fnum, "TileURL=" & prefturl)
        If lastsql <> "" Then PrintLine(fnum, "LastSQL=" & lastsql)
        PrintLine(fnum, "SearchCountry=" & prefcountry)
        PrintLine(fnum, "GeoNamesURL=" & prefgeonames)
        PrintLine(fnum, "UnitsFeet=" & prefuf)
        PrintLine(fnum, "Overlay=" & prefover)
        PrintLine(fnum, "DotsperMetre=" & prefdpm)
        PrintLine(fnum, "TileMargin=" & preftmargin)
        PrintLine(fnum, "SouthernHemisphere=" & prefhemis.ToString)
        PrintLine(fnum, "RMPProvider=" & prefrmpprov)
        PrintLine(fnum, "RMPGroup=" & prefrmpgroup)
        PrintLine(fnum, "RMPPNG=" & prefrmppng.ToString)
        PrintLine(fnum, "LastPlace=" & lastplace)
        PrintLine(fnum, "SaveDir=" & prefsavedir)
        PrintLine(fnum, "TempPath=" & temppath)

        If preft2p <> "" Then PrintLine(fnum, "T2PMapServer=" & preft2p)
        PrintLine(fnum, "TransColour=" & preftransrgb.rgbRed & "," & preftransrgb.rgbGreen & "," & preftransrgb.rgbBlue)
        PrintLine(fnum, "PrintDPI=" & prefprdpi)
        PrintLine(fnum, "PDFDPI=" & prefpdfdpi)
        PrintLine(fnum, "DefaultZoom=" & prefdz)
        ' ToBinary stores the DateTime as a 64-bit integer that keeps its Kind, so it must be read
        ' back with DateTime.FromBinary.
        PrintLine(fnum, "LastVersionCheck=" & lastvcheck.ToBinary)
        PrintLine(fnum, "CalcLikeOzi=" & preflikeozi.ToString)
        PrintLine(fnum, "MapTransparent=" & prefmaptrans.ToString)
        PrintLine(fnum, "FillOSM=" & preffillosm.ToString)
        PrintLine(fnum, "ImgSQL=" & prefimgsql.ToString)
        PrintLine(fnum, "NoOutputCrop=" & prefnocrop.ToString)
        PrintLine(fnum, "ExpertMode=" & expert.ToString)
        PrintLine(fnum, "ImgSwapXY=" & prefswapxy.ToString)
        PrintLine(fnum, "RubberSheeting=" & prefrubber.ToString)
        PrintLine(fnum, "LZWCompressTIF=" & preflzw.ToString)
        PrintLine(fnum, "Form45LocX=" & form45loc.X)
        PrintLine(fnum, "Form45LocY=" & form45loc.Y)

        PrintLine(fnum, "ZoomAdjust=" & lstr(prefzoomadj))

        ' KMLScale, Shiftx and Shifty are left out when they equal 1.0, 0.0 and 0.0, so a missing
        ' key means that value.
        If kmlscale <> 1.0# Then PrintLine(fnum, "KMLScale=" & lstr(kmlscale))
        If shiftx <> 0.0# Then PrintLine(fnum, "Shiftx=" & lstr(shiftx))
        If shifty <> 0.0# Then PrintLine(fnum, "Shifty=" & lstr(shifty))

        PrintLine(fnum, "BWPercent=" & lstr(bwpercent))
        PrintLine(fnum, "BatchNumber=" & batchno)

        KAPdata = ""
        ' kaps(0) to kaps(5) are each followed by "|", so six entries always give six separators,
        ' including a trailing one, e.g. "a|b|c|d|e|f|".
        For c = 0 To 5
            KAPdata = KAPdata & kaps(c) & "|"
        Next c
        PrintLine(fnum, "KAPdata=" & KAPdata)

        PrintLine(fnum, "KAPID=" & KAPid)
        PrintLine(fnum, "KAPUnderscore=" & prefkunder.ToString)

        PrintLine(fnum, "TransMargin=" & form15trans.ToString)
        PrintLine(fnum, "PolyKAP=" & polykap.ToString)

        ' From here on, most flags are written only in one state (UcaseKAP only when false, the
        ' others mostly only when true), so an absent key means the opposite state.
        If prefkapucase = False Then PrintLine(fnum, "UcaseKAP=False")
        If prefkappal = True Then PrintLine(fnum, "KAPPalette=True")

        If prefkillcollar = True Then PrintLine(fnum, "RemoveCollar=True")
        If prefsrtmimg = True Then PrintLine(fnum, "SRTMImg=True")
        If prefzoff = True Then PrintLine(fnum, "Zoff=True")

        If oversize = True Then PrintLine(fnum, "OverSize=True")
        If prefdither = True Then PrintLine(fnum, "Dither=True")

        If keyoked = True Then PrintLine(fnum, "Rotated=True")
        If preftile = True Then PrintLine(fnum, "TileforOSM=True")
        If prefesritrans = True Then PrintLine(fnum, "ESRITransparent=True")
        If prefgoogleroad = True Then PrintLine(fnum, "GoogleRoadMap=True")
        If prefrefit = False Then PrintLine(fnum, "ResizeRefit=False")

        ' A lastdatum of -1 means no datum is stored; the name is read from datums(lastdatum + 1),
        ' one place past the stored index.
        If lastdatum <> -1 Then
            PrintLine(fnum, "LastDatum=" & lastdatum)
            PrintLine(fnum, "LastDatumName=" & datums(lastdatum + 1).name)
        End If
        PrintLine(fnum, "MapProvider=" & mapprovider)

        If prefdmult <> 0.0# Then PrintLine(fnum, "AutoDark=" & lstr(prefdmult))
        ' The key is written together with mapsupp, separated by a colon, as
        ' GoogleApiKey=mapsupp:key.
        If googleapikey <> "" Then PrintLine(fnum, "GoogleApiKey=" & mapsupp & ":" & googleapikey)
        If layersoff <> "" Then PrintLine(fnum, "PDFLayersOff=" & layersoff)
        If prefdateline = True Then PrintLine(fnum, "IgnoreDateLine=True")
        If dpioverride = True Then PrintLine(fnum, "DPIOverride=True")
        If dpix = True Then PrintLine(fnum, "DPIX=True")
        If printgrid = False Then PrintLine(fnum, "PrintGrid=False")
        If subrescale = True Then PrintLine(fnum, "SubMenuRescale=True")
        If daydskngt = True Then PrintLine(fnum, "DAYDSKNGT=True")
        If prefbilinear = True Then PrintLine(fnum, "Bilinear=True")

        If idrive <> "" Then PrintLine(fnum, "iDrive=" & idrive)
        If kmzrepro = False Then PrintLine(fnum, "KMZReproject=False")

        If prefskiperr = True Then PrintLine(fnum, "SkipBatchErrors=True")

        ' MyURL and GeoPlace may each appear many times, once per entry from index 1 up to myturls
        ' and ngp.
        For j = 1 To myturls
            PrintLine(fnum, "MyURL=" & turl(j))
        Next j
        For j = 1 To ngp
            PrintLine(fnum, "GeoPlace=" & geoplaces(j))
        Next j
        ' The five folders are joined by semicolons in a fixed order: map, program, track, other
        ' and photo.
        PrintLine(fnum, "Dirs=" & map_dir & ";" & prog_dir & ";" & track_dir & ";" & oth_dir & ";" & ph_dir)
        ' User datums run from ud to nd; each line holds the name and the values da, df, dx, dy
        ' and dz, separated by semicolons.
        For j = ud To nd
            PrintLine(fnum, "UserDatum=" & datums(j).name & ";" & lstr(datums(j).da) & ";" & lstr(datums(j).df) & ";" & lstr(datums(j).dx) & ";" & lstr(datums(j).dy) & ";" & lstr(datums(j).dz))
        Next j
        FileClose(fnum)
        ' prefchange is cleared only after the file is closed, so a failure while writing leaves
        ' it set.
        prefchange = False
    End Sub

    Private Sub ViewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewToolStripMenuItem.Click
        view_map()
    End Sub

    ''' <summary>
    ''' Shows the viewer dialog and, if control points were moved there, recalculates the
    ''' calibration.
    ''' </summary>
    Private Sub view_map()
        Dim dt As String
        ' When mapsource is 1 the viewer opens without checking for a loaded image and no
        ' recalculation follows.
        If mapsource = 1 Then
            form2mode = 1
            form2.ShowDialog()
            Exit Sub
        End If
        If fidib.IsNull Then
            MsgBox("No map loaded")
            Exit Sub
        End If
10:
        ' nudged is reset before each display so that only moves made during this viewing lead to
        ' a recalculation.
        nudged = False
        form2mode = 1
        form2.ShowDialog()
        ' form2exit = 1 asks for a sub-map: load_place("coords") runs and the viewer opens again,
        ' which can repeat any number of times.
        If form2exit = 1 Then
            ' sub map view requested
            load_place("coords")
            GoTo 10
        End If
        If nudged = False Then Exit Sub
        calchanged = True
        ' Fewer than two points cannot define a calibration, so a message is shown and the method
        ' returns without recalculating.
        If jpts < 2 Then
            dt = "Insufficient points to proceed"
            disptt(dt)
        End If
        If jpts < 2 Then Exit Sub
        dt = "Recalculating..........................."
        disptt(dt)
        ' inext is set to "zzz" right before calccal(False) rebuilds the calibration from the
        ' moved points.
        inext = "zzz"
        calccal(False)

    End Sub

    Private Sub ZipToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZipToolStripMenuItem.Click
        ' The chosen path is kept in pref7z and saved by putini under the 7zip key; the next two
        ' handlers do the same for GDAL and 7WR.
        pref7z = getfile("Locate 7-zip", "7z.exe", "Exe files (*.exe)|*.exe", prog_dir)
    End Sub

    Private Sub GDALTranslateToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GDALTranslateToolStripMenuItem.Click
        prefgdal = getfile("Locate GDAL_Translate", "gdal_translate.exe", "Exe files (*.exe)|*.exe", prog_dir)
    End Sub

    Private Sub NavikeyConvertToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NavikeyConvertToolStripMenuItem.Click
        pref7wr = getfile("Locate Navikey 7 Ways Convertor", "7WaysConvC.exe", "Exe files (*.exe)|*.exe", prog_dir)
    End Sub

    Private Sub RescaleMapToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RescaleMapToolStripMenuItem.Click
        do_rescale()
    End Sub

    Private Sub WarpMapToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WarpMapToolStripMenuItem.Click
        do_warp()
    End Sub

    Private Sub LoadTrackOverlayToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadTrackOverlayToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        disptt("---------- Load Track/Waypoints Overlay")
        load_track()
    End Sub

    Private Sub CreateWaypointsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CreateWaypointsToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        disptt("---------- Create Waypoint Icons")
        ' ttype 6 collects the GPX waypoints as icons shown on the viewer (Form10 offers it first).
        ttype = 6
        ' load_track reads ttype, so it must be set before the call; ngw then holds the number of
        ' icons collected.
        load_track()
        disptt(ngw & " waypoint icons")
    End Sub

    Private Sub DarkenlightenImageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DarkenlightenImageToolStripMenuItem.Click
        do_darken()
    End Sub

    Private Sub LoadOrnamentsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadOrnamentsToolStripMenuItem.Click
        Dim ofile As String
        If dont_edit(False) Then Exit Sub
        ofile = getfile("Load Ornaments", "", "Ornament files (*.plo)|*.plo|All files (*.*)|*.*", oth_dir)
        ' An empty return from getfile means the dialog was cancelled, so nothing is loaded.
        If ofile = "" Then Exit Sub
        disptt("---------- Load Ornaments")
        load_ornaments(ofile)
        ' mapchanged marks the image as changed because of the ornaments just added.
        mapchanged = True
    End Sub

    Private Sub ShiftMapCalibrationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShiftMapCalibrationToolStripMenuItem.Click
        Dim sx, sy As Single
        If dont_edit(False) Then Exit Sub
        ' Only the change from the shift already held is applied to this map; calccal applies the
        ' whole shift to maps loaded later.
        sx = shiftx : sy = shifty
        Form46.ShowDialog()
        If Not form46ok Then Exit Sub
        ' Returns when the dialog was accepted but neither value changed, e.g. if the old shift
        ' was 10 east and the new one is 25 east, only 15 is applied.
        If shiftx = sx And shifty = sy Then Exit Sub
        Form46.doshift(shiftx - sx, shifty - sy)
        ' After the shift, the corner values and icon positions are recalculated from the moved
        ' calibration.
        recalc_corners()
        icons_xy()
        calchanged = True
        ' Saved at once; Shiftx and Shifty are written only when they are not zero.
        putini()
        disptt("Calibration shifted " & lstr(shiftx - sx) & " metres east " & lstr(shifty - sy) & " metres north")
    End Sub

    ''' <summary>
    ''' Resizes the loaded image by a percentage and scales the calibration to match, so points keep
    ''' the same ground positions.
    ''' </summary>
    Private Sub do_rescale()
        ' allows the loaded map to be resized
        Dim b As Integer
        If dont_edit(False) = True Then Exit Sub
        Form6.ShowDialog()
        ' A value of 0 from Form6 means no rescale is to be done, and nothing has been changed
        ' yet.
        If rspercent = 0.0# Then Exit Sub
        Dim newi As Short
        Dim dt As String = "---------- Rescale"
        disptt(dt)
        ' The undo copy is taken before any calibration value or the image is changed.
        save_undo("Undo rescale")
        ' CShort rounds the percentage to a whole number, e.g. 50.4 becomes 50, so the scale is
        ' always a multiple of 0.01.
        newi = CShort(rspercent)
        dt = "Doing rescale"
        disptt(dt)
        Dim scale As Single
        s_jscale = 0.0#
        ' The cached view image is freed because its size no longer matches the rescaled map.
        If Not vcdib.IsNull Then freeimage_unload(vcdib)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' e.g. 50 gives a scale of 0.5; dividing the transform coefficients by 0.5 doubles them,
        ' because each new pixel covers twice the ground distance of an old one.
        scale = newi / 100
        p2ll.tf1 = p2ll.tf1 / scale
        p2ll.tf2 = p2ll.tf2 / scale
        p2ll.tf3 = p2ll.tf3 / scale
        p2ll.tf4 = p2ll.tf4 / scale
        p2p.tf1 = p2p.tf1 / scale
        p2p.tf2 = p2p.tf2 / scale
        p2p.tf3 = p2p.tf3 / scale
        p2p.tf4 = p2p.tf4 / scale
        d3 = d3 / scale
        ' All 40 control point slots are scaled and rounded with CInt, which rounds halves to the
        ' nearest even number, so positions may move by up to half a pixel.
        For b = 1 To 40
            pix(b) = CInt(pix(b) * scale)
            piy(b) = CInt(piy(b) * scale)
        Next b
        ' The new size is computed from the old iwide and ihigh, so those are updated only after
        ' rescale24 returns.
        fidib = rescale24(fidib, CInt(iwide * scale), CInt(ihigh * scale), True)
        iwide = CInt(iwide * scale)
        ihigh = CInt(ihigh * scale)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        icons_xy()
        dt = "Done rescale"
        disptt(dt)
        mapchanged = True
        calchanged = True
        ' With prefeditsave set, the calibration files are rewritten at once for the new image
        ' size.
        If prefeditsave = True Then write_cals()
    End Sub

End Class
