' Option Compare Text makes every string comparison here case-insensitive, so a batch flag such as
' "-B7" matches "-b7". The rest of Form1 handles the batch and atlas menu work. wizard_apps runs
' the Form32 wizard and sends the chosen batchmode flag to one writer routine. The menu handlers
' write Garmin, TwoNav RMAP and GEMF outputs, and they tag photographs in the same folder against
' the times of a single loaded track. They also download tiles around track points into a
' temporary tile store, or load an existing zoom/column/row tile store into a Time2Place server
' through mobat2t2p. Shared Form1 fields carry state between these steps, mainly batchmode, fstem,
' fname, the track arrays and the photo arrays.
Option Compare Text

Imports System.IO
Imports FreeImageAPI

Partial Class Form1
    Inherits System.Windows.Forms.Form

#Region "batch conversions"
    Private Sub wizard_apps()
        ' cpath is cleared so that the message at the end only appears if a writer sets cpath
        ' during this run.
        cpath = ""
        Form32.ShowDialog()
        ' Nothing is written unless the wizard was confirmed. Only then is batchmode read and
        ' cleared.
        If Form32.form32ok Then
            If batchmode = "-b7" Then
                putbitmega()
            ElseIf batchmode = "-bx" Then
                putbitmega2012()
            ElseIf batchmode = "-az" Then
                putandrozic()
            ElseIf batchmode = "-pw" Then
                putprc()
            ElseIf batchmode = "-pn" Then
                putpn()
            ElseIf batchmode = "-ec" Then
                putecw()
            ElseIf batchmode = "-ma" Or batchmode = "-mb" Or batchmode = "-mm" Or batchmode = "-mg" Or
        batchmode = "-mf" Or batchmode = "-mx" Or batchmode = "-mv" Or batchmode = "-mz" Or
        batchmode = "-mq" Or batchmode = "-mo" Or batchmode = "-ms" Or batchmode = "-mt" Or
        batchmode = "-mi" Or batchmode = "-tp" Or batchmode = "-mn" Or batchmode = "-mw" Or
        batchmode = "-mc" Or batchmode = "-my" Then
                ' The atlas zoom range and mapath are reset, and form15trans is set, before
                ' write_mobile_atlas runs. This serves every mobile-atlas flag in the list above.
                mazmin = 0 : mazmax = 0 : mapath = "XXX" : form15trans = True
                write_mobile_atlas()
            ElseIf batchmode = "-jnx" Then
                ' JNX output is prepared with grid 0, a WGS 84 datum, a 1x1 layout and no crop.
                ' batchmode is cleared before putjnx is called, not after it.
                ma = p2p : mb.grid = 0 : finddatum("WGS 84", mb.datum) : prefwarnor = False : jnxw = 1 : jnxh = 1 : jnxcrop = False : batchmode = "" : putjnx()
            ElseIf batchmode = "-rmp" Then
                putrmp()
            ElseIf batchmode = "-g" Then ' google earth
                batchmode = ""
                putGtiles()
            ElseIf batchmode = "-gr" Then
                putGopt()
            ElseIf batchmode = "-kap" Then ' kap
                ' If no output stem or name is known yet, the user is asked for the KAP path.
                ' Cancelling leaves the routine without writing anything.
                If fstem = "" Or fname = "" Then
                    Dim tfilename As String = putfile("Save KAP file", "*.kap", "KAP files (*.kap)|*.kap")
                    If tfilename = "" Then
                        Exit Sub
                    Else
                        fname = Path.GetFileNameWithoutExtension(tfilename)
                        fstem = Path.GetDirectoryName(tfilename)
                    End If
                End If
                ' An empty kaps(3) defaults to today's date in MM/dd/yyyy form.
                If kaps(3) = "" Then kaps(3) = Format(Now, "MM/dd/yyyy")
                KAPname = fname
                If prefkapucase Then KAPname = UCase(KAPname)
                ' The scale text is d3 times 10000, rounded to an integer. For example, d3 = 2.5
                ' gives "25000". Form36 is shown before the file is written.
                KAPscale = CStr(CInt(d3 * 10000)) : Form36.ShowDialog()
                putkap(fstem & "\" & KAPname & ".kap")
            ElseIf batchmode = "-tar" Then ' tar files
                putTARtiles()
            ElseIf batchmode = "-t" Then ' mobile atlas tiles
                putTtiles()
            ElseIf batchmode = "-gt" Then ' georeferenced tiff
                putgeotiff(3)
            ElseIf batchmode = "-gm" Then ' georeferenced tiff
                putgeotiff(4)
            ElseIf batchmode = "-7w" Then ' navikey map
                write_navikey()
            ElseIf batchmode = "-tn" Then
                ' This follows the same prompt-if-unnamed steps as the KAP branch, here for a
                ' TwoNav RMAP file.
                If fstem = "" Or fname = "" Then
                    Dim tfilename As String = putfile("Save RMAP file", "*.rmap", "RMAP files (*.rmap)|*.rmap")
                    If tfilename = "" Then
                        Exit Sub
                    Else
                        fname = Path.GetFileNameWithoutExtension(tfilename)
                        fstem = Path.GetDirectoryName(tfilename)
                    End If
                End If
                write_RMAP(fstem & "\" & fname & ".rmap")
            End If
            If cpath <> "" Then Label2.Text = "Copy " & cpath & " to your application"
            ' batchmode is cleared after any branch so that a later menu action does not run as a
            ' batch.
            batchmode = ""
        End If
    End Sub
#End Region
#Region "Atlases"


    Private Sub WriteGarminCustomRouteMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteGarminCustomRouteMapToolStripMenuItem.Click
        ' A true result from query_icons stops the Garmin export before anything is logged or
        ' written.
        If query_icons() Then Exit Sub
        disptt("---------- Write Garmin Custom Map")
        putGopt()
    End Sub

    Private Sub WriteTwoNavRMAPToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteTwoNavRMAPToolStripMenuItem.Click
        ' The output path is reused from fstem and fname when both are set; otherwise the user
        ' picks it.
        If fstem = "" Or fname = "" Then
            Dim tfilename As String = putfile("Save RMAP file", "*.rmap", "RMAP files (*.rmap)|*.rmap")
            If tfilename = "" Then
                Exit Sub
            Else
                fname = Path.GetFileNameWithoutExtension(tfilename)
                fstem = Path.GetDirectoryName(tfilename)
            End If
        End If
        write_RMAP(fstem & "\" & fname & ".rmap")
    End Sub

    Private Sub WriteTrekbuddyMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteTrekbuddyMapToolStripMenuItem.Click


    End Sub

    Private Sub ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem.Click
        Dim tstore, tfile As String

        ' The chosen folder must hold numbered zoom-level subfolders, which buildmxgemf packs into
        ' the GEMF file picked next.
        FolderBrowserDialog1.Description = "Open tile store folder containing zoom levels (10,12 etc)"
        If FolderBrowserDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        tstore = FolderBrowserDialog1.SelectedPath

        tfile = putfile("Save GEMF file", "*.gemf", "GEMF files (*.gemf)|*.gemf")
        If tfile = "" Then Exit Sub

        buildmxgemf(tstore, tfile)
        disptt("Done Quilted Chart")

    End Sub
#End Region
#Region "GEOCodePhotographs"
    Private Sub EnterAPIKeyForGoogleMapsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Form34.ShowDialog()
    End Sub


    Private Sub GEOCodePhotographsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GEOCodePhotographsToolStripMenuItem.Click
        ' The times of exactly one track form the window that photo timestamps are matched
        ' against.
        If tln <> 1 Then MsgBox("To GEOCode photographs, exactly one track must be loaded") : Exit Sub
        If prefexif = "" Then MsgBox("ExifTool is required to GEOCode; download it then use Edit>Locate" & vbCrLf & "http://www.sno.phy.queensu.ca/~phil/exiftool/") : Exit Sub
        Dim f, tstrdat As String
        Dim dib1 As FIBITMAP
        Dim t As Long
        Dim tjps2min, tjps2max As Long
        Dim dpm As Integer = dots_per_metre()

        Dim tn As Integer

        ' The minimum starts at a large value so that the first valid time replaces it. The
        ' maximum starts at -2.
        tjps2min = 2199023255552L : tjps2max = -2

        t = -2
        tn = tlpoint(1)
        If tn <> 0 Then
            Do
                ' Track times must not decrease along the point chain, which tspoint links. t
                ' starts at -2, so the first point always passes.
                If tssecs(tn) < t Then MsgBox("Track point times not in sequence") : Exit Sub
                t = tssecs(tn) : tjps2max = Math.Max(tssecs(tn), tjps2max)
                ' Only times above 1000 count toward the window start, so unset near-zero times
                ' cannot pull the start down.
                If tssecs(tn) > 1000 Then tjps2min = Math.Min(tssecs(tn), tjps2min)
                tn = tspoint(tn)
            Loop Until tn = 0
        End If
        ' After the loop, t is the last point's time, or -2 for an empty track. Either way, a
        ' value under 1000 means the track has no usable times.
        If t < 1000 Then MsgBox("Track point times not set") : Exit Sub

        dlgFileOpen.Title = "Open Geotagged JPG Image"
        dlgFileOpen.FileName = ""
        dlgFileOpen.DefaultExt = "*.jpg"
        dlgFileOpen.InitialDirectory = ph_dir
        dlgFileOpen.Filter = "JPG images (*.jpg)|*.jpg"
        If dlgFileOpen.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub


        jpn = 0

        f = dlgFileOpen.FileName
        ph_dir = System.IO.Path.GetDirectoryName(f)
        ' Every .jpg in the folder of the picked photo is scanned, not just the picked file.
        For Each f In System.IO.Directory.GetFiles(ph_dir)
            If LCase(Path.GetExtension(f)) = ".jpg" Then
                Call gpsexif(f, minlata, minlona, tstrdat)
                ' A date starting with "0000" is treated as missing. An EXIF-style date such as
                ' "2015:06:01 12:00:00" has its first two colons changed to give "2015/06/01
                ' 12:00:00", so that DateDiff can turn it into seconds since 1970.
                If Strings.Left(tstrdat, 4) <> "0000" Then
                    If Mid(tstrdat, 5, 1) = ":" Then
                        tstrdat = Replace(tstrdat, ":", "/", , 2)
                    End If
                    Try
                        t = DateDiff("s", "1970/01/01 00:00:00", tstrdat)
                    Catch ex As Exception
                        t = -1
                    End Try
                Else
                    t = -1
                End If

                ' A photo is kept if its time falls within 12 hours (43200 seconds) either side of
                ' the track's time span.
                If t > tjps2min - 43200 And t < tjps2max + 43200 Then
                    jpn += 1
                    ' The photo arrays are 1-based and grow by 50 spare slots at a time, with
                    ' Preserve keeping the existing entries.
                    If jpn > UBound(jpfiles) Then
                        ReDim Preserve jpfiles(jpn + 50)
                        ReDim Preserve jplat(jpn + 50)
                        ReDim Preserve jplon(jpn + 50)
                        ReDim Preserve jpsecs(jpn + 50)
                        ReDim Preserve jpdib(jpn + 50)
                    End If
                    jplat(jpn) = minlata
                    jplon(jpn) = minlona
                    jpsecs(jpn) = t
                    jpfiles(jpn) = f
                End If
            End If
        Next f

        disptt(jpn & " photos selected")
        Dim o1, o2 As Integer
        ProgressBar1.Maximum = jpn
        ProgressBar1.Minimum = 0
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True

        Dim scalg As Single

        For tn = 1 To jpn
            ProgressBar1.Value = tn
            dib1 = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_JPEG, jpfiles(tn), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            o1 = FreeImage.GetWidth(dib1) : o2 = FreeImage.GetHeight(dib1)
            ' Each thumbnail keeps its aspect ratio: portraits are scaled to 72 px high and others
            ' to 96 px wide. For example, 4000x3000 uses 96/4000 = 0.024 and gives 96x72, while
            ' 3000x4000 gives 54x72.
            If o2 > o1 Then
                scalg = 72.0R / o2
            Else
                scalg = 96.0R / o1
            End If
            jpdib(tn) = FreeImage.Rescale(dib1, CInt(o1 * scalg), CInt(o2 * scalg), FREE_IMAGE_FILTER.FILTER_BICUBIC) : FreeImage.SetDotsPerMeterX(jpdib(tn), dpm) : FreeImage.SetDotsPerMeterY(jpdib(tn), dpm)
            ' When aware is set, the resolution just written from dots_per_metre is replaced by
            ' 3780 dots per metre.
            If aware Then FreeImage.SetDotsPerMeterX(jpdib(tn), 3780) ' 96 dpi to metres
            If aware Then FreeImage.SetDotsPerMeterY(jpdib(tn), 3780)

            ' The full-size image is freed as soon as its thumbnail exists. The thumbnails stay in
            ' jpdib until Form2 closes and are freed in the loop below.
            FreeImage.Unload(dib1)
        Next
        ProgressBar1.Visible = False

        ' Form2 opens in mode 8 with jpi reset to 0, and the thumbnails are still loaded while it
        ' runs.
        jpi = 0 : form2mode = 8 : Form2.ShowDialog()
        For tn = 1 To jpn
            freeimage_unload(jpdib(tn))
        Next

    End Sub
#End Region
#Region "ExifTool"
    Private Sub ExifToolToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExifToolToolStripMenuItem.Click
        ' The ExifTool path stored in prefexif is what the GEOCode handler checks before it runs.
        prefexif = getfile("Locate ExifTool", "ExifTool.exe", "Exe files (*.exe)|*.exe", prog_dir)
    End Sub
#End Region
#Region "Time2Place"
    Private Sub LoadMapAreasAtWaypointsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadMapAreasAtWaypointsToolStripMenuItem.Click
        Dim j, z, p As Integer
        Dim x0, y0 As Double
        Dim x, y As Integer
        Dim ptno As Integer
        Dim startdir As String
        If dont_load() Then Exit Sub
        Form29.load_track_table(False)
        ' The run stops if loading the track table leaves no tracks.
        If tln = 0 Then Exit Sub
        Form19mode = 2
        Form19.ShowDialog() ' Load preferences for maps at waypoints
        If Not form19OK Then Exit Sub
        ' The temporary tile store is named after logno and emptied first. Existing tiles are
        ' skipped when downloading, so stale files would otherwise be reused.
        startdir = System.IO.Path.GetTempPath() & "geo" & logno
        If Directory.Exists(startdir) Then
            Directory.Delete(startdir, True)
        End If
        Directory.CreateDirectory(startdir)


        p = 0
        ' The progress bar steps once per visited point for each of the five zoom levels. Its
        ' value is clamped to the bar's Maximum, which is set to five times tlpoint(0).
        ProgressBar1.Value = 0 : ProgressBar1.Minimum = 0 : ProgressBar1.Maximum = 5 * tlpoint(0) : ProgressBar1.Visible = True

        ' Five zoom levels are fetched, ending at preftzl. For example, preftzl = 14 gives zooms
        ' 10 to 14.
        For z = preftzl - 4 To preftzl
            If Not Directory.Exists(startdir & "\" & z) Then
                Directory.CreateDirectory(startdir & "\" & z)
            End If
            For j = 1 To tln
                ptno = tlpoint(j)
                Do
                    Application.DoEvents()
                    p += 1
                    ProgressBar1.Value = min(p, ProgressBar1.Maximum)
                    ll2xyz(x0, y0, z, tslat(ptno), tslon(ptno))
                    ' Around the tile index that holds each point, a 3x3 block of tiles is
                    ' fetched, so the map also covers the area next to that point.
                    For x = CInt(Int(x0) - 1) To CInt(Int(x0) + 1)
                        For y = CInt(Int(y0) - 1) To CInt(Int(y0) + 1)
                            Dim templist As String = startdir & "\" & z & "\" & x & "\" & y & ".png"
                            ' A tile already fetched for a nearby point is not downloaded again.
                            If Not File.Exists(templist) Then
                                If Not Directory.Exists(startdir & "\" & z & "\" & x) Then
                                    Directory.CreateDirectory(startdir & "\" & z & "\" & x)
                                End If
                                load_do(z, x, y, prefturl, templist)
                            End If

                        Next
                    Next
                    ptno = tspoint(ptno)
                Loop Until ptno = 0
            Next
        Next
        ProgressBar1.Visible = False
        mpath = putfile("Save GEMF file", "*.gemf", "GEMF files (*.gemf)|*.gemf")

        ' Cancelling the save still deletes the downloaded tiles.
        If mpath = "" Then
            If Directory.Exists(startdir) Then Directory.Delete(startdir, True)
            Exit Sub
        End If

        buildmxgemf(startdir, mpath)
        disptt("Done Quilted Chart")
        ' The temporary tiles are removed once the GEMF file has been built from them.
        If Directory.Exists(startdir) Then
            Directory.Delete(startdir, True)
        End If


    End Sub

    Private Sub mobat2t2p(startdir As String, tpath As String)
        Dim currentFile As String
        Dim zno, p, n As Integer
        Dim listt As String
        Dim t2ppath As String
        ' In "-tq" mode, Form38 is shown only to display progress and is closed at the end. Its
        ' progress bar and label are updated in every mode.
        If batchmode = "-tq" Then Form38.Show() ' progress only
        ' The last path part is the default output name when tpath is empty.
        If tpath = "" Then t2ppath = Path.GetFileName(startdir) Else t2ppath = tpath

        sqtstart(t2ppath, False)
        ' Zoom subfolders are looked for by number from 1 to 22, and missing ones are skipped.
        ' sqlminzoom and sqlmaxzoom widen to cover the levels found.
        For zno = 1 To 22


            sqlz = zno
            currentFile = startdir & "\" & zno.ToString

            If System.IO.Directory.Exists(currentFile) Then
                sqlminzoom = min(sqlminzoom, zno) : sqlmaxzoom = max(sqlmaxzoom, zno)

                p = 99999999
                n = -1

                For Each listt In Directory.GetDirectories(currentFile)
                    ' The column number is the folder name after the parent path and its
                    ' separator. For example, "C:\t\12\2048" under "C:\t\12" gives 2048.
                    sqlx = Val(Mid$(listt, Len(currentFile) + 2))
                    p = min(p, sqlx)
                    n = max(n, sqlx)
                Next
                ' The first pass finds the lowest and highest column numbers, so the bar can run
                ' from 0 to the width of the column range.
                Form38.ProgressBar1.Minimum = 0 : Form38.ProgressBar1.Maximum = max(0, n - p) : Form38.ProgressBar1.Value = 0 : Form38.ProgressBar1.Visible = True

                sqlx = Val(Mid$(listt, Len(currentFile) + 2))

                ' The tiles of each column are added between sqlbegin and sqlcommit.
                For Each listt In Directory.GetDirectories(currentFile)
                    sqlbegin()
                    sqlx = Val(Mid$(listt, Len(currentFile) + 2))
                    Form38.ProgressBar1.Value = sqlx - p
                    Form38.Label1.Text = "Processing " & t2ppath & " zoom " & zno & " column " & sqlx : Form38.Refresh() : Application.DoEvents()
                    Label2.Text = "Processing " & listt
                    For Each filename As String In Directory.GetFiles(listt)
                        Dim star As String = Mid$(filename, Len(listt) + 2)
                        ' The row number is the file name with its last four characters removed.
                        ' For example, "1361.png" gives 1361.
                        sqly = CInt(Val(Strings.Left(star, Len(star) - 4)))
                        sqltemptile = filename
                        sqtputtile()
                    Next filename
                    sqlcommit()
                Next listt
                Form38.ProgressBar1.Visible = False
            End If


        Next zno
        Label2.Text = ""
        ' sqtend is called once, after every zoom level has been processed.
        sqtend(False)
        If batchmode = "-tq" Then Form38.Close()
        MsgBox("Time2Place server updated at : " & preft2p)
    End Sub

    Private Sub ConvertMobileATlasToTime2PlaceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConvertMobileATlasToTime2PlaceToolStripMenuItem.Click
        Dim tstore As String
        ' The Time2Place path is asked for again when it is unset or the file no longer exists.
        ' The handler stops if it is still empty.
        If preft2p = "" OrElse Not File.Exists(preft2p) Then
            preft2p = Form26.gett2ppath()
        End If
        If preft2p = "" Then Exit Sub
        FolderBrowserDialog1.Description = "Open tile store folder containing zoom levels (10,12 etc)"
        If FolderBrowserDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        tstore = FolderBrowserDialog1.SelectedPath
        ' An empty tpath makes mobat2t2p use the tile store folder's own name as the output name.
        mobat2t2p(tstore, "")

        disptt("Done Mobile Atlas to Time2Place")
    End Sub

#End Region

End Class
