Option Compare Text
Option Strict Off

Imports System.IO

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

#Region "Load image for calibration"

    ''' <summary>
    ''' File › Load image for calibration › With bounds from a GPX: the image's corners take the
    ''' bounds of the tracks and routes held by the track manager (a GPX is loaded when none are
    ''' held), in the corner order calibrate_fourpoints uses.
    ''' </summary>
    Private Sub WithBoundsFromAGPXToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WithBoundsFromAGPXToolStripMenuItem.Click
        Dim minlat, minlon, maxlat, maxlon As Double
        Dim i As Integer
        If dont_load() Then Exit Sub
        load_image()
        If ipath = "" Then Exit Sub
        If tln = 0 Then Form29.load_track_table(False)
        If tln = 0 Then Exit Sub
        Form29.trackarea(minlat, minlon, maxlat, maxlon)
        ' trackarea leaves its sentinels when no track has points.
        If maxlat <= minlat Or maxlon <= minlon Then
            disptt("No area in the track points")
            Exit Sub
        End If
        disptt("---------- Calibrate with bounds from GPX")
        mapsource = 0
        p2ll.Initialize()
        p2p.Initialize()
        inproj = ""
        indatn = "WGS 84"
        finddatum(indatn, indati)
        ' NW, NE, SE, SW as calibrate_fourpoints sets them.
        pix(1) = 0 : piy(1) = 0 : lat(1) = maxlat : lon(1) = minlon
        pix(2) = iwide - 1 : piy(2) = 0 : lat(2) = maxlat : lon(2) = maxlon
        pix(3) = iwide - 1 : piy(3) = ihigh - 1 : lat(3) = minlat : lon(3) = maxlon
        pix(4) = 0 : piy(4) = ihigh - 1 : lat(4) = minlat : lon(4) = minlon
        For i = 1 To 4
            plat(i) = lat(i)
            plon(i) = lon(i)
            lld(i) = "WGS 84"
            lln(i) = indati
        Next
        jpts = 4
        calccal(True)
        sprefwarnor = prefwarnor
        prefwarnor = True
        putmap("")
        prefwarnor = sprefwarnor
        calchanged = True
    End Sub

#End Region

#Region "Edit"

    ''' <summary>
    ''' A palette map (or one of 16 bits a sample) is widened to 24 bits before drawing on it. The
    ''' old bitmap is kept when Undo holds it.
    ''' </summary>
    Private Function map24() As Boolean
        Dim nb As FIBITMAP
        If fidib = VMImage.FIDIBVM Then Return True
        If FreeImage.GetColorsUsed(fidib) = 0 And (FreeImage.GetBPP(fidib) = 24 Or FreeImage.GetBPP(fidib) = 32) Then Return True
        nb = FreeImage.ConvertTo24Bits(fidib)
        If nb.IsNull Then
            lmsgbox("Unable to convert map to 24 bits")
            Return False
        End If
        If fidib <> undodib Then freeimage_unload(fidib)
        fidib = nb
        Return True
    End Function

    Private Sub SharpenMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SharpenMapToolStripMenuItem.Click
        Dim nbl As FIBITMAP
        If dont_edit(False) Then Exit Sub
        disptt("---------- Sharpen map")
        save_undo("Undo sharpen")
        ' As batch -sh: a palette map goes to 24 bits. The sharpening works in a copy, so Undo
        ' keeps the original.
        If fidib <> VMImage.FIDIBVM Then
            If FreeImage.GetColorsUsed(fidib) <> 0 Then
                nbl = FreeImage.ConvertTo24Bits(fidib)
            Else
                nbl = FreeImage.Copy(fidib, 0, 0, iwide, ihigh)
            End If
            If nbl.IsNull Then
                lmsgbox("Unable to allocate memory to sharpen map")
                lose_undo()
                Exit Sub
            End If
            fidib = nbl
        End If
        If Not vcdib.IsNull Then freeimage_unload(vcdib)
        s_jscale = 0
        Cursor.Current = Cursors.WaitCursor
        unsharp(fidib, 0.6, True)
        Cursor.Current = Cursors.Default
        mapchanged = True
        disptt("Done sharpen")
        If prefeditsave Then write_cals()
    End Sub

    ''' <summary>
    ''' Edit › Undo: puts back the map, calibration and points that save_undo kept. Icons added
    ''' since are dropped; icons dropped since cannot come back.
    ''' </summary>
    Private Sub UndoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UndoToolStripMenuItem.Click
        Dim i As Integer
        If undowhat = 0 Or undodib.IsNull Then
            MsgBox("Nothing to undo")
            Exit Sub
        End If
        disptt("---------- " & undomess)
        If Not fidib.IsNull And fidib <> undodib And fidib <> VMImage.FIDIBVM Then freeimage_unload(fidib)
        fidib = undodib
        undodib.SetNull()
        If Not vcdib.IsNull Then freeimage_unload(vcdib)
        s_jscale = 0
        p2p = undop2p
        p2ll = unll
        jpts = unj
        d3 = und3
        iwide = uwide
        ihigh = uhigh
        indati = undati
        Array.Copy(unlat, lat, Math.Min(lat.Length, unlat.Length))
        Array.Copy(unlon, lon, Math.Min(lon.Length, unlon.Length))
        Array.Copy(unplat, plat, Math.Min(plat.Length, unplat.Length))
        Array.Copy(unplon, plon, Math.Min(plon.Length, unplon.Length))
        Array.Copy(unpix, pix, Math.Min(pix.Length, unpix.Length))
        Array.Copy(unpiy, piy, Math.Min(piy.Length, unpiy.Length))
        If unngw <= ngw Then
            For i = unngw + 1 To ngw
                freeimage_unload(gwdib(i))
            Next
            ngw = unngw
        End If
        icons_xy()
        ' undodib is already handed back, so lose_undo only clears the state and disables Undo.
        lose_undo()
        UndoToolStripMenuItem.Text = "Undo ...."
        mapchanged = True
        calchanged = True
        disptt("Map is " & iwide & " wide by " & ihigh & " high")
    End Sub

    ''' <summary>
    ''' Edit › Fit coordinates: the calibration is refitted through all its points with the
    ''' quadratic fit (Grid_LLQuad) in place of the linear one, so it follows a map that is not
    ''' flat. calccal clears fittedcoord with the icons.
    ''' </summary>
    Private Sub FitCoordinatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FitCoordinatesToolStripMenuItem.Click
        Dim oldp2p As world
        If dont_edit(False) Then Exit Sub
        If jpts < 6 Then
            MsgBox("At least 6 calibration points are needed to fit coordinates")
            Exit Sub
        End If
        disptt("---------- Fit coordinates")
        oldp2p = p2p
        p2p.Initialize()
        p2p.grid = Grid_LLQuad
        p2p.datum = wgs84
        ' calccal has put lat and lon on WGS 84.
        If Not fit(lat, lon, pix, piy, p2p, "Q", jpts) Then
            p2p = oldp2p
            lmsgbox("Unable to fit coordinates")
            Exit Sub
        End If
        p2p.wide = iwide : p2p.high = ihigh : p2p.diag = oldp2p.diag : p2p.gdiag = oldp2p.gdiag
        fittedcoord = True
        icons_xy()
        calchanged = True
        disptt("Coordinates fitted to " & jpts & " points")
        If prefeditsave Then write_cals()
    End Sub

    ''' <summary>
    ''' Edit › Fix Icons: draws the waypoint icons, the lines joining them and their leaders onto
    ''' the map as form2's doicons draws them on screen, then drops them from the viewer.
    ''' </summary>
    Private Sub FixIconsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FixIconsToolStripMenuItem.Click
        Dim i As Integer
        Dim x1, y1, x2, y2 As Single
        Dim savcol, ucol, orange As RGBQUAD
        Dim sthresh As Integer
        Dim sdash As Byte
        If dont_edit(True) Then Exit Sub
        If ngw = 0 Then
            MsgBox("No waypoint icons to fix")
            Exit Sub
        End If
        If Not map24() Then Exit Sub
        disptt("---------- Fix Icons")
        orange.rgbRed = 255 : orange.rgbGreen = 0 : orange.rgbBlue = 0 : orange.rgbReserved = 255
        ucol = tcolour : sthresh = tthresh : sdash = dash
        tthresh = 0
        icons_xy()
        For i = 1 To ngw
            dash = 16
            ' The leader takes the icon's colour; the lines joining the icons are orange.
            If Not ticon Then pixel_colour(gwdib(i), FreeImage.GetWidth(gwdib(i)) / 2, 2, tcolour)
            savcol = tcolour
            tcolour = orange
            If i < ngw Then
                x1 = gwx(i) : y1 = gwy(i) : x2 = gwx(i + 1) : y2 = gwy(i + 1)
                drawline(fidib, ihigh, x1, y1, x2, y2, 2, 0)
            End If
            tcolour = savcol
            If gwxoff(i) <> 0 Or gwyoff(i) <> 0 Then
                x1 = gwx(i) : y1 = gwy(i) : x2 = gwx(i) + gwxoff(i) : y2 = gwy(i) + gwyoff(i)
                drawline(fidib, ihigh, x1, y1, x2, y2, 2, 0)
            End If
            iconmark(fidib, ihigh, gwx(i) + gwxoff(i), gwy(i) + gwyoff(i), gwdib(i), False)
        Next
        tcolour = ucol : tthresh = sthresh : dash = sdash
        For i = 1 To ngw
            freeimage_unload(gwdib(i))
        Next
        disptt(ngw & " icons fixed on the map")
        ngw = 0
        If Not vcdib.IsNull Then freeimage_unload(vcdib)
        s_jscale = 0
        mapchanged = True
    End Sub

    ''' <summary>
    ''' Edit › Save Icon positions: the waypoint icons go to a GPX in their order, each with its
    ''' offset as the comment [stalk=dx^dy] that load_track reads back.
    ''' </summary>
    Private Sub SaveIconPositionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveIconPositionsToolStripMenuItem.Click
        Dim gfile As String
        Dim ff, i As Integer
        If ngw = 0 Then
            MsgBox("No waypoint icons to save")
            Exit Sub
        End If
        gfile = putfile("Save Icon positions", fname & "_icons.gpx", "GPX files (*.gpx)|*.gpx")
        If gfile = "" Then Exit Sub
        ff = FreeFile()
        FileOpen(ff, gfile, OpenMode.Output)
        xmlprint(ff, "<?xml version=""1.0"" encoding=""UTF-8""?>")
        xmlprint(ff, "<gpx version=""1.1"" creator=""MAPC2MAPC"">")
        For i = 1 To ngw
            xmlprint(ff, "<wpt lat=""" & lstr(gwlat(i)) & """ lon=""" & lstr(gwlon(i)) & """>")
            xmlprint(ff, "<name>" & i & "</name>")
            xmlprint(ff, "<cmt>[stalk=" & gwxoff(i) & "^" & gwyoff(i) & "]</cmt>")
            xmlprint(ff, "</wpt>")
        Next
        xmlprint(ff, "</gpx>")
        FileClose(ff)
        disptt(ngw & " icon positions saved to " & gfile)
    End Sub

    Private Sub DrawGridLinesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DrawGridLinesToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        disptt("---------- Draw grid lines")
        draw_grid(False)
    End Sub

    Private Sub AddGridCoordinatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddGridCoordinatesToolStripMenuItem.Click
        If dont_edit(True) Then Exit Sub
        disptt("---------- Add grid coordinates")
        draw_grid(True)
    End Sub

    ''' <summary>
    ''' Draws the map's grid onto the map in black with linedraw: the lines of its own projected
    ''' grid (1, 2 or 5 times a power of ten metres, at most ten across), or latitude and longitude
    ''' lines spaced as the print grid is. With labels, the same lines are not drawn again but
    ''' marked with their values where they enter the map.
    ''' </summary>
    Private Sub draw_grid(ByVal labels As Boolean)
        Dim cx(3), cy(3), i, j, dd As Integer
        Dim gn, ge, min1, max1, min2, max2, k, v, w As Double
        Dim px, py, qx, qy As Double
        Dim sx, sy As Single
        Dim own As Boolean
        Dim labelled As Boolean
        Dim savcol As RGBQUAD
        Dim sthresh As Integer
        Dim sdash As Byte
        If Not map24() Then Exit Sub
        ' Mercator and the fitted grids hold no metres, so they get latitude/longitude lines.
        own = p2p.grid <> Grid_LL And p2p.grid <> Grid_Mercator And p2p.grid <> Grid_SphMerc And p2p.grid <> Grid_LLQuad And p2p.grid <> Grid_LLCubic
        cx(0) = 0 : cy(0) = 0
        cx(1) = iwide - 1 : cy(1) = 0
        cx(2) = 0 : cy(2) = ihigh - 1
        cx(3) = iwide - 1 : cy(3) = ihigh - 1
        ' 1 is northing or latitude, 2 easting or longitude.
        min1 = 1.0E+300 : max1 = -1.0E+300 : min2 = 1.0E+300 : max2 = -1.0E+300
        For i = 0 To 3
            If own Then
                xy2g(cx(i), cy(i), gn, ge, p2p)
            Else
                xy2ll(cx(i), cy(i), gn, ge, p2p)
            End If
            min1 = Math.Min(min1, gn) : max1 = Math.Max(max1, gn)
            min2 = Math.Min(min2, ge) : max2 = Math.Max(max2, ge)
        Next
        If max1 <= min1 Or max2 <= min2 Then
            lmsgbox("Unable to draw grid - possible calibration problem")
            Exit Sub
        End If
        If own Then
            ' Steps of 1, 2, 5, 10, 20 ... units until no more than 10 lines span the map.
            v = Math.Max(max1 - min1, max2 - min2)
            k = 10 ^ Math.Floor(Math.Log10(v)) / 10
            i = 0
            Do While v / k > 10
                If i Mod 3 = 1 Then k = k * 2.5 Else k = k * 2
                i = i + 1
            Loop
        Else
            k = 0.5
            Do While (max1 - min1) * 60 / k > 8
                k = k * 2
                If k = 16 Then k = 15
            Loop
            k = k / 60
        End If
        savcol = tcolour : sthresh = tthresh : sdash = dash
        tcolour.rgbRed = 0 : tcolour.rgbGreen = 0 : tcolour.rgbBlue = 0 : tcolour.rgbReserved = 255
        tthresh = 0 : dash = 16
        Cursor.Current = Cursors.WaitCursor
        ' j = 1 draws the lines of constant northing/latitude, j = 2 those of constant
        ' easting/longitude; each line is 40 straight pieces.
        For j = 1 To 2
            If j = 1 Then v = Math.Floor(min1 / k) * k Else v = Math.Floor(min2 / k) * k
            Do While v <= IIf(j = 1, max1, max2)
                labelled = False
                dd = 0
                For i = 0 To 40
                    If j = 1 Then
                        w = min2 + (max2 - min2) * i / 40
                        grid_xy(own, v, w, sx, sy)
                    Else
                        w = min1 + (max1 - min1) * i / 40
                        grid_xy(own, w, v, sx, sy)
                    End If
                    qx = sx : qy = sy
                    If i > 0 And Not labels Then linedraw.drawlinea(fidib, ihigh, px, py, qx, qy, 1, dd)
                    If labels And Not labelled And qx >= 0 And qy >= 0 And qx < iwide And qy < ihigh Then
                        grid_label(own, v, CInt(qx), CInt(qy))
                        labelled = True
                    End If
                    px = qx : py = qy
                Next
                v = v + k
            Loop
        Next
        Cursor.Current = Cursors.Default
        tcolour = savcol : tthresh = sthresh : dash = sdash
        If Not vcdib.IsNull Then freeimage_unload(vcdib)
        s_jscale = 0
        mapchanged = True
        If labels Then disptt("Grid coordinates added") Else disptt("Grid drawn")
    End Sub

    Private Sub grid_xy(ByVal own As Boolean, ByVal gn As Double, ByVal ge As Double, ByRef x As Single, ByRef y As Single)
        If own Then
            g2xy(gn, ge, x, y, p2p)
        Else
            ll2xy(gn, ge, x, y, p2p)
        End If
    End Sub

    ''' <summary>
    ''' Pastes the value v of a grid line as a string_icon at x, y, kept inside the map.
    ''' </summary>
    Private Sub grid_label(ByVal own As Boolean, ByVal v As Double, ByVal x As Integer, ByVal y As Integer)
        Dim s As String
        Dim gdib As FIBITMAP
        Dim w, h As Integer
        If own Then s = CStr(CLng(v)) Else s = lformat(v, "0.0###")
        h = 18
        w = 6 * Len(s) + 8
        If w >= iwide Or h >= ihigh Then Exit Sub
        gdib = string_icon(s, w, h)
        If gdib.IsNull Then Exit Sub
        x = Math.Min(Math.Max(x, 0), iwide - w)
        y = Math.Min(Math.Max(y, 0), ihigh - h)
        If FreeImage.GetBPP(gdib) <> FreeImage.GetBPP(fidib) Then
            Dim g2 As FIBITMAP = FreeImage.ConvertTo32Bits(gdib)
            freeimage_unload(gdib)
            gdib = g2
        End If
        FreeImage.Paste(fidib, gdib, x, y, 256)
        freeimage_unload(gdib)
    End Sub

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Utilities › Convert Tile Store area to TIFF: a tile of the store (zoom\x\y) names the store
    ''' and zoom, Form5 takes the area's corners, and the store's grid picks tile2tiff (Web
    ''' Mercator), tile2tiff169 (OS GB) or tile2tiff200 (NZTM).
    ''' </summary>
    Private Sub ConvertTileStoreAreaToTIFFToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConvertTileStoreAreaToTIFFToolStripMenuItem.Click
        Dim tfile, ofile, g As String
        Dim xn, xs, xe, xw As Double
        tfile = getfile("Open a tile of the tile store at the zoom wanted (zoom\x\y)", "", "Tile files (*.png,*.jpg)|*.png;*.jpg", map_dir)
        If tfile = "" Then Exit Sub
        ofile = putfile("Save TIFF", "", "Tiff files|*.tif")
        If ofile = "" Then Exit Sub
        caltype = 1
        ' The corners go after the calibration points, so they do not overwrite them.
        j45 = jpts + 1
        form45title = {"North west corner", "South east corner"}
        Form5.ShowDialog()
        If Not form45OK Then Exit Sub
        xn = lat(jpts + 1) : xw = lon(jpts + 1)
        xs = lat(jpts + 2) : xe = lon(jpts + 2)
        g = InputBox("Grid of the tile store" & vbCrLf & "0 = Web Mercator, 169 = OS GB, 200 = NZTM", "Convert Tile Store area to TIFF", "0")
        If g = "" Then Exit Sub
        disptt("---------- Tile Store area to TIFF")
        Cursor.Current = Cursors.WaitCursor
        If Val(g) = 169 Then
            tile2tiff169.dotile2tiff169(tfile, ofile, xn, xs, xe, xw)
        ElseIf Val(g) = 200 Then
            tile2tiff200.dotile2tiff200(tfile, ofile, xn, xs, xe, xw)
        Else
            tile2tiff.dotile2tiff(tfile, ofile, xn, xs, xe, xw)
        End If
        Cursor.Current = Cursors.Default
        disptt("Done Tile Store area to TIFF " & ofile)
    End Sub

    Private Sub MergeTileStoresToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MergeTileStoresToolStripMenuItem.Click
        merge_tile_stores()
    End Sub

    ''' <summary>
    ''' Utilities › Merge/Convert Tile Stores: every tile of one store is copied into another.
    ''' Stores are .sqlitedb (sqlmodule), .mbtiles (sqbmodule), .sqlite OsmAnd (sqomodule), .db
    ''' Orux (sqorux) or a z\x\y folder (picked by one of its tiles; as a target, a name such as
    ''' store.png gives the folder store). All sq*modules share one connection, so the source is
    ''' read into a temporary z\x\y folder first and the target filled from it.
    ''' </summary>
    Private Sub merge_tile_stores()
        Const tfilter As String = "Tile stores (*.sqlitedb,*.mbtiles,*.sqlite,*.db,z\x\y.png)|*.sqlitedb;*.mbtiles;*.sqlite;*.db;*.png;*.jpg"
        Dim spath, dpath, sext, dext, tdir, sdir, ddir, zdir, xdir, f As String
        Dim keys As New List(Of Long)
        Dim xyz As New List(Of Integer())
        Dim rd As System.Data.SQLite.SQLiteDataReader
        Dim z, x, y, n, smobat As Integer
        Dim L As Long
        Dim dib As FIBITMAP
        spath = getfile("Open tile store to copy from", "", tfilter, oth_dir)
        If spath = "" Then Exit Sub
        DlgFileSave.OverwritePrompt = False
        dpath = putfile("Tile store to copy into", "", tfilter)
        DlgFileSave.OverwritePrompt = True
        If dpath = "" Then Exit Sub
        ddir = ""
        sext = LCase(Path.GetExtension(spath))
        dext = LCase(Path.GetExtension(dpath))
        If dext = ".png" Or dext = ".jpg" Then
            ddir = Path.GetDirectoryName(dpath) & "\" & Path.GetFileNameWithoutExtension(dpath)
        ElseIf File.Exists(dpath) Then
            Dim qmm As MsgBoxResult
            qmm = MsgBox("Merge with existing file ?", MsgBoxStyle.YesNoCancel, dpath & " already exists")
            If qmm = MsgBoxResult.Cancel Then Exit Sub
            If qmm = MsgBoxResult.No Then Kill(dpath)
        End If
        disptt("---------- Merge/Convert Tile Stores " & spath & " to " & dpath)
        Cursor.Current = Cursors.WaitCursor
        tdir = Path.GetTempPath() & "tilemerge" & logno
        If Directory.Exists(tdir) Then Directory.Delete(tdir, True)
        Directory.CreateDirectory(tdir)
        sdir = tdir
        If sext = ".png" Or sext = ".jpg" Then
            ' The store root is three levels above the tile picked, as sqlview takes it.
            sdir = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetDirectoryName(spath)))
        ElseIf sext = ".sqlitedb" Then
            sqlstart(spath, True)
            sqldump(tdir)
            sqlend(True)
        ElseIf sext = ".mbtiles" Then
            sqbstart(spath, True)
            sqbdump(tdir)
            sqbend(True)
        ElseIf sext = ".sqlite" Then
            sqostart(spath, True)
            sqlcommand.CommandText = "SELECT key FROM tiles"
            rd = sqlcommand.ExecuteReader()
            While rd.Read()
                keys.Add(CLng(rd.Item(0)))
            End While
            rd.Close()
            For Each L In keys
                ' The key packs z * 4^z + x * 2^z + y, decoded as sqofirst does.
                For z = 1 To 21
                    If (L \ (2 ^ (z + z))) = z Then
                        sqlz = z
                        sqly = L Mod (2 ^ z)
                        sqlx = (L \ (2 ^ z)) Mod (2 ^ z)
                    End If
                Next
                If sqogettile() Then tile_to_folder(tdir, sqlz, sqlx, sqly)
            Next
            sqoend(True)
        ElseIf sext = ".db" Then
            sqxstart(spath, True)
            sqlcommand.CommandText = "SELECT x,y,z FROM tiles"
            rd = sqlcommand.ExecuteReader()
            While rd.Read()
                xyz.Add(New Integer() {CInt(rd.Item(0)), CInt(rd.Item(1)), CInt(rd.Item(2))})
            End While
            rd.Close()
            For Each t As Integer() In xyz
                sqlx = t(0) : sqly = t(1) : sqlz = t(2)
                If sqxgettile() Then tile_to_folder(tdir, sqlz, sqlx, sqly)
            Next
            sqxend(True)
        Else
            Cursor.Current = Cursors.Default
            lmsgbox("Unknown tile store " & spath)
            Exit Sub
        End If

        If dext = ".sqlitedb" Then
            sqlstart(dpath, False)
            sqlbegin()
        ElseIf dext = ".mbtiles" Then
            sqbstart(dpath, False)
            sqlbegin()
            ' DibToBlob names the tile parameter after the mobat of the store being written.
            smobat = mobat
            mobat = sqlbmaps
        ElseIf dext = ".sqlite" Then
            sqostart(dpath, False)
            sqlbegin()
        ElseIf dext = ".db" Then
            sqxstart(dpath, False)
            sqlbegin()
        ElseIf ddir = "" Then
            Cursor.Current = Cursors.Default
            lmsgbox("Unknown tile store " & dpath)
            Exit Sub
        End If
        n = 0
        For Each zdir In Directory.GetDirectories(sdir)
            If IsNumeric(Path.GetFileName(zdir)) Then
                z = CInt(Path.GetFileName(zdir))
                For Each xdir In Directory.GetDirectories(zdir)
                    x = CInt(Val(Path.GetFileName(xdir)))
                    For Each f In Directory.GetFiles(xdir)
                        y = CInt(Val(Path.GetFileNameWithoutExtension(f)))
                        sqlz = z : sqlx = x : sqly = y
                        If ddir <> "" Then
                            If Not Directory.Exists(ddir & "\" & z & "\" & x) Then Directory.CreateDirectory(ddir & "\" & z & "\" & x)
                            File.Copy(f, ddir & "\" & z & "\" & x & "\" & Path.GetFileName(f), True)
                        ElseIf dext = ".mbtiles" Then
                            ' mbtiles rows count from the bottom; sqbputdib keeps the zoom range
                            ' and bounds of the metadata.
                            sqly = CInt(2 ^ z - 1 - y)
                            dib = FreeImage.Load(FreeImage.GetFileType(f, 0), f, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                            If Not dib.IsNull Then
                                sqbputdib(dib)
                                freeimage_unload(dib)
                            End If
                        Else
                            File.Copy(f, sqltemptile, True)
                            If dext = ".sqlitedb" Then
                                ' sqlitedb keeps its zoom range as 17 - zoom.
                                sqlminzoom = Math.Min(sqlminzoom, 17 - z)
                                sqlmaxzoom = Math.Max(sqlmaxzoom, 17 - z)
                                sqlputtile()
                            ElseIf dext = ".sqlite" Then
                                sqoputtile()
                            Else
                                sqlminzoom = Math.Min(sqlminzoom, z)
                                sqlmaxzoom = Math.Max(sqlmaxzoom, z)
                                sqxputtile()
                            End If
                        End If
                        n = n + 1
                        If n Mod 500 = 0 Then disptt(n & " tiles") : Application.DoEvents()
                    Next
                Next
            End If
        Next
        If ddir = "" Then sqlcommit()
        If dext = ".sqlitedb" Then
            sqlend(False)
        ElseIf dext = ".mbtiles" Then
            sqbend(False)
            mobat = smobat
        ElseIf dext = ".sqlite" Then
            sqoend(False)
        ElseIf dext = ".db" Then
            sqxend(False)
        End If
        If Directory.Exists(tdir) Then Directory.Delete(tdir, True)
        Cursor.Current = Cursors.Default
        disptt("Done Merge/Convert Tile Stores: " & n & " tiles copied")
    End Sub

    ''' <summary>
    ''' Copies the tile just fetched to sqltemptile into folder\z\x\y.png.
    ''' </summary>
    Private Sub tile_to_folder(ByVal folder As String, ByVal z As Integer, ByVal x As Integer, ByVal y As Integer)
        If Not Directory.Exists(folder & "\" & z & "\" & x) Then Directory.CreateDirectory(folder & "\" & z & "\" & x)
        File.Copy(sqltemptile, folder & "\" & z & "\" & x & "\" & y & ".png", True)
    End Sub

    ''' <summary>
    ''' Utilities › Create numbered map pins: pins 1 to N from number_icon, saved as N.png in a
    ''' chosen folder, so an icon file named 99.png there numbers the waypoints.
    ''' </summary>
    Private Sub CreateNumberedMapPinsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateNumberedMapPinsToolStripMenuItem.Click
        Dim n, p, i As Integer
        Dim pdir As String
        Dim pin As FIBITMAP
        n = CInt(Val(InputBox("Number of map pins", "Create numbered map pins", "20")))
        If n < 1 Then Exit Sub
        p = CInt(Val(InputBox("Size of each pin in pixels", "Create numbered map pins", "30")))
        If p < 8 Then Exit Sub
        FolderBrowserDialog1.Description = "Folder for the numbered map pins"
        If oth_dir <> "" Then FolderBrowserDialog1.SelectedPath = oth_dir
        If FolderBrowserDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        pdir = FolderBrowserDialog1.SelectedPath
        For i = 1 To n
            pin = number_icon(i, p)
            If pin.IsNull Then
                lmsgbox("Unable to create map pin " & i)
                Exit Sub
            End If
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, pin, pdir & "\" & i & ".png", FREE_IMAGE_SAVE_FLAGS.DEFAULT)
            freeimage_unload(pin)
        Next
        disptt(n & " numbered map pins saved in " & pdir)
    End Sub

#End Region

#Region "Help"

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim s As String
        s = "MAPC2MAPC v" & progver & " Map Calibration and Conversion" & vbCrLf
        If regok Then
            s = s & "Registered to " & regname & vbCrLf & "Registration key " & regkey
        Else
            s = s & "Unregistered"
        End If
        MsgBox(s, MsgBoxStyle.Information, "About MAPC2MAPC")
    End Sub

    ''' <summary>
    ''' Help › View Log File: the log opens in the viewer the system has for it; without one it is
    ''' shown in the message box of the main window.
    ''' </summary>
    Private Sub ViewLogFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ViewLogFileToolStripMenuItem.Click
        myFW.Flush()
        Try
            Process.Start(lfile)
        Catch ex As Exception
            ' The log is held for writing, so it is closed for the read and opened again to
            ' append.
            myFW.Close()
            TextBox1.Text = File.ReadAllText(lfile, System.Text.Encoding.Default)
            myFS = New FileStream(lfile, FileMode.Append, FileAccess.Write)
            myFW = New StreamWriter(myFS, System.Text.Encoding.Default)
            TextBox1.SelectionStart = TextBox1.TextLength
            TextBox1.ScrollToCaret()
        End Try
    End Sub

    Private Sub Label1_DoubleClick(sender As Object, e As EventArgs) Handles Label1.DoubleClick
        Try
            Help.ShowHelp(Me, HelpProvider1.HelpNamespace)
        Catch ex As Exception
            MsgBox("Unable to open " & HelpProvider1.HelpNamespace)
        End Try
    End Sub

#End Region

End Class
