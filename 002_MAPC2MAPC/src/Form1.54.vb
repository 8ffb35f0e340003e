Option Compare Text

Imports System.IO
Imports Ionic.Zip

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes every tile of a Garmin JNX file into a mobile atlas, one write_mobile_atlas call per
    ''' tile as esri2mobat does, coarse levels first so finer tiles are merged over them. In batch
    ''' the directive, zoom range and mapath are already set; otherwise the output folder is asked
    ''' for and each tile goes to its own zoom as a z\x\y tile folder.
    ''' </summary>
    Private Sub jnx2mobat(ByVal jnxfile As String)
        Dim fileno2 As Short
        Dim ii, i, j, k, lp, montype, ntl, nlev As Integer
        Dim bimu As String = "II"
        Dim tn, te, ts, tw, l10, l1plon As Double
        Dim tsize As Integer
        Dim toff As Long
        Dim b As Byte
        Dim smode As String = batchmode
        Dim smin As Integer = mazmin
        Dim smax As Integer = mazmax
        Dim ntiles(20), tpos(20), order(20) As Integer
        Dim dpp(20) As Double
        ' Coordinates are signed 32-bit fractions of 180 degrees; a Double factor keeps the
        ' product out of Integer arithmetic.
        Dim jscale As Double = 180 / (2 ^ 31 - 1)

        ' Each write_mobile_atlas call rebuilds these formats' whole output, so only the last tile
        ' would remain.
        If batchmode = "-mz" Or batchmode = "-mx" Or batchmode = "-mq" Or batchmode = "-mf" Or batchmode = "-mc" Or batchmode = "-mo" Then
            lmsgbox("JNX input cannot be written as " & batchmode)
            Exit Sub
        End If
        If batchmode = "" Then
            FolderBrowserDialog1.Description = "Set folder for saving maps"
            FolderBrowserDialog1.SelectedPath = Path.GetDirectoryName(jnxfile)
            If FolderBrowserDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
            mapath = FolderBrowserDialog1.SelectedPath & "\"
            vlat = 0
            vlon = 0
            vpath = mapath & "\{z}\{x}\{y}.png"
            vzoom = -1
            vn = 0
            smode = "jm"
        End If
        fstem = Path.GetDirectoryName(jnxfile)
        fname = Path.GetFileNameWithoutExtension(jnxfile)
        Cursor.Current = Cursors.WaitCursor

        ' Header, level table and tile table are read as Module6.jnx2kmz reads them.
        fileno2 = FreeFile()
        FileOpen(fileno2, jnxfile, OpenMode.Binary, OpenAccess.Read)
        ii = 0
        montype = gettlong(fileno2, ii, bimu)
        ' Device id and the map's N, E, S, W are not needed here.
        ii = ii + 20
        nlev = gettlong(fileno2, ii, bimu)
        If nlev < 1 Or nlev > UBound(ntiles) Then
            FileClose(fileno2)
            Cursor.Current = Cursors.Default
            lmsgbox("Invalid level count " & nlev)
            Exit Sub
        End If
        ' Expiry, product id, CRC, signature version and signature offset.
        ii = ii + 20
        If montype = 4 Then ii = ii + 4
        If montype = 6 Then ii = ii - 4 + 16
        For i = 1 To nlev
            ntiles(i) = gettlong(fileno2, ii, bimu)
            tpos(i) = gettlong(fileno2, ii, bimu)
            ii = ii + 4
            If montype = 4 Then
                ' A long, then the zero-terminated copyright string.
                ii = ii + 4
                Do
                    FileGet(fileno2, b, ii + 1)
                    ii += 1
                Loop Until b = 0
            End If
            If montype = 6 Then ii += 4
            ' A level's coarseness is its first tile's degrees of longitude per pixel.
            k = tpos(i)
            tn = gettlong(fileno2, k, bimu) * jscale
            te = gettlong(fileno2, k, bimu) * jscale
            ts = gettlong(fileno2, k, bimu) * jscale
            tw = gettlong(fileno2, k, bimu) * jscale
            j = gettint(fileno2, k, bimu)
            If j > 0 Then dpp(i) = Math.Abs(te - tw) / j
            order(i) = i
        Next
        ' Coarsest level first.
        For i = 1 To nlev - 1
            For j = i + 1 To nlev
                If dpp(order(j)) > dpp(order(i)) Then k = order(i) : order(i) = order(j) : order(j) = k
            Next
        Next

        For lp = 1 To nlev
            i = order(lp)
            disptt("level " & i & " : " & ntiles(i) & " tiles")
            k = tpos(i)
            For ntl = 1 To ntiles(i)
                Application.DoEvents()
                ' Tile bounds are stored north, east, south, west.
                tn = gettlong(fileno2, k, bimu) * jscale
                te = gettlong(fileno2, k, bimu) * jscale
                ts = gettlong(fileno2, k, bimu) * jscale
                tw = gettlong(fileno2, k, bimu) * jscale
                gettint(fileno2, k, bimu)
                gettint(fileno2, k, bimu)
                tsize = gettlong(fileno2, k, bimu)
                toff = getulong(fileno2, k, bimu)
                If tsize < 0 Or tsize > LOF(fileno2) Then
                    disptt("Invalid tile size " & tsize)
                    Continue For
                End If
                ' The stored JPEG lacks its FF D8 start marker: the two bytes before the tile are
                ' read with it and overwritten, as Module6's buildjpg does.
                Dim bjpg(tsize + 1) As Byte
                FileGet(fileno2, bjpg, toff - 1, False)
                bjpg(0) = &HFF
                bjpg(1) = &HD8
                Dim stream As FIMEMORY = FreeImage.OpenMemory(Nothing, UBound(bjpg) + 1)
                FreeImage.WriteMemory(bjpg, UBound(bjpg) + 1, 1, stream)
                FreeImage.SeekMemory(stream, 0, SeekOrigin.Begin)
                fidib = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_JPEG, stream, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                FreeImage.CloseMemory(stream)
                If fidib.IsNull Then
                    disptt("unable to load JNX tile " & ntl & " of level " & i)
                    Continue For
                End If
                iwide = FreeImage.GetWidth(fidib)
                ihigh = FreeImage.GetHeight(fidib)

                ' A plain latitude/longitude grid on WGS 84 from the tile's corners.
                p2p.Initialize()
                finddatum("WGS 84", p2p.datum)
                p2p.x0 = tw
                p2p.y0 = tn
                p2p.tf1 = (te - tw) / iwide
                p2p.tf4 = (ts - tn) / ihigh
                aspect((tn + ts) / 2, (te + tw) / 2, l10, l1plon)
                d3 = l10 * Math.Abs(p2p.tf1)
                If smode = "jm" Then
                    vlat = (vlat * vn + tn) / (vn + 1)
                    vlon = (vlon * vn + tw) / (vn + 1)
                    vn = vn + 1
                End If

                ' write_mobile_atlas may clear batchmode and fix the zoom range on its first call,
                ' so both are set again for every tile.
                batchmode = smode
                mazmin = smin
                mazmax = smax
                write_mobile_atlas()
                freeimage_unload(fidib)
            Next
        Next
        FileClose(fileno2)
        batchmode = smode
        If batchmode = "jm" Then batchmode = ""
        mazmin = smin
        mazmax = smax
        Cursor.Current = Cursors.Default
        cpath = mapath
        disptt("Done JNX to Mobile Atlas")
    End Sub

    ''' <summary>
    ''' Writes every GroundOverlay of a KMZ into a mobile atlas folder, one write_mobile_atlas call
    ''' per overlay at its own zoom, as esri2mobat does per tile. The unpacked KMZ is removed
    ''' afterwards.
    ''' </summary>
    Private Sub kmz2mobat(ByVal kmzfile As String)
        Dim kfiles(1000) As String
        Dim xsplit() As String = New String(20) {}
        Dim theta(12) As Double
        Dim kk, ifile, jplace, iplace, novl As Integer
        Dim xfnam1, kpath, gfile As String
        Dim xadd As Boolean
        Dim north, south, east, west, rotangle, thelat, thelon, l10, l1plon As Double
        Dim iofsetx, iofsety, latcen, loncen As Double
        Dim client As New System.Net.WebClient
        Dim xb1 As Byte()
        Dim downloaded As Boolean

        FolderBrowserDialog1.Description = "Set folder for saving maps"
        FolderBrowserDialog1.SelectedPath = Path.GetDirectoryName(kmzfile)
        If FolderBrowserDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
        mapath = FolderBrowserDialog1.SelectedPath & "\"
        vlat = 0
        vlon = 0
        vpath = mapath & "\{z}\{x}\{y}.png"
        vzoom = -1
        vn = 0
        Cursor.Current = Cursors.WaitCursor

        fstem = Path.GetDirectoryName(kmzfile)
        fname = Path.GetFileNameWithoutExtension(kmzfile)
        fext = Mid(Path.GetExtension(kmzfile), 2)
        gfile = kmzfile
        getkmz(gfile)
        kpath = fstem
        ' Image sizes from an earlier map would raise a size warning for every overlay.
        inw = 0
        inh = 0

        xfield(1) = "href"
        xfield(2) = "north"
        xfield(3) = "south"
        xfield(4) = "east"
        xfield(5) = "west"
        xfield(6) = "rotation"
        xfield(7) = "coordinates"
        xtestword(1) = "gx:LatLonQuad"
        xeofword = "/kml"
        kmlk = 0
        buildklist(kfiles, kpath)
        novl = 0
        For kk = 1 To kmlk
            ifile = FreeFile()
            FileOpen(ifile, kfiles(kk), OpenMode.Input)
            Try
            xfnam1 = ""
            xadd = False
            xfl = 0
            xpos = 1
            Do
                getxml(xfnam1, "GroundOverlay", "GroundOverlay", "GroundOverlay", 7, 1, xadd, ifile)
                If xadd Then Exit Do
                If InStr(LCase(xvalue(1)), "legend") <> 0 Then Continue Do

                ' The image, as getkml finds it.
                downloaded = False
                If InStr(xvalue(1), "http:") <> 0 Or InStr(xvalue(1), "https:") <> 0 Then
                    xb1 = client.DownloadData(xvalue(1))
                    ipath = Path.GetTempPath() & "\img" & logno & "_" & novl & "." & Strings.Right(xvalue(1), 3)
                    File.WriteAllBytes(ipath, xb1)
                    downloaded = True
                Else
                    If InStr(xvalue(1), "[") <> 0 Then
                        xvalue(1) = Replace(xvalue(1), "[", "", 1, -1, CompareMethod.Text)
                        xvalue(1) = Replace(xvalue(1), "]]>", "", 1, -1, CompareMethod.Text)
                        xvalue(1) = Replace(xvalue(1), "]]", "", 1, -1, CompareMethod.Text)
                    End If
                    xvalue(1) = Replace(xvalue(1), "/", "\", 1, -1, CompareMethod.Text)
                    If InStr(xvalue(1), ":") <> 0 Then
                        ipath = xvalue(1)
                    Else
                        ipath = Path.GetDirectoryName(kfiles(kk)) & "\" & xvalue(1)
                    End If
                End If
                ipath = Replace(ipath, "\..", "", 1, -1, CompareMethod.Text)
                getidata(ipath, iwide, ihigh)
                If fidib.IsNull Or iwide = 0 Then Continue Do

                ' The overlay's world, built as getkml builds it.
                p2p.Initialize()
                finddatum("WGS 84", p2p.datum)
                rotangle = 0
                If xvalue(7) <> "" Then
                    xvalue(7) = Replace(xvalue(7), "  ", " ", 1, -1, CompareMethod.Text)
                    xvalue(7) = Replace(xvalue(7), " ", ",", 1, -1, CompareMethod.Text)
                    jplace = text_parse(xvalue(7), True, ",,,,,,,,,,,,,", xsplit)
                    For iplace = 1 To 12
                        theta(iplace) = Val(Trim(xsplit(iplace)))
                    Next
                End If
                If xvalue(7) <> "" And xbool(1) Then
                    ' gx:LatLonQuad: corners counter-clockwise from the lower left.
                    jpts = 4
                    If jplace = 8 Or jplace = 9 Then
                        lat(1) = theta(2) : lon(1) = theta(1)
                        lat(2) = theta(4) : lon(2) = theta(3)
                        lat(3) = theta(6) : lon(3) = theta(5)
                        lat(4) = theta(8) : lon(4) = theta(7)
                    Else
                        lat(1) = theta(2) : lon(1) = theta(1)
                        lat(2) = theta(5) : lon(2) = theta(4)
                        lat(3) = theta(8) : lon(3) = theta(7)
                        lat(4) = theta(11) : lon(4) = theta(10)
                    End If
                    pix(1) = 0 : piy(1) = ihigh
                    pix(2) = iwide : piy(2) = ihigh
                    pix(3) = iwide : piy(3) = 0
                    pix(4) = 0 : piy(4) = 0
                    For iplace = 1 To 4
                        plat(iplace) = lat(iplace)
                        plon(iplace) = lon(iplace)
                    Next
                    If prefbilinear AndAlso jpts = 4 AndAlso bilok() Then
                        bi_setup(p2p)
                    Else
                        fit(lat, lon, pix, piy, p2p, "L", jpts)
                        p2p.grid = 0
                    End If
                    thelat = (lat(1) + lat(3)) / 2
                    thelon = (lon(1) + lon(3)) / 2
                Else
                    If xvalue(7) <> "" Then
                        If jplace = 8 Then
                            loncen = (theta(1) + theta(7)) / 2
                            latcen = (theta(3) + theta(5)) / 2
                            iofsety = (theta(2) + theta(4)) / 2
                            iofsetx = (theta(6) + theta(8)) / 2
                            rotangle = Math.Atan((theta(6) - theta(8)) / (theta(3) - theta(1)))
                        Else
                            iofsety = (theta(2) + theta(5)) / 2
                            iofsetx = (theta(8) + theta(11)) / 2
                            loncen = (theta(1) + theta(10)) / 2
                            latcen = (theta(4) + theta(7)) / 2
                            rotangle = Math.Atan((theta(5) - theta(2)) / (theta(4) - theta(1)))
                        End If
                        north = iofsetx : south = iofsety : east = latcen : west = loncen
                    Else
                        north = Val(xvalue(2))
                        south = Val(xvalue(3))
                        east = Val(xvalue(4))
                        west = Val(xvalue(5))
                        rotangle = Val(xvalue(6)) * kdeg2rad
                    End If
                    thelat = (north + south) / 2
                    thelon = (east + west) / 2
                    p2p.tf1 = (east - west) / iwide * Math.Cos(rotangle)
                    p2p.tf2 = (south - north) / ihigh * Math.Sin(rotangle) * -1
                    p2p.tf3 = (east - west) / iwide * Math.Sin(rotangle)
                    p2p.tf4 = (south - north) / ihigh * Math.Cos(rotangle)
                    p2p.x0 = thelon - (iwide / 2 * p2p.tf1) - (ihigh / 2 * p2p.tf3)
                    p2p.y0 = thelat - (iwide / 2 * p2p.tf2) - (ihigh / 2 * p2p.tf4)
                End If
                ' Ground size of a pixel along the image's x axis.
                aspect(thelat, thelon, l10, l1plon)
                d3 = Math.Sqrt((l10 * p2p.tf1) ^ 2 + (l1plon * p2p.tf2) ^ 2)
                vlat = (vlat * vn + thelat) / (vn + 1)
                vlon = (vlon * vn + thelon) / (vn + 1)
                vn = vn + 1

                novl = novl + 1
                disptt("overlay " & novl & " " & ipath)
                ' write_mobile_atlas clears batchmode outside expert mode, so it is set per call.
                batchmode = "jm"
                write_mobile_atlas()
                freeimage_unload(fidib)
                If downloaded Then Kill(ipath)
            Loop
            Finally
            FileClose(ifile)
            End Try
        Next
        batchmode = ""

        ' getkmz left fstem on the unpacked folder.
        If Directory.Exists(kpath) Then Directory.Delete(kpath, True)
        fstem = kmzfstem
        fname = kmzfname
        fext = "kmz"
        kmzfname = ""
        Cursor.Current = Cursors.Default
        If novl = 0 Then lmsgbox("No Groundoverlay in KML") : Exit Sub
        cpath = mapath
        disptt("Done KMZ to Mobile Atlas : " & novl & " overlays")
    End Sub

End Class
