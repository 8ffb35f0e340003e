' Exports a georeferenced map image as KML ground overlays. putGopt covers the areas around loaded
' tracks with JPEG tiles and packs them with a doc.kml into a stored (uncompressed) KMZ. putkml
' writes one overlay for the whole image into a plain .kml file. Both take the overlay rotation
' from the p2ll transform terms and the corner coordinates from xy2ll through p2p. They share form
' state such as fidib, iwide, ihigh, fname, fstem and the pref settings, and both set state to 2
' when done. putGopt needs a loaded map and tracks, and relies on dogtracks to mark which grid
' cells hold track.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Math
Imports FreeImageAPI
Imports Ionic.Zip
Imports BitMiracle.LibTiff.Classic


Partial Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a grid of 32-pixel cells, marks cells near tracks, then sweeps across the grid column
    ''' by column. At each step it picks the tile width and height whose tiles hold the most marked
    ''' cells on average, crops and saves those tiles, and writes one GroundOverlay per tile.
    ''' </summary>
    Private Sub putGopt()

        Dim tiles As Integer
        Dim xpart, ypart As Long
        Dim tpath, kpath, ktpath, textensionp, textension, ipath As String
        Dim cmd As Integer
        Dim dib3 As FIBITMAP
        Dim RESAMPLE As FREE_IMAGE_FILTER

        If fidib.IsNull Then
            MsgBox("No map loaded")
            Exit Sub
        End If
        Dim theta As Double

        ' Angle in degrees of the tf3/tf1 term pair. When tf1 is zero, the angle is taken as +90
        ' or -90 from the sign of tf3, or 0 if tf3 is also zero.
        If p2ll.tf1 <> 0 Then
            theta = Atan(p2ll.tf3 / p2ll.tf1) * 180 / 3.14159265358979
        Else
            theta = 90 * Sign(p2ll.tf3)
        End If

        ' The warning is shown only in interactive mode (batchmode empty), only for rubber or grid
        ' maps, and only when the angle exceeds 0.1 degrees.
        If (p2p.rubber Or p2p.grid <> 0) And batchmode = "" And Abs(theta) > 0.1 Then
            tiles = MsgBox("Result will be more accurate if map is reprojected to Plate Carree" & vbCrLf & "OK to continue or cancel", MsgBoxStyle.OkCancel)
            If tiles = MsgBoxResult.Cancel Then Exit Sub
        End If
        If prefgncheck Then
            If Len(fname) > 20 Then
                tiles = MsgBox("File names may be too long - OK to proceed or cancel", MsgBoxStyle.OkCancel)

                If tiles = MsgBoxResult.Cancel Then Exit Sub
            End If

            ' tiles is reused here as a flag: 1 means a character outside A-Z, 0-9 and underscore
            ' was found, such as a space or a hyphen.
            tiles = 0
            For j = 1 To Len(fname)
                If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_", Mid(UCase(fname), j, 1)) = 0 Then tiles = 1
            Next
            If tiles = 1 Then
                tiles = MsgBox("File name contains invalid characters - OK to proceed or cancel", MsgBoxStyle.OkCancel)
                If tiles = MsgBoxResult.Cancel Then Exit Sub
            End If
        End If

        If tln = 0 Then
            MsgBox("No tracks loaded")
            Exit Sub

        End If
        ' Cell size in pixels, with the grid size rounded up: an image 1000 pixels wide gives
        ' (1000+31)\32 = 32 cells, the last one partly outside the image.
        topt = 32
        Dim xlast As Integer = (iwide + topt - 1) \ topt
        Dim ylast As Integer = (ihigh + topt - 1) \ topt
        ' Indexes run from 1 to xlast and 1 to ylast; row and column 0 are never used.
        Dim tbig(xlast, ylast) As Byte

        For x = 1 To xlast
            For y = 1 To ylast
                tbig(x, y) = 0
            Next
        Next

        dogtracks(tbig)
        For x = 1 To xlast
            For y = 1 To ylast

                ' Dilation: every cell within two cells of a cell with bit 1 gets bit 2, a 5x5
                ' block. Bit 1 itself is never set here, so the marks do not spread further as the
                ' loop moves on.
                For xo = -2 To 2
                    For yo = -2 To 2
                        If (tbig(x, y) And 1) = 1 Then
                            If xo + x >= 1 And yo + y >= 1 And xo + x <= xlast And yo + y <= ylast Then
                                tbig(xo + x, yo + y) = tbig(xo + x, yo + y) Or 2
                            End If
                        End If
                    Next
                Next
            Next
        Next
        ' Collapses the marks so every cell with bit 2 becomes exactly 1. An original track cell
        ' holds 3 at this point and also becomes 1.
        For x = 1 To xlast
            For y = 1 To ylast
                If (tbig(x, y) And 2) = 2 Then
                    tbig(x, y) = 1
                End If
            Next
        Next

        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = xlast + 1
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True

        ' Entries from index 1 upward hold the chosen tiles in pixels. Entries from 401 upward
        ' hold the layout of the candidate being tried, in cells.
        Dim rx(4000) As Integer
        Dim ry(4000) As Integer
        Dim rw(4000) As Integer
        Dim rh(4000) As Integer
        Dim Ax, ax0, Aw, Ah As Integer
        Dim atile, btile As Integer
        Dim ttflag1, ttflag2, atwo As Boolean
        Dim tilebase As String
        Dim tilesize, newrow, newcol, atotal, btotal As Integer
        Dim row1, col1 As Integer
        Dim col As Integer

        tiles = 0
        atile = 0
        col = 1

        Do

            ProgressBar1.Value = col
            ttflag1 = False
            ' Skips columns with no marked cell. If all remaining columns are empty, col passes
            ' xlast and the sweep ends.
            Do Until (ttflag1 = True)
                For row1 = 1 To ylast
                    If tbig(col, row1) = 1 Then
                        ttflag1 = True
                        Exit For
                    End If
                Next
                If Not ttflag1 Then col += 1
                If col > xlast Then ttflag1 = True

            Loop

            Application.DoEvents()
            If col > xlast Then Exit Do
            w1 = 0

            ' Each width in cells gets the tallest height that keeps width times height at or
            ' below 1024 cells, which is at most 1024x1024 pixels of area.
            For actwide = 1 To 1024

                tilesize = 1024 \ actwide

                ' Only the widest width for each height is tried. For example, widths 513 to 1024
                ' all give height 1, so only 1024 passes this test.
                If tilesize <> (1024 \ (actwide + 1)) Then

                    atile = 0
                    atotal = 0
                    newrow = 1
                    atwo = False

                    ' Stacks tiles down the strip. Rows empty across the whole strip width are
                    ' skipped, a tile starts at the first row with a mark, and the next search
                    ' begins just below that tile.
                    Do Until (atwo = True)
                        ttflag1 = False
                        Do Until (ttflag1 = True)
                            For coffset = 0 To actwide - 1

                                If (col + coffset) <= xlast Then
                                    If tbig(col + coffset, newrow) = 1 Then
                                        ttflag1 = True

                                        Exit For
                                    End If
                                End If
                            Next
                            If Not ttflag1 Then newrow += 1
                            If newrow > ylast Then ttflag1 = True
                            If ttflag1 Then Exit Do

                        Loop

                        If newrow > ylast Then
                            Exit Do

                        End If

                        ' Column col is known to hold a marked cell, so every candidate places at
                        ' least one tile and atile is non-zero when the average below is taken.
                        atile += 1

                        For coffset = 0 To actwide - 1
                            For roffset = 0 To (tilesize - 1)
                                If (col + coffset <= xlast) And (newrow + roffset <= ylast) Then
                                    ' Counts the marked cells the tile covers. Cells past the grid
                                    ' edge add nothing.
                                    atotal += tbig(col + coffset, newrow + roffset)
                                End If
                            Next
                        Next

                        rx(atile + 400) = col
                        ry(atile + 400) = newrow
                        rw(atile + 400) = actwide
                        rh(atile + 400) = tilesize

                        newrow += tilesize
                        If newrow > ylast Then
                            Exit Do
                        End If
                    Loop

                    Application.DoEvents()

                    ' The score is the average number of marked cells per tile. w1 is reset to 0
                    ' for each strip, so width 1 is always accepted first. Ties go to the wider
                    ' candidate below 32 cells, and to the earlier, narrower one from 32 on.
                    If (actwide < 32 And atotal / atile >= w1) Or (actwide >= 32 And atotal / atile > w1) Then
                        w1 = atotal / atile
                        btile = atile
                        btotal = actwide
                        For i = 1 To btile
                            ' Converts cells to pixels: cell 1 starts at pixel 0, cell 3 at pixel
                            ' 64, and a width of 2 cells is 64 pixels.
                            rx(tiles + i) = (rx(400 + i) - 1) * 32
                            ry(tiles + i) = (ry(400 + i) - 1) * 32
                            rw(tiles + i) = rw(400 + i) * 32
                            rh(tiles + i) = rh(400 + i) * 32
                        Next

                    End If
                End If
            Next

            ' Appends the winning layout and moves the sweep past its width.
            tiles += btile
            col += btotal
        Loop While col <= xlast

        ProgressBar1.Visible = False
        ' Batch mode "-nt" writes to a fixed folder named by ntname without any dialogs.
        If batchmode = "-nt" Then
            kpath = "E:\nationaltrails\" & ntname

        Else
            If fstem = "" Or fname = "" Then
                tpath = putfile("Save Custom Map KMZ file", "*.kmz", "KMZ files (*.kmz)|*.kmz")
                If tpath = "" Then
                    Exit Sub
                Else
                    fname = Path.GetFileNameWithoutExtension(tpath)
                    fstem = Path.GetDirectoryName(tpath)
                End If
            End If
            zzor = 1
            kpath = fstem & "\" & fname
            If prefkmzask Then
                kpath = putfile("KMZ File location", kpath & ".kmz", "KMZ files|*.kmz")
                If kpath = "" Then Exit Sub
                ' Drops the 4-character ".kmz" so that the "_tiles" and ".kmz" suffixes can be
                ' added to the stem later.
                kpath = Strings.Left(kpath, Len(kpath) - 4)
                ldisptt("kpath=" & kpath)
            End If
        End If
        disptt("Tiles " & tiles)

        ' The working folder holds doc.kml at its root and the JPEGs in files. Both are recreated
        ' empty so tiles from an earlier run are not zipped.
        ktpath = kpath & "_tiles"
        If Directory.Exists(ktpath) Then
            Directory.Delete(ktpath, True)
        End If
        Directory.CreateDirectory(ktpath)
        textensionp = kpath & "_tiles\files"
        If Directory.Exists(textensionp) Then
            Directory.Delete(textensionp, True)
        End If
        Directory.CreateDirectory(textensionp)

        disptt(Dir(textensionp & "\" & "*.*"))
        If Dir(textensionp & "\" & "*.*") <> "" Then Kill(textensionp & "\" & "*.*")


        tpath = ktpath & "\" & "doc.kml"
        disptt("Writing tiles to " & textensionp)

        If fidib.IsNull Then
            MsgBox("Unable to load map")
            Exit Sub
        End If

        If p2ll.tf1 <> 0 Then
            theta = Atan(p2ll.tf3 / p2ll.tf1) * 180 / 3.14159265358979
        Else
            theta = 90 * Sign(p2ll.tf3)
        End If
        Dim theta1, theta2, rotation As Double
        ' Second angle, taken from the tf2/tf4 pair. Both angles feed the averaged rotation below.
        If p2ll.tf4 <> 0 Then
            theta2 = Atan(p2ll.tf2 / p2ll.tf4) * 180 / 3.14159265358979
        Else
            theta2 = 90 * Sign(p2ll.tf2)
        End If

        rotation = (theta - theta2) / 2 'works if upside down

        ldisptt("Rotation " & rotation)

        cmd = FreeFile()

        FileOpen(cmd, tpath, OpenMode.Output)

        xmlprint(cmd, "<?xml version=""1.0"" encoding=""UTF-8""?>")
        xmlprint(cmd, "<kml xmlns=""http://www.opengis.net/kml/2.2"" xmlns:gx=""http://www.google.com/kml/ext/2.2"" xmlns:kml=""http://www.opengis.net/kml/2.2"" xmlns:atom=""http://www.w3.org/2005/Atom"">")
        xmlprint(cmd, "<Folder>")
        PrintLine(cmd, " <name>" & System.Security.SecurityElement.Escape(fname) & "</name>")

        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = tiles
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        Dim lon1, lon2, lon, lat, lat1, lat2, tlat1, tlon1, tlat, tlon As Double
        Dim rinput As FREE_IMAGE_SAVE_FLAGS

        For Tile = 1 To tiles
            ProgressBar1.Value = Tile

            Application.DoEvents()
            ' Pixel origin of the tile. The crop below clamps the right and bottom edges to iwide
            ' and ihigh, so edge tiles can be smaller than rw by rh.
            xpart = rx(Tile)
            ypart = ry(Tile)


            ' Assume dib is held
            dib3 = Image_copy(fidib, CInt(xpart), CInt(ypart), min(xpart + rw(Tile), iwide), min(ypart + rh(Tile), ihigh))

            ' On any failure the KML is closed and the sub exits, leaving the working folder and
            ' the tiles already written.
            If dib3.IsNull Then
                lmsgbox("Unable to tile map")
                FileClose(cmd)
                Exit Sub
            End If
            textension = "_" & Tile

            ipath = textensionp & "\" & fname & textension & ".jpg"

            rinput = setjq()
            Dim dib4 As FIBITMAP
            ' The JPEG is written from a 24-bit copy. dib3 is unloaded on both the failure and the
            ' success path, so neither bitmap outlives one pass of the loop.
            dib4 = FreeImage.ConvertTo24Bits(dib3)
            If dib4.IsNull Then
                lmsgbox("Unable to tile map 24")
                freeimage_unload(dib3)
                FileClose(cmd)
                Exit Sub
            End If
            freeimage_unload(dib3)
            FreeImage.SetDotsPerMeterX(dib4, prefdpm)
            FreeImage.SetDotsPerMeterY(dib4, prefdpm)
            Dim mdmr1 As New Metadata.MDM_COMMENTS(dib4)
            mdmr1.Comment = "MAPC2MAPC"
            If Not FreeImage.Save(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_JPEG, dib4, ipath, rinput) Then
                lmsgbox("unable to save " & ipath)
                freeimage_unload(dib4)
                FileClose(cmd)
                Exit Sub
            End If
            freeimage_unload(dib4)
            PrintLine(cmd, "<GroundOverlay> <name>" & System.Security.SecurityElement.Escape(fname & textension) & "</name>")
            ' KML colors are in aabbggrr order: 80 makes the overlay about half opaque, ff makes
            ' it fully opaque.
            If preftrans Then
                xmlprint(cmd, "<color>80ffffff</color>")
            Else
                xmlprint(cmd, "<color>ffffffff</color>")
            End If

            xmlprint(cmd, "<drawOrder>" & prefgdo & "</drawOrder>")
            ' The href is relative to the files folder, which matches the folder name used inside
            ' the zip.
            PrintLine(cmd, "<Icon> <href>files/" & System.Security.SecurityElement.Escape(fname & textension) & ".jpg" & "</href>")

            xmlprint(cmd, "</Icon> ")
            xmlprint(cmd, "<LatLonBox> ")
            ' Corners in pixels, converted through p2p: top-left, clamped bottom-right, and
            ' clamped top-right.
            xy2ll(xpart, ypart, lat1, lon1, p2p)
            xy2ll(min(xpart + rw(Tile), iwide), min(ypart + rh(Tile), ihigh), lat2, lon2, p2p)
            xy2ll(min(xpart + rw(Tile), iwide), ypart, tlat1, tlon1, p2p)

            ' The box center is the midpoint of the top-left to bottom-right diagonal.
            lat = (lat2 + lat1) / 2
            lon = (lon2 + lon1) / 2
            ' Half the height is the top-right latitude minus the bottom-right latitude, divided
            ' by 2cos(rotation) to undo the rotation. For example, at rotation 0 with tlat1 = 51.2
            ' and lat2 = 51.0, north is lat + 0.1 and south is lat - 0.1.
            tlat = lat + (tlat1 - lat2) / (Cos(rotation * 3.14159265358979 / 180) * 2)
            xmlprint(cmd, "<north>" & lformat(tlat, "###0.0000000000") & "</north>")
            tlat = lat - (tlat1 - lat2) / (Cos(rotation * 3.14159265358979 / 180) * 2)
            xmlprint(cmd, "<south>" & lformat(tlat, "###0.0000000000") & "</south>")
            ' The width comes from the top-right longitude minus the top-left longitude, scaled
            ' the same way.
            tlon = lon + (tlon1 - lon1) / (Cos(rotation * 3.14159265358979 / 180) * 2)
            xmlprint(cmd, "<east>" & lformat(tlon, "###0.0000000000") & "</east>")
            tlon = lon - (tlon1 - lon1) / (Cos(rotation * 3.14159265358979 / 180) * 2)
            xmlprint(cmd, "<west>" & lformat(tlon, "###0.0000000000") & "</west>")

            xmlprint(cmd, "<rotation>" & lformat(rotation, "###0.0000000000") & "</rotation>")
            xmlprint(cmd, "</LatLonBox> ")
            xmlprint(cmd, "</GroundOverlay> ")
        Next

        ProgressBar1.Visible = False
        xmlprint(cmd, "</Folder>")
        xmlprint(cmd, "</kml>")
        disptt("Tiles and doc.kml file written")
        state = 2

        FileClose(cmd)

        If File.Exists(kpath & ".kmz") Then Kill(kpath & ".kmz")

        Dim zip1 As ZipFile = New ZipFile(kpath & ".kmz")
        ' Tiles are stored uncompressed, with doc.kml at the archive root and the JPEGs under
        ' files.
        zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.None
        zip1.AddFile(tpath, "")
        zip1.AddDirectory(textensionp, "files")
        zip1.Save()
        zip1.Dispose()

        ' The working folder is removed only once the KMZ exists on disk.
        If File.Exists(kpath & ".kmz") Then
            disptt("Deleting" & ktpath)
            Directory.Delete(ktpath, True)
        End If
        cpath = kpath & ".kmz"
        disptt("Done Garmin Custom map")
    End Sub
    ''' <summary>
    ''' Writes a single GroundOverlay for the whole image to fname.kml in fstem, using the same
    ''' rotation and bounding-box math as the tiled export but with the full image corners.
    ''' </summary>
    Private Sub putkml()

        Dim cmd As Integer
        Dim tpath As String

        ldisptt("p2pdatum = " & p2p.datum)
        ldisptt("tf1=" & p2p.tf1)
        ldisptt("tf2=" & p2p.tf2)
        ldisptt("tf3=" & p2p.tf3)
        ldisptt("tf4=" & p2p.tf4)
        ldisptt("tfx0=" & p2p.x0)
        ldisptt("tfy0=" & p2p.y0)
        ldisptt("datum=" & p2p.datum)
        ldisptt("grid=" & p2p.grid)


        xy2ll(0, 0, d1, d2, p2p)
        ldisptt(d1 & " " & d2)
        ' The preference sizes are overwritten at once by the image dimensions.
        gtw = preftw
        gth = prefth
        Dim ax As Integer = iwide
        Dim ay As Integer = ihigh
        gtw = iwide
        gth = ihigh
        tpath = fstem & "\" & fname & ".kml"

        Dim theta As Double

        If p2ll.tf1 <> 0 Then
            theta = Atan(p2ll.tf3 / p2ll.tf1) * 180 / 3.14159265358979
        Else
            theta = 90 * Sign(p2ll.tf3)
        End If
        Dim theta1, theta2, rotation As Double
        If p2ll.tf4 <> 0 Then
            theta2 = Atan(p2ll.tf2 / p2ll.tf4) * 180 / 3.14159265358979
        Else
            theta2 = 90 * Sign(p2ll.tf2)
        End If

        rotation = (theta - theta2) / 2 'works if upside down

        ldisptt("Rotation1 " & theta)
        ldisptt("Rotation2 " & theta2)
        disptt("Rotation " & rotation)

        cmd = FreeFile()

        FileOpen(cmd, tpath, OpenMode.Output)

        xmlprint(cmd, "<?xml version=""1.0"" encoding=""UTF-8""?>")
        xmlprint(cmd, "<kml xmlns=""http://www.opengis.net/kml/2.2"" xmlns:gx=""http://www.google.com/kml/ext/2.2"" xmlns:kml=""http://www.opengis.net/kml/2.2"" xmlns:atom=""http://www.w3.org/2005/Atom"">")
        xmlprint(cmd, "<Folder>")
        PrintLine(cmd, " <name>" & System.Security.SecurityElement.Escape(fname) & "</name>")
        PrintLine(cmd, "<GroundOverlay> <name>" & System.Security.SecurityElement.Escape(fname) & "</name>")
        If preftrans Then
            xmlprint(cmd, "<color>80ffffff</color>")
        Else
            xmlprint(cmd, "<color>ffffffff</color>")
        End If
        xmlprint(cmd, "<drawOrder>" & prefgdo & "</drawOrder>")
        ' Only the file name of ipath is written, so the image has to sit beside the .kml for the
        ' href to resolve.
        PrintLine(cmd, "<Icon> <href>" & System.Security.SecurityElement.Escape(Path.GetFileName(ipath)) & "</href>")

        xmlprint(cmd, "</Icon> ")
        xmlprint(cmd, "<LatLonBox> ")
        Dim minlat, minlon, maxlat, maxlon, lat1, lon1 As Double
        ' The corners are the whole image's top-left, bottom-right and top-right. The north,
        ' south, east and west values follow the same half-extent and cosine scaling as each tile
        ' in putGopt.
        xy2ll(0, 0, minlat, minlon, p2p)
        xy2ll(iwide, ihigh, maxlat, maxlon, p2p)
        xy2ll(iwide, 0, lat1, lon1, p2p)

        Dim lat, lon As Double

        lat = (maxlat + minlat) / 2
        lon = (maxlon + minlon) / 2

        Dim tlat, tlon As Double

        tlat = lat + (lat1 - maxlat) / (Cos(rotation * 3.14159265358979 / 180) * 2)
        xmlprint(cmd, "<north>" & lformat(tlat, "###0.0000000000") & "</north>")
        tlat = lat - (lat1 - maxlat) / (Cos(rotation * 3.14159265358979 / 180) * 2)
        xmlprint(cmd, "<south>" & lformat(tlat, "###0.0000000000") & "</south>")
        tlon = lon + (lon1 - minlon) / (Cos(rotation * 3.14159265358979 / 180) * 2)
        xmlprint(cmd, "<east>" & lformat(tlon, "###0.0000000000") & "</east>")
        tlon = lon - (lon1 - minlon) / (Cos(rotation * 3.14159265358979 / 180) * 2)
        xmlprint(cmd, "<west>" & lformat(tlon, "###0.0000000000") & "</west>")

        xmlprint(cmd, "<rotation>" & lformat(rotation, "###0.0000000000") & "</rotation>")
        xmlprint(cmd, "</LatLonBox> ")
        xmlprint(cmd, "</GroundOverlay> ")

        xmlprint(cmd, "</Folder>")
        xmlprint(cmd, "</kml>")
        disptt(".kml file written")
        state = 2

        FileClose(cmd)
    End Sub

End Class
