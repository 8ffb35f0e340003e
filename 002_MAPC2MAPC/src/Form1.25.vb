' Cuts the loaded map image into JPEG tiles and packs them into a KMZ archive for Google Earth and
' Garmin-style custom maps, with a KML file that places each tile as a GroundOverlay. putGtiles
' first validates the map and the output name and picks the tile size, then clears a temporary
' "_tiles" folder. It writes each tile image into that folder's "files" subfolder and appends its
' overlay, with a LatLonBox from xy2ll, to doc.kml. Finally it zips doc.kml and the tiles into the
' .kmz and deletes the temporary folder once the archive exists.
Option Compare Text

Imports FreeImageAPI
Imports Ionic.Zip
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Imaging
Imports BitMiracle.LibTiff.Classic

Partial Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub putGtiles()       'used to output GE Image Overlays rubber Google Earth & PipeLine

        Dim x, y, lat, lon, lat1, lon1, lat0, lon0 As Double
        Dim rot1, rot2, rot, lat2 As Double
        Dim kstring, tdir, ifname, docname, jname As String
        Dim i As Integer
        Dim tx, ty, px, py, tn As Long
        ' A null fidib means no map image is loaded, so there is nothing to tile.
        If fidib.IsNull Then
            lmsgbox("No map loaded")
            Exit Sub
        End If

        ' The rotation is the angle of the pixel-to-lat/lon transform, and the nonzero test on tf1
        ' avoids dividing by zero. When tf1 is zero, the angle is taken as ±90 degrees by the sign
        ' of tf3.
        If p2ll.tf1 Then
            rot1 = Atan(p2ll.tf3 / p2ll.tf1) * 180 / PI
        Else
            rot1 = 90 * Sign(p2ll.tf3)
        End If

        ' The warning appears only in interactive use, when the map is tilted by more than 0.1
        ' degree. MsgBox returns 2 for Cancel.
        If (p2p.rubber Or p2p.grid <> 0) And batchmode = "" And Abs(rot1) > 0.1 Then
            i = MsgBox("Result will be more accurate if map is reprojected to Plate Carree" + vbCrLf + "aligned North-South" + vbCrLf + "OK to continue or cancel", vbOKCancel)
            If i = 2 Then Exit Sub
        End If
        Dim mess1 As Boolean
        mess1 = False
        If prefgncheck Then
            ' Estimated tile count from the preferred tile size. For example, a 10240x10240 image
            ' with 1024x1024 tiles gives exactly 100, which does not trigger the warning.
            If iwide / preftw * (ihigh / prefth) > 100 Then
                i = MsgBox(">100 tiles - OK to proceed or cancel then" + vbCrLf + "change size in Edit>Preferences" + vbCrLf + "or use Settings>Garmin Tab 'Advanced Garmin Tile Control'", vbOKCancel)
                If i = 2 Then Exit Sub
            End If

            If Len(fname) > 20 Then
                i = MsgBox("File names may be too long - OK to proceed or cancel", vbOKCancel)
                If i = 2 Then Exit Sub
                mess1 = True
            End If

            i = 0

            ' Flags any character of fname outside A-Z, 0-9 and underscore. The Double loop
            ' variable is converted with CInt to index the string.
            For x = 1 To Len(fname)
                If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_", Mid(UCase(fname), CInt(x), 1)) = 0 Then i = 1
            Next x
            If i = 1 Then
                i = MsgBox("File name contains invalid characters - OK to proceed or cancel", vbOKCancel)
                If i = 2 Then Exit Sub
                mess1 = True
            End If
        End If

        If fstem = "" Or fname = "" Then

            kstring = putfile("Save Custom Map KMZ file", "*.kmz", "KMZ files (*.kmz)|*.kmz")

            If kstring = "" Then Exit Sub

            fname = Path.GetFileNameWithoutExtension(kstring)
            fstem = Path.GetDirectoryName(kstring)

        End If

        zzor = 1
        ' Marks every tile slot as wanted; the tiling loop writes only tiles whose dotiles entry
        ' is 1.
        For x = 1 To UBound(dotiles)
            dotiles(CInt(x)) = 1
        Next x
        xy2ll(0, 0, d1, d2, p2p)
        ldisptt(d1 & " " & d2)
        gtw = preftw
        gth = prefth
        lon1 = iwide
        lat1 = ihigh
        If batchmode <> "-g" Then
            ' If the whole image has less area than one preferred tile, a single tile covering the
            ' whole image is used. For example, 2000x100 against 1024x1024 gives a ratio of 0.19,
            ' so one 2000x100 tile is made.
            If ((lon1 * lat1) / (gtw * gth) < 1) Then
                gtw = iwide
                gth = ihigh
            ElseIf prefagm Then
                form9mode = 1
                p2p9 = p2p
                iihigh = ihigh
                Form9.ShowDialog()
                If Not form9OK Then Exit Sub
            End If
        Else
            ' In "-g" batch mode, non-expert users always get 1024x1024 tiles, whatever the
            ' preferences say.
            If Not expert Then
                gtw = 1024
                gth = 1024
            End If

        End If


        ifname = fstem & "\" & fname
        If prefkmzask Or mess1 Then
            ifname = putfile("KMZ File location", ifname & ".kmz", "KMZ files|*.kmz")
            If ifname = "" Then Exit Sub

            ' Strips the four-character ".kmz" extension so that ifname can serve as the stem for
            ' both the tiles folder and the archive.
            ifname = Strings.Left(ifname, Len(ifname) - 4)

            fname = Path.GetFileNameWithoutExtension(ifname)
            fstem = Path.GetDirectoryName(ifname)
            ldisptt("kpath=" & ifname)

        End If
        Dim xx As Long
        Dim yy As Long
        ' Ceiling division gives the tile counts. For example, iwide 2500 with gtw 1024 gives
        ' Int(3523/1024) = 3 tiles across.
        xx = CLng(Int((iwide + gtw - 1) / gtw))
        yy = CLng(Int((ihigh + gth - 1) / gth))
        disptt("Tiles " & CStr(xx) & " by " & yy)

        tdir = ifname + "_tiles"
        ' Any earlier tiles folder is deleted so that stale tiles never end up in the new archive.
        If Directory.Exists(tdir) Then Directory.Delete(tdir, True)
        Directory.CreateDirectory(tdir)

        Dim fdir As String
        fdir = ifname & "_tiles\files"
        If Directory.Exists(fdir) Then Directory.Delete(fdir, True)
        Directory.CreateDirectory(fdir)


        disptt(Dir(fdir & "\*.*", FileAttribute.Normal))
        If Dir(fdir & "\*.*", FileAttribute.Normal) <> "" Then Kill(fdir & "\*.*")

        docname = tdir & "\doc.kml"

        disptt("Writing tiles to " & fdir)

        If fidib.IsNull Then
            MsgBox("Unable to load map")
            Exit Sub
        End If

        If p2ll.tf1 Then
            rot1 = Atan(p2ll.tf3 / p2ll.tf1) * 180 / PI
        Else
            rot1 = 90 * Sign(p2ll.tf3)
        End If
        If p2ll.tf4 Then
            rot2 = Atan(p2ll.tf2 / p2ll.tf4) * 180 / PI
        Else
            rot2 = 90 * Sign(p2ll.tf2)
        End If

        ' Averages two rotation estimates, one from the tf1/tf3 column and one from the tf4/tf2
        ' column of the transform. The result is written as each overlay's rotation.
        rot = (rot1 - rot2) / 2
        ldisptt("Rotation1 " & CStr(rot1))
        ldisptt("Rotation2 " & CStr(rot2))
        disptt("Rotation " & CStr(rot))

        Dim fnum As Integer
        fnum = FreeFile()
        FileOpen(fnum, docname, OpenMode.Output)

        xmlprint(fnum, "<?xml version=""1.0"" encoding=""UTF-8""?>")
        xmlprint(fnum, "<kml xmlns=""http://www.opengis.net/kml/2.2"" xmlns:gx=""http://www.google.com/kml/ext/2.2"" xmlns:kml=""http://www.opengis.net/kml/2.2"" xmlns:atom=""http://www.w3.org/2005/Atom"">")
        xmlprint(fnum, "<Folder>")
        PrintLine(fnum, " <name>" & System.Security.SecurityElement.Escape(fname) & "</name>")


        With ProgressBar1
            .Minimum = 0
            .Maximum = CInt(xx)
            .Value = 0
            .Visible = True
        End With


        tn = 0
        ' The outer loop steps across horizontally, because px is ty*gtw, and the inner loop steps
        ' down. As a result, tn numbers tiles column by column starting at 1, which matches the
        ' dotiles indexing.
        For ty = 0 To xx - 1
            ProgressBar1.Value = CInt(ty)
            Application.DoEvents()
            For tx = 0 To yy - 1
                tn += 1

                If dotiles(CInt(tn)) = 1 Then

                    px = ty * gtw
                    py = tx * gth

                    Dim bmp As FIBITMAP
                    ' The right and bottom edges are clamped to the image size, so the last column
                    ' and row can be narrower than gtw or gth.
                    bmp = Image_copy(fidib, CInt(px), CInt(py), min((px + gtw), iwide), min((py + gth), ihigh))
                    If bmp.IsNull Then
                        lmsgbox("Unable to tile map")
                        FileClose(fnum)
                        ProgressBar1.Visible = False
                        Exit Sub
                    End If
                    ' Tile names are either "_px_py", for example fname_1024_0.jpg, or, with
                    ' prefshortt, the sequence number, for example fname_5.jpg. The same kstring
                    ' is used in the KML href, so the overlay always points at the saved file.
                    kstring = "_" & px & "_" & py
                    If prefshortt Then kstring = "_" & tn
                    jname = fdir & "\" & fname + kstring + ".jpg"
                    Dim jo As FREE_IMAGE_SAVE_FLAGS
                    jo = setjq()
                    Dim bmp2 As FIBITMAP
                    ' The tile is converted to 24 bits before saving as JPEG. The source copy is
                    ' freed on both the success and the failure path.
                    bmp2 = FreeImage.ConvertTo24Bits(bmp)
                    If bmp2.IsNull Then
                        lmsgbox("Unable to tile map 24")
                        Call freeimage_unload(bmp)
                        ' On any failure, the KML file is closed and the progress bar hidden
                        ' before leaving, so no file handle stays open.
                        FileClose(fnum)
                        ProgressBar1.Visible = False
                        Exit Sub
                    End If

                    Call freeimage_unload(bmp)
                    FreeImage.SetDotsPerMeterX(bmp2, CType(prefdpm, UInteger))
                    FreeImage.SetDotsPerMeterY(bmp2, CType(prefdpm, UInteger))
                    Dim mdm As FreeImageAPI.Metadata.MDM_COMMENTS
                    mdm = New FreeImageAPI.Metadata.MDM_COMMENTS(bmp2)
                    mdm.Comment = "MAPC2MAPC"

                    If Not FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, bmp2, jname, jo) Then
                        lmsgbox("unable to save " & jname)
                        freeimage_unload(bmp2)
                        FileClose(fnum)
                        ProgressBar1.Visible = False
                        Exit Sub
                    End If
                    Call freeimage_unload(bmp2)

                    PrintLine(fnum, "<GroundOverlay> <name>" & System.Security.SecurityElement.Escape(fname & kstring) & "</name>")
                    If preftrans Then
                        ' KML colours are aabbggrr, so 80ffffff draws the tile at about half
                        ' opacity and ffffffff draws it fully opaque.
                        xmlprint(fnum, "<color>80ffffff</color>")
                    Else
                        xmlprint(fnum, "<color>ffffffff</color>")
                    End If
                    xmlprint(fnum, "<drawOrder>" & prefgdo & "</drawOrder>")
                    PrintLine(fnum, "<Icon> <href>files/" & System.Security.SecurityElement.Escape(fname & kstring) & ".jpg</href>")
                    xmlprint(fnum, "</Icon> ")
                    xmlprint(fnum, "<LatLonBox> ")


                    ' Converts three tile corners to lat/lon: top-left (lat0, lon0), bottom-right
                    ' (lat1, lon1) and top-right, whose latitude is held in x and longitude in y.
                    xy2ll(CInt(px), CInt(py), lat0, lon0, p2p)
                    xy2ll(CInt(min((px + gtw), iwide)), CInt(min((py + gth), ihigh)), lat1, lon1, p2p)
                    xy2ll(CInt(min((px + gtw), iwide)), CInt((py)), x, y, p2p)
                    ' The box centre is the midpoint of the top-left and bottom-right corners.
                    lat = (lat1 + lat0) / 2
                    lon = (lon1 + lon0) / 2

                    ' Half the right edge's latitude span, divided by cos(rot), gives the
                    ' half-height of the unrotated box. For example, with rot 0 and the right edge
                    ' running from 50.0 to 51.0, the centre is 50.5, north is 51.0 and south is
                    ' 50.0.
                    lat2 = lat + (x - lat1) / (Cos(rot * PI / 180) * 2)
                    xmlprint(fnum, "<north>" & lformat(lat2, "###0.0000000000") & "</north>")

                    lat2 = lat - (x - lat1) / (Cos(rot * PI / 180) * 2)
                    xmlprint(fnum, "<south>" & lformat(lat2, "###0.0000000000") & "</south>")

                    ' The east and west edges use the top edge's longitude span in the same way.
                    ' lat2 is reused here only as a temporary value.
                    lat2 = lon + (y - lon0) / (Cos(rot * PI / 180) * 2)
                    xmlprint(fnum, "<east>" & lformat(lat2, "###0.0000000000") & "</east>")

                    lat2 = lon - (y - lon0) / (Cos(rot * PI / 180) * 2)
                    xmlprint(fnum, "<west>" & lformat(lat2, "###0.0000000000") & "</west>")

                    xmlprint(fnum, "<rotation>" & lformat(rot, "###0.0000000000") & "</rotation>")
                    xmlprint(fnum, "</LatLonBox> ")

                    xmlprint(fnum, "</GroundOverlay> ")
                End If

            Next

        Next

        ProgressBar1.Visible = False
        xmlprint(fnum, "</Folder>")
        xmlprint(fnum, "</kml>")
        disptt("Tiles and doc.kml file written")
        state = 2
        FileClose(fnum)


        ' Deletes any existing archive so that the ZipFile starts empty.
        If File.Exists(ifname + ".kmz") Then Kill(ifname + ".kmz")
        Dim fszip As New ZipFile(ifname + ".kmz")
        ' The archive is stored without compression. doc.kml goes at the archive root and the
        ' tiles go under "files", matching the relative hrefs in the KML.
        fszip.CompressionLevel = Ionic.Zlib.CompressionLevel.None
        fszip.AddFile(tdir & "\doc.kml", "")
        fszip.AddDirectory(fdir, "files")
        fszip.Save()
        fszip.Dispose()
        ' The temporary tiles folder is removed only when the .kmz was actually written, so the
        ' tiles survive a failed save.
        If File.Exists(ifname + ".kmz") Then
            disptt("Deleting" + tdir)
            Directory.Delete(tdir, True)
        End If
        cpath = ifname & ".kmz"
        disptt("Done Garmin Custom map")


    End Sub

End Class
