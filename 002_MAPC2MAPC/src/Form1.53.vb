Option Compare Text

Imports System.IO
Imports Ionic.Zip

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes the loaded map as OZF2 plus an OziExplorer .map for Androzic and OziExplorer CE.
    ''' putozf2 mode 2 asks for the file name itself when not in batch, and writes beside the map
    ''' in batch.
    ''' </summary>
    Private Sub putandrozic()
        If fidib.IsNull Then lmsgbox("No map loaded") : Exit Sub
        putozf2(2, 0)
    End Sub

    ''' <summary>
    ''' Writes a Navikey 7 Ways .7wr beside the map: the image and a .map for it go to a temporary
    ''' folder and the external 7WaysConvC.exe converts them.
    ''' </summary>
    Private Sub write_navikey()
        If fidib.IsNull Then lmsgbox("No map loaded") : Exit Sub
        If no_7ways() Then Exit Sub
        Dim wrfile, mapfile, data As String
        If fstem = "" Or fname = "" Then
            wrfile = putfile("Save Navikey 7 Ways file", "*.7wr", "7WR files (*.7wr)|*.7wr")
            If wrfile = "" Then Exit Sub
            fname = Path.GetFileNameWithoutExtension(wrfile)
            fstem = Path.GetDirectoryName(wrfile)
        End If
        wrfile = fstem & "\" & fname & ".7wr"
        If (File.Exists(wrfile) And prefwarnor) Then If MsgBox("OK to overwrite " & wrfile, MsgBoxStyle.OkCancel, Nothing) = MsgBoxResult.Cancel Then Exit Sub
        pdftemp = Path.GetTempPath() & "pdftemp" & logno.ToString & "\"
        If Directory.Exists(pdftemp) Then Directory.Delete(pdftemp, True)
        Directory.CreateDirectory(pdftemp)

        Cursor.Current = Cursors.WaitCursor
        ' The image goes out as it is (no warp): the .map written for it carries the calibration.
        Dim wdib As FIBITMAP
        If fidib.Equals(VMImage.FIDIBVM) Then
            wdib = VMImage.vmImage_copy(fidib, 0, 0, iwide, ihigh)
        ElseIf FreeImage.GetBPP(fidib) <> 24 Then
            wdib = FreeImage.ConvertTo24Bits(fidib)
        Else
            wdib = fidib
        End If
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, wdib, pdftemp & fname & ".jpg", FREE_IMAGE_SAVE_FLAGS.JPEG_QUALITYGOOD)
        If Not wdib.Equals(fidib) Then freeimage_unload(wdib)

        ' putmap names the image fstem\fname.fext, so fstem and fext point at the temporary JPEG
        ' while the .map is written.
        Dim sstem As String = fstem
        Dim sext As String = fext
        fstem = Microsoft.VisualBasic.Left(pdftemp, Len(pdftemp) - 1)
        fext = "jpg"
        putmap(fstem)
        fstem = sstem
        fext = sext
        mapfile = pdftemp & fname & ".map"

        ' Inferred, not written down in the code: the converter takes the .map (its image beside
        ' it) and the .7wr to write, in that order.
        If File.Exists(wrfile) Then Kill(wrfile)
        ldisptt("""" & pref7wr & """ """ & mapfile & """ """ & wrfile & """")
        Try
            data = cmdshell("""" & pref7wr & """", """" & mapfile & """ """ & wrfile & """")
        Catch
            Cursor.Current = Cursors.Default
            lmsgbox("Call to 7WaysConvC failed")
            Exit Sub
        End Try
        disptt(data)
        If Directory.Exists(pdftemp) Then Directory.Delete(pdftemp, True)
        Cursor.Current = Cursors.Default
        If Not File.Exists(wrfile) Then lmsgbox("No 7WR file created by 7WaysConvC") : Exit Sub
        cpath = wrfile
        disptt("Done Navikey 7 Ways")
    End Sub

    ''' <summary>
    ''' Writes the loaded map as a mobile atlas in MBTiles form to a temporary file, as batch -mi
    ''' does, and returns that file's path; "" when nothing was written. batchmode, mazmin, mazmax
    ''' and mapath are put back afterwards.
    ''' </summary>
    Private Function temp_mbtiles(ByVal tpath As String) As String
        If Directory.Exists(tpath) Then Directory.Delete(tpath, True)
        Directory.CreateDirectory(tpath)
        Dim smode As String = batchmode
        Dim smin As Integer = mazmin
        Dim smax As Integer = mazmax
        Dim spath As String = mapath
        ' mazmin 0 lets write_mobile_atlas choose its default zoom range for the map.
        mazmin = 0
        mazmax = 0
        mapath = tpath & "\" & fname & ".mbtiles"
        batchmode = "-mi"
        write_mobile_atlas()
        temp_mbtiles = mapath
        batchmode = smode
        mazmin = smin
        mazmax = smax
        mapath = spath
        If Not File.Exists(temp_mbtiles) Then temp_mbtiles = ""
    End Function

    ''' <summary>
    ''' Writes the loaded map as a BitMap 7 file fname.bm7 beside the map: a temporary MBTiles
    ''' converted with mbt2bitmap7.
    ''' </summary>
    Private Sub putbitmega()
        If fidib.IsNull Then lmsgbox("No map loaded") : Exit Sub
        Dim bmfile, tpath, mbt As String
        If fstem = "" Or fname = "" Then
            bmfile = putfile("Save BitMap7 map data", "*.bm7", "BitMap7 files|*.bm7")
            If bmfile = "" Then Exit Sub
            fname = Path.GetFileNameWithoutExtension(bmfile)
            fstem = Path.GetDirectoryName(bmfile)
        End If
        bmfile = fstem & "\" & fname & ".bm7"
        If (File.Exists(bmfile) And prefwarnor) Then If MsgBox("OK to overwrite " & bmfile, MsgBoxStyle.OkCancel, Nothing) = MsgBoxResult.Cancel Then Exit Sub
        tpath = Path.GetTempPath() & "bm7temp" & logno.ToString
        mbt = temp_mbtiles(tpath)
        If mbt = "" Then lmsgbox("No MBTiles written for BitMap7") : Exit Sub
        Cursor.Current = Cursors.WaitCursor
        mbt2bitmap7(mbt, bmfile)
        Cursor.Current = Cursors.Default
        If Directory.Exists(tpath) Then Directory.Delete(tpath, True)
        cpath = bmfile
        disptt("Done BitMap7 " & bmfile)
    End Sub

    ''' <summary>
    ''' Writes the loaded map for Maps n Trax: a temporary MBTiles whose tiles are dumped as a
    ''' z\x\y.png tree and packed into one file beside the map.
    ''' </summary>
    Private Sub putbitmega2012()
        If fidib.IsNull Then lmsgbox("No map loaded") : Exit Sub
        Dim mntfile, tpath, mbt, tree As String
        If fstem = "" Or fname = "" Then
            mntfile = putfile("Save Maps n Trax map data", "*.zip", "Maps n Trax files|*.zip")
            If mntfile = "" Then Exit Sub
            fname = Path.GetFileNameWithoutExtension(mntfile)
            fstem = Path.GetDirectoryName(mntfile)
        End If
        ' Inferred, not written down in the code: the file is a zip of the z\x\y.png tree, named
        ' fname_mnt.zip.
        mntfile = fstem & "\" & fname & "_mnt.zip"
        If (File.Exists(mntfile) And prefwarnor) Then If MsgBox("OK to overwrite " & mntfile, MsgBoxStyle.OkCancel, Nothing) = MsgBoxResult.Cancel Then Exit Sub
        tpath = Path.GetTempPath() & "mnttemp" & logno.ToString
        mbt = temp_mbtiles(tpath)
        If mbt = "" Then lmsgbox("No MBTiles written for Maps n Trax") : Exit Sub
        Cursor.Current = Cursors.WaitCursor
        tree = tpath & "\tiles"
        Directory.CreateDirectory(tree)
        sqbstart(mbt, True)
        sqbdump(tree)
        sqbend(True)
        If File.Exists(mntfile) Then Kill(mntfile)
        Dim zz As New ZipFile(mntfile)
        ' Tiles are already compressed, so they are stored as they are.
        zz.CompressionLevel = Ionic.Zlib.CompressionLevel.None
        zz.AddDirectory(tree, "")
        zz.Save()
        zz.Dispose()
        If Directory.Exists(tpath) Then Directory.Delete(tpath, True)
        Cursor.Current = Cursors.Default
        cpath = mntfile
        disptt("Done Maps n Trax " & mntfile)
    End Sub

    ''' <summary>
    ''' Packs the tiles of the MBTiles gfile into the BitMap7 file hfile, named fname.
    ''' </summary>
    Private Sub mbt2bitmap7(ByVal gfile As String, ByVal hfile As String)
        Dim bpath As String = Path.GetTempPath() & "bm7tiles" & logno.ToString
        Dim z As Integer
        Dim north, west, south, east As Double
        Dim tzl As Integer = preftzl
        If Directory.Exists(bpath) Then Directory.Delete(bpath, True)
        Directory.CreateDirectory(bpath)
        disptt("---------- MBTILES to BitMap7 " & gfile)
        sqbstart(gfile, True)
        ' sqbscan leaves the top zoom in preftzl, which is the user's setting, so it is put back.
        sqbscan()
        preftzl = tzl
        If sqminzoom = -1 Then
            sqbend(True)
            Directory.Delete(bpath, True)
            lmsgbox("No tiles in " & gfile)
            Exit Sub
        End If
        sqbbdump(bpath)
        sqbend(True)

        ' The scan keeps MBTiles rows, counted from the bottom: sqsymin is the northmost row and
        ' sqsymax the southmost at each zoom.
        z = sqmaxzoom
        xyz2ll(sqsxmin(z), CInt(2 ^ z - 1 - sqsymin(z)), z, north, west)
        xyz2ll(sqsxmax(z) + 1, CInt(2 ^ z - sqsymax(z)), z, south, east)

        ' Inferred, not written down in the code: a .bm7 is a zip of the flat ^z^x^y.png tiles
        ' with a Manifest.txt of key=value lines, as the .osz is packed.
        Dim ff As Integer = FreeFile()
        FileOpen(ff, bpath & "\Manifest.txt", OpenMode.Output)
        PrintLine(ff, "name=" & fname)
        PrintLine(ff, "minzoom=" & sqminzoom)
        PrintLine(ff, "maxzoom=" & sqmaxzoom)
        PrintLine(ff, "north=" & lstr(north))
        PrintLine(ff, "south=" & lstr(south))
        PrintLine(ff, "east=" & lstr(east))
        PrintLine(ff, "west=" & lstr(west))
        FileClose(ff)

        If File.Exists(hfile) Then Kill(hfile)
        Dim zz As New ZipFile(hfile)
        zz.CompressionLevel = Ionic.Zlib.CompressionLevel.None
        zz.AddDirectory(bpath, "")
        zz.Save()
        zz.Dispose()
        Directory.Delete(bpath, True)
        disptt("Done BitMap7 : zooms " & sqminzoom & " to " & sqmaxzoom)
    End Sub

End Class
