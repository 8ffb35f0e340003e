' Produces a Garmin custom-map KMZ that holds only the parts of the loaded map near the loaded
' tracks. The map is divided into 32-pixel blocks, dogtracks marks the blocks the tracks need, and
' those marks are widened and then covered greedily by rectangular tiles of at most 48 by 72
' blocks. Each tile is cropped from fidib with Image_copy, saved as a 24-bit JPEG and described as
' a GroundOverlay in doc.kml, with corners from xy2ll and one rotation from the p2ll coefficients
' shared by every tile. The KML and tile folder are built in a staging directory beside the
' output, zipped into the .kmz, then removed.
Option Compare Text
Imports System.Math
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Drawing.Image
Imports System.Runtime.InteropServices
Imports FreeImageAPI
Imports Ionic.Zip
Imports System.Data.SQLite
Imports BitMiracle.LibTiff.NET
Imports MAPC2MAPC.Module1

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
#Region "declarations"

#End Region

    Private Sub putGopttrail()

        ' Garmin custom maps KMZ file

        Dim sd As String
        Dim l As Integer
        Dim fs As FREE_IMAGE_SAVE_FLAGS
        Dim lf, kfile, kpath, lpath, tpath As String
        Dim newdib As FIBITMAP
        Dim lon, lat, t, ev As Double, x1, y1, x2, y2, x3, y3 As Double, m1, m2 As Double
        Dim px, py, zp As Long
        Dim vm As Byte(,)
        Dim notmore, blocksize As Long
        Dim hdib As FIBITMAP

        ' Tile origins and sizes indexed from 1 to xc, first in block units and then in pixels
        ' after finish1; a fixed bound of 4000 entries limits the tile count.
        Dim tileAx(4000), tileAy(4000), tileAw(4000), tileAh(4000) As Integer
        Dim xc, yc As Integer, xt, yt, xs As Long
        Dim yr, yb As Integer
        If (fidib.IsNull) Then
            MsgBox("No map loaded")
            Return
        End If
        If (tln = 0) Then
            MsgBox("No tracks loaded")
            Return
        End If

        ' work out number of pixel blocks

        topt = 32

        Dim xtc, ytc As Integer

        ' Ceiling division, so a partial block at the edge still counts: iwide 1000 gives (1000 +
        ' 31) \ 32 = 32 columns.
        xtc = (iwide + topt - 1) \ topt
        ytc = (ihigh + topt - 1) \ topt
        ' Bits in vm: 1 means a needed block, 2 is a temporary near-track mark, and 8 means
        ' already inside a tile. Index 0 is never used because every loop starts at 1.
        ReDim vm(xtc, ytc)
        For xt = 1 To xtc
            For yt = 1 To ytc
                vm(xt, yt) = 0
            Next
        Next
        ' The loops below treat bit 1 set by this call as a block that must be kept.
        dogtracks(vm)
        ' now at each track point set up 5 x 5 tile as required
        ' find which tiles have a track in them
        For xt = 1 To xtc
            For yt = 1 To ytc
                For xc = -2 To 2
                    For yc = -2 To 2
                        ' Only bit 2 is written while bit 1 is read, so the spread does not
                        ' cascade in this pass. A track block at (5,5) marks columns and rows 3 to
                        ' 7, and neighbours off the grid are skipped.
                        If (((vm(xt, yt) And 1) = 1) And ((xc + xt) >= 1) And ((yc + yt) >= 1) And ((xc + xt) <= xtc) And ((yc + yt) <= ytc)) Then
                            vm(xc + xt, yc + yt) = vm(xc + xt, yc + yt) Or 2
                        End If
                    Next
                Next
            Next
        Next
        ' Turns the near-track marks into plain 1s because the tile search tests for exactly 1;
        ' the bounds stop one short of the last column and row.
        For xt = 1 To xtc - 1
            For yt = 1 To ytc - 1
                If ((vm(xt, yt) And 2) = 2) Then
                    vm(xt, yt) = 1
                End If
            Next
        Next

        Dim vtr As String
        For yt = 1 To ytc
            vtr = Format(yt, "00000") + " "
            For xt = 1 To xtc
                vtr = vtr + CStr(vm(xt, yt))
            Next
        Next


        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = xtc + 1
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        ' Tile size in blocks: 72 rows high and 48 columns wide, so at most 2304 by 1536 pixels.
        blocksize = 72
        notmore = 48
        xc = 0
        yr = 1
        GoTo frame1

frame0:
        'step down the page to first row that has a tile in it
        For xt = 1 To xtc
            ' A block inside a tile has bit 8 set and no longer equals 1, so a row counts only
            ' while it still holds an uncovered needed block.
            If (vm(xt, yr) = 1) Then
                yb = yr
                GoTo frame2
            End If
        Next
        yr = yr + 1

frame1:
        ' yr is not advanced after a tile is placed, so the same row is searched again until none
        ' of its needed blocks is left uncovered.
        If (yr < ytc) Then GoTo frame0
        GoTo finish1

frame2:
        ' march across from x to end looking for tile at yb
        Do
            ' Finds the leftmost column with an uncovered block anywhere in the band of blocksize
            ' rows starting at yb.
            For xt = 1 To xtc
                For yt = yb To min(ytc, yb + blocksize - 1)
                    If vm(xt, yt) = 1 Then GoTo frame3
                Next
            Next
            GoTo finish1
frame3:
            ' Checks whether row yb itself has an uncovered block within one tile width of that
            ' column. xs ending one past the range means it has none, so the top of the band moves
            ' down a row and the search repeats.
            For xs = xt To min(xt + notmore - 1, xtc)
                If vm(xs, yb) = 1 Then Exit For
            Next

            If (xs <> min(xt + notmore - 1, xtc) + 1) Then GoTo frame4
            yb = yb + 1
        Loop While (yb < ytc)
        GoTo frame1

frame4:
        ' Records the tile with its top-left at block (xt, yb) and sets bit 8 over its area so
        ' later searches skip it.
        xc = xc + 1
        tileAx(xc) = xt
        tileAy(xc) = yb

        For xt = tileAx(xc) To min(tileAx(xc) + notmore - 1, xtc)
            For yt = tileAy(xc) To min(tileAy(xc) + blocksize - 1, ytc)
                vm(xt, yt) = vm(xt, yt) Or 8
            Next
        Next

        GoTo frame1

finish1:

        ' so we have an array of blocks

        For xt = 1 To xc
            ' Converts block indices to pixels by multiplying by 32, then clips width and height
            ' at the image edge. With iwide 1000 and tileAx 960 the width is 40.
            tileAx(xt) = tileAx(xt) * 32
            tileAy(xt) = tileAy(xt) * 32
            tileAw(xt) = CInt(min(notmore * 32, iwide - tileAx(xt)))
            tileAh(xt) = CInt(min(blocksize * 32, ihigh - tileAy(xt)))
        Next

        ProgressBar1.Visible = False

        '  MAIN output code starts here
        If (batchmode = "-nt") Then
            ' In this batch mode the output goes to a fixed folder named by ntname, with no
            ' prompt.
            kpath = "E:\nationaltrails\" + ntname

        Else
            If (fstem = "") Or (fname = "") Then
                lf = putfile("Save Custom Map KMZ file", "*.kmz", "KMZ files (*.kmz)|*.kmz")
                If (lf = "") Then
                    Return
                Else
                    fname = Path.GetFileNameWithoutExtension(lf)

                    fstem = Path.GetDirectoryName(lf)
                End If
            End If
            zzor = 1
            kpath = fstem + "\" + fname
            If (prefkmzask = True) Then
                kpath = putfile("KMZ File location", kpath + ".kmz", "KMZ files|*.kmz")
                If (kpath = "") Then
                    Return
                End If
                ' Strips the four characters of ".kmz" so kpath is a stem for both the _tiles
                ' folder and the .kmz.
                kpath = Strings.Left(kpath, Len(kpath) - 4)
                ldisptt("kpath=" + kpath)


            End If

        End If
        disptt("Tiles " + CStr(xc))
        lpath = kpath + "_tiles"

        ' The staging folder is recreated empty, so tiles from an earlier run cannot be zipped in.
        If Directory.Exists(lpath) Then
            Directory.Delete(lpath, True)
        End If
        Directory.CreateDirectory(lpath)

        tpath = kpath + "_tiles\files"
        If Directory.Exists(tpath) Then
            Directory.Delete(tpath, True)
        End If
        Directory.CreateDirectory(tpath)

        disptt(Dir(tpath + "\*.*"))
        If (Dir(tpath + "\*.*") <> "") Then Kill(tpath + "\*.*")
        kfile = lpath + "\doc.kml"

        disptt("Writing tiles to " + tpath)

        If (fidib.IsNull) Then
            MsgBox("Unable to load map")
            Return
        End If

        ' Each angle comes from a ratio of p2ll coefficients, and a zero denominator gives plus or
        ' minus 90. t is half their difference: m1 = 3 and m2 = -1 give t = 2 degrees for all
        ' tiles.
        If p2ll.tf1 <> 0 Then
            m1 = Atan(p2ll.tf3 / p2ll.tf1) * 180 / PI
        Else
            m1 = 90 * Sign(p2ll.tf3)
        End If
        If p2ll.tf4 <> 0 Then
            m2 = Atan(p2ll.tf2 / p2ll.tf4) * 180 / PI
        Else
            m2 = 90 * Sign(p2ll.tf2)
        End If

        t = (m1 - m2) / 2

        ldisptt("Rotation " + CStr(t))
        l = FreeFile()
        FileOpen(l, kfile, OpenMode.Output)
        xmlprint(l, "<?xml version=""1.0"" encoding=""UTF-8""?>")
        xmlprint(l, "<kml xmlns=""http://www.opengis.net/kml/2.2"" xmlns:gx=""http://www.google.com/kml/ext/2.2"" xmlns:kml=""http://www.opengis.net/kml/2.2"" xmlns:atom=""http://www.w3.org/2005/Atom"">")
        xmlprint(l, "<Folder>")
        xmlprint(l, " <name>" + (fname) + "</name>")

        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = xc
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        For zp = 1 To xc
            ProgressBar1.Value = zp
            Application.DoEvents()
            px = tileAx(zp)
            py = tileAy(zp)
            ' On any failure in this loop the KML file is closed and the routine returns, so no
            ' .kmz is written and the staging folder is left.
            newdib = Image_copy(fidib, px, py, min(px + tileAw(zp), iwide), min(py + tileAh(zp), ihigh))
            If (newdib.IsNull) Then
                lmsgbox("Unable to tile map")
                FileClose(l)
                Return
            End If
            sd = "_" + CStr(zp)
            lf = tpath + "\" + fname + sd + ".jpg"

            fs = setjq()
            ' JPEG output needs 24 bits. The cropped image is unloaded on both paths, and the
            ' converted one is unloaded after saving.
            hdib = FreeImage.ConvertTo24Bits(newdib)
            If (hdib.IsNull) Then
                lmsgbox("Unable to tile map 24")
                freeimage_unload(newdib)
                FileClose(l)
                Return
            End If
            freeimage_unload(newdib)

            FreeImage.SetDotsPerMeterX(hdib, prefdpm)
            FreeImage.SetDotsPerMeterY(hdib, prefdpm)

            Dim md As New Metadata.MDM_COMMENTS(hdib)
            md.Comment = "MAPC2MAPC"
            If Not FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, hdib, lf, fs) Then
                lmsgbox("unable to save " + lf)
                freeimage_unload(hdib)
                FileClose(l)
                Return
            End If
            freeimage_unload(hdib)
            xmlprint(l, "<GroundOverlay> <name>" + fname + sd + "</name>")
            If (preftrans = True) Then
                ' KML colours are aabbggrr, so alpha 80 makes the overlay semi-transparent.
                xmlprint(l, "<color>80ffffff</color>")
            Else
                xmlprint(l, "<color>ffffffff</color>")
            End If
            xmlprint(l, "<drawOrder>" + CStr(prefgdo) + "</drawOrder>")
            ' The href must match the "files" folder name used when the tiles are zipped.
            xmlprint(l, "<Icon> <href>files/" + fname + sd + ".jpg</href>")
            xmlprint(l, "</Icon> ")
            ' lat and lon centre of tile
            xmlprint(l, "<LatLonBox> ")

            ' (x2,y2) is the tile's top-left corner, (x1,y1) its bottom-right and (x3,y3) its
            ' top-right, all converted with p2p.
            xy2ll(px, py, x2, y2, p2p)
            xy2ll(min(px + tileAw(zp), iwide), min(py + tileAh(zp), ihigh), x1, y1, p2p)
            xy2ll(min(px + tileAw(zp), iwide), py, x3, y3, p2p)

            lon = (x1 + x2) / 2
            lat = (y1 + y2) / 2

            ' Each bound is the centre plus or minus a corner difference over 2cos(t). With t = 0
            ' and x3 - x1 = 0.02, the bounds sit 0.01 either side of lon.
            ev = lon + (x3 - x1) / (Cos(t * PI / 180) * 2)
            xmlprint(l, "<north>" + lformat(ev, "###0.0000000000") + "</north>")
            ev = lon - (x3 - x1) / (Cos(t * PI / 180) * 2)
            xmlprint(l, "<south>" + lformat(ev, "###0.0000000000") + "</south>")
            ev = lat + (y3 - y2) / (Cos(t * PI / 180) * 2)
            xmlprint(l, "<east>" + lformat(ev, "###0.0000000000") + "</east>")
            ev = lat - (y3 - y2) / (Cos(t * PI / 180) * 2)
            xmlprint(l, "<west>" + lformat(ev, "###0.0000000000") + "</west>")


            xmlprint(l, "<rotation>" + lformat(t, "###0.0000000000") + "</rotation>")


            xmlprint(l, "</LatLonBox> ")
            xmlprint(l, "</GroundOverlay> ")


        Next

        ProgressBar1.Visible = False

        xmlprint(l, "</Folder>")
        xmlprint(l, "</kml>")
        disptt("Tiles and doc.kml file written")
        state = 2
        FileClose(l)

        If File.Exists(kpath + ".kmz") Then Kill(kpath + ".kmz")

        Dim zip1 As New Ionic.Zip.ZipFile(kpath + ".kmz")
        ' The archive is stored uncompressed, with doc.kml at its root and the tiles under files.
        zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.None


        zip1.AddFile(kfile, "")
        zip1.AddDirectory(tpath, "files")
        zip1.Save()
        zip1.Dispose()

        ' delete all files including spurious ones:
        If File.Exists(kpath + ".kmz") Then
            disptt("Deleting" + lpath)
            Directory.Delete(lpath, True)
        End If
        cpath = kpath + ".kmz"
        disptt("Done Garmin Custom map")

    End Sub


End Class
