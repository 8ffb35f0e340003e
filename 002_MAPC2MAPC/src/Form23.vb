' Builds a Windows batch file that runs this same executable once for each map file in a folder,
' or in a folder tree, and applies one chosen conversion to every file. Button1 picks sample
' files, and matchfiles collects every file with a matching extension into batchlist. Button2 and
' a ListBox1 click pick the action from the actions table. Button3 then adds any extra processing
' options from due_process and writes mapc2mapc.bat. The state field orders the steps: 1 while
' files or a root folder are being chosen, 2 once files are listed, 3 once an action is chosen.
Imports System.IO

Public Class Form23
    Dim state As Integer
    Dim filenob As Integer
    Dim gfile As String
    Dim ename As String
    Dim bstem As String
    Dim bcmd As String
    Dim bpath As String
    Dim bbcmd As String
    Dim s As String
    ''' <summary>
    ''' Field initializers run before Form23_Load, so this temp folder name uses batchno before Load
    ''' increments it.
    ''' </summary>
    Dim mxtemp = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mxtemp" & batchno
    ''' <summary>
    ''' Each entry is "menu text|command switch". Button2 shows the text part, and Button3 takes
    ''' everything after the bar as the switch. ListBox indexes line up with this array, so the
    ''' order must not change. The first entry has an empty switch.
    ''' </summary>
    Dim actions() As String = {"Write calibrations|", "Warp to Latitude/Longitude|-wll", _
     "Warp to Mercator|-wm", _
     "Make a Garmin Custom Map (KMZ)|-g", _
     "Make a ozf2+map for Androzic or OZI CE|-az", _
     "Make a Garmin JNX file|-jnx", _
     "Make an Explorist RMP file|-rmp", _
     "Make a BitMap 7 for iPhone/iPad|-b7", _
     "Make a Maps-n-Trax for iPhone/iPad|-bx", _
     "Make a Trekbuddy TAR set|-tar", _
     "Make a KAP marine chart|-kap", _
     "Make a GEOTIFF(Lat/Lon)|-gt", _
     "Make a GEOTIFF(Mercator)|-gm", _
     "Make a Mobile Atlas|-ma", _
     "Make a Pathaway PRC file|-pw", _
     "Make an ECW file|-ec", _
     "Make a TwoNav (RMAP) file|-tn", _
     "Make a Navikey 7Ways (7wr) file|-7w", _
     "Load the maps individually to the Time2Place server|-tp", _
     "Join the maps together into the Time2Place server|-m2", _
     "Make a quilted chart for MxMariner|-mr", _
     "Lighten/darken/sharpen the image|-pd", "Convert ORUX DB to OZF2|-ox", "Make a chart for Portable Navigator|-pn"}


    ''' <summary>
    ''' Indexed directly by mobat from Form15, so position n is the switch letters for atlas type n
    ''' (for example, mobat 3 gives "-ma"). Index 0 is a blank placeholder.
    ''' </summary>
    Dim maactions() As String = {"  ", "mm", "mv", "ma", "mb", "my", "mo", "mt", "mq", "ms", "mg", "mf", "mz", "mx", "mi", "tp", "mn", "mw", "mc"}

    Dim ib As Integer
    Dim gfiles() As String
    Dim dirs() As String
    Dim ps As String
    Dim pok As Boolean
    ''' <summary>
    ''' Increments the global batchno, wrapping at 40 so it stays in 0 to 39, and resets the
    ''' controls to the file-picking stage. form23exit starts at 0, meaning no batch was written.
    ''' </summary>
    Private Sub Form23_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        state = 1
        batchno = (Val(batchno) + 1) Mod 40
        Button2.Enabled = False
        Button3.Enabled = False
        ListBox1.Visible = False
        CheckBox1.Enabled = False
        CheckBox6.Checked = False
        CheckBox7.Checked = False
        CheckBox8.Checked = False
        CheckBox9.Checked = False
        Label1.Text = ""
        form23exit = 0

    End Sub

    ''' <summary>
    ''' ib is reset here because matchfiles keeps adding to batchlist from index ib + 1.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ib = 0
        OpenFileDialog1.Multiselect = True
        Form1.dlgFileOpen.Multiselect = True
        gfile = getfile23()
        If gfile <> "" Then
            Button3.Enabled = False
            gfiles = OpenFileDialog1.FileNames
            For i = 0 To UBound(gfiles)
                ' The extension is looked up as a substring of this concatenated list, so each
                ' chosen file's extension must appear somewhere in it.
                If InStr(".map.jpr.gmi.mcd.tfw.jgw.pgw.cal.kml.kmz.p2g.tif.tiff.wci.kap.pdf.okm.rmap.rtmap.xml.kal.wcd.zip.tab.jp2.ecw.sid.gmap.fx4", LCase(Path.GetExtension(gfiles(i)))) = 0 Then
                    MsgBox("Filetype " & Path.GetExtension(gfiles(i)) & " not supported ")
                    Exit Sub
                End If
            Next

            ' In root-folder mode, the path is split into its folder parts so the user can click
            ' which ancestor to scan. For C:\a\b\x.map, dirs is C:, a, b, x.map; the items C:, a,
            ' b are listed and "a" is preselected.
            If CheckBox5.Checked Then
                state = 1
                dirs = Split(gfile, "\")
                ListBox1.Items.Clear()
                ListBox1.Visible = True
                For i = 0 To UBound(dirs) - 1
                    ListBox1.Items.Add(dirs(i))
                Next
                ListBox1.SelectedIndex = UBound(dirs) - 2
            Else
                Cursor.Current = Cursors.WaitCursor
                ReDim batchlist(0)
                ' Only clear the list in state 1. In later states it already holds the action
                ' list, which Button2 then reuses.
                If state = 1 Then ListBox1.Items.Clear()
                matchfiles(Path.GetDirectoryName(gfile))
                button1_click2()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shared finish of file selection. It runs the optional Form30 step (CheckBox2) and moves to
    ''' state 2. Label1 then shows a wildcard summary such as C:\maps\*.map.
    ''' </summary>
    Private Sub button1_click2()
        Cursor.Current = Cursors.Default

        If CheckBox2.Checked Then
            Form30.ShowDialog()
            If Not form30ok Then Exit Sub
        End If
        bstem = Path.GetDirectoryName(gfile)
        state = 2
        Button2.Enabled = True
        Label1.Text = Path.GetDirectoryName(gfile) & "\*" & Path.GetExtension(gfile)

    End Sub

    ''' <summary>
    ''' Appends to batchlist, starting at index 1 (index 0 stays unused), every file in mdir whose
    ''' lowercased extension equals that of any selected file. Subfolders are scanned recursively
    ''' when either recursion checkbox is set. A folder that throws (for example, access denied) is
    ''' skipped so the rest of the scan continues.
    ''' </summary>
    Private Sub matchfiles(mdir As String)
        For Each tfile In Directory.GetFiles(mdir)
            Dim matched As Boolean = False
            For i = 0 To UBound(gfiles)
                If Path.GetExtension(LCase(tfile)) = Path.GetExtension(LCase(gfiles(i))) Then matched = True
            Next
            If matched Then
                ib = ib + 1
                ReDim Preserve batchlist(ib)
                batchlist(ib) = tfile

            End If
        Next
        If CheckBox3.Checked Or CheckBox5.Checked Then
            For Each t_dir In Directory.GetDirectories(mdir)
                Try
                    matchfiles(t_dir)
                Catch

                End Try

            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills the list with action labels only when it is empty, so pressing the button again does
    ''' not add them twice.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        If ListBox1.Items.Count = 0 Then
            ListBox1.Visible = True
            Dim ln As Integer

            For i = 0 To UBound(actions)
                ln = InStr(actions(i), "|")
                ListBox1.Items.Add(Microsoft.VisualBasic.Left(actions(i), ln - 1))
            Next
        End If
    End Sub

    ''' <summary>
    ''' This one handler serves two purposes. In state 1 with root-folder mode, a click picks the
    ''' scan root. Otherwise, a click picks the action and collects any settings that action needs.
    ''' </summary>
    Private Sub ListBox1_Click(sender As Object, e As System.EventArgs) Handles ListBox1.Click
        If state = 1 And CheckBox5.Checked Then
            ' Rebuilds the path from item 0 up to the clicked item, for example C: + a gives C:\a.
            Dim fname As String = ListBox1.Items(0)
            For i = 1 To ListBox1.SelectedIndex
                fname = fname & "\" & ListBox1.Items(i)
            Next
            ' A bare drive such as "C:" gets a backslash so the drive root is scanned rather than
            ' the drive's current directory.
            If Microsoft.VisualBasic.Right(fname, 1) = ":" Then fname = fname & "\"
            Cursor.Current = Cursors.WaitCursor
            ReDim batchlist(0)
            matchfiles(fname)
            ListBox1.Items.Clear()
            button1_click2()
            Exit Sub
        End If
        If ListBox1.SelectedIndex < 0 Then Exit Sub
        ' Both Time2Place actions need a valid Time2Place path. If it is missing, the user is
        ' asked for it, and the action is abandoned if none is given.
        If (Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-m2") Or (Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-tp") Then
            If preft2p = "" OrElse Not File.Exists(preft2p) Then
                preft2p = Form26.gett2ppath()

            End If
            If preft2p = "" Then Exit Sub
        End If


        ' For a mobile atlas, Form15 sets mobat, the zoom range and whether output goes to a
        ' device. bpath becomes the output target. "{fname}" is left in it and replaced per file
        ' in Button3 with that file's name without its extension.
        If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-ma" Then
            minz = 0
            maxz = 0
            bpath = "*"
            form15mode = 2
            Form15.ShowDialog()
            If Not form15OK Then Exit Sub

            ' These atlas types write to a folder, so the user picks one. Cancelling clears bpath
            ' and aborts the action choice.
            If mobdtodev And (mobat = 1 Or mobat = 2 Or mobat = 3 Or mobat = 4 Or mobat = 9) Then

                FolderBrowserDialog1.Description = "Set folder for saving maps"
                FolderBrowserDialog1.SelectedPath = bstem
                If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

                    bpath = FolderBrowserDialog1.SelectedPath & "\"
                Else
                    bpath = ""
                    Exit Sub
                End If

            End If
            If mobdtodev And mobat = 10 Then
                dlgfilesave.FileName = "cache.conf"
                s = putfile23("Save mobile atlas", "cache.conf", "Conf files (*.conf)|*.conf", "conf")
                If s = "" Then
                    bpath = ""
                    Exit Sub
                End If
                bpath = Path.GetDirectoryName(s)

            End If
            ' Single-file database outputs turn the overwrite prompt off while asking for the
            ' file, then turn it back on for later dialogs.
            If mobdtodev And mobat = 7 Then
                dlgfilesave.OverwritePrompt = False
                dlgfilesave.FileName = fname & ".sqlitedb"
                s = putfile23("Save mobile atlas", fname & ".sqlitedb", "SQLite files (*.sqlitedb)|*.sqlitedb", "sqlitedb")
                dlgfilesave.OverwritePrompt = True
                If s = "" Then
                    bpath = ""
                    Exit Sub
                End If
                bpath = s

            End If
            If mobdtodev And mobat = 14 Then
                dlgfilesave.OverwritePrompt = False
                dlgfilesave.FileName = fname & ".mbtiles"
                s = putfile23("Save mobile atlas", fname & ".mbtiles", "MBTiles files (*.mbtiles)|*.mbtiles", "mbtiles")
                dlgfilesave.OverwritePrompt = True
                If s = "" Then
                    bpath = ""
                    Exit Sub
                End If
                bpath = s

            End If
            If mobdtodev And mobat = 17 Then
                dlgfilesave.OverwritePrompt = False
                dlgfilesave.FileName = fname & ".sqlite"
                s = putfile23("Save mobile atlas", fname & ".sqlite", "SQLite files (*.sqlite)|*.sqlite", "sqlite")
                dlgfilesave.OverwritePrompt = True
                If s = "" Then
                    bpath = ""
                    Exit Sub
                End If
                bpath = s

            End If
            ' Without a device target, each output sits beside the source folder (bstem). For
            ' example, mobat 7 turns C:\maps and x.map into C:\maps\x.sqlitedb.
            If Not mobdtodev Then


                If mobat = 1 Or mobat = 2 Or mobat = 3 Or mobat = 4 Or mobat = 5 Or mobat = 9 Then
                    bpath = bstem & "\{fname}_atlas"
                End If
                If mobat = 6 Then bpath = bstem & "\{fname}\{fname}"
                If mobat = 7 Then bpath = bstem & "\{fname}.sqlitedb"
                If mobat = 8 Then bpath = bstem & "\{fname}.aqm"
                If mobat = 10 Then bpath = bstem & "\{fname}_mgmaps"
                If mobat = 11 Then bpath = bstem & "\{fname}.gemf"
                If mobat = 12 Then bpath = bstem & "\{fname}.osz"
                If mobat = 13 Then bpath = bstem & "\{fname}"
                If mobat = 14 Then bpath = bstem & "\{fname}.mbtiles"
                If mobat = 18 Then bpath = bstem & "\{fname}.charts"
                If mobat = 17 Then bpath = bstem & "\{fname}.sqlite"
            End If
        ElseIf Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-pd" Then
            Form16.ShowDialog()
            If Not form16OK Then Exit Sub
        ElseIf Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 4) = "-kap" Then
            Form44.ShowDialog()
            If Not form44ok Then Exit Sub
        ElseIf Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-7w" Then
            Form1.no_7ways()
        End If

        ' .xml input is accepted only with the ORUX conversion (-ox), and -ox only with .xml
        ' input. Any other pairing leaves the Run button disabled.
        state = 3
        For i = 0 To UBound(gfiles)
            If (LCase(Path.GetExtension(gfile)) = ".xml" And Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) <> "-ox") Or _
                (LCase(Path.GetExtension(gfile)) <> ".xml" And Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-ox") Then
                MsgBox("Filetype/action not supported " & Path.GetExtension(gfile))
                Exit Sub
            End If
        Next
        Button3.Enabled = True
        CheckBox1.Enabled = True

    End Sub

    ''' <summary>
    ''' Builds ps, the extra options added to every command line: darken (-dk), sharpen (-sh), track
    ''' overlay (-lt) and crop (-cr). pok becomes True only if every dialog that was opened was
    ''' confirmed, and Button3 stops when it is False.
    ''' </summary>
    Private Sub due_process()
        ps = ""
        pok = False
        If CheckBox6.Checked Then
            Form16.ShowDialog()
            If Not form16OK Then Exit Sub
            ps = ps & " -dk " & dmult & " "
        End If
        If CheckBox7.Checked Then ps = ps & " -sh "
        If CheckBox9.Checked Then

            form10mode = 4
            Form10.ShowDialog()
            If Not form10OK Then Exit Sub

            gfile = Form1.getfile("Load track overlay", "", "Track/marks/routes files(*.txf,*.mxf,*.rxf,*.plt,*.kml,*.gpx,*.gml)|*.txf;*.mxf;*.rxf;*.plt;*.kml;*.gpx;*.gml", track_dir)
            If gfile = "" Then Exit Sub
            ps = ps & " -lt " & mimeit(gfile) & " " & ttype & " " & dash & " " & tcolour.rgbRed & " " & tcolour.rgbGreen & " " & tcolour.rgbBlue & " "

        End If
        If CheckBox8.Checked Then
            Form53.ShowDialog()
            If crx1 = -1 Then Exit Sub
            ' Crop is placed at the front of the options rather than appended.
            ps = " -cr  " & crx1 & " " & cry1 & " " & crx2 & " " & cry2 & " " & ps
        End If

        ' A single pass that turns each pair of spaces into one, such as the double space after
        ' -cr.
        ps = Replace(ps, "  ", " ")
        pok = True

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim gemfile As String
        Dim xp As String

        form23exit = 0
        If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-mr" Then
            gemfile = putfile23("Save quilted chart", "", "GEMF files (*.gemf)|*.gemf", "gemf")
            If gemfile = "" Then Exit Sub

        End If
        If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-m2" Then
            Form37.TextBox2.Text = ""
            Form37.ShowDialog()
            If Not form37ok Then Exit Sub
            ' Val turns empty or non-numeric input into "0", so xp becomes "0-0" in that case. An
            ' entry of 12 gives "12-12".
            Form37.TextBox2.Text = Val(Trim(Form37.TextBox2.Text))
            If Form37.TextBox2.Text <> "" Then
                xp = Form37.TextBox2.Text & "-" & Form37.TextBox2.Text
            Else
                xp = "0-0"
            End If
        End If
        due_process()
        If Not pok Then Exit Sub

        ' Set to 1 once all dialogs have passed and the batch file is about to be written. It
        ' becomes 2 at the end if CheckBox1 is checked.
        form23exit = 1
        Dim ln As Integer

        ln = InStr(actions(ListBox1.SelectedIndex), "|")
        ename = Chr(34) & Application.ExecutablePath & Chr(34)

        ' Must run before the loop so that KAP charts are written in scale order.
        sortkap()

        filenob = FreeFile()

        form23file = bstem & "\mapc2mapc.bat"
        FileOpen(filenob, form23file, OpenMode.Output, OpenAccess.Write)
        Dim s As String
        For i = 1 To UBound(batchlist)
            PrintLine(filenob, "REM Item " & i & " of " & UBound(batchlist))
            s = batchlist(i)
            bcmd = Mid(actions(ListBox1.SelectedIndex), ln + 1)
            If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-ma" Then
                ' For atlases, the switch is rebuilt from mobat, the zoom range (for example
                ' 10-14) and bpath with {fname} filled in. The path is encoded by mimeit.
                bcmd = "-" & maactions(mobat) & " " & minz & "-" & maxz & " " & mimeit(Replace(bpath, "{fname}", Path.GetFileNameWithoutExtension(s)))
            End If
            If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-pd" Then

                bcmd = bcmd & Trim(dmult)
            End If
            If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-mr" Then
                ' Quilting and Time2Place joining first write each map into the mxtemp folder. A
                ' single command after the loop then combines them.
                bcmd = bcmd & " 0-0 " & mimeit(mxtemp)
            End If
            If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-m2" Then
                bcmd = bcmd & " " & xp & " " & mimeit(mxtemp)
            End If
            If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 4) = "-kap" Then
                bcmd = bcmd & form44scale
            End If
            ' Each command line has the form: "exe" file options switch. The file path goes
            ' through mimeit so that characters outside the plain set survive the command line.
            PrintLine(filenob, ename & " " & mimeit(s) & " " & ps & " " & bcmd)
        Next i

        If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-mr" Then
            PrintLine(filenob, ename & " " & mimeit(mxtemp) & " -qc " & mimeit(gemfile))
        End If
        If Microsoft.VisualBasic.Right(actions(ListBox1.SelectedIndex), 3) = "-m2" Then
            PrintLine(filenob, ename & " " & mimeit(mxtemp) & " -tq " & mimeit(form37t2p))
        End If
        ' The batch always ends with a -end call to this executable.
        PrintLine(filenob, ename & " -end")
        FileClose(filenob)
        ReDim batchlist(0)
        If CheckBox1.Checked Then form23exit = 2
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the first file chosen in the multi-select dialog. It returns an empty string on
    ''' cancel, on any error, or if that file does not exist. Button1 reads the full selection from
    ''' OpenFileDialog1.FileNames.
    ''' </summary>
    Public Function getfile23() As String

        'Shows Open File Dialog

        On Error GoTo Cancelled
        OpenFileDialog1.Multiselect = True
        OpenFileDialog1.FileName = ""

        OpenFileDialog1.Title = "Open file of types to list"

        OpenFileDialog1.DefaultExt = "*.*"
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            GoTo Cancelled
        End If

        getfile23 = OpenFileDialog1.FileName
        If Not File.Exists(getfile23) Then
            getfile23 = ""

        End If
        Exit Function

Cancelled:

        getfile23 = ""
    End Function

    ''' <summary>
    ''' Repeats the save dialog until the chosen name ends in an accepted extension. It returns an
    ''' empty string on cancel or error.
    ''' </summary>
    Function putfile23(pf_title As String, pf_name As String, pf_filter As String, pf_valid As String) As String

        On Error GoTo putCancelled

        dlgfilesave.Title = pf_title
        dlgfilesave.FileName = pf_name
        dlgfilesave.DefaultExt = ""
        dlgfilesave.Filter = pf_filter

        Dim path As String
        Do
            If dlgfilesave.ShowDialog() = Windows.Forms.DialogResult.Cancel Then GoTo putCancelled
            path = dlgfilesave.FileName
            Dim valid_found As Boolean = False
            ' pf_valid is checked in three-character chunks against the name's last three
            ' characters, and also as a whole suffix. For "gemf", the chunks are "gem" and "f",
            ' and the suffix check on "gemf" is the one that accepts x.gemf. An empty pf_valid
            ' accepts any name.
            For it = 1 To Len(pf_valid) Step 3
                If LCase(Microsoft.VisualBasic.Right(dlgfilesave.FileName, 3)) = LCase(Microsoft.VisualBasic.Mid(pf_valid, it, 3)) Then valid_found = True
            Next

            If LCase(Microsoft.VisualBasic.Right(dlgfilesave.FileName, Len(pf_valid))) = LCase(pf_valid) Then
                valid_found = True
            End If
            If Not valid_found And Len(pf_valid) > 0 Then
                MsgBox("Invalid file type")
            Else
                Exit Do
            End If
        Loop
        putfile23 = path

        Exit Function

putCancelled:
        putfile23 = ""


    End Function

    ''' <summary>
    ''' Returns the path in double quotes when every character is a letter, digit, underscore,
    ''' backslash, dot, colon or space (checked case-insensitively). Otherwise it returns the UTF-8
    ''' bytes as Base64 followed by "$$". For example, C:\maps\a-b.map contains "-", so it is
    ''' encoded.
    ''' </summary>
    Private Function mimeit(s As String) As String
        Dim t As Boolean
        t = False
        For i = 1 To Len(s)


            If InStr("abcdefghijklmnopqrstuvwxyz0123456789_\.: ", LCase(Mid(s, i, 1))) = 0 Then t = True
        Next
        If t Then
            mimeit = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s.ToCharArray())) & "$$"
        Else
            mimeit = Chr(34) & s & Chr(34)
        End If

    End Function

    ''' <summary>
    ''' Reads a KAP header and returns the number after "sc=" in its KNP record. It returns 0 if no
    ''' such record or field is found.
    ''' </summary>
    Public Function getkscale(gfile As String) As Integer
        Dim knp(20) As String
        Dim s, sn As String
        Dim eof As Boolean
        Dim gotopwr As Boolean
        Dim filenob = FreeFile()
        Dim l As Integer
        FileOpen(filenob, gfile, OpenMode.Input)
        s = ""
        eof = False
        Dim t As String = LCase(RTrim(getline(s, filenob, eof)))
        While Not (eof Or gotopwr)
            sn = t
            t = LCase(RTrim(getline(s, filenob, eof)))
            ' A line starting with four spaces continues the previous record, so it is joined on
            ' with a comma before the record is parsed.
            While Microsoft.VisualBasic.Left(t, 4) = "    "
                sn = sn & "," & LTrim(t)

                t = LCase(RTrim(getline(s, filenob, eof)))
            End While
            If Microsoft.VisualBasic.Left(sn, 3) = "knp" Then
                l = text_parse(sn, False, "/,,,,,,,,,,,,", knp)
                For j = 2 To l
                    ' Lines are lowercased, so "SC=" in the file matches, and Mid skips the three
                    ' characters "sc=".
                    If Microsoft.VisualBasic.Left(knp(j), 3) = "sc=" Then
                        FileClose(filenob)
                        getkscale = Val(Mid(knp(j), 4))
                        Exit Function
                    End If
                Next
            End If

        End While

        FileClose(filenob)
        getkscale = (0)

    End Function
    ''' <summary>
    ''' Only when every batch entry ends in .kap are the entries bubble-sorted by ascending KNP
    ''' scale, with batchlist and kscale swapped together. Charts with no scale get 0 and come
    ''' first. For scales 50000, 12000 and 0, the order becomes 0, 12000, 50000.
    ''' </summary>
    Private Sub sortkap()
        Dim i, j As Integer
        For i = 1 To UBound(batchlist)
            If LCase(Microsoft.VisualBasic.Right(batchlist(i), 4)) <> ".kap" Then Exit Sub

        Next
        Dim kscale(UBound(batchlist)) As Integer
        For i = 1 To UBound(batchlist)
            kscale(i) = getkscale(batchlist(i))
        Next

        Dim temp As String, tempi As Integer
        j = UBound(batchlist)
        For i = 1 To j - 1
            For k = j To i + 1 Step -1
                If kscale(k) < kscale(k - 1) Then
                    temp = batchlist(k)
                    batchlist(k) = batchlist(k - 1)
                    batchlist(k - 1) = temp
                    tempi = kscale(k)
                    kscale(k) = kscale(k - 1)
                    kscale(k - 1) = tempi
                End If
            Next
        Next
    End Sub
End Class
