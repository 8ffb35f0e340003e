Option Compare Text

Imports System.IO
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ' The mobat of the tile store that each sq*module holds open while write_mobile_atlas writes
    ' it; mergemm reads the tile being merged back from that store.
    Private Const sqlrmaps As Integer = 7       ' sqlmodule, RMaps sqlitedb
    Private Const sqlbmaps As Integer = 14      ' sqbmodule, mbtiles
    Private Const sqlmbtiles As Integer = 15    ' sqtmodule
    Private Const sqlnavitiles As Integer = 16  ' sqnmodule
    Private Const sqlosmand As Integer = 17     ' sqomodule, OsmAnd sqlite

#Region "Edits and undo"

    ''' <summary>
    ''' Keeps the map as it is before an edit: the bitmap itself (the edit goes on in a new one),
    ''' the calibration, the points and the icon count. The Undo item then shows umess.
    ''' </summary>
    Private Sub save_undo(ByVal umess As String)
        lose_undo()
        ' A virtual-memory map cannot be kept beside its edit.
        If fidib <> VMImage.FIDIBVM Then undodib = fidib
        undop2p = p2p
        unll = p2ll
        unj = jpts
        und3 = d3
        uwide = iwide
        uhigh = ihigh
        undati = indati
        unngw = ngw
        Array.Copy(lat, unlat, Math.Min(lat.Length, unlat.Length))
        Array.Copy(lon, unlon, Math.Min(lon.Length, unlon.Length))
        Array.Copy(plat, unplat, Math.Min(plat.Length, unplat.Length))
        Array.Copy(plon, unplon, Math.Min(plon.Length, unplon.Length))
        Array.Copy(pix, unpix, Math.Min(pix.Length, unpix.Length))
        Array.Copy(piy, unpiy, Math.Min(piy.Length, unpiy.Length))
        undowhat = 1
        undomess = umess
        UndoToolStripMenuItem.Text = umess
        UndoToolStripMenuItem.Enabled = True
    End Sub

    ''' <summary>
    ''' Drops what save_undo kept. The kept bitmap is freed unless it is the map now shown or the
    ''' virtual-memory map.
    ''' </summary>
    Private Sub lose_undo()
        If Not undodib.IsNull Then
            If undodib <> fidib And undodib <> VMImage.FIDIBVM Then
                freeimage_unload(undodib)
            End If
            undodib.SetNull()
        End If
        undowhat = 0
        undomess = ""
        UndoToolStripMenuItem.Enabled = False
    End Sub

    ''' <summary>
    ''' Places the waypoint icons on the map again after its calibration changed.
    ''' </summary>
    Private Sub icons_xy()
        Dim i As Integer
        Dim ks, kf As Single
        For i = 1 To ngw
            ll2xy(gwlat(i), gwlon(i), ks, kf, p2p)
            gwx(i) = ks
            gwy(i) = kf
        Next
    End Sub

    ''' <summary>
    ''' Before a writer: waypoint icons shown only on the viewer are not part of the map. True
    ''' when the user stops the writer.
    ''' </summary>
    Private Function query_icons() As Boolean
        If ngw = 0 Or batchmode <> "" Then Return False
        Return MsgBox(ngw & " waypoint icons are shown on the viewer only and will not be written" & vbCrLf &
            "(Edit > Fix Icons puts them on the map) - OK to continue without them or Cancel", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel
    End Function

    ''' <summary>
    ''' Finds the uniform margin (collar) round the map, scanning in from each edge while a whole
    ''' column or row has the colour of that edge's corner. Sets crx1, cry1 and crx2, cry2 (right
    ''' and bottom exclusive). A .m map takes its four corner points from it; with docrop the
    ''' collar is cropped off.
    ''' </summary>
    Friend Sub kill_collar(ByVal docrop As Boolean)
        Dim cc As RGBQUAD
        crx1 = 0 : cry1 = 0 : crx2 = iwide : cry2 = ihigh
        If fidib.IsNull Or iwide < 3 Or ihigh < 3 Then Exit Sub
        Cursor.Current = Cursors.WaitCursor
        collar_colour(0, 0, cc)
        Do While crx2 - crx1 > 2 AndAlso collar_line(crx1, cry1, crx1, cry2 - 1, cc)
            crx1 = crx1 + 1
        Loop
        collar_colour(iwide - 1, ihigh - 1, cc)
        Do While crx2 - crx1 > 2 AndAlso collar_line(crx2 - 1, cry1, crx2 - 1, cry2 - 1, cc)
            crx2 = crx2 - 1
        Loop
        collar_colour(0, 0, cc)
        Do While cry2 - cry1 > 2 AndAlso collar_line(crx1, cry1, crx2 - 1, cry1, cc)
            cry1 = cry1 + 1
        Loop
        collar_colour(iwide - 1, ihigh - 1, cc)
        Do While cry2 - cry1 > 2 AndAlso collar_line(crx1, cry2 - 1, crx2 - 1, cry2 - 1, cc)
            cry2 = cry2 - 1
        Loop
        Cursor.Current = Cursors.Default
        ldisptt("Collar " & crx1 & "," & cry1 & " " & crx2 & "," & cry2)

        ' Only while a .m map is loading (loadcal has cleared p2p and calccal has not yet run)
        ' do its points wait for pixels: getm gives NW, SE, NE, SW in points 1 to 4, and the map
        ' frame is the first and last pixel inside the collar.
        If fext = "m" And p2p.tf1 = 0 And p2p.tf4 = 0 Then
            pix(1) = crx1 : piy(1) = cry1
            pix(2) = crx2 - 1 : piy(2) = cry2 - 1
            pix(3) = crx2 - 1 : piy(3) = cry1
            pix(4) = crx1 : piy(4) = cry2 - 1
        End If

        If docrop And (crx1 > 0 Or cry1 > 0 Or crx2 < iwide Or cry2 < ihigh) Then
            disptt("Removing collar")
            cropstate = 1
            do_crop()
        End If
    End Sub

    ''' <summary>
    ''' Colour of image pixel x, y (y counted from the top).
    ''' </summary>
    Private Sub collar_colour(ByVal x As Integer, ByVal y As Integer, ByRef cc As RGBQUAD)
        pixel_colour(fidib, x, ihigh - 1 - y, cc)
    End Sub

    ''' <summary>
    ''' True when the column or row from x1, y1 to x2, y2 (y from the top) has the colour cc, within
    ''' a small tolerance. Up to 1 pixel in 32 may differ, so the red marks of an unregistered copy
    ''' do not end the collar.
    ''' </summary>
    Private Function collar_line(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal cc As RGBQUAD) As Boolean
        Const tol As Integer = 24
        Dim x, y, nodd, maxodd As Integer
        Dim pc As RGBQUAD
        maxodd = ((x2 - x1 + 1) * (y2 - y1 + 1)) \ 32
        nodd = 0
        For x = x1 To x2
            For y = y1 To y2
                collar_colour(x, y, pc)
                If Math.Abs(CInt(pc.rgbRed) - cc.rgbRed) > tol Or Math.Abs(CInt(pc.rgbGreen) - cc.rgbGreen) > tol Or Math.Abs(CInt(pc.rgbBlue) - cc.rgbBlue) > tol Then
                    nodd = nodd + 1
                    If nodd > maxodd Then Return False
                End If
            Next y
        Next x
        Return True
    End Function

    ''' <summary>
    ''' AutoDark preference on load.
    ''' </summary>
    Private Sub autodarken()
        If fidib.IsNull Then Exit Sub
        disptt("Auto darken " & dmult)
        darken(fidib, dmult)
    End Sub

    ''' <summary>
    ''' Edit › Darken/lighten: factor from Form16, then the whole map through darken. The map is
    ''' changed in a 24-bit copy, so Undo keeps the original.
    ''' </summary>
    Private Sub do_darken()
        Dim nbl As FIBITMAP
        If dont_edit(False) Then Exit Sub
        Form16.ShowDialog()
        If Not form16OK Then Exit Sub
        disptt("---------- Darken/lighten " & dmult)
        save_undo("Undo darken")
        If fidib <> VMImage.FIDIBVM Then
            If FreeImage.GetColorsUsed(fidib) <> 0 Then
                nbl = FreeImage.ConvertTo24Bits(fidib)
            Else
                nbl = FreeImage.Copy(fidib, 0, 0, iwide, ihigh)
            End If
            If nbl.IsNull Then
                lmsgbox("Unable to allocate memory to darken map")
                lose_undo()
                Exit Sub
            End If
            fidib = nbl
        End If
        If Not vcdib.IsNull Then freeimage_unload(vcdib)
        s_jscale = 0
        darken(fidib, dmult)
        mapchanged = True
        disptt("Done darken")
        If prefeditsave Then write_cals()
    End Sub

    ''' <summary>
    ''' Edit › Warp: the target grid is chosen with Form3 (Form12 for another grid) and the map is
    ''' warped onto it with warp_map.
    ''' </summary>
    Private Sub do_warp()
        Dim sdati, slastdatum As Integer
        Dim sdatn As String
        If dont_edit(False) Then Exit Sub
        ' Form3 picks the target's datum into indati, which stays the input map's datum here.
        sdati = indati : sdatn = indatn : slastdatum = lastdatum
        form3mode = 2
        Do
            Form3.ShowDialog()
            If caltype = 4 Then Form12.ShowDialog()
        Loop Until Not (caltype = 4 And Not form12OK)
        mb.Initialize()
        If caltype = 1 Then
            mb.grid = 0    ' WGS 84 lat/long, as -wll
            finddatum("WGS 84", mb.datum)
        ElseIf caltype = 2 Then
            mb.grid = -2   ' UTM, zone from the map in warp_calc
            mb.datum = indati
        ElseIf caltype = 3 Then
            mb.grid = -1
            mb.datum = indati
        ElseIf caltype = 5 Then
            mb.grid = -5
            mb.datum = indati
        ElseIf caltype = 4 Then
            mb.grid = grno
            finddatum(grids(grno).grdatum.name, mb.datum)
        End If
        indati = sdati : indatn = sdatn : lastdatum = slastdatum
        If caltype = 0 Then Exit Sub
        caltype = 0
        disptt("---------- Warp map")
        ma = p2p
        save_undo("Undo warp")
        warp_map()
    End Sub

    ''' <summary>
    ''' On entering the Edit menu: the items that need a map are enabled only with one loaded,
    ''' Undo only when something is kept, and the items that work on an in-memory bitmap only are
    ''' off for a virtual-memory map.
    ''' </summary>
    Private Sub editvm()
        Dim mapin, vm As Boolean
        mapin = Not fidib.IsNull And mapsource = 0
        vm = fidib = VMImage.FIDIBVM
        RescaleMapToolStripMenuItem.Enabled = mapin
        CropMapToolStripMenuItem.Enabled = mapin
        FitCoordinatesToolStripMenuItem.Enabled = mapin
        WarpMapToolStripMenuItem.Enabled = mapin
        LoadTrackOverlayToolStripMenuItem.Enabled = mapin
        DarkenlightenImageToolStripMenuItem.Enabled = mapin
        SharpenMapToolStripMenuItem.Enabled = mapin
        RecalibrateMapToolStripMenuItem.Enabled = mapin
        LOadSRTMContoursToolStripMenuItem.Enabled = mapin
        SaveIconPositionsToolStripMenuItem.Enabled = mapin
        CreateWaypointsToolStripMenuItem.Enabled = mapin
        DrawGridLinesToolStripMenuItem.Enabled = mapin
        LoadOrnamentsToolStripMenuItem.Enabled = mapin
        ShiftMapCalibrationToolStripMenuItem.Enabled = mapin
        ShowDatumShiftsToolStripMenuItem.Enabled = mapin
        ' These paste into the bitmap directly.
        FixIconsToolStripMenuItem.Enabled = mapin And Not vm
        AddGridCoordinatesToolStripMenuItem.Enabled = mapin And Not vm
        UndoToolStripMenuItem.Enabled = mapin And undowhat <> 0 And Not undodib.IsNull
    End Sub

#End Region

#Region "JNX helpers"

    ''' <summary>
    ''' JNX level scale for a map of mpp metres per pixel.
    ''' </summary>
    Private Function set_scaleW(ByVal mpp As Double) As Integer
        Return CInt(prefjnxscale * mpp)
    End Function

    ''' <summary>
    ''' A new GUID for the JNX map description.
    ''' </summary>
    Private Function random_guid() As String
        Return System.Guid.NewGuid().ToString().ToUpper()
    End Function

    ''' <summary>
    ''' CRC32 of file cpath as its four bytes, least significant first, one character each, for
    ''' FilePut into the JNX header.
    ''' </summary>
    Private Function docrc(ByVal cpath As String) As String
        Dim crc As New CRC32
        Dim cs As Integer
        Dim s As String = ""
        Dim i As Integer
        Using fs As Stream = New FileStream(cpath, FileMode.Open, FileAccess.Read)
            cs = crc.GetCrc32(fs)
        End Using
        For i = 0 To 3
            s = s & Chr((cs >> (8 * i)) And &HFF)
        Next
        Return s
    End Function

#End Region

End Class
