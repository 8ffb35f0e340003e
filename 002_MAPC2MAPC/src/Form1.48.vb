' Option Compare Text makes every string comparison in this file case-insensitive. The code opens
' a map source, converts quadmap tile files into a sqlitedb, builds a composite image from a set
' folder, and runs the wizard button bar. Opening a source sets the start tile position in s_z,
' s_srcx and s_srcy before open_map_source runs. Quadmap conversion goes quadmaps → qmaps → qmap
' for each file → sqlputdib, all inside one sqlstart/sqlbegin/sqlcommit/sqlend session on mpath.
' Wizard mode shares menustate (0 to 4) with every button handler: each click acts on the current
' state, may change it, then calls build_menus to relabel the buttons.
Option Compare Text
Imports System
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports FreeImageAPI
Imports FreeImageAPI.Plugins
Imports FreeImageAPI.Plugins.Custom
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Data.SQLite
Imports Ionic.Zip
Imports BitMiracle.LibTiff.Classic

Partial Class Form1
    Inherits System.Windows.Forms.Form

#Region " Open map source"

    Private Sub ViewSQLITEDBToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewSQLITEDBToolStripMenuItem.Click
        sqlview()
    End Sub

    ''' <summary>
    ''' Lets the user pick a tile folder or a tile database, works out the zoom and pixel origin of
    ''' a first tile, then opens the source. mapsource is reset to -1 before the dialog, so a
    ''' cancelled pick leaves it at -1 and Button5 does not move the wizard on.
    ''' </summary>
    Sub sqlview()
        Dim m As DialogResult
        dlgFileOpen.Title = "Open Map Source : *.sqlitedb, *.mbtiles,*.sqlite, z/x/y.png"
        dlgFileOpen.FileName = ""
        dlgFileOpen.DefaultExt = "*.sqlitedb"
        dlgFileOpen.Filter = _
          "sqlitedb files (*.sqlitedb,*.mbtiles,*.sqlite)|*.sqlitedb;*.mbtiles;*.sqlite|Tile stores z/x/y.png|*.png;*.jpg;*.tif"

        m = dlgFileOpen.ShowDialog
        mapsource = -1
        If Not m = DialogResult.Cancel Then
            prefturl = dlgFileOpen.FileName()
            ' The chosen file is expected to sit at ...\z\x\y.ext. Splitting on both slash types
            ' puts zoom, x and y in the last three parts. Val stops at the first non-numeric
            ' character, so a name like "1362.png" gives 1362. For ...\tiles\12\2047\1362.png this
            ' yields s_z=12, s_srcx=2047*256=524032 and s_srcy=1362*256=348672.
            If LCase(Path.GetExtension(prefturl)) = ".png" Or LCase(Path.GetExtension(prefturl)) = ".jpg" Or LCase(Path.GetExtension(prefturl)) = ".tif" Then
                Dim w() As String
                Dim n As Integer
                w = prefturl.Split("\"c, "/"c)
                n = UBound(w)
                s_z = Val(w(n - 2))
                s_srcx = Val(w(n - 1)) * 256
                s_srcy = Val(w(n)) * 256
                Dim tdir As String
                tdir = w(0)
                Dim i As Integer
                ' Rebuilds the store root from every part above the zoom folder, always joined
                ' with backslashes.
                For i = 1 To n - 3
                    tdir = tdir & "\" & w(i)
                    Next
                ' Scans zoom folders 0 to 30. sqminzoom ends as the first existing one and
                ' sqmaxzoom as the last. sqsxmax is 0 for present levels and -1 for absent ones.
                ' If no folder exists, sqminzoom stays -1 and sqmaxzoom is left unchanged.
                sqminzoom = -1
                For i = 0 To 30
                    If Directory.Exists(tdir & "\" & i) Then
                        sqmaxzoom = i
                        If sqminzoom = -1 Then sqminzoom = i
                        sqsxmax(i) = 0
                    Else : sqsxmax(i) = -1
                        End If
                    Next
                ' prefturl becomes a template such as root\{z}\{x}\{y}.png, with the extension
                ' lower-cased.
                tdir = tdir & "\{z}\{x}\{y}" & LCase(Path.GetExtension(prefturl))
                prefturl = tdir
            ElseIf LCase(Microsoft.VisualBasic.Right(prefturl, 8)) = "sqlitedb" Then
                ' For each database type: open it, find the first tile and read its z/x/y into
                ' sqlz, sqlx and sqly, then close it with the same flag. The .sqlite branch has no
                ' scan step.
                sqlstart(prefturl, True)
                sqlfirst()
                sqlscan()
                s_z = sqlz
                s_srcx = sqlx * 256
                s_srcy = sqly * 256
                sqlend(True)
            ElseIf LCase(Microsoft.VisualBasic.Right(prefturl, 7)) = "mbtiles" Then
                sqbstart(prefturl, True)
                sqbfirst()
                sqbscan()
                s_z = sqlz
                s_srcx = sqlx * 256
                s_srcy = sqly * 256
                sqbend(True)
            ElseIf LCase(Microsoft.VisualBasic.Right(prefturl, 6)) = "sqlite" Then
                sqostart(prefturl, True)
                sqofirst()
                s_z = sqlz
                s_srcx = sqlx * 256
                s_srcy = sqly * 256
                sqoend(True)
                End If
            open_map_source()
            End If
    End Sub
#End Region
#Region " Quadmaps"

    ''' <summary>
    ''' Extracts the JPEG inside one quadmap file and stores it as a 256-colour tile. FileGet
    ''' positions are 1-based. The byte at 17 is a skip length, so the 3-byte JPEG length starts at
    ''' jst+1 and the data at jst+4. Example: byte 17 = 10 gives jst=28; bytes 29..31 = 0,1,0 give
    ''' 256 bytes read from position 32.
    ''' </summary>
    Sub qmap(ByVal gfile As String)
        Dim freef As Integer
        Dim z1 As Byte
        Dim z2 As Byte
        Dim z3 As Byte
        Dim xx As Int32
        Dim yy As Int32
        Dim zz As Int32
        Dim jdat() As Byte
        Dim imgs As FIBITMAP
        Dim imgd As FIBITMAP
        ' The tile's x, y and zoom come from the file name alone, via q2xyz.
        q2xyz(Path.GetFileNameWithoutExtension(gfile), xx, yy, zz)
        freef = FreeFile()
        FileOpen(freef, gfile, OpenMode.Binary, OpenAccess.Read)
        FileGet(freef, z1, 17)
        Dim jst As Integer
        jst = z1 + 18
        FileGet(freef, z1, jst + 1)
        FileGet(freef, z2, jst + 2)
        FileGet(freef, z3, jst + 3)
        ' Big-endian 24-bit length; the upper bound is length-1 because the array is zero-based.
        ReDim jdat((z1 * 256 + z2) * 256 + z3 - 1)
        FileGet(freef, jdat, jst + 4)
        FileClose(freef)
        ' The JPEG bytes go through the qmaptile file because FreeImage.Load here reads from a
        ' path.
        File.WriteAllBytes(qmaptile, jdat)

        imgs = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_JPEG, qmaptile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        sqlz = zz
        sqlx = xx
        sqly = yy
        ' The zoom range is tracked as 17-zz while the tile itself is stored with zz. For example,
        ' zz=3 widens the range to include 14.
        sqlminzoom = min(sqlminzoom, 17 - zz)
        sqlmaxzoom = max(sqlmaxzoom, 17 - zz)
        'To reduce filesize, convert to 256-colour bitmap dont dither
        imgd = FreeImage.ColorQuantize(imgs, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)
        ' sqlputdib writes at sqlz/sqlx/sqly, so those must be set before this call. Both bitmaps
        ' are freed afterwards.
        sqlputdib(imgd)
        freeimage_unload(imgs)
        freeimage_unload(imgd)
    End Sub
    ''' <summary>
    ''' Converts the quadmaps in gdir and in its immediate subfolders; deeper folders are not
    ''' visited. The first pass only counts files to size the progress bar, and the second pass
    ''' handles the same files in the same order.
    ''' </summary>
    Sub qmaps(ByVal gdir As String)
        Dim ns As Integer
        Dim gfolder As String
        Dim gfile As String
        disptt("Doing Quadmaps to SQLITEDB")
        Cursor.Current = Cursors.WaitCursor
        ns = 0
        For Each gfolder In Directory.GetDirectories(gdir)
            For Each gfile In Directory.GetFiles(gfolder)
                ns = ns + 1
            Next gfile
        Next gfolder
        For Each gfile In Directory.GetFiles(gdir)
            ns = ns + 1
        Next gfile
        ProgressBar1.Maximum = ns
        ProgressBar1.Minimum = 0
        ProgressBar1.Visible = True
        ns = 0
        ' Every tile is written in one transaction. If any qmap throws, sqlcommit is skipped, but
        ' Finally still hides the bar, closes the database and restores the cursor.
        sqlstart(mpath, False)
        sqlbegin()
        Try
        For Each gfolder In Directory.GetDirectories(gdir)
            For Each gfile In Directory.GetFiles(gfolder)
                ns = ns + 1
                ProgressBar1.Value = ns
                ' DoEvents keeps the window responsive. The wizard buttons check
                ' ProgressBar1.Visible and answer "busy!" instead of starting other work.
                Application.DoEvents()
                qmap(gfile)
            Next gfile
        Next gfolder
        For Each gfile In Directory.GetFiles(gdir)
            ns = ns + 1
            ProgressBar1.Value = ns
            Application.DoEvents()
            qmap(gfile)
        Next gfile
            sqlcommit()
        Finally
            ProgressBar1.Visible = False
            sqlend(False)
            Cursor.Current = Cursors.Default
        End Try
        disptt("Done Quadmaps to SQLITEDB")
    End Sub
    Private Sub ConvertQuadMapsToSQLITEDBToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConvertQuadMapsToSQLITEDBToolStripMenuItem.Click
        'Combine quadmaps to sqlitedb
        quadmaps()
    End Sub
    ''' <summary>
    ''' Asks for a quadmap folder and an output file, then runs the conversion. The folder's last
    ''' path part becomes the default file name. fstem, oth_dir, fname and mpath are shared fields
    ''' that later steps read.
    ''' </summary>
    Sub quadmaps()
        Dim mname As String
        Dim ms() As String
        FolderBrowserDialog1.Description = "Open folder to process quadmaps"
        If Not oth_dir = "" Then FolderBrowserDialog1.SelectedPath = oth_dir
        FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer
        If Not FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then Exit Sub
        fstem = FolderBrowserDialog1.SelectedPath
        oth_dir = fstem
        ms = Split(fstem, "\")
        fname = ms(UBound(ms))
        ' The overwrite prompt is turned off so the merge question below replaces it. Yes keeps
        ' the file so new tiles are added to it, No deletes it first, Cancel stops.
        DlgFileSave.OverwritePrompt = False
        DlgFileSave.FileName = fname & ".sqlitedb"
        mname = putfile("Save mobile atlas", fname & ".sqlitedb", "SQLite files (*.sqlitedb)|*.sqlitedb")
        DlgFileSave.OverwritePrompt = True
        If Not mname = "" Then
            mpath = mname
            If File.Exists(mpath) Then
                Dim qmm As MsgBoxResult
                qmm = MsgBox("Merge with existing file ?", MsgBoxStyle.YesNoCancel, mpath & " already exists")
                If qmm = MsgBoxResult.No Then Kill(mpath)
                If qmm = MsgBoxResult.Cancel Then Exit Sub
                End If
            qmaps(fstem)
            End If
    End Sub
    ''' <summary>
    ''' Runs on both mouse-enter and click of the Edit menu.
    ''' </summary>
    Private Sub EditToolStripMenuItem_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditToolStripMenuItem.MouseEnter, EditToolStripMenuItem.Click
        editvm()
    End Sub
    Private Sub ConvertIMGToMobileAtlasToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConvertIMGToMobileAtlasToolStripMenuItem.Click
        'combine garmin img files to sqlite
        dlgFileOpen.Multiselect = True
        ' Multiselect lets several IMG files be chosen; all of them are passed on through
        ' FileNames.
        If Not getfile("Open Garmin IMG", "", "Vector map image|*.img", map_dir) = "" Then
            dlgFileOpen.Multiselect = False
            img2sql(dlgFileOpen.FileNames)
            drawtocache = False
            disptt("Done IMG to Mobile Atlas")
            End If
    End Sub
#End Region
#Region "Button bar menus, toggle expert/wizard mode"
    ''' <summary>
    ''' Shows the menu strip and text box in expert mode, and the big buttons in wizard mode. The
    ''' registration label shows only in wizard mode when not registered.
    ''' </summary>
    Sub changemode()
        'We change between expert and wizard modes
        'These just control visibility of various bits of screen
        'Expert mode is original menu setup. Wizard mode is big fat buttons changing with menu state
        MenuStrip1.Visible = expert
        TextBox1.Visible = expert
        Label1.Visible = expert
        Label3.Visible = Not expert
        Label4.Visible = Not expert And Not regok
        Button1.Visible = Not expert
        Button2.Visible = Not expert
        Button3.Visible = Not expert
        Button4.Visible = Not expert
        Button5.Visible = Not expert
        PictureBox5.Visible = Not expert
        PictureBox6.Visible = Not expert
        PictureBox7.Visible = Not expert
        If Not expert Then
            ' Entering wizard mode with an image already loaded jumps straight to the "map loaded"
            ' state.
            If Not fidib.IsNull Then menustate = 1 'if theres an image - show happy options else show boring options
            build_menus()
            End If
    End Sub
    Private Sub WizardModeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WizardModeToolStripMenuItem.Click
        'Select activates big fat buttons changing with menu state
        expert = False
        changemode()
    End Sub
    Private Sub PictureBox7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox7.Click
        'Select activates original menu setup
        expert = True
        changemode()
    End Sub
    Private Sub PictureBox6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox6.Click
        'Choose where maps are downloaded on this machine
        form26.ShowDialog()
        set_trans()
        putini()
    End Sub
#End Region
    ''' <summary>
    ''' Allocates a 24-bit inw x inh canvas and pastes every image in fstem\set onto it at offsets
    ''' parsed from its file name. Earlier undo, view and main images are freed first; fidib is
    ''' freed only when diba is null and it is not the VisualMap image. A failed allocation or paste
    ''' ends the program with End.
    ''' </summary>
    Sub build_set()
        Dim wide As Int64
        Dim high As Int64
        Dim dimap As FIBITMAP
        Dim oldfidib As FIBITMAP
        Dim olds() As String
        Dim kfile As String
        Dim osouth As Integer
        ReDim olds(20)
        dimap.SetNull()
        If Not undodib.IsNull Then freeimage_unload(undodib)
        If Not fidib.IsNull And diba.IsNull And fidib <> VMImage.FIDIBVM Then freeimage_unload(fidib)
        If Not vcdib.IsNull Then freeimage_unload(vcdib)
        fidib = FreeImage.Allocate(inw, inh, 24)
        If fidib.IsNull Then
            lmsgbox("Unable to allocate for set")
            End
            End If
        oldfidib = fidib
        ' fidib stays null while the pieces are pasted into oldfidib, and is given the finished
        ' canvas at the end.
        fidib.SetNull()
        ihigh = inh
        iwide = inw
        For Each kfile In Directory.GetFiles(fstem & "\set")
            ImageSize(kfile, dimap, wide, high)
            ' Palettised images are converted to 24 bits because FreeImage.Paste needs matching
            ' bit depths.
            If FreeImage.GetColorsUsed(dimap) <> 0 Then
                Dim newdimap As FIBITMAP
                newdimap = FreeImage.ConvertTo24Bits(dimap)
                freeimage_unload(dimap)
                dimap = newdimap
                End If
            ' text_parse splits the name on the underscore run. The two parts ending at index
            ' osouth are used as the left and top paste position.
            osouth = text_parse(kfile, False, "___________________", olds)
            ' An alpha above 255 makes FreeImage combine the source into the canvas rather than
            ' blend it.
            If Not FreeImage.Paste(oldfidib, dimap, Val(olds(osouth - 1)), Val(olds(osouth)), 256) Then
                lmsgbox("Unable to paste for set")
                End
                End If
            freeimage_unload(dimap)
            Next kfile
        fidib = oldfidib
    End Sub
    ''' <summary>
    ''' Button k takes entry menustate*5+k of menu_button and menu_tip; for example, state 2 puts
    ''' entry 13 on Button3. A button whose text is 6 characters or fewer is hidden. The back
    ''' picture box shows only above state 0.
    ''' </summary>
    Private Sub build_menus()
        'Set the five wizard menu buttons according to state plus enabling
        If menustate = 0 Then
            Label3.Text = "Start to work with a map ....."
            End If
        If menustate = 1 Then
            Label3.Text = "Map loaded : choose next action"
            End If
        If menustate = 2 Then
            Label3.Text = "Choose how to change the map"
            End If
        If menustate = 3 Then
            Label3.Text = "Choose calibration method"
            End If
        If menustate = 4 Then
            Label3.Text = "Work with online map sources"
            End If

        Button1.Text = menu_button(menustate * 5 + 1)
        ToolTip1.SetToolTip(Button1, menu_tip(menustate * 5 + 1))
        Button1.Visible = Len(Button1.Text) > 6

        Button2.Text = menu_button(menustate * 5 + 2)
        ToolTip1.SetToolTip(Button2, menu_tip(menustate * 5 + 2))
        Button2.Visible = Len(Button2.Text) > 6

        Button3.Text = menu_button(menustate * 5 + 3)
        ToolTip1.SetToolTip(Button3, menu_tip(menustate * 5 + 3))
        Button3.Visible = Len(Button3.Text) > 6

        Button4.Text = menu_button(menustate * 5 + 4)
        ToolTip1.SetToolTip(Button4, menu_tip(menustate * 5 + 4))
        Button4.Visible = Len(Button4.Text) > 6

        Button5.Text = menu_button(menustate * 5 + 5)
        ToolTip1.SetToolTip(Button5, menu_tip(menustate * 5 + 5))
        Button5.Visible = Len(Button5.Text) > 6


        PictureBox5.Visible = menustate > 0
        End Sub
    Private Sub Label4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label4.Click
        'If unregistered at start wize mode registration button is the
        'spiffiest thing special about this program in its launch strategy
        do_register()
        changemode()
        End Sub
#Region "Wizard mode button clicks"
    ''' <summary>
    ''' Button1 per state: 0 opens a calibrated map, 1 views the map, 2 crops, 3 calibrates from a
    ''' known map, 4 loads a place. States 0, 3 and 4 move to 1 only on success. Every wizard
    ''' handler first refuses to act while the wait cursor or the progress bar is showing.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        If Cursor.Current = Cursors.WaitCursor Or ProgressBar1.Visible Then MsgBox("busy!") : Exit Sub
        Label2.Text = ""
        If menustate = 0 Then
            'Open calibrated rpages
            If open_calibration() Then menustate = 1
        ElseIf menustate = 1 Then
            'Visualmap
            view_map()
        ElseIf menustate = 2 Then
            'Crop Map
            crop_map()
            menustate = 1
        ElseIf menustate = 3 Then
            'Calibrate using map of known area
            If calibrate_frommap(True) Then menustate = 1
        ElseIf menustate = 4 Then
            'Load place
            If dont_load() Then Exit Sub
            load_place("place")
            ' After an online load, the state moves to 1 only if a source is open (mapsource 0)
            ' and an image exists.
            If mapsource = 0 Then If Not fidib.IsNull Then menustate = 1
        End If
        build_menus()
    End Sub
    ''' <summary>
    ''' Button2 per state: 0 goes to calibration choices (3), 1 goes to the change-map options (2),
    ''' 2 rescales, 3 calibrates from two points, 4 loads tiles along a track. If no track is chosen
    ''' (tln 0), it returns before rebuilding the menus.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        If Cursor.Current = Cursors.WaitCursor Or ProgressBar1.Visible Then MsgBox("busy!") : Exit Sub
        Label2.Text = ""
        If menustate = 0 Then
            menustate = 3 'new calibrated rpages
        ElseIf menustate = 1 Then
            'change map
            menustate = 2
        ElseIf menustate = 2 Then
            'rescale
            do_rescale()
            menustate = 1
        ElseIf menustate = 3 Then
            'calibrate two points
            If calibrate_twopoints() Then menustate = 1
        ElseIf menustate = 4 Then
            'track browse
            If dont_load() Then Exit Sub
            form29.load_track_table(True)
            If tln = 0 Then Exit Sub
            load_tiles(1)
            If mapsource = 0 Then If Not fidib.IsNull Then menustate = 1
        End If
        build_menus()
    End Sub
    ''' <summary>
    ''' Button3 per state: 0 opens the online sources (4), 1 runs tools, 2 darkens, 3 calibrates
    ''' from four points, 4 loads tiles for an area picked by two points.
    ''' </summary>
    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click
        If Cursor.Current = Cursors.WaitCursor Or ProgressBar1.Visible Then MsgBox("busy!") : Exit Sub
        Label2.Text = ""
        If menustate = 0 Then
            menustate = 4
        ElseIf menustate = 1 Then
            'tools menu 
            wizard_apps()
            menustate = 1
        ElseIf menustate = 2 Then
            'darken
            do_darken()
            menustate = 1
        ElseIf menustate = 3 Then
            If calibrate_fourpoints() Then menustate = 1

        ElseIf menustate = 4 Then

            If dont_load() Then Exit Sub
            If Not source_twopoints() Then Exit Sub
            load_tiles(2)
            If mapsource = 0 Then If Not fidib.IsNull Then menustate = 1
        End If
        build_menus()
    End Sub
    ''' <summary>
    ''' Button4 per state: 0 opens the mobile atlas manager and closes this form if that dialog sets
    ''' form23exit above 0; 1 writes calibrations, 2 warps, 3 calibrates from a file of points, 4
    ''' opens another dialog.
    ''' </summary>
    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        If Cursor.Current = Cursors.WaitCursor Or ProgressBar1.Visible Then MsgBox("busy!") : Exit Sub
        Label2.Text = ""
        If menustate = 0 Then
            'mobile atlas manager
            mobat = prefmobat
            form23.ShowDialog()
            If form23exit > 0 Then Close()
        ElseIf menustate = 1 Then
            'write cals
            write_cals()
            menustate = 1
        ElseIf menustate = 2 Then
            'Warp using GCP
            do_warp()
            menustate = 1
        ElseIf menustate = 3 Then
            'calibrate from file of points
            If calibrate_fileofpoints(True) Then menustate = 1
        ElseIf menustate = 4 Then
            form34.ShowDialog()

        End If
        build_menus()
    End Sub
    ''' <summary>
    ''' Button5 per state: 0 opens a map source and moves to 1 only if mapsource became 0; 1 edits
    ''' settings, 2 adds tracks, 3 just returns to 1, 4 asks for a place name.
    ''' </summary>
    Private Sub Button5_Click(sender As System.Object, e As System.EventArgs) Handles Button5.Click
        If Cursor.Current = Cursors.WaitCursor Or ProgressBar1.Visible Then MsgBox("busy!") : Exit Sub
        Label2.Text = ""
        If menustate = 0 Then
            'View mobileatlas and open one
            sqlview()
            If mapsource = 0 Then menustate = 1
        ElseIf menustate = 1 Then
            'change ini
            form21.ShowDialog()
            menustate = 1
        ElseIf menustate = 2 Then
            'Add tracks from file
            load_track()
            menustate = 1

        ElseIf menustate = 3 Then
            'Null

            menustate = 1
        ElseIf menustate = 4 Then
            'Enter Placename
            form22.ShowDialog()
        End If

        build_menus()
    End Sub
    ''' <summary>
    ''' Back button: states 1, 3 and 4 return to 0, and state 2 returns to 1.
    ''' </summary>
    Private Sub PictureBox5_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox5.Click
        If Cursor.Current = Cursors.WaitCursor Or ProgressBar1.Visible Then MsgBox("busy!") : Exit Sub
        Label2.Text = ""
        If menustate = 1 Then
            menustate = 0
        ElseIf menustate = 2 Then
            menustate = 1
        ElseIf menustate = 3 Then
            menustate = 0
        ElseIf menustate = 4 Then
            menustate = 0
        End If
        build_menus()
    End Sub
#End Region


End Class
