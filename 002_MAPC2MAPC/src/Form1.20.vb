Option Compare Text

Imports System.IO
Imports FreeImageAPI


Partial Friend Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Builds a georeferenced map from KML GroundOverlay entries. Each overlay gets its own
    ''' pixel-to-lat/lon transform, stored in igo1. The first overlay fixes the reference grid itr,
    ''' scaled by kmlscale. When more than one overlay is found, every tile is resampled into one
    ''' mosaic bitmap. The mosaic is held in memory, or in virtual storage when that is preferred or
    ''' allocation fails. Results are left in the shared globals fidib, iwide, ihigh, p2ll, pix/piy
    ''' and lat/lon.
    ''' </summary>
    Private Sub getkml(gstem As String)
        Dim xfnam, xfnam1 As String
        Dim xadd As Boolean
        Dim ifile As Integer
        Dim xsplit() As String = New String(20) {}
        Dim thedir As String
        Dim kk As Integer
        Dim thelat, thelon As Double
        Dim theta(12) As Double
        Dim iplace, jplace As Integer
        Dim maxxfl As Integer = 1
        Dim indata As String
        Dim itr As geofunctions.world
        Dim rotangle, latcen, loncen As Double
        Dim orgx, orgy As Double
        Dim fx, fy As Single
        Dim iofsetx, iofsety As Double
        Dim igo1(6000) As geofunctions.world
        Dim iname(6000) As String
        Dim iused(6000) As Boolean
        Dim kminx, kmaxx, kminy, kmaxy As Integer
        Dim pwidth As FIBITMAP
        Dim ax As Integer
        Dim client As New System.Net.WebClient
        Dim divimg(1000) As String
        Dim iplt As Integer
        Dim xb1 As Byte()
        Dim ii, jj, idep As Integer
        Dim rgbt As RGBQUAD
        Dim minx, miny, maxx, maxy As Integer
        Dim isok As Boolean

        ' A path ending in a backslash is already the directory; otherwise only its directory part
        ' is kept. This directory is passed to buildklist.
        If Strings.Right(gstem, 1) <> "\" Then
            thedir = IO.Path.GetDirectoryName(gstem)
        Else
            thedir = gstem
        End If

        ' Bits per pixel for the mosaic bitmap, which FreeImage.Allocate later creates as a 24-bit
        ' image.
        ax = 24
        ' specify the keywords to look for
        xfield(1) = "href"
        ' getxml reads the field order set up here. xvalue(1) is the image href, xvalue(2) to
        ' xvalue(6) are the north, south, east, west and rotation values, and xvalue(7) is the
        ' coordinate list. The later parsing relies on exactly this order.
        xfield(2) = "north"
        xfield(3) = "south"
        xfield(4) = "east"
        xfield(5) = "west"
        xfield(6) = "rotation"
        xfield(7) = "coordinates"
        xtestword(1) = "gx:LatLonQuad"
        xeofword = "/kml"
        iplt = 0

        ' The loop below reads divimg(kmlk) down to divimg(1). With no KMZ name only gstem is
        ' read. Otherwise the list depends on buildklist leaving kmlk at the number of entries it
        ' filled.
        kmlk = 0
        If kmzfname = "" Then
            kmlk = 1
            divimg(1) = gstem
        Else
            buildklist(divimg, thedir)
        End If
        'add to the groundoverlay details
        For kk = kmlk To 1 Step -1
            xfnam = divimg(kk)

            If LCase(Path.GetExtension(xfnam)) = ".kml" Then

                xfnam1 = ""
                xadd = False

                ' The Try/Finally closes the file handle even if a download, image load or parse
                ' step throws partway through.
                ifile = FreeFile()
                FileOpen(ifile, xfnam, OpenMode.Input)
                Try

                ' xfl and xpos are shared with getxml and must be reset for each file before the
                ' first getxml call on it.
                xfl = 0
                xpos = 1
                Do Until xadd = True

                    getxml(xfnam1, "GroundOverlay", "GroundOverlay", "GroundOverlay", 7, 1, xadd, ifile)

                    ' Overlays whose href contains "legend", in any case, are skipped. Legend
                    ' images are therefore never placed in the mosaic.
                    If InStr(LCase(xvalue(1)), "legend") = 0 Then
                        If xadd = False Then
                            ' This checks xfl as left by getxml. A nonzero value below the highest
                            ' seen so far skips the overlay. A new highest value reuses the
                            ' current slot instead of adding one. Any other value starts a new
                            ' slot. Slot 1 is forced even for the very first entry.
                            If xfl > 0 And xfl < maxxfl Then

                            Else

                                If xfl > maxxfl Then
                                    maxxfl = xfl
                                Else
                                    iplt = iplt + 1
                                End If
                                If iplt = 0 Then iplt = 1

                                ' The three parallel arrays grow together in steps of 1000. This
                                ' keeps igo1, iname and iused indexable by the same iplt.
                                If iplt > UBound(iused) Then
                                    ReDim Preserve igo1(UBound(iused) + 1000)
                                    ReDim Preserve iname(UBound(iused) + 1000)
                                    ReDim Preserve iused(UBound(iused) + 1000)
                                End If
                                iused(iplt) = False

                                indatn = "WGS 84"
                                finddatum(indatn, indati)

                                ' Remote images are downloaded into the temp folder. The file
                                ' extension is the last three characters of the URL, so
                                ' ".../t.png" gives "png". iused marks these files so they are
                                ' deleted at the end of the sub.
                                If InStr(xvalue(1), "http:") <> 0 Or InStr(xvalue(1), "https:") <> 0 Then
                                    iused(iplt) = True
                                    indata = xvalue(1)
                                    xb1 = client.DownloadData(indata)
                                    File.WriteAllBytes(IO.Path.GetTempPath() & "\img" & logno & "_" & iplt & "." & Strings.Right(indata, 3), xb1)
                                    ipath = IO.Path.GetTempPath() & "\img" & logno & "_" & iplt & "." & Strings.Right(indata, 3)
                                Else
                                    ' The CDATA brackets are stripped from the href, and forward
                                    ' slashes are turned into backslashes. A path with no drive
                                    ' colon is taken as relative to fstem.
                                    If InStr(xvalue(1), "[") <> 0 Then
                                        '  scan for <description> CDATA
                                        xvalue(1) = Replace(xvalue(1), "[", "", 1, -1, CompareMethod.Text)
                                        xvalue(1) = Replace(xvalue(1), "]]>", "", 1, -1, CompareMethod.Text)
                                        xvalue(1) = Replace(xvalue(1), "]]", "", 1, -1, CompareMethod.Text)
                                    End If

                                    xvalue(1) = Replace(xvalue(1), "/", "\", 1, -1, CompareMethod.Text)
                                    If InStr(xvalue(1), ":") <> 0 Then
                                        ipath = xvalue(1)
                                    Else
                                        ipath = fstem & "\" & xvalue(1)
                                    End If
                                End If
                                ' Each "\.." is removed, so "a\..\b.jpg" becomes "a\b.jpg".
                                ipath = Replace(ipath, "\..", "", 1, -1, CompareMethod.Text)

                                getidata(ipath, iwide, ihigh)
                                iname(iplt) = ipath
                                p2ll.Initialize()

                                p2ll.grid = 0
                                p2ll.datum = indati
                                ' Runs of whitespace become commas, so "1,2,0 3,4,0" turns into
                                ' "1,2,0,3,4,0". The list is then split into theta(1..12), and
                                ' jplace holds the count of parsed values.
                                If xvalue(7) <> "" Then
                                    xvalue(7) = Replace(xvalue(7), "  ", " ", 1, -1, CompareMethod.Text)
                                    xvalue(7) = Replace(xvalue(7), " ", ",", 1, -1, CompareMethod.Text)
                                    jplace = text_parse(xvalue(7), True, ",,,,,,,,,,,,,", xsplit)
                                    For iplace = 1 To 12
                                        theta(iplace) = Val(Trim(xsplit(iplace)))
                                    Next

                                    '  I had to alter my algorithm for decoding the LatLonQuad because a coordinate from BirdsEyeView did not appear to fit the boundaries of the groundoverlay exactly.
                                    '  If we change the LatLonQuad coordinates back to individual north/south/east/west bounds then the old algorithm would be used.
                                    If xbool(1) = True Then
                                        jpts = 4
                                        ' A count of 8 or 9 means lon,lat pairs. Any other count
                                        ' is read as lon,lat,alt triples, skipping every third
                                        ' value. The four corners are taken in KML LatLonQuad
                                        ' order: lower-left, lower-right, upper-right, upper-left.
                                        If jplace = 8 Or jplace = 9 Then
                                            lat(1) = theta(2)
                                            lon(1) = theta(1)
                                            lat(2) = theta(4)
                                            lon(2) = theta(3)
                                            lat(3) = theta(6)
                                            lon(3) = theta(5)
                                            lat(4) = theta(8)
                                            lon(4) = theta(7)
                                        Else
                                            lat(1) = theta(2)
                                            lon(1) = theta(1)
                                            lat(2) = theta(5)
                                            lon(2) = theta(4)
                                            lat(3) = theta(8)
                                            lon(3) = theta(7)
                                            lat(4) = theta(11)
                                            lon(4) = theta(10)
                                        End If

                                        ' Pixel corners pair with the quad corners above, with y
                                        ' counting down from the top. Lower-left is therefore (0,
                                        ' ihigh) and upper-left is (0, 0).
                                        pix(1) = 0
                                        piy(1) = ihigh
                                        pix(2) = iwide
                                        piy(2) = ihigh
                                        pix(3) = iwide
                                        piy(3) = 0
                                        pix(4) = 0
                                        piy(4) = 0

                                        For ii = 1 To 4
                                            plat(ii) = lat(ii)
                                            plon(ii) = lon(ii)
                                        Next

                                        ' better transformation using bilinear interpolation
                                        If prefbilinear AndAlso jpts = 4 AndAlso bilok() Then
                                            bi_setup(p2p)
                                            disptt("Using BiLinear interpolation")
                                            p2ll = p2p
                                        Else
                                            ' use least squares to fit a 1st order polynomial to the points
                                            fit(lat, lon, pix, piy, p2ll, "L", jpts)
                                        End If

                                    Else
                                        ' This path is for coordinates without the quad flag. Box
                                        ' edges and a rotation angle in radians are derived from
                                        ' the corner values. They are then fed into the same
                                        ' formula as plain north/south/east/west bounds.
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
                                    End If
                                Else
                                    ' Despite their names, iofsetx holds north, iofsety south,
                                    ' latcen east and loncen west. The formula below depends on
                                    ' this assignment.
                                    iofsetx = Val(xvalue(2))
                                    iofsety = Val(xvalue(3))
                                    latcen = Val(xvalue(4))
                                    loncen = Val(xvalue(5))
                                    rotangle = Val(xvalue(6)) * kdeg2rad
                                End If
                                ' Example: north 51, south 50, east 1, west 0, rotation 0, on a
                                ' 1000x500 image. This gives thelat 50.5, thelon 0.5, tf1 0.001,
                                ' tf4 -0.002 and tf2 = tf3 = 0. Then x0 = 0 and y0 = 51, so the
                                ' centre pixel (500, 250) lands on the box centre.
                                If xbool(1) = False Then
                                    thelat = (iofsetx + iofsety) / 2
                                    thelon = (latcen + loncen) / 2

                                    p2ll.tf1 = (latcen - loncen) / iwide * Math.Cos(rotangle)
                                    p2ll.tf2 = (iofsety - iofsetx) / ihigh * Math.Sin(rotangle) * -1
                                    p2ll.tf3 = (latcen - loncen) / iwide * Math.Sin(rotangle)
                                    p2ll.tf4 = (iofsety - iofsetx) / ihigh * Math.Cos(rotangle)

                                    If rotangle > 200 Then
                                        p2ll.tf2 = (iofsety - iofsetx) / iwide * Math.Sin(rotangle) * -1
                                        p2ll.tf4 = (iofsety - iofsetx) / iwide * Math.Cos(rotangle)
                                    End If

                                    p2ll.x0 = thelon - (iwide / 2 * p2ll.tf1) - (ihigh / 2 * p2ll.tf3)
                                    p2ll.y0 = thelat - (iwide / 2 * p2ll.tf2) - (ihigh / 2 * p2ll.tf4)

                                End If
                                igo1(iplt).Initialize()
                                igo1(iplt) = p2ll
                                ' The first overlay becomes the reference grid itr. Its scale
                                ' factors are multiplied by kmlscale, and its bounds start at the
                                ' image size divided by kmlscale, rounded to an integer. For
                                ' example, 1001 pixels with kmlscale 2 gives kmaxx 500.
                                If iplt = 1 Then
                                    itr.Initialize()
                                    itr = p2ll
                                    itr.tf1 *= kmlscale
                                    itr.tf2 *= kmlscale
                                    itr.tf3 *= kmlscale
                                    itr.tf4 *= kmlscale
                                    orgx = itr.x0
                                    orgy = itr.y0
                                    kminx = 0
                                    kminy = 0
                                    kmaxx = iwide - 1
                                    kmaxx /= kmlscale
                                    kmaxy = ihigh - 1
                                    kmaxy /= kmlscale
                                Else
                                    ' Every later overlay has its four corners converted to
                                    ' lat/lon and then into itr pixel space. This widens the
                                    ' bounding box, and the box can go negative.
                                    xy2ll(0, 0, thelat, thelon, p2ll)
                                    ll2xy(thelat, thelon, fx, fy, itr)
                                    kminx = min(kminx, fx)
                                    kminy = min(kminy, fy)
                                    kmaxx = max(kmaxx, fx)
                                    kmaxy = max(kmaxy, fy)
                                    xy2ll(iwide - 1, 0, thelat, thelon, p2ll)
                                    ll2xy(thelat, thelon, fx, fy, itr)
                                    kminx = min(kminx, fx)
                                    kminy = min(kminy, fy)
                                    kmaxx = max(kmaxx, fx)
                                    kmaxy = max(kmaxy, fy)
                                    xy2ll(0, ihigh - 1, thelat, thelon, p2ll)
                                    ll2xy(thelat, thelon, fx, fy, itr)
                                    kminx = min(kminx, fx)
                                    kminy = min(kminy, fy)
                                    kmaxx = max(kmaxx, fx)
                                    kmaxy = max(kmaxy, fy)
                                    xy2ll(iwide - 1, ihigh - 1, thelat, thelon, p2ll)
                                    ll2xy(thelat, thelon, fx, fy, itr)
                                    kminx = min(kminx, fx)
                                    kminy = min(kminy, fy)
                                    kmaxx = max(kmaxx, fx)
                                    kmaxy = max(kmaxy, fy)
                                End If

                            End If
                        End If
                    End If

                Loop
                Finally
                FileClose(ifile)
                End Try

            End If
        Next

        If iplt = 0 Then
            lmsgbox("No Groundoverlay in KML")
            Exit Sub
        End If

        no_inpals = 0

        disptt(kminx & " minxy " & kminy & " - " & kmaxx & " maxxy " & kmaxy)
        ' Bounds become sizes. For example, kminx -200 and kmaxx 799 give a width of 1000.
        kmaxy = kmaxy - kminy + 1
        kmaxx = kmaxx - kminx + 1

        ' The itr origin is moved to the box's top-left corner, so that mosaic pixel (0,0) is that
        ' corner. xy2ll returns lat into orgy and lon into orgx, which then become y0 and x0.
        xy2ll(kminx, kminy, orgy, orgx, itr)
        itr.x0 = orgx : itr.y0 = orgy
        p2ll = itr

        ' With a single overlay no mosaic is built. The original image stays loaded, and its four
        ' corner control points are taken from the scaled reference transform.
        If iplt = 1 Then
            jpts = 4
            pix(1) = 0 : piy(1) = 0
            pix(2) = iwide - 1 : piy(2) = 0
            pix(3) = iwide - 1 : piy(3) = ihigh - 1
            pix(4) = 0 : piy(4) = ihigh - 1
            For iplace = 1 To jpts
                xy2ll(pix(iplace), piy(iplace), lat(iplace), lon(iplace), p2ll)
                ldisptt("lat " & lat(iplace) & " lon " & lon(iplace))
            Next
        Else

            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = iplt
            ProgressBar1.Value = 0
            ProgressBar1.Visible = True

            kmlvs = prefvmread

            pwidth.SetNull()
            ' Virtual storage is used when prefvmread requests it or when FreeImage cannot
            ' allocate the full-size bitmap.
            If kmlvs = False Then pwidth = FreeImageAPI.FreeImage.Allocate(kmaxx, kmaxy, ax)

            If pwidth.IsNull Then
                lmsgbox("Using virtual storage " & kmaxx & " x " & kmaxy)
                getkmlvif(kmaxx, kmaxy)
                kmlvs = True
            End If

            If kmlvs = False Then freeimage_clear(pwidth)
            ldisptt("allocate " & kmaxx & " " & kmaxy)

            ProgressBar1.Value = 0
            For idep = 1 To iplt
                ProgressBar1.Value = idep
                Application.DoEvents()
                ' Tiles whose degrees-per-pixel exceed 1.8 times that of the first tile are
                ' skipped. For example, with tile 1 at 0.001, a tile at 0.002 is dropped and one
                ' at 0.0015 is kept.
                If Not (Math.Abs(igo1(idep).tf1) > (Math.Abs(igo1(1).tf1) * 1.8)) Then

                    getidata(iname(idep), iwide, ihigh)
                    ' End stops the whole application when a tile fails to load.
                    If fidib.IsNull Then
                        lmsgbox("Unable to load KML tile " & idep)
                        End
                    End If

                    miny = 999999
                    minx = 999999
                    maxy = -999999
                    maxx = -999999
                    ' The loops step by the full width and height, so they visit just the four
                    ' tile corners. These give the tile's footprint in mosaic pixels.
                    For ii = 0 To iwide Step iwide
                        For jj = 0 To ihigh Step ihigh
                            xy2ll(ii, jj, thelat, thelon, igo1(idep))
                            ll2xy(thelat, thelon, fx, fy, itr)
                            minx = min(minx, fx)
                            maxx = max(maxx, fx)
                            miny = min(miny, fy)
                            maxy = max(maxy, fy)
                        Next
                    Next

                    ' Inverse mapping: each mosaic pixel in the footprint is traced back to a tile
                    ' pixel. Sampling from the tile this way leaves no holes in the output. Y is
                    ' flipped on both reads and writes, since FreeImage stores scanlines
                    ' bottom-up.
                    For ii = minx To maxx
                        For jj = miny To maxy
                            xy2ll(ii, jj, thelat, thelon, itr)
                            ll2xy(thelat, thelon, fx, fy, igo1(idep))
                            If fx >= 0 And fx <= iwide And fy > 0 And fy <= ihigh Then
                                isok = pixelsquare(fidib, fx, ihigh - fy, rgbt)
                                If isok Then
                                    If kmlvs = True Then
                                        vmImage_SetPixelcolour(ii, kmaxy - jj, rgbt)
                                    Else
                                        ' In memory mode a pixel is written only inside the bitmap
                                        ' height, and only when pixelsquare left rgbReserved at
                                        ' 255.
                                        If jj <= kmaxy AndAlso rgbt.rgbReserved = 255 Then
                                            FreeImage.SetPixelColor(pwidth, ii, kmaxy - jj, rgbt)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            Next

            ' This releases the last tile loaded before fidib is pointed at the finished mosaic.
            freeimage_unload(fidib)

            If kmlvs Then
                fidib = FIDIBVM
            Else
                fidib = pwidth
            End If

            ' The mosaic now stands in for the loaded image. Its size and corner control points
            ' come from the shifted reference transform.
            iwide = kmaxx
            ihigh = kmaxy
            ipath = "blank.map"
            fipath = ipath
            jpts = 4
            pix(1) = 0 : piy(1) = 0
            pix(2) = iwide - 1 : piy(2) = 0
            pix(3) = iwide - 1 : piy(3) = ihigh - 1
            pix(4) = 0 : piy(4) = ihigh - 1
            For iplace = 1 To jpts
                xy2ll(pix(iplace), piy(iplace), lat(iplace), lon(iplace), p2ll)
            Next
        End If

        ' Only temp files downloaded from URLs are deleted. Local overlay images are left in
        ' place.
        For ifile = 1 To iplt
            If iused(ifile) Then Kill(iname(ifile))
        Next
        ProgressBar1.Visible = False

        mapchanged = True
        ipath = fstem & "\" & fname & ".xxx"
        ' A mosaic built from a plain KML exits here, before the names are switched to the KMZ
        ' stem and name.
        If kmzfname = "" And iplt > 1 Then
            MsgBox("Image needs to be saved (write/crop/rescale)" & vbCrLf &
            "before creating Garmin or Trekbuddy tiles", vbQuestion)
            Exit Sub
        End If

        If fname = "doc" Then fstem = kmzfstem : fname = kmzfname
        If iplt > 1 Then fstem = kmzfstem : fname = kmzfname


        ' A leading caret is added to a non-empty KMZ name before returning.
        If kmzfname <> "" Then
            kmzfname = "^" & kmzfname
        End If

    End Sub

End Class
