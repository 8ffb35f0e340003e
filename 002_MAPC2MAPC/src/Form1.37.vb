' Reads a track, route, waypoint or point-of-interest file and draws it onto the form's map bitmap
' fidib. load_track first picks the file and the drawing settings (ttype, dash, tthresh, tcolour)
' from btrack and batchmode, from command arguments, or from the Form10 dialog. It then branches
' on the file extension: KML, GML, GPX, WPT, or a comma-separated line format. Each point is
' projected to pixels through geofunctions and is then marked, stamped with an icon, stored in the
' gw waypoint arrays, or joined to the previous point held in txx/tyy. tthresh is saved in
' utthresh and written back before each Exit Sub after a file is chosen, and unload_poi_icons
' frees the icons preloaded for -os runs.
Option Compare Text
Option Explicit On
Imports System.Math
Imports System.Runtime.InteropServices
Imports BitMiracle.LibTiff.Classic
Imports System.Security.Cryptography
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Threading.Timer
Imports System.IO
Imports FreeImageAPI
Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

#Region "Main Code"
    ''' <summary>
    ''' Shares its working state with other Form members through fields: txx/tyy hold the previous
    ''' projected point, j is reset at each segment start and handed to drawline, and xfield,
    ''' xtestword and xpos are set before getxml, which returns tag values in xvalue.
    ''' </summary>
    Sub load_track()
        Dim g As Integer, filenm As String
        Dim i As Integer, bline As String, av(40) As String
        Dim s As String
        Dim az As Integer, et As Integer, h As Integer, nf As Integer
        Dim mint As Double, maxt As Double, minn As Double, maxn As Double
        Dim j As Integer
        Dim prr, xx, yy As Single, vv As Single
        Dim inewdib, piconnew As FIBITMAP
        Dim poipc, poipw, poipk, poich, poiph, poilk As FIBITMAP
        Dim tstart, stdin, lastdiff, diff As Long
        ' set_minmax fills the latitude/longitude box that only the batch POI filter in the
        ' comma-separated branch reads.
        set_minmax(mint, maxt, minn, maxn)

        ' With huge limits every bounds test below passes, because cache positions come from
        ' ll2xyz rather than from the map's pixel size.
        If drawtocache Then
            iwide = 99999999
            ihigh = 99999999
        End If

        ' In -os mode six PNG icons are preloaded so each POI line can pick one by type; a failed
        ' load only shows a message and leaves a null handle, which the POI branch then skips.
        If batchmode = "-os" Then
            poipc = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                        "e:\pois\pc.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If poipc.IsNull Then
                MsgBox("poipc is null")
            End If
            poipw = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                        "e:\pois\pw.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If poipw.IsNull Then
                MsgBox("poipw is null")
            End If
            poipk = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                        "e:\pois\pk.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If poipk.IsNull Then
                MsgBox("poipk is null")
            End If
            poiph = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                        "e:\pois\ph.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If poiph.IsNull Then
                MsgBox("poiph is null")
            End If
            poich = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                        "e:\pois\ch.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If poich.IsNull Then
                MsgBox("poich is null")
            End If
            poilk = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                        "e:\pois\lk.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If poilk.IsNull Then
                MsgBox("poilk is null")
            End If
        End If

        ' GetColorsUsed is nonzero for palettized bitmaps, so the map is converted to 24 bits,
        ' letting drawn colours fall outside its palette; the old bitmap is freed and replaced.
        If FreeImage.GetColorsUsed(fidib) <> 0 Then
            inewdib = FreeImage.ConvertTo24Bits(fidib)
            If inewdib.IsNull Then
                lmsgbox("Unable to convert map to 24 bits")
                unload_poi_icons(poipc, poipw, poipk, poich, poiph, poilk)
                Exit Sub
            End If
            freeimage_unload(fidib)
            fidib = inewdib
        End If

        i = -1
        j = 0

        ' The presets below overwrite tthresh, so the caller's value is kept here and restored
        ' before returning.
        utthresh = tthresh

        ' Batch presets: btrack picks line type, dash pattern, threshold, colour and an input file
        ' whose name is built from the leading characters of fname.
        If batchmode = "-os" Then
            If btrack = "contour" Then
                ttype = 2
                dash = 16
                tthresh = 400
                tcolour.rgbRed = 194
                tcolour.rgbBlue = 120
                tcolour.rgbGreen = 167
                Dim s1 As Integer, s2 As Integer
                s1 = Val(Mid(fname, 4, 1))
                s1 -= s1 Mod 2
                s2 = Val(Mid(fname, 3, 1))
                s2 -= s2 Mod 2
                ' The contour file name is the first four characters of fname followed by p.plt,
                ' e.g. fname starting "AB12" gives AB12p.plt.
                filenm = "t:\contours16\" & Microsoft.VisualBasic.Left(fname, 4) & "p.plt"
                ldisptt("Gfile=" & filenm)
            End If

            If btrack = "row" Then
                ttype = 3
                ttype = 4
                dash = 68
                tthresh = 100
                tcolour.rgbRed = 6
                tcolour.rgbBlue = 180
                tcolour.rgbGreen = 100
                filenm = "e:\row\" & Microsoft.VisualBasic.Left(fname, 2) & "p.plt"
                ldisptt("Gfile=" & filenm)
            End If

            If btrack = "osm" Then
                ttype = 3
                ttype = 4
                dash = 68
                tthresh = 400
                tcolour.rgbRed = 250
                tcolour.rgbBlue = 0
                tcolour.rgbGreen = 0
                filenm = "e:\osm2016\" & Microsoft.VisualBasic.Left(fname, 2) & "w.plt"
                ldisptt("Gfile=" & filenm)
            End If

            If btrack = "rail" Then
                ttype = 3
                dash = 84
                tthresh = 400
                tcolour.rgbRed = 0
                tcolour.rgbBlue = 0
                tcolour.rgbGreen = 0
                filenm = "e:\osm2016\rail.plt"
            End If

            If btrack = "uncl" Then
                ttype = 4
                dash = 16
                tthresh = 650
                tcolour.rgbRed = 210
                tcolour.rgbBlue = 50
                tcolour.rgbGreen = 210
                filenm = "e:\osm2016\" & Microsoft.VisualBasic.Left(fname, 2) & "q.plt"
            End If

            ' This preset draws ttype 5 with ticon False; its icons come from the preloaded -os
            ' set, not from prefpoi.
            If btrack = "poi" Then
                ttype = 5
                dash = 16
                ticon = False
                tthresh = 650
                tcolour.rgbRed = 210
                tcolour.rgbBlue = 50
                tcolour.rgbGreen = 210
                filenm = "e:\osm2015\great-britain.rxf"
            End If
        Else
            ' "lt" reads five values after the file argument in comstr: type, dash, red, then
            ' green at +4 and blue at +5; the file argument has its double quotes stripped.
            If btrack = "lt" Then
                ttype = Val(comstr(bindx + 1))
                dash = Val(comstr(bindx + 2))
                tthresh = 0
                tcolour.rgbRed = Val(comstr(bindx + 3))
                tcolour.rgbBlue = Val(comstr(bindx + 5))
                tcolour.rgbGreen = Val(comstr(bindx + 4))
                filenm = Replace(comstr(bindx), Chr(34), "")

            ElseIf btrack = "srtm" Or btrack = "srtm100" Then
                ttype = 2
                dash = 16
                tthresh = 500
                tcolour.rgbRed = 230
                tcolour.rgbBlue = 160
                tcolour.rgbGreen = 200
                ' The srtm file name is built from the LocalApplicationData folder and logno.
                filenm = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\srtm" & logno & ".plt"

            ElseIf btrack = "nt" Then
                ' ttype 7 draws the single prefpoi image along the track via trackicons.
                ttype = 7
                prefpoi = "c:\users\mapuser\dropbox\circle20.png"
                filenm = ntgpx

            ElseIf btrack = "bt" Then
                ' "bt" keeps whatever ttype, dash and colour are already set and only fixes the
                ' file name.
                filenm = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temptrack.gpx"
            Else
                ' Form10 sets the drawing options; on cancel control jumps to GetOut, and utthresh
                ' is taken again afterwards so the dialog's threshold survives the final restore.
                form10mode = 1
                Form10.ShowDialog()
                If form10OK = False Then GoTo GetOut
                utthresh = tthresh
                ' When regfeatures contains "A", .gml is offered, and ttype 6 narrows the picker
                ' to .gpx and .wpt waypoint files.
                If InStr(regfeatures, "A") Then

                    If ttype <> 6 Then
                        filenm = getfile("Load track overlay", "",
                        "Track/marks/routes files(*.txf,*.mxf,*.rxf,*.plt,*.kml,*.gpx,*.gml)|*.txf;*.mxf;*.rxf;*.plt;*.kml;*.gpx;*.gml",
                        track_dir)
                    End If

                    If ttype = 6 Then
                        filenm = getfile("Load track overlay", "",
                        "Track/marks/routes files(*.gpx,*.wpt)|*.gpx;*.wpt",
                        track_dir)
                    End If
                Else
                    filenm = getfile("Load track overlay", "",
                    "Track/marks/routes files(*.txf,*.mxf,*.rxf,*.plt,*.kml,*.gpx)|*.txf;*.mxf;*.rxf;*.plt;*.kml;*.gpx",
                    track_dir)
                End If
            End If
        End If

        ' Alpha is forced to 255 on every path before any drawing.
        tcolour.rgbReserved = 255
        ' An empty name means the picker was cancelled or no preset matched.
        If filenm = "" Then
            tthresh = utthresh
            unload_poi_icons(poipc, poipw, poipk, poich, poiph, poilk)
            Exit Sub
        End If
        If Not (System.IO.File.Exists(filenm)) Then
            If batchmode = "-os" Then
                ldisptt(filenm & " missing")
            End If
            tthresh = utthresh
            unload_poi_icons(poipc, poipw, poipk, poich, poiph, poilk)
            Exit Sub
        End If

        ' Single-icon case: ttype 5 outside -os with no "99." in prefpoi, or ttype 7, loads one
        ' icon and keeps a 32-bit copy in inewdib for the whole file; the same test frees it after
        ' FileClose.
        If (ttype = 5 And InStr(prefpoi, "99.") = 0 And batchmode <> "-os") Or ttype = 7 Then
            piconnew = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                            prefpoi, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If piconnew.IsNull Then
                lmsgbox("Unable to load " & prefpoi)
                tthresh = utthresh
                Exit Sub
            End If
            inewdib = FreeImage.ConvertTo32Bits(piconnew)
            If inewdib.IsNull Then
                lmsgbox("Unable to convert " & prefpoi)
                tthresh = utthresh
                Exit Sub
            End If
            freeimage_unload(piconnew)
        End If
        g = FreeFile()
        ' LockWrite lets other processes read the file but not write it while it is open here.
        FileOpen(g, filenm, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
        bline = ""
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' eoftr is set by getxml/getline at end of file; linke True marks a pen-up so the next
        ' point starts a segment instead of joining the previous one; np counts points for the
        ' final message and for numbered icon names.
        Dim eoftr As Boolean = False
        Dim linke As Boolean
        Dim np As Integer = 0

        ' KML: getxml returns each Placemark's coordinate list in xvalue(1); the xtestword entries
        ' are set up for getxml along with it.
        If Microsoft.VisualBasic.LCase(IO.Path.GetExtension(filenm)) = ".kml" Then
            linke = True
            tstart = -111
            stdin = -111
            Dim dx1 As String

            dx1 = "WGS 84"
            xfield(1) = "coordinates"
            xtestword(1) = "Folder"
            xtestword(2) = "MultiGeometry"
            xtestword(3) = "Polygon"
            xpos = 1

            Do Until eoftr
                getxml(bline, "Placemark", "Placemark", "Placemark",
                    1, 3, eoftr, g)
                linke = True
                ' Newlines become spaces so the coordinate list can be cut on single spaces only.
                xvalue(1) = Replace(xvalue(1), Chr(10), " ")
                xvalue(1) = Replace(xvalue(1), Chr(13), " ")
                xvalue(1) = LTrim(xvalue(1))
                ' Parsing stops once five or fewer characters remain, so a trailing remainder such
                ' as "1,2,3" is not drawn.
                Do While Len(xvalue(1)) > 5
                    et = InStr(xvalue(1), " ")
                    If et = 0 Then
                        s = xvalue(1)
                        xvalue(1) = ""
                    Else
                        s = Microsoft.VisualBasic.Left(xvalue(1), et - 1)
                        xvalue(1) = LTrim(Mid(xvalue(1), et + 1))
                    End If
                    ' A "^" marks a segment break: "^3,4" starts a new segment, while in "1,2^3,4"
                    ' the part "^3,4" is pushed back onto xvalue(1) and "1,2" is processed first.
                    h = InStr(s, "^")
                    If h = 1 Then
                        s = Mid(s, 2)
                        linke = True
                    ElseIf h <> 0 Then
                        xvalue(1) = Mid(s, h) & " " & xvalue(1)
                        s = Microsoft.VisualBasic.Left(s, h - 1)
                    End If

                    ' KML tuples are lon,lat[,alt], so d1 takes the second field (latitude) and d2
                    ' the first (longitude).
                    text_parse(s, False, ",,,,,,,,,,,,,,,,,,,,,,,,,", av)
                    d1 = Val(av(2)) : d2 = Val(av(1))
                    np += 1
                    geofunctions.ll2xy(d1, d2, xx, yy, p2p)

                    prr = xx : vv = yy
                    If ttype = 1 Then
                        If prr <= iwide And vv <= ihigh And prr >= 0 And vv >= 0 Then
                            makemark(fidib, ihigh, CInt(prr), CInt(vv))
                        End If
                    ElseIf ttype = 5 Then
                        ' Numbered icons replace every "99" in prefpoi with np, e.g. icon99.png at
                        ' point 7 gives icon7.png; each is loaded, converted and freed per point.
                        If InStr(prefpoi, "99.") Then
                            disptt(Replace(prefpoi, "99", np, , , vbTextCompare))
                            piconnew = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                                Replace(prefpoi, "99", np, , , vbTextCompare), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                            inewdib = FreeImage.ConvertTo32Bits(piconnew)
                            freeimage_unload(piconnew)
                        End If
                        If prr <= iwide And vv <= ihigh And prr >= 0 And vv >= 0 Then
                            iconmark(fidib, ihigh, CInt(prr), CInt(vv), inewdib, ticon)
                        End If
                        If InStr(prefpoi, "99.") Then
                            freeimage_unload(inewdib)
                        End If
                    Else
                        ' tx, the style argument passed to drawline, is 1 for ttype 2, 4 for ttype
                        ' 4 and 2 otherwise in this branch.
                        Dim tx As Integer = 2
                        If ttype = 2 Then tx = 1
                        If ttype = 4 Then tx = 4
                        If linke = True Then j = 0
                        ' A line is drawn only when the point does not start a segment, each axis
                        ' has at least one endpoint inside the map, and both coordinate gaps are
                        ' under 2000 pixels, so partly visible lines are kept but long jumps are
                        ' skipped.
                        If linke = False And
                        (prr <= iwide And prr >= 0 Or txx <= iwide And txx >= 0) And
                        (vv <= ihigh And vv >= 0 Or tyy <= ihigh And tyy >= 0) _
                        And Math.Abs(txx - prr) < 2000 And Math.Abs(tyy - vv) _
                        < 2000 Then
                            drawline(fidib, ihigh, txx, tyy, prr, vv, tx, j)
                        End If
                        linke = False
                        ' The previous point is updated even when nothing was drawn, so the next
                        ' line starts from here.
                        txx = prr : tyy = vv
                    End If
                Loop
            Loop
        ElseIf Microsoft.VisualBasic.LCase(IO.Path.GetExtension(filenm)) = ".gml" Then
            ' GML: xfield(2) returns the feature code, and only members whose code is 10123 or
            ' 10124 are drawn.
            linke = True
            Dim dx1 As String
            dx1 = "WGS 84"
            xfield(1) = "gml:coordinates"
            xfield(2) = "osgb:featureCode"
            xpos = 1

            Do Until eoftr
                ' nf counts points within one feature so its first point can become the thinning
                ' reference.
                nf = 0
                getxml(bline, "osgb:topographicMember", "xxyzz", "xxyzz",
                    2, 0, eoftr, g)
                If xvalue(2) = "10123" Or xvalue(2) = "10124" Then
                    linke = True
                    xvalue(1) = LTrim(xvalue(1))
                    Do While Len(xvalue(1)) > 5
                        et = InStr(xvalue(1), " ")
                        If et = 0 Then
                            s = xvalue(1)
                            xvalue(1) = ""
                        Else
                            s = Microsoft.VisualBasic.Left(xvalue(1), et - 1)
                            xvalue(1) = LTrim(Mid(xvalue(1), et + 1))
                        End If
                        text_parse(s, False, ",,,,,,,,,,,,,,,,,,,,,,,,,", av)
                        d1 = Val(av(2)) : d2 = Val(av(1))
                        np += 1 : nf += 1
                        If nf = 1 Then
                            ' Thinning: lastdiff starts at -20 so the first point (distance 0)
                            ' passes; later points pass only when their distance from the first
                            ' point exceeds lastdiff by over 10, e.g. distances 0, 8, 15 keep 0
                            ' and 15.
                            tstart = d2 : stdin = d1 : lastdiff = -20
                        End If
                        diff = Math.Sqrt((d1 - stdin) * (d1 - stdin) + (d2 - tstart) * (d2 - tstart))
                        If diff - lastdiff > 10 Then
                            lastdiff = diff
                            ' os2ll converts d1, d2 in place, so the thinning distance above is
                            ' measured in the file's own units, not in latitude/longitude.
                            os2ll("SV", d1, d2, d1, d2)
                            geofunctions.ll2xy(d1, d2, xx, yy, p2p)

                            prr = xx : vv = yy
                            If ttype = 1 Then
                                If prr <= iwide And vv <= ihigh And prr >= 0 And vv >= 0 Then
                                    makemark(fidib, ihigh, CInt(prr), CInt(vv))
                                End If
                            ElseIf ttype = 5 Then
                                iconmark(fidib, ihigh, CInt(prr), CInt(vv), inewdib, ticon)
                            Else
                                Dim tx As Integer = 2
                                If ttype = 2 Then tx = 1
                                If ttype = 4 Then tx = 4

                                If linke = True Then j = 0

                                ' Unlike KML and GPX, GML lines are drawn only when both endpoints
                                ' lie inside the map.
                                If linke = False And
                                (prr <= iwide And vv <= ihigh And prr >= 0 And
                                vv >= 0 And txx <= iwide And tyy <= ihigh And
                                txx >= 0 And tyy >= 0) Then
                                    drawline(fidib, ihigh, txx, tyy, prr, vv, tx, j)
                                End If
                                linke = False
                                txx = prr : tyy = vv
                            End If
                        End If
                    Loop
                End If
            Loop
        ElseIf Microsoft.VisualBasic.LCase(IO.Path.GetExtension(filenm)) = ".gpx" Then
            ' GPX: getxml returns the text of each trkpt, wpt or rtept tag, with its cmt in
            ' xvalue(1); xtestword(1) "trkseg" and xtestword(2) "rte" pair with the xbool(1) and
            ' xbool(2) read below.
            linke = True
            tstart = -111
            stdin = -111
            Dim dx1 As String

            dx1 = "WGS 84"
            xfield(1) = "cmt"
            xtestword(1) = "trkseg"
            xtestword(2) = "rte"
            xpos = 1
            Dim ewrap As Boolean = False

            Do Until eoftr
                s = getxml(bline, "trkpt", "wpt", "rtept", 1, 2, eoftr, g)
                If eoftr = False Then
                    ' Splitting on quotes puts the first quoted value in av(2) and the second in
                    ' av(4); for lat="51.5" lon="-0.1", av(3) holds "lon", so d1 = 51.5 and d2 =
                    ' -0.1.
                    text_parse(s, True, Chr(34) & Chr(34) & Chr(34) & Chr(34) & "@@@", av)
                    If InStr(Microsoft.VisualBasic.LCase(av(3)), "lon") Then
                        d1 = Val(av(2))
                        d2 = Val(av(4)) 'lat,lon
                    Else
                        d1 = Val(av(4))
                        d2 = Val(av(2)) 'lon,lat
                    End If
                    np += 1
                    ' A longitude below -900 gets 360 added, and the first such point sets
                    ' xbool(1), which trkpt points then read as their pen-up flag.
                    If d2 < -900 Then
                        If Not ewrap Then xbool(1) = True
                        ewrap = True
                        d2 += 360
                    End If

                    geofunctions.ll2xy(d1, d2, xx, yy, p2p)
                    prr = xx : vv = yy
                    If ttype = 1 Then
                        If prr <= iwide And vv <= ihigh And prr >= 0 And vv >= 0 Then
                            makemark(fidib, ihigh, CInt(prr), CInt(vv))
                        End If
                    ElseIf ttype = 5 Then
                        If InStr(prefpoi, "99.") Then
                            piconnew = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                                Replace(prefpoi, "99", np, , , vbTextCompare), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                            If piconnew.IsNull Then
                                lmsgbox("Unable to load " & Replace(prefpoi, "99", np, , , vbTextCompare))
                                FileClose(g)
                                tthresh = utthresh
                                Exit Sub
                            End If
                            inewdib = FreeImage.ConvertTo32Bits(piconnew)
                            If inewdib.IsNull Then
                                lmsgbox("Unable to convert " & Replace(prefpoi, "99", np, , , vbTextCompare))
                                FileClose(g)
                                tthresh = utthresh
                                Exit Sub
                            End If
                            freeimage_unload(piconnew)
                        End If
                        If prr <= iwide And vv <= ihigh And prr >= 0 And vv >= 0 Then
                            iconmark(fidib, ihigh, CInt(prr), CInt(vv), inewdib, ticon)
                        End If
                        If InStr(prefpoi, "99.") Then
                            freeimage_unload(inewdib)
                        End If
                    ElseIf ttype = 6 Then
                        ' At most 99 waypoints fit the gw arrays; a 100th shows a message and End
                        ' stops the application.
                        If ngw > 98 Then
                            lmsgbox("too many points in GPX file")
                            End
                        End If
                        ngw += 1
                        gwlat(ngw) = d1 : gwlon(ngw) = d2 : gwx(ngw) = CInt(prr) : gwy(ngw) = CInt(vv)
                        gwxoff(ngw) = 0 : gwyoff(ngw) = 0
                        ' A cmt such as "[stalk=12^-5]" splits on "=", "^" and "]" into offsets 12
                        ' and -5 for this waypoint; any other cmt is only displayed.
                        If xvalue(1) <> "" Then
                            text_parse(xvalue(1), True, "=^]", av)
                            If LCase(av(1)) = "[stalk" Then
                                gwxoff(ngw) = Val(av(2))
                                gwyoff(ngw) = Val(av(3))
                            Else
                                disptt("GPX cmt " & av(1))
                            End If
                        End If
                        ' Each waypoint gets its own numbered icon, kept in gwdib rather than
                        ' freed here.
                        piconnew = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                    Replace(prefpoi, "99", np, , , vbTextCompare), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        If piconnew.IsNull Then
                            lmsgbox("Unable to load " & Replace(prefpoi, "99", np, , , vbTextCompare))
                            FileClose(g)
                            tthresh = utthresh
                            Exit Sub
                        End If
                        gwdib(ngw) = FreeImage.ConvertTo32Bits(piconnew)
                        If gwdib(ngw).IsNull Then
                            lmsgbox("Unable to convert " & Replace(prefpoi, "99", np, , , vbTextCompare))
                            FileClose(g)
                            tthresh = utthresh
                            Exit Sub
                        End If
                        freeimage_unload(piconnew)
                    ElseIf ttype = 7 Then
                        ' For ttype 7, wpt points always start a segment; a segment start records
                        ' the point in tix/tiy and clears tleft before trackicons joins the
                        ' following points.
                        If Microsoft.VisualBasic.Left(s, 5) = "trkpt" Then linke = xbool(1)
                        If Microsoft.VisualBasic.Left(s, 5) = "rtept" Then linke = xbool(2)
                        If Microsoft.VisualBasic.Left(s, 3) = "wpt" Then linke = True
                        If linke Then tix = prr : tiy = vv : tleft = 0
                        If linke = False Then
                            trackicons(fidib, ihigh, txx, tyy, prr, vv, j, inewdib)
                        End If
                        linke = False
                        txx = prr : tyy = vv
                    Else
                        Dim tx As Integer = 2
                        If ttype = 2 Then tx = 1
                        ' In GPX, ttype 4 uses tx 5, unlike the 4 used for KML and GML.
                        If ttype = 4 Then tx = 5
                        If Microsoft.VisualBasic.Left(s, 5) = "trkpt" Then linke = xbool(1)
                        If Microsoft.VisualBasic.Left(s, 5) = "rtept" Then linke = xbool(2)
                        If linke = True Then j = 0
                        ' rtept points are exempt from the 2000-pixel gap limit, so long route
                        ' legs are still drawn.
                        If linke = False And
                        (prr <= iwide And prr >= 0 Or txx <= iwide And
                        txx >= 0) And (vv <= ihigh And vv >= 0 Or tyy <=
                        ihigh And tyy >= 0) And (Math.Abs(txx - prr) < 2000 And Math.Abs(tyy - vv) < 2000 _
                        Or Microsoft.VisualBasic.Left(s, 5) = "rtept") Then
                            drawline(fidib, ihigh, txx, tyy, prr, vv, tx, j)
                        End If
                        linke = False
                        txx = prr : tyy = vv
                    End If
                End If
            Loop
        ElseIf Microsoft.VisualBasic.LCase(IO.Path.GetExtension(filenm)) = ".wpt" Then
            ' WPT: the four header lines are skipped, using np as a loop counter before it is
            ' reset.
            For np = 1 To 4
                s = getline(bline, g, eoftr)
            Next np

            np = 0
            ngw = 0
            Do Until eoftr
                ' Same 99-waypoint limit as GPX, but here reading just stops and the points
                ' already stored are kept.
                If ngw > 98 Then
                    lmsgbox("too many points in WPT file")
                    Exit Do
                End If
                np += 1

                s = getline(bline, g, eoftr)
                text_parse(s, False, ",,,,,,,,,,,,,,,,,,,,,,,,,", av)
                ' The third and fourth comma fields are taken as latitude and longitude.
                d1 = Val(av(3)) : d2 = Val(av(4))
                geofunctions.ll2xy(d1, d2, xx, yy, p2p)
                prr = xx : vv = yy
                ngw += 1
                gwlat(ngw) = d1
                gwlon(ngw) = d2
                gwx(ngw) = CInt(prr)
                gwy(ngw) = CInt(vv)
                gwxoff(ngw) = 0
                gwyoff(ngw) = 0
                ' Each waypoint icon is loaded straight into gwdib, numbered by np.
                gwdib(ngw) = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,
                                           Replace(prefpoi, "99", np, , , vbTextCompare), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            Loop
        Else
            ' Comma-separated lines: a .plt file has six header lines, the second holding the
            ' datum name.
            linke = True
            tstart = -111
            stdin = -111
            Dim dx1 As String
            dx1 = "WGS 84"
            If LCase(IO.Path.GetExtension(filenm)) = ".plt" Then
                For np = 1 To 6
                    s = getline(bline, g, eoftr)
                    If np = 2 Then dx1 = s
                Next np
            End If

            ' finddatum looks up az for a non-"WGS 84" datum, and x2wgs then converts each point
            ' in place.
            If dx1 <> "WGS 84" Then
                finddatum(dx1, az)
            End If

            np = 0

            Do Until eoftr
                np += 1
                s = getline(bline, g, eoftr)
                ' Split is zero-based, so av(0) and av(1) here are the first two fields, unlike
                ' the one-based text_parse results.
                av = Split(s, ",")
                d1 = Val(av(0)) : d2 = Val(av(1))

                If LCase(IO.Path.GetExtension(filenm)) = ".plt" Then
                    ' The fourth field divided by 3.281 goes into the Integer i; e.g. 328.1 gives
                    ' 100, which the srtm styling below checks.
                    i = Val(av(3)) / 3.281
                End If

                If dx1 <> "WGS 84" Then
                    x2wgs(datums(az), d1, d2, 0)
                End If

                ' For the cache, ll2xyz at zoom sqlmodule.sqlz gives w1, w2, which are scaled by
                ' 256 into pixel positions.
                If drawtocache Then
                    geofunctions.ll2xyz(w1, w2, sqlmodule.sqlz, d1, d2)
                    prr = w1 * 256 : vv = w2 * 256
                Else
                    geofunctions.ll2xy(d1, d2, xx, yy, p2p)
                    prr = xx : vv = yy
                End If

                If ttype = 1 Then
                    If prr <= iwide And vv <= ihigh And prr >= 0 And vv >= 0 Then
                        makemark(fidib, ihigh, CInt(prr), CInt(vv))
                    End If
                ElseIf ttype = 5 Then
                    ' Batch POIs outside the set_minmax box are skipped; inside it, the icon
                    ' follows the type field av(3) or a "pub" name prefix, a later match replaces
                    ' an earlier one, and pubs and places of worship are left out when fname is
                    ' six characters long.
                    If Not (d1 > maxt Or d1 < mint Or d2 > maxn Or d2 < minn) Then
                        If batchmode = "-os" Then
                            ' Clearing the handle first means a type with no matching icon draws
                            ' nothing; outside -os, inewdib keeps the single prefpoi icon.
                            inewdib.SetNull()
                            If av(3) = "parking" Then inewdib = poipk
                            If Microsoft.VisualBasic.Left(av(2), 3) = "pub" And Len(fname) <> 6 Then inewdib = poiph
                            If av(3) = "pharmacy" Then inewdib = poich
                            If av(3) = "place_of_worship" And Len(fname) <> 6 Then inewdib = poipw
                            If av(3) = "toilets" Then inewdib = poipc
                            If av(3) = "lock_gate" Then inewdib = poilk
                        End If
                        If Not inewdib.IsNull Then
                            iconmark(fidib, ihigh, CInt(prr), CInt(vv), inewdib, ticon)
                        End If
                    End If
                Else
                    Dim tx As Integer = 2
                    If ttype = 2 Then tx = 1
                    ' For srtm, i a nonzero multiple of 100 gets tx 2 and others keep 1; for
                    ' srtm100, those multiples keep tx 1 while every other line gets -1 and is not
                    ' drawn, e.g. i = 250.
                    If i Mod 100 = 0 And i <> 0 Then
                        If btrack = "srtm" Then tx = 2
                    Else
                        If btrack = "srtm100" Then tx = -1
                    End If
                    If ttype = 4 Then tx = 3
                    linke = False
                    ' In .plt files a third field of 1 starts a new segment; other formats start
                    ' one only at the first line.
                    If LCase(Microsoft.VisualBasic.Right(filenm, 3)) = "plt" _
                        AndAlso Val(av(2)) = 1 Then linke = True
                    If LCase(Microsoft.VisualBasic.Right(filenm, 3)) <> "plt" Then
                        If np = 1 Then linke = True
                    End If

                    If linke = False And
                    (prr <= iwide And prr >= 0 Or txx <= iwide And txx >= 0) And
                    (vv <= ihigh And vv >= 0 Or tyy <= ihigh And tyy >= 0) _
                    And Math.Abs(txx - prr) < 2000 And Math.Abs(tyy - vv) <
                    2000 Then
                        ' For osm the dash pattern depends on whether the line contains "true".
                        If btrack = "osm" Then
                            If InStr(LCase(s), "true") Then
                                dash = 81
                            Else
                                dash = 33
                            End If
                        End If
                        ' Row keywords are tested in order foot, brid, restr, boat, so a later
                        ' match sets the dash; restr and boat also switch the colour.
                        If btrack = "row" AndAlso InStr(LCase(s), "foot") Then dash = 33
                        If btrack = "row" AndAlso InStr(LCase(s), "brid") Then dash = 81
                        If btrack = "row" AndAlso InStr(LCase(s), "restr") Then dash = 49
                        If btrack = "row" AndAlso InStr(LCase(s), "boat") Then dash = 97
                        If btrack = "row" Then
                            tcolour.rgbRed = 6
                            tcolour.rgbBlue = 70
                            tcolour.rgbGreen = 150
                            If InStr(LCase(s), "restr") Or InStr(LCase(s), "boat") Then
                                tcolour.rgbRed = 192
                                tcolour.rgbBlue = 192
                                tcolour.rgbGreen = 0
                            End If
                        End If
                        ' With tx -1 nothing is drawn, but txx/tyy still advance below, so the
                        ' next line starts from this point.
                        If tx <> -1 Then drawline(fidib, ihigh, txx, tyy,
                                                  prr, vv, tx, j)
                    End If

                    txx = prr : tyy = vv
                End If
            Loop
        End If
        ' The file is closed before the single icon is freed under the same test used to load it.
        FileClose(g)
        If (ttype = 5 And InStr(prefpoi, "99.") = 0 And batchmode <> "-os") Or ttype = 7 Then
            freeimage_unload(inewdib)
        End If
        unload_poi_icons(poipc, poipw, poipk, poich, poiph, poilk)
        ' mapchanged and overlaid flag the bitmap as altered for the rest of the form; vcdib is
        ' freed when present.
        mapchanged = True
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        overlaid = True
        disptt(np & " points loaded from " & filenm)
        If Not (vcdib.IsNull) Then
            freeimage_unload(vcdib)
        End If
        tthresh = utthresh
        ' write_cals runs only when prefeditsave is set.
        If prefeditsave Then write_cals()
' Reached only when Form10 is cancelled, which happens before any file is opened or icon loaded.
GetOut:
    End Sub

    ''' <summary>
    ''' Skips null handles, so it can be called whether or not the -os icons were loaded.
    ''' </summary>
    Private Sub unload_poi_icons(ByVal ParamArray icons() As FIBITMAP)
        For k As Integer = 0 To icons.Length - 1
            If Not icons(k).IsNull Then freeimage_unload(icons(k))
        Next
    End Sub
#End Region

End Class
