' Menu handlers and helpers of the main form that convert map files, write outputs and build maps
' from web tiles. tile_map saves the global calibration (p2p, p2ll, jpts and the point arrays),
' rewrites it for each tile it cuts and saves, then restores it. load_tiles and load_place turn a
' lat/lon box into an inclusive tile range at zoom preftzl and load the image with
' load_from_tiles. They then set four corner calibration points in WGS 84 Mercator before calccal.
' When map19 is 1 they instead centre a viewer on the range through open_map_source.
Option Compare Text
Imports System.IO
Imports System.Math
Imports System.Net.Sockets
Imports MAPC2MAPC.geofunctions
Imports MAPC2MAPC.loadgpx

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form


    Private Sub ConvertJNXToMobileAtlaasToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConvertJNXToMobileAtlaasToolStripMenuItem.Click
        ' dont_load can veto the action, and an empty path from getfile means the user cancelled.
        If dont_load() Then Exit Sub
        Dim jnxfile As String
        jnxfile = getfile("Open JNX File", "*.jnx", "JNX Files| *.jnx", map_dir)
        If jnxfile = "" Then Exit Sub
        jnx2mobat(jnxfile)
    End Sub
    ''' <summary>
    ''' Appends a NUL, desc, a NUL and the current offset as decimal text to flatpaks, then advances
    ''' alpo by the item's length plus 2 and counts the entry in alpfn. For example, alpo 10 with
    ''' additem "abc" becomes 15.
    ''' </summary>
    Private Sub alpflat(ByRef flatpaks As String, ByRef alpo As Long, ByRef alpfn As Long, ByVal desc As String, ByVal additem As String)
        flatpaks = flatpaks & Chr(0) & desc & Chr(0) & CStr(alpo)
        alpo = alpo + Len(additem) + 2
        alpfn = alpfn + 1
    End Sub
    ''' <summary>
    ''' Same record as the string overload, but the offset advances by the given itemlength with no
    ''' extra 2.
    ''' </summary>
    Private Sub alpflat(ByRef flatpaks As String, ByRef alpo As Long, ByRef alpfn As Long, ByVal desc As String, ByVal itemlength As Long)
        flatpaks = flatpaks & Chr(0) & desc & Chr(0) & CStr(alpo)
        alpo = alpo + itemlength
        alpfn = alpfn + 1
    End Sub

    Private Sub ConvertKMZToMobileAtlasToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConvertKMZToMobileAtlasToolStripMenuItem.Click
        If dont_load() Then Exit Sub
        Dim kmzfile As String
        kmzfile = getfile("Open KMZ File", "*.kmz", "Google Earth Overlays|*.kmz", map_dir)
        If kmzfile = "" Then Exit Sub
        kmz2mobat(kmzfile)
    End Sub

    Private Sub ForgetDatumMatchToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ForgetDatumMatchToolStripMenuItem.Click
        disptt("---------- Forget Datum Match")
        datummatch.init()
    End Sub
    Private Sub WriteBitMapMegaMapToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteBitMapMegaMapToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        disptt("---------- Write BitMap")
        putbitmega()
    End Sub
    Private Sub tile_map()
        undop2p = p2p
        unll = p2ll
        unj = jpts
        und3 = d3
        Dim i, j, itx, ity, it, ity1 As Integer
        Dim lli, lln, xt As Double
        Dim hh As FreeImageAPI.FIBITMAP
        Dim tilename As String
        Dim xs As String
        Dim wasw As Boolean

        ' The jpts calibration points are copied aside because the tile loop overwrites lat, lon,
        ' plat, plon, pix and piy with each tile's corners.
        For i = 1 To jpts
            unlat(i) = lat(i)
            unlon(i) = lon(i)
            unplat(i) = plat(i)
            unplon(i) = plon(i)
            unpix(i) = pix(i)
            unpiy(i) = piy(i)
        Next
        uhigh = ihigh
        uwide = iwide
        xs = fname
        wasw = prefwarnor
        ' prefwarnor is cleared for the whole loop and restored from wasw afterwards.
        prefwarnor = False
        ProgressBar1.Minimum = 0
        ' itx has not been assigned yet, so the bar starts at 0.
        ProgressBar1.Value = itx
        ' Ceiling division gives the column count: uwide 1000 with preftw 256 gives (1000+255)\256
        ' = 4 columns, the last one 1000-768 = 232 pixels wide.
        ProgressBar1.Maximum = (uwide + preftw - 1) \ preftw
        ProgressBar1.Visible = True
        For itx = 1 To (uwide + preftw - 1) \ preftw
            ProgressBar1.Value = itx
            For ity = 1 To (uhigh + prefth - 1) \ prefth
                ' The tile's top-left pixel is converted with the saved whole-map calibration. The
                ' p2pe and p2pn values left after this call become the new p2p origin, so the
                ' tile's own pixel 0,0 maps from that point.
                xy2ll((itx - 1) * preftw, (ity - 1) * prefth, d1, d2, undop2p)
                p2p.x0 = p2pe
                p2p.y0 = p2pn
                ' Edge tiles are clipped to whatever width and height remain.
                iwide = CType(min(uwide - (itx - 1) * preftw, preftw), Integer)
                ihigh = CType(min(uhigh - (ity - 1) * prefth, prefth), Integer)
                hh = Image_copy(fidib, (itx - 1) * preftw, (ity - 1) * prefth, (itx - 1) * preftw + iwide, (ity - 1) * prefth + ihigh)
                fname = xs & "_" & CStr(itx) & "_" & CStr(ity)
                If prefwjpg Then
                    fext = "jpg"
                    jq = setjq()
                    tilename = fstem & "\" & xs & "_" & CStr(itx) & "_" & CStr(ity) & ".jpg"
                    FreeImageAPI.FreeImage.Save(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_JPEG, hh, tilename, jq)
                Else
                    fext = "png"
                    tilename = fstem & "\" & xs & "_" & CStr(itx) & "_" & CStr(ity) & ".png"
                    FreeImageAPI.FreeImage.Save(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, hh, tilename, Nothing)
                End If
                freeimage_unload(hh)
                j = 0
                ' A step of Max(size-1,1) visits only 0 and size-1, so a 256-pixel tile yields
                ' four corner points. A 1-pixel width or height yields only the value 0, giving
                ' fewer points.
                For it = 0 To iwide - 1 Step Math.Max(iwide - 1, 1)
                    For ity1 = 0 To ihigh - 1 Step Math.Max(ihigh - 1, 1)
                        xy2ll(it, ity1, lli, lln, p2p)
                        j = j + 1
                        pix(j) = it
                        piy(j) = ity1
                        lat(j) = lli
                        lon(j) = lln
                        plat(j) = p2pn
                        plon(j) = p2pe
                    Next
                Next
                ' The tile's corner count replaces jpts, so make3134 and putmap see only this
                ' tile's calibration.
                jpts = j
                make3134()
                putmap(fstem)
                If prefwgmi Then putgmi()
            Next
        Next
        ProgressBar1.Visible = False
        prefwarnor = wasw
        ' The whole-map state is restored in full, and make3134 is rerun so derived values match
        ' the restored points again.
        p2p = undop2p
        p2ll = unll
        jpts = unj
        d3 = und3
        For i = 1 To jpts
            lat(i) = unlat(i)
            lon(i) = unlon(i)
            plat(i) = unplat(i)
            plon(i) = unplon(i)
            pix(i) = unpix(i)
            piy(i) = unpiy(i)
        Next
        make3134()
        ihigh = uhigh
        iwide = uwide
        fname = xs
        disptt("Done cut into tiles")
    End Sub
  
    Private Sub CutMapIntoTilesAndSaveToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutMapIntoTilesAndSaveToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        tile_map()
    End Sub

    ''' <summary>
    ''' Reverses the byte order of a 32-bit value. Each step takes the next low byte of the input
    ''' and shifts it into the accumulator, so &amp;H12345678 becomes &amp;H78563412.
    ''' </summary>
    Private Function bigend(ByVal a As UInt32) As UInt32
        Dim inx As UInt32
        Dim inx2 As UInt32
        Dim inx1 As UInt32
        Dim inx0 As UInt32
        inx = a
        inx0 = inx Mod 256
        inx = inx \ 256
        inx1 = inx0 * 256 + inx Mod 256
        inx = inx \ 256
        inx2 = inx1 * 256 + inx Mod 256
        inx = inx \ 256
        bigend = inx2 * 256 + inx Mod 256
    End Function
    ''' <summary>
    ''' Writes a in big-endian order into bb(1) to bb(4), with the most significant byte in bb(1).
    ''' bb(0) is not touched, so the array must reach index 4.
    ''' </summary>
    Private Sub bigendb(ByVal a As UInt32, ByRef bb() As Byte)
        Dim inx As UInt32
        inx = a
        bb(4) = inx Mod 256
        inx = inx \ 256
        bb(3) = inx Mod 256
        inx = inx \ 256
        bb(2) = inx Mod 256
        inx = inx \ 256
        bb(1) = inx Mod 256
    End Sub
    ''' <summary>
    ''' 64-bit form of bigend: eight low bytes are moved one by one into the result, reversing their
    ''' order.
    ''' </summary>
    Private Function bigend64(ByVal a As UInt64) As UInt64
        Dim inx, inx0, inx1, inx2, inx3, inx4, inx5, inx6, inx7 As UInt64
        inx = a
        inx0 = inx Mod 256
        inx = inx \ 256
        inx1 = inx0 * 256 + inx Mod 256
        inx = inx \ 256
        inx2 = inx1 * 256 + inx Mod 256
        inx = inx \ 256
        inx3 = inx2 * 256 + inx Mod 256
        inx = inx \ 256
        inx4 = inx3 * 256 + inx Mod 256
        inx = inx \ 256
        inx5 = inx4 * 256 + inx Mod 256
        inx = inx \ 256
        inx6 = inx5 * 256 + inx Mod 256
        inx = inx \ 256
        inx7 = inx6 * 256 + inx Mod 256
        inx = inx \ 256
        bigend64 = inx7
    End Function

    Private Sub WriteKAPChartToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteKAPChartToolStripMenuItem.Click
        If query_icons() Then Exit Sub
        If dont_edit(False) Then Exit Sub
        Dim fo, kname As String
        If kmzfname <> "" Then kname = kmzfname Else kname = fname
        ' The save dialog repeats while the chosen name contains an underscore and prefkunder is
        ' set. Cancelling (an empty name) leaves without writing anything.
        Do
            fo = putfile("Save KAP chart", kname & ".kap", "KAP chart files(*.kap)|*.kap")
            If fo = "" Then Exit Sub
            If InStr(Path.GetFileName(fo), "_") <> 0 And prefkunder Then
                MsgBox("Underscore character not permitted in KAP/BSB charts" & vbCrLf &
                    "To stop this check, go to Settings Output Tab")
            Else
                Exit Do
            End If
        Loop
        ' A blank kaps(3) gets today's date as MM/dd/yyyy.
        If kaps(3) = "" Then kaps(3) = Format(Now, "MM/dd/yyyy")
        KAPname = Path.GetFileNameWithoutExtension(fo)
        If prefkapucase Then KAPname = UCase(KAPname)
        Form36.ShowDialog()
        ' The chart is written only if Form36 was confirmed.
        If form36OK Then
            disptt("---------- Write Kap Chart")
            putkap(fo)
        End If
    End Sub

    Private Sub FromCoordinatesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FromCoordinatesToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        If MsgBox("This will remove all existing calibration information", MsgBoxStyle.OkCancel) <> MsgBoxResult.Ok Then Exit Sub
        ' Clearing jpts discards every existing calibration point before recalibrating.
        jpts = 0
        calibrate_frommap(False)
    End Sub

    Private Sub LoadSRTMContoursToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LOadSRTMContoursToolStripMenuItem.Click
        Dim a, b As Double
        Dim tx As Integer
        Dim japl(0 To 3) As Integer
        Dim jap, j As Integer
        Dim d, p As Object
        Dim osmname As String
        disptt("---------- Load SRTM Contours")
        ' Sentinels far outside any coordinate range, so the first sample replaces them.
        minlata = 999999999
        minlona = 999999999
        maxlata = -999999999.0#
        maxlona = -999999999.0#
        ' Six pixels are sampled: left, middle and right columns, each at the top and bottom rows
        ' (step Max(ihigh,1) gives rows 0 and ihigh). Their lat/lon extremes form the bounding
        ' box.
        japl(1) = 0
        japl(2) = CInt(iwide / 2.0)
        japl(3) = iwide
        For j = 1 To 3
            tx = japl(j)
            For ty = 0 To ihigh Step Math.Max(ihigh, 1)
                xy2ll(tx, ty, a, b, p2ll)
                minlata = min(a, minlata)
                maxlata = max(a, maxlata)
                minlona = min(b, minlona)
                maxlona = max(b, maxlona)
            Next
        Next
        Clipboard.Clear()
        Clipboard.SetText("https://extract.bbbike.org/")
        MsgBox("Regretfully, the SRTM database is no longer available" & vbCrLf &
            "Go to https://extract.bbbike.org/ and download the area as " & vbCrLf &
            "SRTM World Contours OSM XML 7z" & vbCrLf &
            "Use 7-zip to unpack the file as .osm" & vbCrLf &
            "and open the file. " & vbCrLf &
            "The bbbike URL is on the clipboard")
        osmname = getfile("Open Downloaded and unzipped SRTM OSM file", "*.osm",
            "OSM Files|*.osm", "")
        If osmname = "" Then Exit Sub
        ' The chosen file is copied to a per-instance path that contains logno, and any older copy
        ' is removed first.
        d = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\srtm" & logno & ".osm"
        If File.Exists(d) Then Kill(d)
        FileCopy(osmname, d)
        ' Both paths are quoted to survive spaces. Shell with Wait True blocks until srtm2plt
        ' exits, so its output exists before load_track runs with btrack set to "srtm".
        p = """" & My.Application.Info.DirectoryPath & "\srtm2plt.exe" & """ """ & d & """"
        ldisptt(p)
        Shell(p, vbNormalFocus, True)
        btrack = "srtm"
        load_track()
        btrack = ""
    End Sub

    Private Sub Srtm2osmToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Srtm2osmToolStripMenuItem.Click
        prefsrtm = getfile("Locate SRTM2OSM", "srtm2osm.exe", "Exe files (*.exe)|*.exe", prog_dir)
    End Sub

    Private Sub load_tiles(ByVal lmode As Integer)
        Dim atilex, atiley, btilex, btiley As Integer
        Dim xs As String
        mapsource = 0
        jpts = 0
        p2p.Initialize()
        p2ll.Initialize()

        ' Mode 3 takes the tile range stored for zoom preftzl and jumps past the dialog and bounds
        ' computation.
        If lmode = 3 Then       ' Sqlite queue fetch
            atilex = sqsxmin(preftzl)
            atiley = sqsymin(preftzl)
            btilex = sqsxmax(preftzl)
            btiley = sqsymax(preftzl)
            GoTo sqltiley
        End If
        ' The map is new, not one loaded from a calibration file.
        inext = "xxx"

        form19mode = 1
        ' With batchmode "-nt" no dialog is shown and the bounds always come from
        ' Form29.trackarea.
        If batchmode <> "-nt" Then
            Form19.ShowDialog()
            If Not form19OK Then Exit Sub
            xs = "---------- Build Map from stored Tiles"
            disptt(xs)
            If lmode = 1 Then Form29.trackarea(minlata, minlona, maxlata, maxlona)
        Else
            Form29.trackarea(minlata, minlona, maxlata, maxlona)
        End If
        xs = minlata & " " & maxlata & " minmax " & minlona & " " & maxlona
        disptt(xs)
        ' The north-west corner (maxlata, minlona) gives the top-left tile and the south-east
        ' corner the bottom-right tile, each padded by 2 tiles. For example, d1 100.4 and d2 200.7
        ' give atilex 98 and atiley 198.
        ll2xyz(d1, d2, preftzl, maxlata, minlona)
        atilex = Int(d1) - 2
        atiley = Int(d2) - 2
        ll2xyz(d1, d2, preftzl, minlata, maxlona)
        btilex = Int(d1) + 2
        btiley = Int(d2) + 2
        If map19 = 1 Then
            s_z = preftzl
            ' (atilex+btilex)*128 is the pixel midpoint of the range at 256 pixels per tile, and
            ' half of 1200 by 800 is subtracted. For atilex 98 and btilex 104: 202*128-600 =
            ' 25256.
            s_srcx = ((atilex + btilex) * 128) - (1200 \ 2)
            s_srcy = ((atiley + btiley) * 128) - (800 \ 2)
            open_map_source()
            Exit Sub
        End If

sqltiley:
        xs = atilex & " atilexy " & atiley
        disptt(xs)
        xs = btilex & " btilexy " & btiley
        disptt(xs)
        Dim ww, hh As Integer
        ' The tile range is inclusive, so 98..104 is 7 tiles or 1792 pixels.
        ww = (btilex - atilex + 1) * 256
        hh = (btiley - atiley + 1) * 256

        fidib = load_from_tiles(atilex, btilex, atiley, btiley)
        ' A failed allocation ends the application.
        If fidib.IsNull Then
            lmsgbox("Unable to allocate for GPX and Tiles")
            End
        End If
        iwide = ww
        ihigh = hh
        jpts = 4
        indatn = "WGS 84" : inproj = "mercator"
        finddatum(indatn, indati)
        p2p.grid = -8
        p2p.datum = indati
        ' The bottom and right edges use tile index +1 because the far edge of the last tile is
        ' the origin of the next one. Those corners are pinned at pixel iwide and ihigh.
        xyz2ll(atilex, atiley, preftzl, lat(1), lon(1))
        pix(1) = 0
        piy(1) = 0
        xyz2ll(atilex, btiley + 1, preftzl, lat(2), lon(2))
        pix(2) = 0
        piy(2) = ihigh
        xyz2ll(btilex + 1, btiley + 1, preftzl, lat(3), lon(3))
        pix(3) = iwide
        piy(3) = ihigh
        xyz2ll(btilex + 1, atiley, preftzl, lat(4), lon(4))
        pix(4) = iwide
        piy(4) = 0

        mapchanged = True
        calccal(False)
    End Sub
    Private Sub vview()
        ' The box collapses to the single point vlat, vlon. With map19 set to 1, load_place then
        ' opens the map-source view instead of loading an image.
        minlata = vlat
        minlona = vlon
        prefturl = vpath
        map19 = 1
        load_place("view")
    End Sub
    Friend Sub load_place(ByVal load_type As String)
        Dim atilex, atiley, btilex, btiley, margin As Integer
        Dim ww, hh As Integer
        Dim xs As String
        ' For "place", Form20 picks the spot and Form19 the options. Cancelling Form20 exits,
        ' while cancelling Form19 shows Form20 again.
        If load_type = "place" Then
            Do
                Form20.ShowDialog()
                If Not form20OK Then Exit Sub
                margin = preftmargin
                form19mode = 1
                Form19.ShowDialog()
            Loop Until form19OK
        Else
            ' Other types start from the point in minlata and minlona. When tln is nonzero outside
            ' batch mode, trackarea widens the box and the margin drops to 1 tile.
            maxlata = minlata : maxlona = minlona
            If (tln <> 0) And (batchmode = "") Then
                margin = 1
                Form29.trackarea(minlata, minlona, maxlata, maxlona)
            Else
                margin = preftmargin
            End If
        End If
        mapsource = 0
        xs = minlata & " " & maxlata & " " & minlona & " " & maxlona : disptt(xs)
        ll2xyz(d1, d2, preftzl, maxlata, minlona)
        atilex = Int(d1) - margin
        atiley = Int(d2) - margin
        ll2xyz(d1, d2, preftzl, minlata, maxlona)
        btilex = Int(d1) + margin
        btiley = Int(d2) + margin
        If map19 = 1 Then
            s_z = preftzl
            s_srcx = ((atilex + btilex) * 128) - (1200 \ 2)
            s_srcy = ((atiley + btiley) * 128) - (800 \ 2)
            open_map_source()
            GoTo 1
        End If
        xs = atilex & " atilexy " & atiley : disptt(xs)
        xs = btilex & " btilexy " & btiley : disptt(xs)
        ww = (btilex - atilex + 1) * 256
        hh = (btiley - atiley + 1) * 256
        jpts = 4
        iwide = ww
        ihigh = hh
        indatn = "WGS 84" : inproj = "mercator"
        p2p.Initialize()
        p2ll.Initialize()
        finddatum(indatn, indati)
        p2p.grid = -8
        p2p.datum = indati
        xyz2ll(atilex, atiley, preftzl, lat(1), lon(1))
        pix(1) = 0
        piy(1) = 0
        xyz2ll(atilex, btiley + 1, preftzl, lat(2), lon(2))
        pix(2) = 0
        piy(2) = ihigh
        xyz2ll(btilex + 1, btiley + 1, preftzl, lat(3), lon(3))
        pix(3) = iwide
        piy(3) = ihigh
        xyz2ll(btilex + 1, atiley, preftzl, lat(4), lon(4))
        pix(4) = iwide
        piy(4) = 0
        mapchanged = True
        chart_comments = ""
        fstem = "" : fname = ""
        ' Calibration is computed before the image loads here. iwide and ihigh are reassigned
        ' afterwards, so they keep the computed size.
        calccal(False)
        fidib = load_from_tiles(atilex, btilex, atiley, btiley)
        iwide = ww
        ihigh = hh
        If fidib.IsNull Then
            ' When the image cannot be allocated, answering No ends the application and Yes writes
            ' the range through tile2ozi.
            If MsgBox("Unable to allocate memory : Output as MAP and OZF2 instead?",
                vbYesNo) = MsgBoxResult.No Then End
            tile2ozi(atilex, btilex, atiley, btiley)
        End If
1:      Exit Sub
    End Sub
    Private Sub tile2ozi(ByVal atilex As Integer, ByVal btilex As Integer, ByVal atiley As Integer, ByVal btiley As Integer)
        ' The range origin and zoom are stored for the OZF2 writer, which runs between load_init
        ' and load_end.
        oatilex = atilex : oatiley = atiley
        sqlz = preftzl
        Dim xs As String = prefturl
        load_init()
        putozf2(3, 1)
        load_end()
    End Sub

    Private Sub open_map_source()
        Dim lata, lona As Double
        mapsource = 1
        ' 2^29 equals 256*2^21, so this virtual image spans the whole world at zoom levels up to
        ' 21.
        iwide = 2 ^ 29   ' 512M pixels
        ihigh = 2 ^ 29
        p2p.grid = -8
        ' Pixels map linearly to Mercator radians from origin (-PI, PI). One pixel is PI/2^z/128 =
        ' 2*PI/(256*2^z). tf4 is negative because pixel y grows southward.
        p2p.x0 = -PI
        p2p.y0 = PI
        p2p.tf1 = PI / 2 ^ s_z / 128
        p2p.tf2 = 0
        p2p.tf3 = 0
        p2p.tf4 = -PI / 2 ^ s_z / 128
        xy2ll(s_srcx, s_srcy, lata, lona, p2p)
        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temp" & logno &
            ".png"
        load_init()
        form2mode = 1
        form2.ShowDialog()
        ' If form2 leaves mapsource at 0, map19 is cleared and load_place is rerun so the range is
        ' loaded as an image instead.
        If mapsource = 0 Then ' did not select a map
            map19 = 0
            load_place("coords")
        End If
    End Sub


End Class
