' Cuts the loaded map into large JPEG tiles that cover only the areas crossed by tracks, and
' packages them with a KML list of ground overlays into an uncompressed KMZ. putGoptp first
' validates the map, the tracks and the file name. It then marks a grid of 32-pixel cells and
' packs the marked cells into vertical strips of fixed-size rectangles. The rectangles pass to the
' writing stage through the dl, dt, dw and dh arrays. Tiles and doc.kml go into a temporary
' folder, which is zipped and deleted.
Option Compare Text
Imports System.IO
Imports FreeImageAPI
Imports System.Math
Imports System.Xml
Imports System.Text
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Data.SQLite
Imports Ionic.Zip
Imports BitMiracle.LibTiff.Classic
Imports System.Runtime.InteropServices
Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exits early with a message when there is no map or no tracks, or when a prompt is cancelled;
    ''' cpath and state are set only after a full run.
    ''' </summary>
    Private Sub putGoptp()
        Dim tlonmax, tlatmax, tlon, tlat, xxmax, yymax, xx, yy, rot As Double
        Dim i, j As Integer
        Dim vf As String
        Dim strfilename As String
        Dim wfilen As Integer
        Dim xoff, yoff, md As Long
        Dim lnx, lny As Long
        Dim nt As Integer
        Dim options As FREE_IMAGE_SAVE_FLAGS
        Dim outfile As String
        Dim dib, dib24 As FIBITMAP
        Dim fbase, doc, tpath As String
        Dim xmax, ymax As Integer
        Dim gbm As Double
        Dim maxwh As Long
        Dim scale As Double
        ' Rectangle left, top, width and height; entries 1 to NN are final rectangles in pixels,
        ' while entries above 400 are scratch space for the current candidate, in cells.
        Dim dl(2000), dt(2000), dw(2000), dh(2000) As Integer

        Dim ntw, pg, mtw, tc, dx, dy, tdx, tdy, oa As Integer
        Dim ok, fu As Boolean
        Dim pstr, SizeString As String


        If fidib.IsNull Then MsgBox("No map loaded") : Exit Sub
        If p2ll.tf1 <> 0 Then
            ' Map rotation in degrees from tf3/tf1; when tf1 is zero it is ±90 by the sign of tf3,
            ' or 0 if tf3 is also zero.
            rot = Atan(p2ll.tf3 / p2ll.tf1) * 180 / Math.PI
        Else
            rot = 90 * Math.Sign(p2ll.tf3)
        End If
        ' The warning is only shown outside batch mode, and only beyond 0.1 degree.
        If (p2p.rubber Or p2p.grid <> 0) And batchmode = "" And Abs(rot) > 0.1 Then
            nt = MsgBox("Result will be more accurate if map is reprojected to Plate Carree" + vbNewLine + "OK to continue or cancel", MsgBoxStyle.OkCancel)
            If nt = MsgBoxResult.Cancel Then Exit Sub
        End If
        If prefgncheck Then
            If Len(fname) > 20 Then
                nt = MsgBox("File names may be too long - OK to proceed or cancel", MsgBoxStyle.OkCancel)
                If nt = MsgBoxResult.Cancel Then Exit Sub
            End If
            nt = 0
            ' Each character is upper-cased and checked against letters, digits and underscore;
            ' any other character sets nt to 1, and an empty name passes.
            For i = 1 To Len(fname)
                If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_", Mid(UCase(fname), i, 1)) = 0 Then nt = 1
            Next
            If nt = 1 Then
                nt = MsgBox("File name contains invalid characters - OK to proceed or cancel", MsgBoxStyle.OkCancel)
                If nt = MsgBoxResult.Cancel Then Exit Sub
            End If
        End If
        If tln = 0 Then MsgBox("No tracks loaded") : Exit Sub

        'BUILD a suitability table showing which tiles contain tracks
        'PUT TOGETHER A SUITABILITY MAP FOR TRACKS COVERAGE OF DEM
        Dim tr2(,) As Byte
        ' Ceiling division counts partial edge cells, e.g. iwide 1000 gives (1000+31)\32 = 32
        ' columns; the grid is used from index 1.
        topt = 32
        xmax = (iwide + topt - 1) \ topt
        ymax = (ihigh + topt - 1) \ topt

        ReDim tr2(xmax, ymax)
        For j = 1 To xmax
            For i = 1 To ymax
                tr2(j, i) = 0
            Next
        Next
        ' The packing below treats cells equal to 1 as needing coverage.
        dogtracks(tr2)

        'FLAG TILE AS 1
        '
        'FIND LARGEST area containing only 1's using table below
        'put this as tile

        Dim ws, maxgc As Integer
        Dim notfound As Boolean
        Dim jfst, ii0, ww, hh, ww0, hh0, LGA As Integer
        Dim jfin, NN As Integer


        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = xmax + 1
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True

        rem DOWNWARDS RECTANGLES

        NN = 0
        ' xx is the left column, in cells, of the strip being packed; strips advance left to
        ' right.
        ww = 0
        xx = 1
        Do
            notfound = False
            ProgressBar1.Value = xx

            ' Skips columns holding no 1 cell; running past xmax ends the packing.
            Do Until notfound = True
                fu = False
                For yy = 1 To ymax
                    If tr2(xx, yy) = 1 Then
                        fu = True
                    End If
                Next

                If fu = False Then
                    xx = xx + 1
                Else
                    notfound = True
                End If
                If xx > xmax Then
                    notfound = True
                End If
            Loop

            'if no data on any row then end
            Application.DoEvents()
            If xx > xmax Then Exit Do

            ' w1 holds the best average coverage per rectangle and restarts at zero for each
            ' strip.
            w1 = 0
            ' Two shapes are tried, 65×100 cells and then 100×65 cells (hh0 = 165 - ww0), i.e.
            ' 2080×3200 or 3200×2080 pixels.
            For ww0 = 65 To 100 Step 35
                hh0 = 165 - ww0

                ww = 0
                LGA = 0
                hh = 1
                fu = False
                ' Walks down the strip: it finds the next row with a 1 cell in the strip's columns
                ' and places a rectangle with its top there. It then skips hh0 rows. ww counts
                ' rectangles and LGA sums the cell values inside them.
                Do Until fu = True 'move down a column
                    notfound = False
                    ' ***** need to find a start of a rectangle
                    Do Until notfound = True
                        For ii0 = 0 To ww0 - 1
                            If xx + ii0 <= xmax Then
                                If tr2(xx + ii0, hh) = 1 Then notfound = True : Exit For
                            End If
                        Next
                        If notfound = False Then hh = hh + 1
                        If hh > ymax Then notfound = True
                        If notfound = True Then Exit Do
                    Loop

                    ' Column xx holds a 1 cell, so every strip gets at least one rectangle and ww
                    ' is never zero below.
                    If hh > ymax Then Exit Do 'finished column loop

                    ww = ww + 1
                    For ii0 = 0 To ww0 - 1
                        For j = 0 To hh0 - 1
                            If xx + ii0 <= xmax And hh + j <= ymax Then LGA = LGA + tr2(xx + ii0, hh + j)

                        Next
                    Next
                    dl(400 + ww) = xx
                    dt(400 + ww) = hh

                    'hh0 is dy - the 'h' direction height of big tiles
                    'ww0 is dx - this is the 'w' direction height of the big tile
                    dw(400 + ww) = ww0
                    dh(400 + ww) = hh0

                    hh = hh + hh0
                    If hh > ymax Then Exit Do
                    ' find next top left corner of a square
                Loop

                Application.DoEvents()

                'LGA is the number of squares
                If (ww0 < 32) And ((LGA / ww) >= w1) Or (ww0 >= 32 And (LGA / ww) > w1) Then
                    w1 = LGA / ww
                    maxwh = ww0
                    maxgc = ww
                    For nt = 1 To ww
                        dl(NN + nt) = (dl(400 + nt) - 1) * 32
                        dt(NN + nt) = (dt(400 + nt) - 1) * 32
                        dw(NN + nt) = dw(400 + nt) * 32
                        dh(NN + nt) = dh(400 + nt) * 32
                    Next
                End If
            Next 'ww0
            ' The winner is appended and xx jumps past its width, so strips never overlap.
            NN = NN + maxgc
            xx = xx + maxwh
        Loop While xx <= xmax


        ProgressBar1.Visible = False


        'NOW SAVE ALL TILES WHICH HAVE TRACKS
        If fstem = "" Or fname = "" Then

            Dim f9 As String
            ' Without a stored name the user picks one, and fname and fstem keep it for later
            ' runs.
            f9 = putfile("Save Custom Map KMZ file", "*.kmz", "KMZ files (*.kmz)|*.kmz")
            If f9 = "" Then Exit Sub

            fname = Path.GetFileNameWithoutExtension(f9)
            fstem = Path.GetDirectoryName(f9)

        End If

        zzor = 1

        strfilename = fstem + "\" + fname


        If prefkmzask Then
            strfilename = putfile("KMZ File location", strfilename + ".kmz", "KMZ files|*.kmz")
            If strfilename = "" Then Exit Sub
            ' Drops the last four characters, taken to be the ".kmz" extension.
            strfilename = Microsoft.VisualBasic.Left(strfilename, Len(strfilename) - 4)
            ldisptt("kpath=" & strfilename)
        End If

        disptt("Tiles " & NN)
        tpath = strfilename & "_tiles"
        ' The work folder is rebuilt empty on each run, with doc.kml at its root and the JPEGs in
        ' its files subfolder.
        If Directory.Exists(tpath) Then Directory.Delete(tpath, True)
        Directory.CreateDirectory(tpath)

        vf = strfilename + "_tiles\files"
        If Directory.Exists(vf) Then Directory.Delete(vf, True)
        Directory.CreateDirectory(vf)
        disptt(Dir(vf + "\*.*"))
        If Dir(vf + "\*.*") <> "" Then Kill(vf + "\*.*")

        doc = tpath & "\doc.kml"

        disptt("Writing tiles to " & vf)
        If fidib.IsNull Then MsgBox("Unable to load map") : Exit Sub
        If p2ll.tf1 <> 0 Then
            rot = Atan(p2ll.tf3 / p2ll.tf1) * 180 / Math.PI
        Else
            rot = 90 * Math.Sign(p2ll.tf3)
        End If

        ' gbm is the angle of the second axis from tf2/tf4; rot becomes half their difference,
        ' e.g. rot 3 and gbm -1 give 2.
        If p2ll.tf4 <> 0 Then
            gbm = Atan(p2ll.tf2 / p2ll.tf4) * 180 / Math.PI
        Else
            gbm = 90 * Math.Sign(p2ll.tf2)
        End If

        rot = (rot - gbm) / 2
        ldisptt("Rotation " & rot)

        wfilen = FreeFile()
        FileOpen(wfilen, doc, OpenMode.Output)

        xmlprint(wfilen, "<?xml version=""1.0"" encoding=""UTF-8""?>")
        xmlprint(wfilen, "<kml xmlns=""http://www.opengis.net/kml/2.2"" xmlns:gx=""http://www.google.com/kml/ext/2.2"" xmlns:kml=""http://www.opengis.net/kml/2.2"" xmlns:atom=""http://www.w3.org/2005/Atom"">")
        xmlprint(wfilen, "<Folder>")

        xmlprint(wfilen, " <name>" & fname & "</name>")


        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = NN
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True

        For md = 1 To NN
            ProgressBar1.Value = md
            Application.DoEvents()
            xoff = dl(md) 'dlevel is table from FIRST table of the large tile
            yoff = dt(md)
            ' The crop is clipped to the image, so edge tiles can be smaller than dw/dh; e.g.
            ' iwide 3000, xoff 2080 and dw 3200 give a right edge of 3000.
            dib = Image_copy(fidib, xoff, yoff, min(xoff + dw(md), iwide), min(yoff + dh(md), ihigh))
            If dib.IsNull Then lmsgbox("Unable to tile map") : FileClose(wfilen) : Exit Sub

            SizeString = "_" & md
            outfile = vf + "\" + fname & SizeString & ".jpg"

            options = setjq()
            ' Each failure path below unloads what it holds and closes the KML, leaving the work
            ' folder in place.
            dib24 = FreeImage.ConvertTo24Bits(dib)
            If dib24.IsNull Then
                lmsgbox("Unable to tile map 24")
                freeimage_unload(dib)
                FileClose(wfilen)
                Exit Sub
            End If

            freeimage_unload(dib)

            FreeImage.SetDotsPerMeterX(dib24, CUInt(prefdpm))
            FreeImage.SetDotsPerMeterY(dib24, CUInt(prefdpm))


            Dim x4 As FreeImageAPI.Metadata.MDM_COMMENTS
            x4 = New FreeImageAPI.Metadata.MDM_COMMENTS(dib24)
            ' Tags each JPEG with a comment through FreeImage metadata.
            x4.Comment = "MAPC2MAPC"

            If FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, dib24, outfile, options) = False Then
                lmsgbox("unable to save " + outfile)
                freeimage_unload(dib24)
                FileClose(wfilen)
                Exit Sub
            End If
            freeimage_unload(dib24)

            xmlprint(wfilen, "<GroundOverlay> <name>" & fname & SizeString & "</name>")

            ' Alpha byte 80 hex gives about half opacity; ff is opaque.
            If preftrans Then
                xmlprint(wfilen, "<color>80ffffff</color>")
            Else
                xmlprint(wfilen, "<color>ffffffff</color>")
            End If
            xmlprint(wfilen, "<drawOrder>" & prefgdo & "</drawOrder>")
            xmlprint(wfilen, "<Icon> <href>files/" & fname & SizeString & ".jpg</href>")
            xmlprint(wfilen, "</Icon> ")

            xmlprint(wfilen, "<LatLonBox> ")
            ' Converts the top-left, bottom-right and top-right tile corners through p2p.
            xy2ll(xoff, yoff, tlon, tlat, p2p)
            xy2ll(min(xoff + dw(md), iwide), min(yoff + dh(md), ihigh), tlonmax, tlatmax, p2p)
            xy2ll(min(xoff + dw(md), iwide), yoff, xxmax, yymax, p2p)
            xx = (tlonmax + tlon) / 2
            yy = (tlatmax + tlat) / 2

            ' Box edges are the centre plus or minus half the span between the top-right and
            ' bottom-right first outputs, divided by cos(rot). Example: centre 50.5 and span 1.0
            ' give 51.0/50.0 at rot 0, and 51.5/49.5 at rot 60 (cos 0.5). East and west use the
            ' second outputs of the top-right and top-left corners.
            scale = xx + (xxmax - tlonmax) / (Math.Cos(rot * Math.PI / 180) * 2)
            xmlprint(wfilen, "<north>" & lformat(scale, "###0.0000000000") & "</north>")
            scale = xx - (xxmax - tlonmax) / (Math.Cos(rot * Math.PI / 180) * 2)
            xmlprint(wfilen, "<south>" & lformat(scale, "###0.0000000000") & "</south>")
            scale = yy + (yymax - tlat) / (Math.Cos(rot * Math.PI / 180) * 2)
            xmlprint(wfilen, "<east>" & lformat(scale, "###0.0000000000") & "</east>")
            scale = yy - (yymax - tlat) / (Math.Cos(rot * Math.PI / 180) * 2)
            xmlprint(wfilen, "<west>" & lformat(scale, "###0.0000000000") & "</west>")

            xmlprint(wfilen, "<rotation>" & lformat(rot, "###0.0000000000") & "</rotation>")
            xmlprint(wfilen, "</LatLonBox> ")

            xmlprint(wfilen, "</GroundOverlay> ")
        Next
        ProgressBar1.Visible = False

        xmlprint(wfilen, "</Folder>")
        xmlprint(wfilen, "</kml>")

        disptt("Tiles and doc.kml file written")
        state = 2
        FileClose(wfilen)
        ' The KMZ is stored without compression, with doc.kml at its root and the JPEGs under
        ' files/, matching the hrefs.
        If File.Exists(strfilename & ".kmz") Then Kill(strfilename & ".kmz")

        Dim gmz As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile(strfilename & ".kmz")
        gmz.CompressionLevel = Ionic.Zlib.CompressionLevel.None
        gmz.AddFile(doc, "")
        gmz.AddDirectory(vf, "files")
        gmz.Save()
        gmz.Dispose()
        ' The work folder is removed only once the KMZ exists.
        If File.Exists(strfilename & ".kmz") Then
            disptt("Deleting" & tpath)
            Directory.Delete(tpath, True)
        End If

        ' cpath records the finished KMZ path.
        cpath = strfilename & ".kmz"
        disptt("Done Garmin Custom map")

    End Sub
End Class
