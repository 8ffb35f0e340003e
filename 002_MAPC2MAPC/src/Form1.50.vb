' Exports and converts charts from menu commands on the main form. For RX6, write_mobile_atlas
' first renders a tile pyramid into a temporary folder. putrx6 then copies header and trailer
' bytes from a template .rx6 and packs the PNG tiles between them as a quadtree, which rx6level
' writes depth first while patching child offsets into parent records. putpn renders the map to a
' palettized BMP, and putref writes its .ref sidecar. track2tiles lists the tiles around a track,
' and the other handlers open dialogs or hand off to overlay, GeoTIFF, SQLite/MBTiles and
' format-conversion routines. State such as fstem, fname, fend and the tile arrays is shared
' through class fields.
Option Compare Text
Option Explicit On
Imports System.IO
Imports System.IO.Compression
Imports System.Math
Imports System.Drawing
Imports FreeImageAPI
Imports System.Security.Cryptography
Imports System.Data.SQLite
Partial Class Form1
    Inherits System.Windows.Forms.Form
    'locations of TRACK data

    Private Sub putrx6()
        ' data holds the file offset of the latest tile record at each zoom level, indexed by
        ' level, and rx6level reads it to patch parent pointers. With an upper bound of 30, levels
        ' above 30 cannot be stored.
        Dim data(30), data1(30), data2(30), data3(30) As Integer
        If temppath = "" Then temppath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' When temppath is unset, the work folder goes under the local application data folder and
        ' is keyed by logno.
        Dim zpath As String = temppath + "\mapc2mapc_" _
            + CStr(logno) + "\norway\"
        ' Deleting and recreating the folder clears tiles from an earlier run, so only this run's
        ' tiles get packed.
        If Directory.Exists(zpath) Then Directory.Delete(zpath, True)
        If Not Directory.Exists(zpath) Then Directory.CreateDirectory(zpath)
        ' mapath and batchmode are set before write_mobile_atlas, and the packing below reads its
        ' output as level\x\y.png, with the root tile at 0\0\0.png.
        mapath = zpath
        batchmode = "-rx"
        form15trans = True
        write_mobile_atlas()
        Dim fr, fo, v32, j1, j As Integer, xvo As Integer
        Dim bytevar As Byte
        Dim mstring As String
        mstring = "Done file store - making RX6"
        disptt(mstring)
        fr = FreeFile()
        ' Binary mode overwrites without truncating, so an old file is deleted first to keep a
        ' longer stale tail from surviving.
        If IO.File.Exists(fstem & "\" & fname & ".rx6") Then
            Kill(fstem & "\" & fname & ".rx6")
        End If
        FileOpen(fr, fstem & "\" & fname & ".rx6", OpenMode.Binary, OpenAccess.Write)
        Try
        fo = FreeFile()
        ' The template supplies the fixed leading header and the trailing block copied at the end.
        FileOpen(fo, ("D:\mtest\jun18\rx6\FisherReef.rx6"), OpenMode.Binary, OpenAccess.Read)
        ' These 93 four-byte copies cover bytes 0 to 371. FileGet and FilePut positions are
        ' 1-based, hence offset + 1.
        For j1 = 0 To 368 Step 4
            FileGet(fo, v32, j1 + 1)
            FilePut(fr, v32, j1 + 1)
        Next
        fend = 372
        data(0) = fend
        Dim fcon(), bx() As Byte
        ' write geo-referencing (all sizes if more than one)
        ReDim fcon(FileLen(zpath & "0\0\0.png") - 1)
        fcon = File.ReadAllBytes(zpath & "0\0\0.png")
        ' The length field is the PNG size plus 32, which is the 48-byte record header plus the
        ' image, less 16. A 1000-byte PNG gives 1032 and a 1048-byte record.
        Dim lbx As Integer = UBound(fcon) + 1 + 48 - 16
        ' Each record header holds the bytes 17,0,1,0, the 4-byte length and 40 zero bytes.
        ' rx6level later overwrites header bytes 16, 24, 32 and 40 with the offsets of up to four
        ' children.
        bytevar = 17
        FilePut(fr, bytevar, data(0) + 1)
        bytevar = 0
        FilePut(fr, bytevar)
        bytevar = 1
        FilePut(fr, bytevar)
        bytevar = 0
        FilePut(fr, bytevar)
        FilePut(fr, lbx)
        For j = 1 To 10
            v32 = 0
            FilePut(fr, v32)

        Next
        FilePut(fr, fcon)
        ' fend is the end of the file, where the next record starts, and rx6level advances it.
        fend = LOF(fr)
        rx6level(0, 0, 0, data, zpath, fr)
        ' The trailer will start at this offset.
        xvo = LOF(fr)
        ' Copies the 850 bytes at template offsets 808801 to 809650 as the trailer.
        For j1 = 808801 To 809650
            FileGet(fo, bytevar, j1 + 1)
            FilePut(fr, bytevar)
        Next
        ' Header byte 192 receives the trailer start. Byte 136 receives the trailer start plus
        ' 540, which is where template offset 809341 lands in the copied block.
        FilePut(fr, xvo, 193)
        xvo = xvo + 809341 - 808801
        FilePut(fr, xvo, 137)

        Finally
        ' Both handles close even if a tile read throws, but the work folder is deleted only when
        ' no exception escapes.
        FileClose(fo)
        FileClose(fr)
        End Try
        If IO.Directory.Exists(zpath) Then Directory.Delete(zpath, True)
        mstring = "Done RX6"
        disptt(mstring)
    End Sub

    ''' <summary>
    ''' For tile (ttx,tty) at level l1, each in-range child is written and its whole subtree is
    ''' finished before the next sibling is handled.
    ''' </summary>
    Private Sub rx6level(ttx As Integer, tty As Integer, l1 As Integer,
                         ByRef tc() As Integer, ByVal zpath As String, fr As Integer)
        Dim tc1, tc2 As Integer
        Dim tx, ty As Integer
        ' Children come in the order (0,0),(1,0),(0,1),(1,1). For example, tile (3,5) has children
        ' (6,10),(7,10),(6,11),(7,11), and slot i's pointer sits at parent offset + 16 + 8i.
        Dim xa() As Integer = New Integer() _
            {0, 1, 0, 1}
        Dim ya() As Integer = New Integer() _
            {0, 0, 1, 1}
        Dim bx() As Byte
        Dim bytevar As Byte
        For i = 0 To 3
            tx = ttx * 2 + xa(i)
            ty = tty * 2 + ya(i)
            ' Only children inside the next level's atilex..btilex and atiley..btiley ranges are
            ' stored. A slot that is left out stays zero, and the recursion stops where no child
            ' is in range.
            If tx >= atilex(l1 + 1) And tx <= btilex(l1 + 1) And ty >= atiley(l1 + 1) And ty <= btiley(l1 + 1) Then
                ' tc(l1) is the parent's record offset. With a parent at 372 and i = 1, the
                ' pointer goes to byte 396, which is 1-based position 397.
                FilePut(fr, fend, tc(l1) + 16 + 1 + i * 8)
                ReDim bx(FileLen(zpath & (l1 + 1) & "\" & tx & "\" & ty & ".png") - 1)
                bx = File.ReadAllBytes(zpath & (l1 + 1) & "\" & tx & "\" & ty & ".png")
                Dim lbx As Integer = UBound(bx) + 1 + 48 - 16
                ' Each sibling overwrites this level's slot in turn, which works because each
                ' sibling's subtree is completed before the next sibling is written.
                tc(l1 + 1) = fend
                bytevar = 17
                FilePut(fr, bytevar, tc(l1 + 1) + 1)
                bytevar = 0
                FilePut(fr, bytevar)
                bytevar = 1
                FilePut(fr, bytevar)
                bytevar = 0
                FilePut(fr, bytevar)
                FilePut(fr, lbx)
                For j = 1 To 10
                    Dim v32 As Integer = 0
                    FilePut(fr, v32)
                Next
                FilePut(fr, bx)
                ' Advancing fend before recursing places the grandchildren after this record.
                fend = LOF(fr)
                rx6level(tx, ty, l1 + 1, tc, zpath, fr)
            End If
        Next ' i
    End Sub
    Private Sub WriteRX6ChartToolStripMenuItem_Click(ByVal sender As System.Object,
                                                         ByVal e As System.EventArgs) _
    Handles WriteRX6ChartToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        putrx6()
    End Sub


    Private Sub MapsAPIKeyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MapsAPIKeyToolStripMenuItem.Click
        Form34.ShowDialog()
    End Sub

    Private Sub ColourMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ColourMapToolStripMenuItem.Click

        colourmap()
        Dim mstring As String
        mstring = "Done colour"
        disptt(mstring)
    End Sub

    Private Sub CoordinateConversionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CoordinateConversionToolStripMenuItem.Click
        Form47.ShowDialog()
    End Sub

    Private Sub UserDatumsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UserDatumsToolStripMenuItem.Click
        Form48.ShowDialog()
    End Sub
    ''' <summary>
    ''' "Done" is shown even when putpn returned at an overwrite prompt.
    ''' </summary>
    Private Sub WritePersonalNavigatorBMPREFToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WritePersonalNavigatorBMPREFToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        putpn()
        Dim mstring As String
        mstring = "Done"
        disptt(mstring)
    End Sub
    ''' <summary>
    ''' Cancelling the BMP overwrite prompt stops the routine before anything is rendered.
    ''' </summary>
    Private Sub putpn()
        Dim path As String = fstem + "\" + fname + ".bmp"
        If File.Exists(path) And prefwarnor Then
            If (MsgBox("OK to overwrite " + path, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel) Then Exit Sub
        End If
        Dim fidib2, fidib3 As FIBITMAP
        ' The map is warped from p2p to grid 0 on WGS84 over the whole widew × highw area,
        ' producing a 24-bit image.
        ma = p2p
        mb.grid = 0
        mb.datum = wgs84
        warp_calc()
        fidib3 = warp_piece(0, widew - 1, 0, highw - 1, 1, 24, preftransrgb, True)
        Dim mstring As String
        mstring = "Building palette"
        disptt(mstring)
        ' NNQUANT quantization reduces the 24-bit image to an 8-bit palette before the BMP is
        ' saved.
        fidib2 = FreeImage.ColorQuantize(fidib3, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)
        mstring = "Saving"
        disptt(mstring)

        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_BMP, fidib2, path)

        ' putref has its own prompt, so cancelling it keeps the BMP but writes no .ref.
        putref()
        FreeImage.Unload(fidib2)
        FreeImage.Unload(fidib3)
    End Sub
    Private Sub putref()
        Dim path As String = fstem + "\" + fname + ".ref"
        If File.Exists(path) And prefwarnor Then
            If (MsgBox("OK to overwrite " + path, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel) Then Exit Sub
        End If

        Dim fn2 As Integer
        fn2 = FreeFile()
        FileOpen(fn2, path, OpenMode.Output)
        ' Height is written first, then width. The corners follow: pixel (0,0), then (widew,
        ' highw), each with its second coordinate sign-flipped.
        PrintLine(fn2, CStr(highw))
        PrintLine(fn2, CStr(widew))
        ' xy2ll returns its result through the shared fields d1 and d2.
        xy2ll(0, 0, d1, d2, p2pw)
        d2 = -d2
        ' This format gives 14 decimals and a four-digit exponent, so 51.5 is written as
        ' 5.15000000000000E+0001.
        PrintLine(fn2, Format(d1, "0.00000000000000E+0000"))
        PrintLine(fn2, Format(d2, "0.00000000000000E+0000"))
        xy2ll(widew, highw, d1, d2, p2pw)
        d2 = -d2
        PrintLine(fn2, Format(d1, "0.00000000000000E+0000"))
        PrintLine(fn2, Format(d2, "0.00000000000000E+0000"))
        PrintLine(fn2, "255") ' black for trans
        PrintLine(fn2, "2") ' RGB pixel interleved
        PrintLine(fn2, "0")
        PrintLine(fn2, "0")
        PrintLine(fn2, "0")
        FileClose(fn2)
    End Sub

    Private Sub ConvertLinesToPNChartToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConvertLinesToPNChartToolStripMenuItem.Click
        Form49.ShowDialog()
    End Sub

    ''' <summary>
    ''' Fills trlx, trly and trlz from index 1 to ntr with distinct tiles around the first track's
    ''' points at zooms 9 to 15.
    ''' </summary>
    Friend Sub track2tiles()
        Dim x1, y1, x2, y2, level, ti, tx, ty, tpoint As Integer, rlat, rlon As Double

        ntr = 0
        For ti = 9 To 15
            ' The points form a linked list that starts at tlpoint(1), with tspoint giving the
            ' next point and 0 ending the list. An empty first track adds nothing.
            tpoint = tlpoint(1)
            If tpoint = 0 Then Exit For
            Do
                If tslat(tpoint) = 0.0 Then tpoint = tpoint
                ll2xyz(rlat, rlon, ti, tslat(tpoint), tslon(tpoint))
                ' Int floors, so tile (100.7, 200.3) becomes 100, 200.
                tx = Int(rlat)
                ty = Int(rlon)
                x1 = tx - 2
                y1 = ty - 2
                ' The block is 5×5 without its corners, 21 tiles in all. Around (100,200) it runs
                ' from x 98 to 102 and y 198 to 202, skipping (98,198), (98,202), (102,198) and
                ' (102,202).
                For x2 = x1 To x1 + 4
                    For y2 = y1 To y1 + 4
                        If (x2 = x1 Or x2 = x1 + 4) And
                        (y2 = y1 Or y2 = y1 + 4) Then
                            Continue For
                        End If
                        level = ntr
                        ' Searches backwards through the list. Index 0 is never filled, so level
                        ' reaches 0 only when the tile is new.
                        Do While level >= 1
                            If x2 = trlx(level) And y2 = trly(level) And
                        ti = trlz(level) Then Exit Do
                            level = level - 1
                        Loop
                        If level = 0 Then

                            ntr = ntr + 1
                            ' Growing by 500 spare slots avoids a ReDim on every addition.
                            If ntr > UBound(trlx) Then
                                ReDim Preserve trlx(ntr + 500),
                                trly(ntr + 500),
                                trlz(ntr + 500)
                            End If
                            trlx(ntr) = x2
                            trly(ntr) = y2
                            trlz(ntr) = ti
                        End If

                    Next
                Next

                tpoint = tspoint(tpoint)
            Loop Until tpoint = 0

        Next
    End Sub

    Private Sub MergeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MergeToolStripMenuItem.Click
        form2.burnoverlays(fidib)
    End Sub

    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        f1saveoverlays()

    End Sub
    ''' <summary>
    ''' An empty path means the dialog was cancelled.
    ''' </summary>
    Private Sub f1saveoverlays()
        mpath = putfile("Open overlay File", "", "Overlay files|*.tov")
        If mpath = "" Then Exit Sub
        saveoverlays(mpath)
    End Sub

    Private Sub FromFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FromFolderToolStripMenuItem.Click
        If dont_edit(True) Then Exit Sub
        FolderBrowserDialog1.Description = "Open text overlay folder"
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            mpath = FolderBrowserDialog1.SelectedPath + "\"
            ovload(mpath)
        End If

    End Sub

    Private Sub FromtovFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FromtovFileToolStripMenuItem.Click
        If dont_edit(True) Then Exit Sub
        mpath = getfile("Open overlay File", "", "Overlay files|*.tov", "")
        If mpath = "" Then Exit Sub
        ovloadtov(mpath)
    End Sub
    Private Sub RemoveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveToolStripMenuItem.Click
        ' Unloads overlay bitmaps 1 to nov, and resetting the count marks every overlay as gone.
        For i = 1 To nov
            FreeImage.Unload(ovdibs(i))
        Next
        nov = 0
    End Sub

    Private Sub CoConvertJNZToKMZToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CoConvertJNZToKMZToolStripMenuItem.Click
        If dont_load() Then Exit Sub
        Dim path As String = getfile("Open JNX File", "*.jnx", "JNX Files| *.jnx", map_dir)
        If path = "" Then Exit Sub
        jnx2kmz(path)
    End Sub

    Private Sub CopyGEOTIFFDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyGEOTIFFDataToolStripMenuItem.Click
        clonegeo()
    End Sub
    ''' <summary>
    ''' Requires the image from load_image (fidib, iwide × ihigh) and the GeoTIFF to match in size,
    ''' and on every exit path both bitmaps are unloaded.
    ''' </summary>
    Private Sub clonegeo()
        Dim spath As String

        MsgBox("This function copies Georeferencing information from a GeoTiff file to another image of the same size and saves that as a GeoTiff. The first file opened is the one without Georeferencing information.  This can be a TIF, PNG or JPG. The second file opened is the GeoTiff whose data is to be copied to the other file")

        'call up and size
        load_image()
        If ipath = "" Then Exit Sub
        mapsource = 0
        dlgFileOpen.FileName = ""
        spath = getfile("Load TIF file from which to calibrate", "", "GEOTIF files(*.tif)|*.tif",
            map_dir)
        If spath = "" Then Exit Sub
        ' get the details
        Dim bfibc As FIBITMAP
        bfibc = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_TIFF, spath)
        Dim h2, w2, ret As Integer
        h2 = CInt(FreeImage.GetHeight(bfibc))
        w2 = CInt(FreeImage.GetWidth(bfibc))
        If w2 <> iwide Or h2 <> ihigh Then
            lmsgbox("Size mismatch " + CStr(w2) + "/" + CStr(h2) + " : " + CStr(iwide) + "/" + CStr(ihigh))
            freeimage_unload(bfibc)
            freeimage_unload(fidib)
            Exit Sub
        End If
        ' COPY mode copies the GeoTIFF's metadata onto fidib, replacing matching tags, so the
        ' georeferencing is saved with it.
        FreeImage.CloneMetadataEx(bfibc, fidib, FREE_IMAGE_METADATA_COPY.COPY)
        Dim p2qp As String
        p2qp = putfile("Save georeferenced image file", "", "TIF Files(*.tif)|*.tif")
        If p2qp = "" Then
            freeimage_unload(bfibc)
            freeimage_unload(fidib)
            Exit Sub
        End If
        Dim mstring As String
        ' The routine ends with End, which terminates the whole application after the save.
        mstring = "Processing : program will close when done"
        disptt(mstring)
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_TIFF, fidib, p2qp, FREE_IMAGE_SAVE_FLAGS.TIFF_DEFLATE)

        freeimage_unload(bfibc)
        freeimage_unload(fidib)
        mstring = "Done Copy Geotiff data"
        disptt(mstring)

        End
    End Sub
    ''' <summary>
    ''' Scans the database with the routine for its type, then loads its tiles at zoom preftzl.
    ''' </summary>
    Public Sub getsql(ByVal gfile As String)

        ' Under Option Compare Text this test ignores case, so an extension of MBTILES is
        ' accepted.
        If fext = "sqlitedb" Then
            sqlstart(gfile, True)
            sqlscan()
            sqlend(True)
        ElseIf fext = "mbtiles" Then
            sqbstart(gfile, True)
            sqbscan()
            sqbend(True)
        End If

        ' Batch mode skips the zoom confirmation, and cancelling Form54 aborts the load.
        If batchmode = "" Then
            If (sqminzoom <> preftzl) Then
                Form54.ShowDialog()
                If Not form54ok Then Exit Sub
            End If
        End If
        If fext = "mbtiles" Then
            ' MBTiles rows count from the south, so row y at zoom z becomes 2^z − y − 1. With min
            ' 300 and max 310 at zoom 10, sqsymax becomes 713 and sqsymin becomes 723, so the
            ' smaller row now sits in sqsymax.
            sqsymax(preftzl) = CInt(Pow(2, preftzl) - sqsymax(preftzl) - 1)
            sqsymin(preftzl) = CInt(Pow(2, preftzl) - sqsymin(preftzl) - 1)
        End If
        prefturl = gfile
        load_tiles(3)
    End Sub

    Private Sub ShowDatumShiftsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowDatumShiftsToolStripMenuItem.Click
        If dont_edit(False) Then Exit Sub
        Form52.ShowDialog()
    End Sub


    Private Sub ConvertMBTILESToBitMap7ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConvertMBTILESToBitMap7ToolStripMenuItem.Click
        Dim gfile, hfile As String
        gfile = getfile("MBTILES for Conversion", "", "MBTILES files(*.mbtiles)|*.mbtiles", map_dir)
        If gfile = "" Then Exit Sub
        ' fstem is cleared while the save dialog is open and restored afterwards, and the dialog
        ' starts in idrive.
        Dim hsave As String = fstem
        fstem = ""
        DlgFileSave.InitialDirectory = idrive
        hfile = putfile("Save BitMap7 map data - usually to iCloud Drive", fname, "BitMap7 files|*.bm7")
        fstem = hsave
        If hfile = "" Then Exit Sub
        ' idrive keeps the chosen folder for the next conversion.
        idrive = Path.GetDirectoryName(hfile)
        ' fname is set only after the dialog, so the dialog suggests the previous fname.
        fname = IO.Path.GetFileNameWithoutExtension(gfile)
        Cursor.Current = Cursors.WaitCursor
        mbt2bitmap7(gfile, hfile)
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub ConvertSEAClearCalibrationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConvertSEAClearCalibrationsToolStripMenuItem.Click
        Dim gfile As String
        If dont_load() Then Exit Sub
        ' Every SEAClear chart in the folder of the chosen file is converted.
        gfile = getfile("Open a SEAClear chart in the folder to convert", "", "SEAClear charts (*.wci)|*.wci", map_dir)
        If gfile = "" Then Exit Sub
        seadir(gfile)
    End Sub

    Private Sub ConvertChartsToMapsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConvertChartsToMapsToolStripMenuItem.Click
        ' do_navipack asks for the .navipack itself.
        donavi.do_navipack()
    End Sub
End Class
