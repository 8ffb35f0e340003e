' Form1 handles the main window's life cycle: startup, shutdown, a couple of hot keys, the
' transparent-colour setup and a validated file picker. On load it does several things in turn. It
' reads and decodes the command-line arguments and rotates the log so the previous session is
' kept. It creates the tile cache folder and loads settings, datums and menus. It sets DPI
' awareness and enables menus from registration features. It then either opens a SQLite or MBTiles
' tile database given as the only argument, runs batch mode, or enters the interactive interface.
' cachestats fills the shared cachold and cachfiles values that the F2 handler depends on. Option
' Compare Text makes the string equality tests and InStr searches here case-insensitive.
Option Compare Text

Imports FreeImageAPI
Imports System
Imports System.Data
Imports System.Data.SQLite
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports FreeImageAPI.FreeImageEngine
Imports BitMiracle.LibTiff.NET

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Prompts come first so unsaved map, overlay and track changes can still be written while
    ''' everything is loaded. The cache is then cleared, settings are persisted and the buffers and
    ''' log are released.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If mapchanged Then
            If MsgBox("Updated map not saved- OK to save - or Cancel ", MsgBoxStyle.OkCancel, ) = MsgBoxResult.Ok Then
                write_cals()
            End If
        End If
        If ovalt Then
            If MsgBox("Altered overlays not saved- OK to save - or Cancel ", MsgBoxStyle.OkCancel, ) = MsgBoxResult.Ok Then
                f1saveoverlays()
            End If
        End If

        ' Only one prompt is shown however many tracks are modified: the loop exits at the first
        ' modified track whatever the answer, and Form29 handles the saving.
        For i = 1 To tln
            If tlmod(i) Then
                If MsgBox("Modified tracks not saved - OK to save - or Cancel ", MsgBoxStyle.OkCancel, ) = MsgBoxResult.Ok Then
                    Form29.ShowDialog()
                End If
                Exit For
            End If
        Next
        ' An empty batchmode means an interactive session. Any failure to delete the cache (for
        ' example, a file in use) is swallowed so closing always continues.
        If batchmode = "" And Not prefkeepcache Then
            Try
                Directory.Delete(cachepath, True)
            Catch ex As Exception

            End Try
        End If
        putini()
        vmImage_end()
        myFW.Close()
        lose_undo()
        If fidib.IsNull = False Then freeimage_unload(fidib)
        ' Style 2 is AppWinStyle.MinimizedFocus, so the program in form23file starts minimized
        ' with focus after this window has torn itself down.
        If form23exit = 2 Then Shell(form23file, 2)

    End Sub
    ''' <summary>
    ''' Keystrokes reach this handler before child controls only because Load sets KeyPreview at its
    ''' end.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim i As Integer = 0
        If e.KeyCode = Keys.F5 Then
            ConvertIMGToMobileAtlasToolStripMenuItem.Enabled = True
        End If
        If e.KeyCode = Keys.F12 Then
            MsgBox("Debug mode")
            debug = True
            Exit Sub
        End If
        ' cachfiles and cachold come from cachestats, so F2 does nothing until a scan has found
        ' files.
        If cachfiles = 0 Then Exit Sub
        If e.KeyCode = Keys.F2 Then
            Dim a As String
            Dim age As Integer
            For Each a In Directory.GetFiles(cachepath)
                ' Age is bucketed exactly as cachestats does it, as whole days since last access
                ' clamped to 10, so F2 deletes exactly the oldest bucket it reported. A file last
                ' read 14 days ago counts as 10 and goes if cachold is 10.
                age = System.Math.Abs(DateDiff(DateInterval.Day, Now, IO.File.GetLastAccessTime(a)))
                If age > 10 Then age = 10
                If cachold = age Then
                    i += 1
                    Kill(a)
                End If

            Next
            disptt(i & " files deleted")
            ' Rescanning moves cachold to the next-oldest bucket, so repeated F2 presses step the
            ' cache down age by age.
            cachestats()
        End If
        If e.KeyCode = Keys.F12 Then
            MsgBox("Debug mode")
            debug = True
        End If

    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim count As Integer
        Dim ts As String
        Dim ta(3) As String
        Dim lcheck As Boolean
        form47clear = True
        form47count = 0
        prefchange = False
        batcherr = False
        doing_esri = False
        dtt = Now
        ' A zero binary value means the stored date was never set. Backdating it by 20 days makes
        ' the update check below run on the first start.
        If lastvcheck.ToBinary = 0 Then lastvcheck = dtt.AddDays(-20)
        Dim r As Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs()
        ReDim comstr(r.Count - 1)
        For count = 0 To comstr.Count - 1
            comstr(count) = r(count)
        Next
        If comstr.Count > 0 Then
            For count = 0 To comstr.Count - 1
                ' An argument ending in "$$" is treated as Base64-encoded UTF-8 text once every
                ' "$$" has been stripped.
                If Microsoft.VisualBasic.Right(comstr(count), 2) = "$$" Then
                    Dim bytes = System.Convert.FromBase64String(Replace(comstr(count), "$$", ""))
                    comstr(count) = System.Text.Encoding.UTF8.GetString(bytes)
                End If
            Next
        End If
        If Not File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapckappal.txt") Then
            FileCopy(My.Application.Info.DirectoryPath & "\kap.pal", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapckappal.txt")

        End If
        lfile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapc2mapc.log"
        ' The temp file name includes the current time's binary value so it is unique per start.
        Dim temp As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapc2mapc." & Math.Abs(dtt.ToBinary)
        lcheck = False
        ' Copies the old log to the temp file in interactive runs only. Each line starting with
        ' "#" reopens the temp file for output, which truncates it, so only the last session
        ' survives. A log holding two "### MAPC2MAPC log" headers leaves just the second header
        ' and the lines after it.
        If comstr.Count = 0 Then
            Try
                Dim tstream As Integer
                tstream = FreeFile()
                FileOpen(tstream, lfile, OpenMode.Input)
                Dim ttt As Integer
                ttt = FreeFile()
                FileOpen(ttt, temp, OpenMode.Output)
                While Not EOF(tstream)
                    Dim inPut As String = LineInput(tstream)
                    If Microsoft.VisualBasic.Left(inPut, 1) = "#" Then FileClose(ttt) : ttt = FreeFile() : FileOpen(ttt, temp, OpenMode.Output)
                    PrintLine(ttt, inPut)
                End While
                FileClose(tstream)
                FileClose(ttt)
                lcheck = True
            Catch ex As Exception
                lcheck = False
            End Try
        End If
        count = 1
        Dim lstr As Integer = FreeFile()
        ' Up to eight log names are tried: mapc2mapc.log, then mapc2mapc.log2 through
        ' mapc2mapc.log8. A success sets count to 20 to leave the loop and records the attempt
        ' number in logno. Eight failures leave count at 9 and the program ends.
        While count <= 8
            Try
                myFS = New System.IO.FileStream(lfile, FileMode.Create, FileAccess.Write)
                myFW = New System.IO.StreamWriter(myFS, Encoding.Default)
                logno = CStr(count)
                count = 20
            Catch ex As Exception
                count += 1
                lfile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapc2mapc.log" & count
            End Try
        End While
        If count = 9 Then MsgBox("unable to open log file") : End
        ' The saved previous session is written into the new log first, so each log holds one
        ' earlier session followed by the current one.
        If lcheck Then
            lstr = FreeFile()
            FileOpen(lstr, temp, OpenMode.Input)
            While Not EOF(lstr)
                Dim inPut As String = LineInput(lstr)
                myFW.WriteLine(inPut)
            End While
            FileClose(lstr)
            Kill(temp)
        End If
        ' This header starts with "#", which is what the copy step above splits sessions on at the
        ' next start.
        myFW.WriteLine("### MAPC2MAPC log " & Now)
        If comstr.Count > 0 Then
            For count = 0 To comstr.Count - 1
                ldisptt(comstr(count))
            Next
        End If
        cachepath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapccache\"
        If Not Directory.Exists(cachepath) Then
            Directory.CreateDirectory(cachepath)
        End If
        progver = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor
        loaddatums()
        loadini()

        If lastdatum >= ud Then lastdatum = ud - 1
        load_lang()
        ' The version check runs only in interactive runs without feature "U", at most once every
        ' six days, because lastvcheck is pushed six days ahead. A result of "xxx" is never
        ' treated as newer.
        If dtt > lastvcheck AndAlso comstr.Count = 0 And InStr(regfeatures, "U") = 0 Then
            lastvcheck = dtt
            lastvcheck = lastvcheck.AddDays(6)
            newver = version()
            ldisptt("Newver = " & newver)
            If Val(newver) > Val(progver) And newver <> "xxx" Then
                Form25.ShowDialog()
            End If
        End If
        Text = "MAPC2MAPC  v" & progver & " Map Calibration and Conversion"
        ts = "Logging to " & lfile
        disptt(ts)
        ldisptt("Version " & progver)
        ldisptt(" In the event of an error, email this file to : calfiles@mapsupport.example")
        ts = "Use File>Wizard mode for the simplified interface"
        disptt(ts)
        fipath = ""
        ipath = ""
        klein = "K"
        dash = 16
        form23exit = 0
        diba.SetNull()
        vcdib.SetNull()
        pixdib.SetNull()


        osdinit()
        grcalcd = "x"
        win81 = False
        ' The newer DPI call is tried first; if it throws, the older call is tried. win81 records
        ' whether the newer one succeeded.
        Try
            ldisptt("set awareness " & SetProcessDpiAwarenessInternal(0).ToString)
            win81 = True
        Catch ex As Exception
            Try
                ldisptt("set aware " & SetProcessDPIAware().ToString)
            Catch ex1 As Exception
                ldisptt("aware not set")
            End Try
            ldisptt("awareness not set")
        End Try
        Try
            aware = (dpi_scaling() = 1)
            ldisptt("DPI scaling " & aware.ToString)
        Catch ex As Exception
            aware = False
        End Try

        Using g As System.Drawing.Graphics = CreateGraphics()
            gdpm = g.DpiX / 0.0254
        End Using

        gdpm = dots_per_metre()
        ldisptt("win 8.1 " & win81.ToString)
        ts = "DPI=" & gdpm
        disptt(ts)

        ' Without DPI awareness the font size scales with screen density. At 96 DPI gdpm is about
        ' 3779.5 dots per metre, and 30240 / 3779.5 rounds to 8, the same size the aware case
        ' uses.
        If aware Then
            fsize = 8
        Else
            fsize = CInt(30240 / gdpm)
        End If
        ttype = 3
        undowhat = 0
        fidib.SetNull()
        undodib.SetNull()
        undomess = ""
        overlaid = False
        mapchanged = False
        calchanged = False
        fittedcoord = False
        tcolour.rgbBlue = 0
        tcolour.rgbGreen = 0
        tcolour.rgbRed = 255
        batchmode = ""
        xok = False
        ngw = 0
        ' set_trans reads preftransrgb, so it must run after loadini has loaded preferences.
        set_trans()
        FIDIBVM = FreeImage.Allocate(2, 2, 24)
        dibtile = FreeImage.Allocate(256, 256, 24)
        dib520 = FreeImage.Allocate(520, 520, 24)
        ldisptt("OS version " & Environment.OSVersion.ToString)
        ldisptt(My.Application.Info.DirectoryPath)


        tfz = preftfz
        tfx = preftfx
        unitsfeet = prefuf
        hemis = prefhemis

        ldisptt(regname & " " & regkey)
        If regok Then
            ConvertIMGToMobileAtlasToolStripMenuItem.Enabled = True
        End If
        If regok Then RegisterToolStripMenuItem.Visible = False
        If regok And sonar And InStr(regfeatures, "K") <> 0 Then Text &= " Sonar Edition"
        If regok Then
            Text &= " Registered to " & regname
        Else
            Text &= " Unregistered"
        End If
        ConvertMBTILESToBitMap7ToolStripMenuItem.Enabled = regok
        DrawGridLinesToolStripMenuItem.Visible = (InStr(regfeatures, "A") <> 0) Or (InStr(regname, "WESTLAKE") <> 0)
        DrawGridLinesToolStripMenuItem.Visible = True
        AddGridCoordinatesToolStripMenuItem.Visible = InStr(regfeatures, "A") <> 0
        ConvertESRICacheToMobileAtlasToolStripMenuItem.Visible = (InStr(regfeatures, "E") <> 0)
        ConvertQuadMapsToSQLITEDBToolStripMenuItem.Visible = (InStr(regfeatures, "Q") <> 0)
        LoadOrnamentsToolStripMenuItem.Visible = False
        ColourMapToolStripMenuItem.Visible = (InStr(regname, "WESTLAKE") <> 0)
        WriteRX6ChartToolStripMenuItem.Visible = (InStr(regname, "WESTLAKE") <> 0)
        tsinit()
        If ldn <> "" Then
            finddatum(ldn, lastdatum)
            lastdatum -= 1
        End If

        loadtdatums()
        loadgrids()
        loadurls()
        load_menus()
        menustate = 0

        Console.Error.WriteLine(" errors")
        ts = "wgs 84"
        finddatum(ts, wgs84)
        rectify = True
        ' Temp tile names carry logno, so instances that fell back to different log files also use
        ' separate temp tiles.
        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temp" & logno & ".png"
        qmaptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\qmap" & logno & ".jpg"
        ' A single .sqlitedb argument opens that tile database as a viewer. lastsql stores
        ' "path^zoom^x^y". If it names the same file, the last view is restored; otherwise the
        ' first tile found is used, with tile indices times 256 giving pixels (sqlx 3 becomes
        ' s_srcx 768). ta starts as "XXX" so the comparison fails when nothing is stored.
        If comstr.Count = 1 Then
            If LCase(Microsoft.VisualBasic.Right(comstr(0), 8)) = "sqlitedb" Then
                prefturl = comstr(0)
                ta(0) = "XXX"
                If lastsql <> "" Then ta = Split(lastsql, "^")
                sqlstart(prefturl, True)
                sqlfirst()
                If prefturl = ta(0) Then
                    s_z = Val(ta(1))
                    s_srcx = Val(ta(2))
                    s_srcy = Val(ta(3))
                Else
                    s_z = sqlz
                    s_srcx = sqlx * 256
                    s_srcy = sqly * 256
                End If
                sqlscan()
                sqlend(True)
                open_map_source()
                lastsql = prefturl & "^" & s_z & "^" & s_srcx & "^" & s_srcy
                putini()
                ' The End statement below stops the process without raising FormClosing, so the
                ' track-save prompt is repeated here.
                For i = 1 To tln
                    If tlmod(i) Then
                        If MsgBox("Modified tracks not saved - OK to save - or Cancel ", MsgBoxStyle.OkCancel, ) = MsgBoxResult.Ok Then
                            Form29.ShowDialog()
                        End If
                        Exit For
                    End If
                Next
                End
            End If
            ' MBTiles files open the same way, always starting at the first tile found, and
            ' nothing is saved for the next run.
            If LCase(Microsoft.VisualBasic.Right(comstr(0), 7)) = "mbtiles" Then
                prefturl = comstr(0)
                sqbstart(prefturl, True)
                sqbfirst()
                sqbscan()
                s_z = sqlz
                s_srcx = sqlx * 256
                s_srcy = sqly * 256
                sqbend(True)
                open_map_source()
                End
            End If

        End If
        ' Any other arguments run as a batch, and the program exits afterwards unless batchmode is
        ' "-nt".
        If comstr.Count <> 0 Then
            do_batch(comstr)
            If batchmode <> "-nt" Then End
        End If
        changemode()
        cachestats()
        tt = ""
        Me.KeyPreview = True
    End Sub
    ''' <summary>
    ''' tp(0) is the exact transparent colour. tp(1) and tp(2) are near neighbours with reserved
    ''' 255, each channel shifted by one or two and kept within 0 to 255. The preference (255,0,128)
    ''' gives tp(1) = (254,1,129) and tp(2) = (253,2,127).
    ''' </summary>
    Friend Sub set_trans()
        'set transparent colour and two adjacent 
        ee.rgbBlue = preftransrgb.rgbBlue
        ee.rgbRed = preftransrgb.rgbRed
        ee.rgbGreen = preftransrgb.rgbGreen
        ee.rgbReserved = 0
        tp0r = preftransrgb.rgbRed
        tp0g = preftransrgb.rgbGreen
        tp0b = preftransrgb.rgbBlue
        tp(0) = ee
        tp0 = CType(tp(0), Integer)
        ' The mask keeps only the three colour bytes of tp0 and drops the reserved byte.
        tp0 = tp0 And &HFFFFFF
        tp(1) = ee
        tp(1).rgbReserved = 255
        tp(2) = ee
        tp(2).rgbReserved = 255
        If preftransrgb.rgbRed = 255 Then
            tp(1).rgbRed = 254
            tp(2).rgbRed = 253
        ElseIf preftransrgb.rgbRed = 0 Then
            tp(1).rgbRed = 1
            tp(2).rgbRed = 2
        Else
            tp(1).rgbRed = preftransrgb.rgbRed + 1
            tp(2).rgbRed = preftransrgb.rgbRed - 1
        End If
        If preftransrgb.rgbGreen = 255 Then
            tp(1).rgbGreen = 254
            tp(2).rgbGreen = 253
        ElseIf preftransrgb.rgbGreen = 0 Then
            tp(1).rgbGreen = 1
            tp(2).rgbGreen = 2
        Else
            tp(1).rgbGreen = preftransrgb.rgbGreen + 1
            tp(2).rgbGreen = preftransrgb.rgbGreen - 1
        End If
        If preftransrgb.rgbBlue = 255 Then
            tp(1).rgbBlue = 254
            tp(2).rgbBlue = 253
        ElseIf preftransrgb.rgbBlue = 0 Then
            tp(1).rgbBlue = 1
            tp(2).rgbBlue = 2
        Else
            tp(1).rgbBlue = preftransrgb.rgbBlue + 1
            tp(2).rgbBlue = preftransrgb.rgbBlue - 1
        End If
    End Sub
    ''' <summary>
    ''' Counts cache files by whole days since last access in buckets 0 to 10, where 10 also holds
    ''' anything older. cachold ends as the highest non-empty bucket, or -1 when the cache is empty.
    ''' Files aged 0, 3, 3 and 15 days give cachdays(0)=1, cachdays(3)=2, cachdays(10)=1 and
    ''' cachold=10.
    ''' </summary>
    Private Sub cachestats()
        Dim i As Integer = 0
        Dim age As Integer
        Do
            cachdays(i) = 0
            i += 1
        Loop While i <= 10
        cachold = -1
        Dim j As Integer, k As Long
        Dim a As String
        For Each a In Directory.GetFiles(cachepath)
            j += 1
            k += FileLen(a)
            age = DateDiff(DateInterval.Day, Now, IO.File.GetLastAccessTime(a))
            ' DateDiff from now back to a past access is negative, so the sign is flipped.
            If age < 0 Then age = 0 - age
            If age > 10 Then age = 10
            cachdays(age) += 1
        Next
        cachfiles = j
        If j > 0 Then
            disptt("Cache contains " & j & " files. Total size " & k)
            i = 0
            Do
                If cachdays(i) <> 0 Then
                    cachold = i
                    disptt(i & " days old " & cachdays(i) & " files")
                End If
                i += 1
            Loop While i <= 10
            disptt("Press F2 to delete files " & cachold & " days old")
        End If
    End Sub
    ''' <summary>
    ''' Returns "" on Cancel or if the chosen file no longer exists. Otherwise it loops until the
    ''' extension appears somewhere in the filter text, or the filter contains "*.*". initdir is
    ''' updated through ByRef only on success.
    ''' </summary>
    Function getfile(ByVal gf_title As String, ByVal gf_name As String, ByVal gf_filter As String, ByRef initdir As String) As String
        dlgFileOpen.InitialDirectory = initdir
        dlgFileOpen.Title = gf_title
        dlgFileOpen.FileName = gf_name
        ' FilterIndex is reset only for filters without "*.map", so map dialogs keep the user's
        ' last filter choice.
        If InStr(gf_filter, "*.map") = 0 Then dlgFileOpen.FilterIndex = 1
        dlgFileOpen.Filter = gf_filter
        Dim ts As String
        While True
            If dlgFileOpen.ShowDialog = DialogResult.Cancel Then Return ""
            ts = dlgFileOpen.FileName
            Dim b As Boolean = False
            If Path.GetExtension(ts) <> "" AndAlso InStr(gf_filter, Path.GetExtension(ts)) <> 0 Then b = True
            If InStr(gf_filter, "*.*") Then b = True
            If b Then Exit While
            lmsgbox("Invalid file type")
        End While
        If Not File.Exists(ts) Then Return ""
        initdir = Path.GetDirectoryName(dlgFileOpen.FileName)
        Return ts
    End Function
End Class
