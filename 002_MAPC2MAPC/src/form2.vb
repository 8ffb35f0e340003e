' Shows a map image in a scrollable, zoomable window and lets the user work on it according to the
' shared form2mode: calibrating with clicked points, cropping with a rectangle or polygon, drawing
' and editing tracks and waypoints, placing overlays, and matching photos to a track to geotag
' them. build_tiles and build_image assemble the view from a grid of 256-pixel tiles. The tiles
' are cut from the loaded image when mapsource is 0, or fetched per zoom level when it is 1.
' load_picture then burns marks, grid, icons, tracks and overlays into that view and keeps the
' result in m_BufferBitmap, which Paint redraws. srcx and srcy hold the source pixel at the view's
' top-left, and jscale divided by dscale converts source pixels to screen pixels; anything that
' changes burned-in content must clear fromsnap before calling load_picture. On closing, the view
' state is copied to the shared s_ variables, and the next opening restores it from them.
Imports System.IO
Imports System.Net
Imports FreeImageAPI

Class form2
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Raised by Form2_Move when the window has crossed to another monitor; the handler refits the
    ''' window to that monitor.
    ''' </summary>
    Public Event ScreenChanged()
    ''' <summary>
    ''' dib is the view bitmap built during a load_picture rebuild and released again at the end of
    ''' it.
    ''' </summary>
    Dim dib, dab As FreeImageAPI.FIBITMAP
    ''' <summary>
    ''' True while m_BufferBitmap matches the current view, so load_picture can skip the rebuild;
    ''' LoseSavedDib clears it, and a failed SaveSnapshot clears it too.
    ''' </summary>
    Dim fromsnap As Boolean
    Dim bOK As Boolean
    Dim pal(256) As FreeImageAPI.RGBQUAD
    ''' <summary>
    ''' pwmax and phmax bound the picture box size; they are derived from the window size in
    ''' form2_Load and resize2, with 100 fewer pixels of width in mode 8 to leave room for the photo
    ''' strip.
    ''' </summary>
    Dim pwmax, phmax As Integer, c1 As Integer
    ''' <summary>
    ''' jpp is the strip index dobox3 last drew, with -1 forcing a redraw; jpd is the photo row
    ''' under the mouse on the strip.
    ''' </summary>
    Dim jpp, jpd As Integer
    Dim ssrcx, ssrcy As Integer
    Dim picw, pich As Integer, dwide, dhigh As Integer
    ''' <summary>
    ''' thx and thy are the thumbnail's top-left corner within the view, in screen pixels; tsp is
    ''' the last point appended to the track being drawn in mode 7.
    ''' </summary>
    Dim thx, thy As Integer, tsp As Integer
    ''' <summary>
    ''' Scale that fits the whole image in the box. It is the target of the fit command and the key
    ''' for the vcdib cache.
    ''' </summary>
    Dim savejscale As Single
    Dim gridok As Boolean
    ''' <summary>
    ''' jscale is the source-to-bitmap scale, which includes dscale, so jscale / dscale converts
    ''' source pixels to screen pixels; srcx and srcy give the source pixel shown at the top-left of
    ''' the view.
    ''' </summary>
    Friend jscale, dscale As Single, srcx, srcy As Integer
    ''' <summary>
    ''' pixx and pixy hold the source coordinates of the last mouse event; dibw and dibh hold the
    ''' size of the last built view and bound the cursor cross lines.
    ''' </summary>
    Dim pixx, pixy As Integer, dibh, dibw As Integer
    Dim orange As FreeImageAPI.RGBQUAD
    Dim resizeable As Boolean = False
    ''' <summary>
    ''' Cache of view tiles indexed 0..tw by 0..th, where column 0 starts at bitmap offset loffx;
    ''' dib3 is the photo strip image.
    ''' </summary>
    Dim tiles(,) As FreeImageAPI.FIBITMAP, dib3 As FreeImageAPI.FIBITMAP
    Dim tw, th As Integer, tx, ty As Integer
    ''' <summary>
    ''' offx and offy are the view's bitmap offset rounded down to a tile edge; offxd and offyd are
    ''' how far the view starts inside its first tile.
    ''' </summary>
    Dim offx, offy As Integer, offxd, offyd As Integer
    ''' <summary>
    ''' The offset the tile cache currently holds. The value -100 marks the cache as empty, so
    ''' build_tiles reloads every tile.
    ''' </summary>
    Dim loffx, loffy As Integer
    Dim tz As Integer, tkl As Double
    Friend dpm As Integer
    Dim m_BufferBitmap As Bitmap
    ''' <summary>
    ''' m_button is 1, 2 or 4 while the left, right or middle button is held over the map, 0 when
    ''' none is held, and -8 while a photo is dragged from the strip. tsnew is the last track point
    ''' added in mode 7, and -1 before the first one.
    ''' </summary>
    Dim m_button As Integer, tsnew As Integer
    ''' <summary>
    ''' Set while calccoords runs, so MouseMove events raised during its Refresh are ignored.
    ''' </summary>
    Dim cbusy As Boolean
    ''' <summary>
    ''' Last cursor position on the picture box in screen pixels; key zooms anchor on it and
    ''' rubber-band lines end at it.
    ''' </summary>
    Dim m_X1 As Integer, m_Y1 As Integer
    ''' <summary>
    ''' Position at the previous drag step, so each MouseMove applies only the change since then.
    ''' </summary>
    Dim m_X2 As Integer, m_Y2 As Integer
    ''' <summary>
    ''' Press position, compared in MouseUp to tell a click from a drag.
    ''' </summary>
    Dim m_X2s As Integer, m_Y2s As Integer
    ''' <summary>
    ''' mgw is the waypoint icon picked at mouse down, or 0 for none; tsd and tld are the picked
    ''' track point and its track.
    ''' </summary>
    Dim mgw As Integer, mts As Integer, tsd As Integer, tld As Integer
    Dim banner As String, picloads As Integer = 0
    Dim buttonMenu As New ContextMenu
    ''' <summary>
    ''' Source point held by a Shift-click in mode 2 until PictureBox2 is clicked to confirm it;
    ''' pmarked is True while it is held.
    ''' </summary>
    Dim mpix, mpiy As Integer
    Dim pmarked As Boolean = False
    ''' <summary>
    ''' Monitor the window was last on; Form2_Move compares it by device name.
    ''' </summary>
    Dim myScreen As System.Windows.Forms.Screen = Screen.FromControl(Me)

    Private Sub Form2_Move(sender As Object, e As EventArgs) Handles MyBase.Move
        Try
            ' ScreenChanged is raised only when the monitor under the window changes; after any
            ' exception, the stored screen is simply refreshed so the next move compares against a
            ' current value.
            If myScreen.DeviceName <> Screen.FromControl(Me).DeviceName Then
                myScreen = Screen.FromControl(Me)
                RaiseEvent ScreenChanged()
            End If
        Catch
            myScreen = Screen.FromControl(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Refits the window to the new monitor's working area with a 50-pixel margin, then resize2
    ''' rescales the view to the new size.
    ''' </summary>
    Private Sub Form2_ScreenChanged() Handles Me.ScreenChanged
        Me.Width = myScreen.WorkingArea.Width - 100
        Me.Left = 50
        Me.Height = myScreen.WorkingArea.Height - 100
        Me.Top = 50
        resize2()
    End Sub

    ''' <summary>
    ''' Releases the zoom icons, the thumbnail and the tile cache, then saves position, scale and
    ''' box size; form2_Load restores these when s_jscale is not 0 and mapsource is 0.
    ''' </summary>
    Private Sub form2_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        FreeImage.Unload(zm)
        zm.SetNull()
        FreeImage.Unload(zp)
        zp.SetNull()
        If Not pdib.IsNull Then FreeImage.Unload(pdib)
        pdib.SetNull()
        unload_tiles(False)
        s_srcx = srcx
        s_srcy = srcy
        s_jscale = jscale
        s_picw = picw
        s_pich = pich
    End Sub

    Private Sub form2_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Dim fi, fig As FreeImageAPI.FIBITMAP
        ' Static, so the symbol dialog reopens at the last chosen file.
        Static ovfile As String = ""
        If debug Then ldisptt(form2mode & " keydown " & e.KeyCode)
        ' Overlay keys act only at scale 1, the only scale at which load_picture draws overlays.
        If jscale = 1 Then
            ' A deleted overlay is hidden by negating its height; Back negates the height recorded
            ' in ovdel again, restoring it. This gives one step of undo.
            If nov > 0 AndAlso ovdel <> 0 AndAlso e.KeyCode = Keys.Back Then 'back
                ovh(ovdel) = -ovh(ovdel)
                ovdel = 0
                LoseSavedDib()
                load_picture()
            End If
            If e.KeyCode = Keys.Insert Or e.KeyCode = Keys.I Then 'insert overlay
                f51mode = 1
                ' f51x and f51y pass the source pixel under the cursor to Form51 as the insert
                ' point.
                f51x = m_X1 + srcx
                f51y = m_Y1 + srcy
                Form51.ShowDialog()
                If f51ok Then
                    ovalt = True
                    LoseSavedDib()
                    load_picture()
                End If
            End If
            If e.KeyCode = Keys.S Then 'insert symbol (placemark icons)
                f51x = m_X1 + srcx
                f51y = m_Y1 + srcy
                ovfile = Form1.getfile("Select symbol", ovfile, "Symbols|*.png", "")
                If ovfile = "" Then Exit Sub
                ' nov is raised and the arrays grown before loading, so the symbol fills the new
                ' last slot; if the conversion gives a null bitmap, nov drops back.
                nov = nov + 1
                ovredim()
                fi = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, ovfile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                ovdibs(nov) = FreeImage.ConvertTo32Bits(fi)
                FreeImage.Unload(fi)
                If ovdibs(nov).IsNull Then
                    MsgBox("Null bitmap overlay")
                    nov = nov - 1
                    Exit Sub
                End If
                Dim m As New FreeImageAPI.Metadata.MDM_COMMENTS(ovdibs(nov))
                m.Comment = "0^0^^^^^^^"
                ovx(nov) = f51x
                ovy(nov) = f51y
                ovw(nov) = FreeImage.GetWidth(ovdibs(nov))
                ' The overlay takes the symbol's pixel size, with its top-left corner at the
                ' cursor point.
                ovh(nov) = FreeImage.GetHeight(ovdibs(nov))
                ovtext(nov) = ""
                f51x = m_X1 + srcx
                f51y = m_Y1 + srcy
                ovalt = True
                LoseSavedDib()
                load_picture()
            End If
            ' E edits only an overlay that has text; both this branch and the delete branch exit,
            ' so no later key handling runs for that press.
            If nov > 0 AndAlso ovsel <> 0 AndAlso ovtext(ovsel) <> "" AndAlso e.KeyCode = Keys.E Then
                f51mode = 2
                Form51.ShowDialog()
                If f51ok Then
                    ovalt = True
                    LoseSavedDib()
                    load_picture()
                End If
                Exit Sub
            ElseIf nov > 0 AndAlso ovsel <> 0 AndAlso (e.KeyCode = Keys.Delete Or e.KeyCode = Keys.D) Then 'delete overlay
                ' Negating the height makes dooverlays skip the overlay, since it requires ovh >
                ' 0; ovdel remembers it for Back.
                ovh(ovsel) = -ovh(ovsel)
                ovalt = True
                ovdel = ovsel
                LoseSavedDib()
                load_picture()
                Exit Sub
            End If
        End If
        ' Escape removes the last crop polygon vertex.
        If e.KeyCode = Keys.Escape And ncvert > 0 Then
            ncvert = ncvert - 1
            LoseSavedDib()
            load_picture()
        End If
        ' In mode 7, Escape also removes the last waypoint icon.
        If e.KeyCode = Keys.Escape And form2mode = 7 And ngw > 0 Then
            ngw = ngw - 1
            LoseSavedDib()
            load_picture()
        End If
        If debug AndAlso e.KeyCode = Keys.Z Then
            RaiseEvent ScreenChanged()
        End If
        ' With Ctrl, 1 and 2 pass a fixed scale of 1 or 2 to dozoom, F returns to the fit scale,
        ' and +/- step the zoom; any other Ctrl key, T and C included, recomputes track positions
        ' and rebuilds the view.
        If My.Computer.Keyboard.CtrlKeyDown Then
            If e.KeyCode = Keys.T Then
                Form29.ShowDialog()
            End If
            If e.KeyCode = Keys.C Then
                Clipboard.Clear()
                ' Copies the coordinate text and the grid text, joined by a vertical bar.
                Clipboard.SetText(TextBox1.Text & "|" & TextBox2.Text)
            End If
            If e.KeyCode = Keys.Add Or e.KeyCode = Keys.Oemplus Then
                dozoom(1, m_X1, m_Y1, 0)
            ElseIf e.KeyCode = Keys.NumPad2 Or e.KeyCode = Keys.D2 Then
                dozoom(1, m_X1, m_Y1, 2)
            ElseIf e.KeyCode = Keys.NumPad1 Or e.KeyCode = Keys.D1 Then
                dozoom(1, m_X1, m_Y1, 1)
            ElseIf e.KeyCode = Keys.F Then
                dozoom(1, m_X1, m_Y1, savejscale)
            ElseIf e.KeyCode = Keys.Subtract Or e.KeyCode = Keys.OemMinus Then
                dozoom(-1, m_X1, m_Y1, 0)
            Else
                rexy()
                reset_picture()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on every showing of the window: it sizes the window, chooses the starting scale and
    ''' position, sets every control that the modes change, and draws the first view.
    ''' </summary>
    Private Sub form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        myScreen = Screen.FromControl(Me)
        gridok = True
        dpm = dots_per_metre()
        dib.SetNull()
        banner = "View Map"
        c1 = 0
        Me.KeyPreview = True
        pixdib.SetNull()
        pdib.SetNull()
        If form2mode <> 3 Then
            ' Thumbnail zoom comes from calc_zoom of the cosine of the first calibration point's
            ' latitude, except in mode 3, which uses prefdz.
            thz = calc_zoom(Math.Cos(Math.Abs(lat(1)) * kdeg2rad))
        Else
            thz = prefdz
        End If
        form2exit = 0
        ' These icons are pasted onto each thumbnail; their positions in showthumb match the hit
        ' boxes in MouseUp.
        zp = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, My.Application.Info.DirectoryPath & "\zplus.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        zm = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, My.Application.Info.DirectoryPath & "\zminus.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        fromsnap = False
        If debug Then ldisptt(form2mode & " load ")
        PictureBox3.Visible = form2mode = 8
        Button6.Visible = form2mode = 8
        Button7.Visible = form2mode = 8
        Me.Width = myScreen.WorkingArea.Width - 100
        Me.Left = 50
        Me.Height = myScreen.WorkingArea.Height - 100
        Me.Top = 50
        Dim rect As Rectangle, mwide As Integer = 0, mhigh As Integer = 0
        ' The tile grid is sized for the largest monitor, so no resize needs more tiles. A
        ' 1920-pixel-wide screen gives tw = 1920 \ 256 + 1 = 8, so columns 0 to 8 cover 2304
        ' pixels, which is enough for a view starting up to 255 pixels into its first tile.
        For Each scrn As Screen In Screen.AllScreens
            rect = scrn.WorkingArea
            mwide = max(mwide, rect.Width)
            mhigh = max(mhigh, rect.Height)
        Next
        tw = mwide \ 256 + 1
        th = mhigh \ 256 + 1
        ReDim tiles(tw, th)
        clear_tiles()
        ' The -100 offsets mark the tile cache as empty, and the far-off m_X1 and m_Y1 ensure the
        ' first mouse move passes MouseMove's 2-pixel threshold.
        loffx = -100
        loffy = -100
        m_X1 = -999
        m_Y1 = -99
        pwmax = Me.Width - 50
        phmax = Me.Height - 120
        If form2mode = 8 Then
            pwmax = Me.Width - 150
        End If
        ' dscale is 3780 over the display's dots per metre, and jscale is multiplied by it below;
        ' screen conversions divide it out again. A display reporting 7560 gives a dscale of 0.5.
        dscale = 3780 / dpm
        If debug Then ldisptt("jscale " & jscale)
        If debug Then ldisptt("dscale " & dscale)
        If debug Then ldisptt("aware " & aware.ToString)
        If dpix Then dscale = 1
        If debug Then ldisptt("Mapsource " & mapsource & " " & form2mode)
        If mapsource = 0 Then
            ' Fits the image to the box on its limiting side. For a 1000 by 700 box and a 4000 by
            ' 2000 image, 1000/700 = 1.43 is below 2, so jscale = 1000/4000 = 0.25 and the box
            ' becomes 1000 by 500.
            If pwmax / phmax < iwide / ihigh Then
                jscale = pwmax / iwide
            Else
                jscale = phmax / ihigh
            End If
            PictureBox1.Width = iwide * jscale
            PictureBox1.Height = ihigh * jscale
            jscale = jscale * dscale
            ' s_jscale is 0 until the window has been closed once; after that, the closed view's
            ' origin, scale and box size are reused.
            If s_jscale = 0 Then
                srcx = 0
                srcy = 0
                savejscale = jscale
            Else
                srcx = s_srcx
                srcy = s_srcy
                jscale = s_jscale
                PictureBox1.Width = s_picw
                PictureBox1.Height = s_pich
            End If
        ElseIf mapsource = 1 Then
            ' Tile maps fill the whole box at scale 1, starting from the saved origin and the
            ' saved zoom level s_z.
            PictureBox1.Width = pwmax
            PictureBox1.Height = phmax
            srcx = s_srcx
            srcy = s_srcy
            s_jscale = 1
            jscale = 1
            thz = s_z
        Else
            lmsgbox("logic error mapsource")
        End If
        ' Fit, full-size and 200% apply only to a single image, since tile maps change zoom level
        ' instead.
        cmdfit.Visible = mapsource = 0
        cmdfull.Visible = mapsource = 0
        cmd200.Visible = mapsource = 0
        If form2mode = 8 Then
            ' Places the photo strip 32 pixels right of the map, with Button6 level with it and
            ' Button7 just below it.
            PictureBox3.Height = phmax - 50
            PictureBox3.Width = 100
            Dim mup As System.Drawing.Point
            mup.X = PictureBox1.Location.X + PictureBox1.Width + 32
            mup.Y = PictureBox3.Location.Y
            PictureBox3.Location = mup
            mup.Y = Button6.Location.Y
            Button6.Location = mup
            mup.Y = PictureBox3.Location.Y + PictureBox3.Height + 2
            Button7.Location = mup
            ' jpp = -1 and a null dib3 make dobox3 rebuild the strip on the next draw.
            jpp = -1
            dib3.SetNull()
        End If
        picw = PictureBox1.Width
        pich = PictureBox1.Height
        VScrollBar1.Left = PictureBox1.Width + PictureBox1.Left + 4
        VScrollBar1.Height = PictureBox1.Height
        HScrollBar1.Width = PictureBox1.Width
        HScrollBar1.Top = PictureBox1.Height + PictureBox1.Top + 4
        ' Both scroll bars run from 0 to 1000 as a fraction of the scrollable range; the Scroll
        ' handlers map the value back to srcx and srcy.
        VScrollBar1.Minimum = 0
        VScrollBar1.Maximum = 1000
        HScrollBar1.Minimum = 0
        HScrollBar1.Maximum = 1000
        ' A scroll bar is enabled only when the scaled image exceeds the box by more than a pixel,
        ' and only for a single image.
        HScrollBar1.Enabled = iwide * jscale > picw + 1 And mapsource = 0
        VScrollBar1.Enabled = ihigh * jscale > pich + 1 And mapsource = 0
        thx = 0
        thy = 0
        Label2.Visible = False
        PictureBox2.Visible = False
        pdib.SetNull()
        ToolTip1.Active = False
        ToolTip3.Active = False
        ' The window is shown again for each job: the buttons GEOCode (mode 8) turned off come
        ' back on for the others.
        Button4.Enabled = True
        Button5.Enabled = True
        If form2mode = 1 Then
            Button4.Visible = True
            Button4.Text = "Track Manager"
            Button5.Visible = True
            Button5.Text = "Draw New Track"
            TextBox1.Text = ""
            TextBox2.Visible = True
            Label2.Visible = True
            Label2.Text = "   Zoom with Mouse Wheel or CTRL +/-"
        End If
        If form2mode = 2 Then
            TextBox2.Visible = False
            Button4.Visible = False
            Button5.Visible = False
            PictureBox2.Visible = True
            TextBox1.Text = "Click on map to calibrate"
        End If
        If form2mode = 3 Then
            TextBox2.Visible = False
            Button4.Text = "Click to load points"
            Button4.Visible = True
            Button5.Visible = False
            PictureBox2.Visible = True
        End If
        If form2mode = 4 Then
            Button4.Visible = True
            Button5.Visible = False
            ToolTip1.Active = True
            Button4.Text = "Crop"
            ' The crop rectangle starts as the whole image; dosquare draws it and MouseUp moves
            ' its corners.
            If inext <> "kap" Then
                crx1 = 0 : crx2 = iwide : cry1 = 0 : cry2 = ihigh
                Form1.kill_collar(False)
                Label2.Visible = True
                Label2.Text = crx1 & "," & cry1 & " crop points " & crx2 & "," & cry2
            End If
        End If
        If form2mode = 5 Then
            Button4.Visible = True
            Button5.Visible = True
            ToolTip1.Active = True
            Button4.Text = "Crop"
            Button5.Text = "Define crop area"
            ' An empty polygon; Button5 sets cropstate to 2 to start vertex entry, and end_poly
            ' sets it to 3.
            ncvert = 0
            crx1 = 0
            crx2 = iwide
            cry1 = 0
            cry2 = ihigh
            Form1.kill_collar(False)
        End If
        If form2mode = 6 Then
            Button4.Visible = True
            Button5.Visible = True
            Button4.Text = "Collar"
            Button5.Text = "Define collar"
            ncvert = 0
            crx1 = 0
            crx2 = iwide
            cry1 = 0
            cry2 = ihigh
        End If
        If form2mode = 7 Then
            Button4.Visible = True
            Button5.Visible = True
            Button4.Text = "End track"
            Button5.Text = "Close and end track"
            Label2.Visible = True
            ncvert = 0
            crx1 = 0
            crx2 = iwide
            cry1 = 0
            cry2 = ihigh
        End If
        If form2mode = 8 Then
            Button4.Visible = True
            Button5.Visible = True
            Button4.Enabled = False
            Button5.Enabled = False
            Button4.Text = "Copy coordinates"
            Button5.Text = "Apply GEOCode"
        End If
        If form2mode = 9 Then
            TextBox2.Visible = False
            Button4.Text = "Click to load points"
            Button4.Visible = True
            Button5.Visible = False
            PictureBox2.Visible = True
        End If
        If mapsource = 1 Then
            Label2.Visible = True
            Label2.Text = "CTRL+Click selects area to process"
        End If
        LinkLabel1.Visible = googleapikey <> ""
        LinkLabel1.Visible = False
        ' load_picture removes Links(0) on every draw and adds a new link, so exactly one link
        ' must exist before it first runs.
        LinkLabel1.Links.Remove(LinkLabel1.Links(0))
        LinkLabel1.Links.Add(0, LinkLabel1.Text.Length, "https://www.google.com/maps")
        ' Track pixel positions are recomputed from lat/lon so the first draw uses the current
        ' calibration.
        rexy()
        load_picture()
        ' Set last, so the SizeChanged events caused by the sizing above don't run resize2 on a
        ' half-initialised view.
        resizeable = True
    End Sub

    ''' <summary>
    ''' When fromsnap is False, rebuilds the view bitmap with every burned-in mark, keeps it as
    ''' m_BufferBitmap and sets fromsnap. It then always paints the snapshot and draws the transient
    ''' marks directly onto the control: cursor cross, rubber band, photo links, selected point and
    ''' hover text. These marks vanish at the next repaint of the snapshot.
    ''' </summary>
    Private Sub load_picture()
        Dim btoff, ptoff As Single, mc As Drawing.Pen
        picloads = picloads + 1
        If Not fromsnap Then
            ' The title shows jscale as a percentage, so 0.25 reads 25%; tile maps show the zoom
            ' level instead.
            Text = banner & " at " & Format(jscale * 100, "###0") & "%"
            If mapsource = 1 Then
                Text = "View map at Zoom " & s_z
            End If
            If Not dib.IsNull Then
                FreeImage.Unload(dib)
                dib.SetNull()
            End If
            ' At a fit scale below 1, the plain base image is kept in vcdib and cloned on later
            ' rebuilds, so redrawing marks at the fit scale skips resampling. Code that changes
            ' the base (resize2, change_icons) releases vcdib.
            If jscale < 1 And Math.Abs(jscale - savejscale) < 0.00001 Then
                If Not vcdib.IsNull Then
                    dib = FreeImage.Clone(vcdib)
                Else
                    Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    dib = build_image()
                    Cursor.Current = Cursors.Default
                    vcdib = FreeImage.Clone(dib)
                End If
            Else
                Windows.Forms.Cursor.Current = Cursors.WaitCursor
                dib = build_image()
                Cursor.Current = Cursors.Default
            End If
            ' DrawImage at a point scales by the bitmap's resolution, so a DPI-aware process
            ' (aware or win81, without dpioverride) gets 3780 dots per metre, and any other
            ' process gets the measured dpm.
            If (aware Or win81) And Not dpioverride Then
                FreeImage.SetDotsPerMeterX(dib, 3780)
            Else
                FreeImage.SetDotsPerMeterX(dib, dpm)
            End If
            If (aware Or win81) And Not dpioverride Then
                FreeImage.SetDotsPerMeterY(dib, 3780)
            Else
                FreeImage.SetDotsPerMeterY(dib, dpm)
            End If
            If debug Then ldisptt("DIB DPM " & FreeImage.GetDotsPerMeterY(dib))
            FreeImage.SetTransparent(dib, False)
            ' Set before the marks are drawn; SaveSnapshot clears it again if the Bitmap copy
            ' fails.
            fromsnap = True
            docrosshairs(dib)
            ' The crop rectangle shows in mode 4, and in modes 5 and 6 until polygon entry starts
            ' at cropstate 2.
            If form2mode = 4 Or ((form2mode = 5 Or form2mode = 6) And cropstate < 2) Then
                dosquare(dib)
            End If
            If form2mode = 5 Or form2mode = 6 Then
                ' Joins consecutive vertices only; the polygon closes visually once end_poly
                ' copies vertex 1 into the last slot.
                For i = 1 To ncvert - 1
                    drawcrop(dib, cvertx(i), cverty(i), cvertx(i + 1), cverty(i + 1), 1)
                Next
            End If
            ' The thumbnail is burned in at thx, thy in modes 1 to 3 and 9.
            If (form2mode <= 3 Or form2mode = 9) AndAlso Not pdib.IsNull Then
                bOK = FreeImage.Paste(dib, pdib, thx, thy, 256)
            End If
            'do grid
            If (form2mode = 1 Or (form2mode = 2 And jpts >= 3)) And prefgrid Then
                ' The grid is drawn only in mode 1, or in mode 2 once three calibration points
                ' exist, and only if prefgrid is set.
                dogrid(dib)
            End If
            If ngw > 0 Then
                doicons(dib)
            End If
            dotracks(dib)
            ' Overlays are copied pixel for pixel without scaling, so they are drawn only at scale
            ' 1.
            If nov > 0 AndAlso jscale = 1 Then
                dooverlays(dib)
            End If
            ' The snapshot is taken after every burned mark; the FreeImage bitmap is then
            ' released, keeping only its size for the cross lines.
            SaveSnapshot()
            dibw = FreeImage.GetWidth(dib)
            dibh = FreeImage.GetHeight(dib)
            FreeImage.Unload(dib)
            dib.SetNull()
        End If
        If form2mode = 8 Then dobox3()
        orange.rgbRed = 255 : orange.rgbGreen = 0 : orange.rgbBlue = 0 : orange.rgbReserved = 255
        PictureBox1.Focus()
        ' Drawing through CreateGraphics is not retained, so the snapshot is painted first to
        ' erase the previous cursor marks.
        DrawForm(PictureBox1.CreateGraphics)
        mc = New Pen(Color.Orange)
        mc.Width = 4
        ' Cross lines follow the cursor unless a Shift-marked point is pending in mode 2.
        If Not pmarked Then PictureBox1.CreateGraphics().DrawLine(Pens.Red, 0, m_Y1, dibw - 1, m_Y1)
        If Not pmarked Then PictureBox1.CreateGraphics().DrawLine(Pens.Red, m_X1, 0, m_X1, dibh - 1)
        c1 = c1 + 1
        ' While polygon vertices are entered, a rubber band runs from the last vertex to the
        ' cursor, converted from source to screen with jscale / dscale.
        If ncvert > 0 And cropstate = 2 And (form2mode = 5 Or form2mode = 6) Then
            PictureBox1.CreateGraphics().DrawLine(mc, (cvertx(ncvert) - srcx) * (jscale / dscale), (cverty(ncvert) - srcy) * (jscale / dscale), m_X1, m_Y1)
        End If
        ' In mode 7, a rubber band runs from the last track point to the cursor once a first point
        ' exists.
        If form2mode = 7 And tsnew > 0 Then
            PictureBox1.CreateGraphics().DrawLine(mc, (tsx(tsnew) - srcx) * (jscale / dscale), (tsy(tsnew) - srcy) * (jscale / dscale), m_X1, m_Y1)
        End If
        ' clat(99) and clon(99) receive the lat/lon of the view centre, which is half the bitmap
        ' size divided by jscale plus the origin. The map link uses this centre with zoom thz - 1.
        xy2ll(dibw / (2 * jscale) + srcx, dibh / (2 * jscale) + srcy, clat(99), clon(99), p2p)
        LinkLabel1.Links.Remove(LinkLabel1.Links(0))
        LinkLabel1.Links.Add(0, LinkLabel1.Text.Length, "https://www.google.com/maps/@" & lsstr(clat(99)) & "," & lsstr(clon(99)) & "," & thz - 1 & "z")
        If tsd Then drawsel()
        If form2mode = 8 Then
            ' Each strip row i spans i*80-80 to i*80. For a photo in that row with a latitude, a
            ' green line joins its map position to the row's middle at the map's right edge.
            For i = 1 To PictureBox3.Height \ 80
                If i + jpi >= 1 And i + jpi <= jpn AndAlso jplat(i + jpi) Then
                    ll2xy(jplat(i + jpi), jplon(i + jpi), btoff, ptoff, p2p)
                    PictureBox1.CreateGraphics.DrawLine(Pens.Green, (btoff - srcx) * (jscale / dscale), (ptoff - srcy) * (jscale / dscale), PictureBox1.Width, i * 80 - 40)
                End If
            Next
        End If
        hovertext()
    End Sub

    ''' <summary>
    ''' Rebuilds the strip only when the first shown index jpi differs from the last drawn one
    ''' (jpp); row i shows photo i + jpi, pasted 80 pixels apart.
    ''' </summary>
    Private Sub dobox3()
        If jpi <> jpp Then
            freeimage_unload(dib3)
            dib3 = FreeImage.Allocate(PictureBox3.Width, PictureBox3.Height, 24)
            freeimage_clear(dib3)
            For i = 1 To PictureBox3.Height \ 80
                If i + jpi >= 1 And i + jpi <= jpn Then
                    FreeImage.Paste(dib3, jpdib(i + jpi), 0, i * 80 - 80, 256)
                End If
            Next
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, dib3, "C:\users\user1\dib3.jpg", FREE_IMAGE_SAVE_FLAGS.DEFAULT)
            ' The previous strip Bitmap is disposed before the new one replaces it.
            If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
            PictureBox3.Image = FreeImage.GetBitmap(dib3)
            jpp = jpi
        End If
    End Sub

    ''' <summary>
    ''' Magnifier for placing points: copies the source image from x-7 to x+7 and y-7 to y+7,
    ''' enlarges it to 39 pixels square with rescale24, and draws a red cross along row and column
    ''' 19 so the cursor pixel lies under it.
    ''' </summary>
    Private Sub load_picture2(ByVal x As Integer, ByVal y As Integer)
        Dim m As FreeImageAPI.RGBQUAD, fi, fio As FreeImageAPI.FIBITMAP
        m.rgbRed = 255 : m.rgbBlue = 0 : m.rgbGreen = 0
        fi = Image_copy(fidib, x - 7, y - 7, x + 7, y + 7)
        If Not fi.IsNull Then
            fio = rescale24(fi, 39, 39, True)
            For ix = 0 To 39
                FreeImage.SetPixelColor(fio, ix, 19, m)
                FreeImage.SetPixelColor(fio, 19, ix, m)
            Next
            If (aware Or win81) And Not dpioverride Then
                FreeImage.SetDotsPerMeterX(fio, 3780)
            Else
                FreeImage.SetDotsPerMeterX(fio, dpm)
            End If
            If (aware Or win81) And Not dpioverride Then
                FreeImage.SetDotsPerMeterY(fio, 3780)
            Else
                FreeImage.SetDotsPerMeterY(fio, dpm)
            End If
            ' While a Shift-marked point is pending, the magnifier keeps showing the marked spot.
            If Not pmarked Then
                If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
                PictureBox2.Image = FreeImage.GetBitmap(fio)
            End If
            FreeImage.Unload(fio)
            FreeImage.Unload(fi)
        End If
    End Sub

    Private Sub DrawForm(ByVal gr As Graphics)
        If Not m_BufferBitmap Is Nothing Then
            gr.DrawImage(m_BufferBitmap, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' The new Bitmap is swapped in before the old one is disposed, so Paint never meets a disposed
    ''' buffer. If the copy throws, fromsnap is cleared and the next load_picture rebuilds the view.
    ''' </summary>
    Private Sub SaveSnapshot()
        Try
            Dim old As Bitmap = m_BufferBitmap
            m_BufferBitmap = FreeImage.GetBitmap(dib)
            If old IsNot Nothing Then old.Dispose()
        Catch
            fromsnap = False
        End Try
    End Sub

    Private Sub cmdfull_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdfull.Click
        ' Going from 2 to 1 keeps the centre: at 2 it is srcx + picw/4, and at 1 it is srcx' +
        ' picw/2. With picw 800 and srcx 1000, srcx becomes 800 and the centre stays at 1200.
        If jscale = 2 Then
            srcx = srcx - picw / 4
            srcy = srcy - pich / 4
            jscale = 1
            val_xy()
        End If
        jscale = 1
        reset_picture()
    End Sub

    Private Sub cmdfit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdfit.Click
        ' Passes savejscale as a fixed scale, so dozoom returns to fit while keeping the point
        ' under the cursor in place.
        dozoom(-1, m_X1, m_Y1, savejscale)
    End Sub

    Private Sub cmd200_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd200.Click
        dozoom(1, m_X1, m_Y1, 2)
    End Sub

    Private Sub HScrollBar1_Scroll1(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles HScrollBar1.Scroll
        ' Maps the 0..1000 value onto the scrollable range, iwide minus the visible width. A user
        ' can move the bar only up to Maximum - LargeChange + 1, hence the divisor; the clamp
        ' catches the last step's overshoot. For iwide 4000, picw 1000 and jscale / dscale 0.5,
        ' the visible width is 2000, so with LargeChange 10 a value of 495 gives 495 * 2000 / 990
        ' = srcx 1000.
        Dim mx As Integer = HScrollBar1.Value * (iwide - picw / (jscale / dscale)) / (1000 - HScrollBar1.LargeChange)
        If mx + picw / (jscale / dscale) > iwide Then
            mx = iwide - picw / (jscale / dscale)
        End If
        If mx <> srcx Then
            srcx = mx
            LoseSavedDib()
            load_picture()
        End If
    End Sub

    Private Sub VScrollBar1_Scroll1(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles VScrollBar1.Scroll
        ' Same mapping as the horizontal bar, using ihigh and pich.
        Dim vy As Integer = VScrollBar1.Value * (ihigh - pich / (jscale / dscale)) / (1000 - VScrollBar1.LargeChange)
        If vy + pich / (jscale / dscale) > ihigh Then
            vy = ihigh - pich / (jscale / dscale)
        End If
        If vy <> srcy Then
            srcy = vy
            LoseSavedDib()
            load_picture()
        End If
    End Sub

    ''' <summary>
    ''' Shows the lat/lon of a source pixel in TextBox1, suffixed M or SM for grid values -3 and -8,
    ''' and BiLin when the bilinear terms tfxy or tfyx are set; TextBox2 finally holds form_grid's
    ''' text.
    ''' </summary>
    Private Sub calccoords(ByVal x As Integer, ByVal y As Integer)
        Dim lat, lon As Double
        ' Set for the whole call, because Refresh can raise mouse events that would otherwise
        ' re-enter through MouseMove.
        cbusy = True
        xy2ll(x, y, lat, lon, p2p)
        lon = unaleut(lon)
        TextBox1.Text = form_coordinates(lat, lon, degf)
        If p2p.grid = -3 Then TextBox1.Text = TextBox1.Text & " M"
        If p2p.grid = -8 Then TextBox1.Text = TextBox1.Text & " SM"
        If p2p.tfxy <> 0 OrElse p2p.tfyx <> 0 Then
            bilinear(x, y, lat, lon)
            TextBox2.Text = form_coordinates(lat, lon, degf)
            TextBox1.Text = TextBox1.Text & " BiLin"
        End If
        TextBox2.Text = form_grid(lat, lon)
        Refresh()
        cbusy = False
    End Sub

    Private Sub PictureBox1_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles PictureBox1.DoubleClick
        ' During polygon entry (cropstate 2), a double-click closes the polygon.
        If (form2mode = 5 Or form2mode = 6) And cropstate = 2 Then 'set square
            end_poly()
            LoseSavedDib()
            load_picture()
        End If
    End Sub

    Private Sub end_poly()
        ' Overwrites the last vertex with the first, so drawcrop's consecutive segments end where
        ' they began; cropstate 3 stops MouseUp from adding vertices.
        cvertx(ncvert) = cvertx(1) : cverty(ncvert) = cverty(1)
        cropstate = 3
        cmd200.Enabled = True
    End Sub

    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PictureBox1.MouseDown
        Dim rf, ax, ay, mi As Single, e2 As Integer
        If debug Then ldisptt(e.X & " mousedown " & e.Y)
        m_X2 = e.X
        If e.Location.X <> e.X Then MsgBox(e.X & " " & e.Location.X)
        m_Y2 = e.Y
        m_X2s = m_X2 : m_Y2s = m_Y2
        ssrcx = srcx : ssrcy = srcy
        If e.Button = MouseButtons.Left Then m_button = 1
        If e.Button = MouseButtons.Right Then m_button = 2
        If e.Button = MouseButtons.Middle Then m_button = 4
        ax = e.X : ay = e.Y
        ' Screen to source: divide by jscale / dscale and add the origin. At 0.5, a press at x 100
        ' with srcx 2000 lands on source x 2200.
        ay = ay / (jscale / dscale) + srcy : ax = ax / (jscale / dscale) + srcx
        pixx = ax : pixy = ay
        tsd = 0
        mgw = 0
        ' Ctrl+click in mode 1 with a tile URL set stores the click's lat/lon in minlata and
        ' minlona, switches to mapsource 0 with preftzl = s_z, sets form2exit to 1 and closes.
        ' When no track exists, Form33 runs first and can cancel.
        If My.Computer.Keyboard.CtrlKeyDown And form2mode = 1 And prefturl <> "" Then
            If tln = 0 Then
                Form33.ShowDialog()
                If Not form33OK Then Exit Sub
            End If
            xy2ll(ax, ay, minlata, minlona, p2p)
            aleut = True
            minlona = unaleut(minlona)
            aleut = False
            mapsource = 0
            preftzl = s_z
            form2exit = 1
            Me.Close()
        End If
        ' With overlays present and no track being drawn, a press only picks the first overlay
        ' containing it, or clears the pick, and then exits; MouseMove drags the picked overlay.
        If nov <> 0 AndAlso tsnew = 0 Then
            ovsel = 0
            For i = 1 To nov
                If pixx > ovx(i) AndAlso pixx < ovx(i) + ovw(i) AndAlso pixy > ovy(i) AndAlso pixy < ovy(i) + ovh(i) Then
                    ovsel = i
                    Exit For
                End If
            Next
            LoseSavedDib()
            load_picture()
            Exit Sub
        End If
        ' The scan runs from the last waypoint down, so among those within 10/jscale source
        ' pixels, the lowest index wins.
        For i = ngw To 1 Step -1
            If Math.Abs(pixx - (gwx(i) + gwxoff(i))) < 10 / jscale And Math.Abs(pixy - (gwy(i) + gwyoff(i))) < 10 / jscale Then mgw = i
        Next
        ' Otherwise the nearest point of any editable track is found by walking each list; it is
        ' picked only within 20 source pixels, and the track length is then shown.
        If mgw = 0 Then
            mi = 9999999
            For i = 1 To tln
                If tledit(i) Then
                    e2 = tlpoint(i)
                    Do
                        rf = Math.Sqrt((tsx(e2) - pixx) ^ 2 + (tsy(e2) - pixy) ^ 2)
                        If rf < mi Then
                            mi = rf
                            tsd = e2
                            tld = i
                        End If
                        e2 = tspoint(e2)
                    Loop While e2 <> 0
                End If
            Next
            If mi > 20 Then
                tsd = 0
            Else
                Label2.Text = "Track length " & Format(tslen(tld) / 1000, "####0.00") & " km"
                load_picture()
            End If
        End If
        If mgw <> 0 Then
            If Not vcdib.IsNull Then FreeImage.Unload(vcdib)
            vcdib.SetNull()
        End If
    End Sub

    Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PictureBox1.MouseMove
        Dim i, x, y As Integer
        ' Moves of under 2 pixels (x plus y change) are ignored, as is any move during calccoords.
        If Not cbusy AndAlso Math.Abs(e.X - m_X1) + Math.Abs(e.Y - m_Y1) >= 2 Then
            x = e.X
            y = e.Y
            m_X1 = e.X
            m_Y1 = e.Y
            y = y / (jscale / dscale) + srcy
            x = x / (jscale / dscale) + srcx
            ni = 0
            ' ni becomes the last calibration point within 10/jscale source pixels, which drives
            ' the tooltip.
            For i = 1 To jpts
                If Math.Abs(x - pix(i)) < 10 / jscale And Math.Abs(y - piy(i)) < 10 / jscale Then ni = i
            Next
            If ni <> 0 Then
                ToolTip3.Active = True
                ToolTip3.SetToolTip(Me.PictureBox1, "Calibration point " & ni)
            Else
                ToolTip3.Active = False
            End If
            ' While a button is held, the change since the last step, in source pixels, is applied
            ' in this priority order. The selected overlay moves with the left button. A picked
            ' waypoint moves next: Shift moves the point itself and recomputes its lat/lon,
            ' otherwise only its label offset moves. Then a picked track point moves, with its
            ' lat/lon recomputed and its track marked modified. Failing all of these, the view
            ' pans opposite to the mouse.
            If m_button > 0 Then
                If m_X1 <> m_X2 Or m_Y1 <> m_Y2 Then
                    If nov > 0 AndAlso ovsel <> 0 Then
                        If m_button = 1 Then
                            ovx(ovsel) = ovx(ovsel) + (m_X1 - m_X2) / (jscale / dscale)
                            ovy(ovsel) = ovy(ovsel) + (m_Y1 - m_Y2) / (jscale / dscale)
                            ovalt = True
                        End If
                    Else
                        If mgw > 0 Then
                            If m_button = 1 Then
                                If My.Computer.Keyboard.ShiftKeyDown Then
                                    gwx(mgw) = gwx(mgw) + (m_X1 - m_X2) / (jscale / dscale)
                                    gwy(mgw) = gwy(mgw) + (m_Y1 - m_Y2) / (jscale / dscale)
                                    xy2ll(gwx(mgw), gwy(mgw), gwlat(mgw), gwlon(mgw), p2p)
                                Else
                                    gwxoff(mgw) = gwxoff(mgw) + (m_X1 - m_X2) / (jscale / dscale)
                                    gwyoff(mgw) = gwyoff(mgw) + (m_Y1 - m_Y2) / (jscale / dscale)
                                End If
                            End If
                        Else
                            If tsd > 0 Then
                                tlmod(tld) = True
                                tsx(tsd) = tsx(tsd) + (m_X1 - m_X2) / (jscale / dscale)
                                tsy(tsd) = tsy(tsd) + (m_Y1 - m_Y2) / (jscale / dscale)
                                xy2ll(tsx(tsd), tsy(tsd), tslat(tsd), tslon(tsd), p2p)
                                Label2.Text = "Track length " & Format(tslen(tld) / 1000, "####0.00") & " km"
                            Else
                                srcx = srcx - (m_X1 - m_X2) / (jscale / dscale)
                                srcy = srcy - (m_Y1 - m_Y2) / (jscale / dscale)
                            End If
                        End If
                    End If
                    ' For tile maps, a negative origin wraps by the world width at zoom s_z, which
                    ' is 2^s_z tiles of 256 pixels: at zoom 3, -100 becomes 1948. Single images
                    ' clamp to 0.
                    If srcx < 0 Then
                        If mapsource = 1 Then
                            srcx = srcx + 2 ^ s_z * 256
                        Else
                            srcx = 0
                        End If
                    End If
                    ' Clamps the right and bottom edges, then moves the scroll bars to the
                    ' matching fraction of 1000.
                    If srcx + picw / (jscale / dscale) > iwide Then srcx = iwide - picw / (jscale / dscale)
                    If HScrollBar1.Enabled Then HScrollBar1.Value = min(1000, 1000 * srcx / (iwide - (picw / (jscale / dscale))))
                    If srcy < 0 Then srcy = 0
                    If srcy + pich / (jscale / dscale) > ihigh Then srcy = ihigh - pich / (jscale / dscale)
                    If VScrollBar1.Enabled Then VScrollBar1.Value = min(1000, 1000 * srcy / (ihigh - (pich / (jscale / dscale))))
                    ' The position is recorded so the next step applies only the new change;
                    ' LoseSavedDib is needed because burned-in content has moved.
                    m_X2 = m_X1 : m_Y2 = m_Y1
                    LoseSavedDib()
                End If
            Else
                ' With no button held, a picked track point is dropped once the cursor is more
                ' than 20 source pixels from it (400 is 20 squared).
                If tsd > 0 AndAlso ((tsx(tsd) - x) ^ 2 + (tsy(tsd) - y) ^ 2) > 400 Then tsd = 0
                If debug Then ldisptt(form2mode & " mousemove " & x & " " & y)
                ' Coordinates are shown only where a calibration exists; other cases show raw
                ' pixels.
                If form2mode = 1 Or (form2mode = 2 And jpts >= 3) Or form2mode = 4 Or form2mode = 5 Or form2mode = 8 Then
                    calccoords(x, y)
                Else
                    TextBox1.Text = "Pixels " & x & " xy " & y
                End If
                If debug Then ldisptt(TextBox1.Text)
            End If
            ' The magnifier is updated in the point-entry modes 2, 3 and 9.
            If form2mode = 2 Or form2mode = 3 Or form2mode = 9 Then
                load_picture2(x, y)
            End If
            pixx = x
            pixy = y
            ' Each accepted move redraws; unless LoseSavedDib ran, this only repaints the snapshot
            ' and the cursor marks.
            load_picture()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the view inside the image. The lower bounds are applied last, so when the image is
    ''' smaller than the box the origin ends at 0.
    ''' </summary>
    Private Sub val_xy()
        If srcx + picw / (jscale / dscale) > iwide Then srcx = iwide - picw / (jscale / dscale)
        If srcx < 0 Then srcx = 0
        If srcy + pich / (jscale / dscale) > ihigh Then srcy = ihigh - pich / (jscale / dscale)
        If srcy < 0 Then srcy = 0
    End Sub

    ''' <summary>
    ''' Clearing this is the only way to make load_picture rebuild; do it before load_picture
    ''' whenever anything burned into the view changes.
    ''' </summary>
    Private Sub LoseSavedDib()
        fromsnap = False
    End Sub

    Private Sub picturebox1_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles PictureBox1.Paint
        DrawForm(e.Graphics)
    End Sub

    Private Sub docrosshairs(ByVal dcdib As FreeImageAPI.FIBITMAP)
        For i = 1 To jpts
            ' Marks are burned into the bitmap, so positions scale by jscale alone, not jscale /
            ' dscale.
            crosshairs(dcdib, FreeImage.GetHeight(dcdib), (pix(i) - srcx) * jscale, (piy(i) - srcy) * jscale)
        Next
    End Sub

    ''' <summary>
    ''' Handles clicks, which are releases at the press position. What a click does depends on
    ''' form2mode and the button: it can act on the thumbnail, add calibration, target or plotting
    ''' points, set crop corners or polygon vertices, append track points, edit points, open the
    ''' context menu, or add a point with Alt or the middle button.
    ''' </summary>
    Private Sub Picturebox1_MouseUp(ByVal eventSender As Object, ByVal e As MouseEventArgs) Handles PictureBox1.MouseUp
        Dim i As Integer, ondb As Double, one As Double
        Dim mbutton As Integer
        If e.Button = MouseButtons.Left Then mbutton = 1
        If e.Button = MouseButtons.Right Then mbutton = 2
        If e.Button = MouseButtons.Middle Then mbutton = 4
        If debug Then ldisptt(e.X & " mouseup " & e.Y)
        Dim ex, ey As Single
        ex = e.X : ey = e.Y
        If debug Then ldisptt(form2mode & " mouseup " & ex & " " & ey & " " & mbutton)
        m_button = 0
        ey = ey / (jscale / dscale) + srcy : ex = ex / (jscale / dscale) + srcx
        ' While an overlay is selected, a release only clears the selection if it falls outside
        ' the overlay, then redraws; nothing else runs, so dragging an overlay never adds points.
        If ovsel <> 0 Then
            If ex <= ovx(ovsel) OrElse ex >= ovx(ovsel) + ovw(ovsel) OrElse ey <= ovy(ovsel) OrElse ey >= ovy(ovsel) + ovh(ovsel) Then
                ovsel = 0
            End If
            load_picture()
            Exit Sub
        End If
        ' Only a release at exactly the press position counts as a click; any drag ends here.
        If e.X <> m_X2s Or e.Y <> m_Y2s Then
            Exit Sub
        End If
        pixx = ex : pixy = ey
        If Not pdib.IsNull Then
            ' The 32-pixel boxes at 10 and 214 along the thumbnail's top match where showthumb
            ' pastes the minus and plus icons; they step thz within 8 to 19.
            If e.X >= thx + 10 And e.X <= thx + 42 And e.Y >= thy + 10 And e.Y <= thy + 42 Then 'minus
                If thz > 8 Then thz = thz - 1
                showthumb()
                LoseSavedDib()
                load_picture()
                Exit Sub
            ElseIf e.X >= thx + 214 And e.X <= thx + 246 And e.Y >= thy + 10 And e.Y <= thy + 42 Then 'plus
                If thz < 19 Then thz = thz + 1
                showthumb()
                LoseSavedDib()
                load_picture()
                Exit Sub
            ElseIf e.X >= thx And e.X <= thx + 255 And e.Y >= thy And e.Y <= thy + 256 Then 'central
                ' A click elsewhere on the thumbnail mirrors it within a square of up to 768
                ' pixels. With a large image and box, thx 0 becomes 768 - 265 - 0 = 503, and a
                ' second click gives 768 - 265 - 503 = 0.
                thx = min(iwide * jscale, min(picw, 768)) - 265 - thx
                thy = min(ihigh * jscale, min(pich, 768)) - 265 - thy
                If thx < 0 Then thx = 0
                If thy < 0 Then thy = 0
                showthumb()
                LoseSavedDib()
                load_picture()
                Exit Sub
            End If
        End If
        ' Any other click removes the thumbnail.
        If Not pdib.IsNull Then
            FreeImage.Unload(pdib)
            pdib.SetNull()
        End If
        ' Shift holds the point for PictureBox2 to confirm; otherwise the point is added, up to
        ' 30. From the third point on, the calibration is computed, and form2mode is 1 during that
        ' Refresh before returning to 2.
        If form2mode = 2 And mbutton = 1 Then 'more calibration points
            If My.Computer.Keyboard.ShiftKeyDown Then
                pmarked = True
                mpix = pixx : mpiy = pixy
            Else
                If jpts = 30 Then
                    lmsgbox("Limit is 30 points")
                Else
                    addpoint(pixx, pixy)
                    If jpts < 2 Then Button4.Visible = False
                    If jpts >= 3 Then
                        Form1.calccal(False)
                        form2mode = 1
                        thz = calc_zoom(Math.Cos(Math.Abs(lat(1)) * kdeg2rad))
                        Refresh()
                        form2mode = 2
                        Button4.Visible = True
                        Button4.Text = "Click to finish"
                    End If
                    LoseSavedDib()
                    load_picture()
                End If
            End If
        End If
        ' Each click pairs the next expected clat/clon with the clicked pixel; at cj points the
        ' window closes, otherwise the thumbnail for the next point appears.
        If form2mode = 3 And mbutton = 1 Then 'more target points
            jpts = jpts + 1
            pix(jpts) = pixx : piy(jpts) = pixy
            lat(jpts) = clat(jpts)
            lon(jpts) = clon(jpts)
            If jpts = cj Then
                Close()
            Else
                showthumb()
            End If
            LoseSavedDib()
            load_picture()
        End If
        ' The lat/lon come from Form13, and a cancelled dialog adds nothing; finishing is offered
        ' from 3 points.
        If form2mode = 9 And mbutton = 1 Then 'more plotting points
            Form13.ShowDialog()
            If Not form13ok Then Exit Sub
            jpts = jpts + 1
            pix(jpts) = pixx : piy(jpts) = pixy
            lat(jpts) = form13lat
            lon(jpts) = form13lon
            If jpts >= 3 Then
                Button4.Visible = True
                Button4.Text = "Click to finish"
            End If
            LoseSavedDib()
            load_picture()
        End If
        If form2mode = 4 Or ((form2mode = 5 Or form2mode = 6) And cropstate < 2) Then 'setting crop
            ' A left click moves the top-left corner and a right click moves the bottom-right one,
            ' each only if the rectangle stays non-empty; the right corner must also lie inside
            ' the image.
            If mbutton = 1 AndAlso pixx < crx2 And pixy < cry2 Then
                crx1 = pixx : cry1 = pixy
                Label2.Text = crx1 & "," & cry1 & " crop points " & crx2 & "," & cry2 & " crop size " & crx2 - crx1 & "," & cry2 - cry1
            End If
            If mbutton = 2 AndAlso pixx > crx1 And pixy > cry1 And pixx < iwide And pixy < ihigh Then
                crx2 = pixx : cry2 = pixy
                Label2.Text = crx1 & "," & cry1 & " crop points " & crx2 & "," & cry2 & " crop size " & crx2 - crx1 & "," & cry2 - cry1
            End If
            LoseSavedDib()
            load_picture()
        End If
        If (form2mode = 5 Or form2mode = 6) And cropstate = 2 Then 'crop, collar area
            ' Each left click adds a vertex; the 37th vertex closes the polygon automatically.
            If mbutton = 1 Then 'add to crop polygon
                ncvert = ncvert + 1
                cvertx(ncvert) = ex : cverty(ncvert) = ey
                If ncvert = 37 Then
                    end_poly()
                End If
            End If
            LoseSavedDib()
            load_picture()
        End If
        If form2mode = 7 Then
            ' The first point becomes the head of the newest track and is flagged tsnewt, so
            ' dotracks starts a segment there; later points are linked after tsp. Each point gets
            ' lat/lon from the current calibration and no time (tssecs -1).
            If mbutton = 1 Then 'add to track
                tsnew = tsadd()
                If tlpoint(tln) = 0 Then
                    tlmod(tln) = True
                    tlpoint(tln) = tsnew
                    tsnewt(tsnew) = True
                Else
                    tspoint(tsp) = tsnew
                    tsnewt(tsnew) = False
                End If
                tsp = tsnew
                tspoint(tsp) = 0
                tsx(tsp) = ex : tsy(tsp) = ey
                xy2ll(ex, ey, tslat(tsp), tslon(tsp), p2p)
                tstime(tsp) = "" : tssecs(tsp) = -1
                Label2.Text = "Track length " & Format(tslen(tln) / 1000, "####0.00") & " km"
            End If
            LoseSavedDib()
            load_picture()
        End If
        If mbutton = 2 Then 'more edit coordinates
            ni = 0
            For i = 1 To jpts
                If Math.Abs(pixx - pix(i)) < 10 / jscale And Math.Abs(pixy - piy(i)) < 10 / jscale Then ni = i
            Next
            ' Right-clicking near a calibration point in modes 1 or 2 opens Form7 for it, and
            ' recalibrates if it was nudged and 3 points exist.
            If form2mode <= 2 And ni <> 0 Then
                Form7.ShowDialog()
                If nudged And jpts >= 3 Then Form1.calccal(False)
                If jpts >= 2 Then TextBox1.Text = "Click here to finish"
                LoseSavedDib()
                load_picture()
            End If
            If form2mode = 1 And (mgw <> 0 Or tsd <> 0) Then
                waypoint_context()
            End If
            ' On empty map, a right click shows a thumbnail there; showthumb reads the position
            ' from slot jpts + 1.
            If (form2mode = 1 Or (form2mode = 2 And jpts >= 3)) And ni = 0 And mgw = 0 And tsd = 0 And prefthumb Then
                xy2ll(pixx, pixy, clat(jpts + 1), clon(jpts + 1), p2p)
                showthumb()
                LoseSavedDib()
                load_picture()
            End If
        End If
        ' A middle click in mode 1, or Alt+left click in any mode but 2 (where the calibration
        ' points above take every left click), adds a point. Without Shift it
        ' goes through addpoint. When caltype is 0, Form3 is shown first and repeated through
        ' Form12 while caltype is 4 and form12OK is false. With Shift, the position from the
        ' current calibration is stored and opened in Form7.
        If (form2mode = 1 AndAlso mbutton = 4) Or mbutton = 1 And My.Computer.Keyboard.AltKeyDown And form2mode <> 2 Then 'more waypoint
            If Not My.Computer.Keyboard.ShiftKeyDown Then
                If caltype = 0 Then
                    form3mode = 1
                    Do
                        Form3.ShowDialog()
                        If caltype = 4 Then
                            Form12.ShowDialog()
                        Else
                            Exit Do
                        End If
                    Loop While Not form12OK
                End If
                addpoint(pixx, pixy)
            Else
                jpts = jpts + 1
                xy2ll(ex, ey, ondb, one, p2p)
                plat(jpts) = ondb
                plon(jpts) = one
                xy2g(ex, ey, plat(jpts), plon(jpts), p2p)
                lat(jpts) = ondb
                lon(jpts) = one
                pix(jpts) = ex
                piy(jpts) = ey
                ni = jpts
                Form7.ShowDialog()
                If nudged And jpts >= 3 Then Form1.calccal(False)
                If jpts >= 2 Then TextBox1.Text = "Click here to finish"
            End If
            ' nudged is forced True, so the calibration is recomputed after either path.
            nudged = True : If nudged Then Form1.calccal(False)
            LoseSavedDib()
            load_picture()
        End If
        m_button = 0
    End Sub

    ''' <summary>
    ''' Loads the icon for a slot from prefpoi with 99 replaced by the slot number, so slot 5 reads
    ''' the path with 5 in place of 99; a 32-bit copy is kept in gwdib.
    ''' </summary>
    Private Sub load_icon(ByVal ngw As Integer)
        Dim fi As FreeImageAPI.FIBITMAP
        fi = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Replace(prefpoi, "99", ngw), FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        If fi.IsNull Then
            lmsgbox("Unable to load " & Replace(prefpoi, "99", ngw))
            Exit Sub
        End If
        gwdib(ngw) = FreeImage.ConvertTo32Bits(fi)
        If gwdib(ngw).IsNull Then
            lmsgbox("Unable to convert " & Replace(prefpoi, "99", ngw))
            Exit Sub
        End If
        FreeImage.Unload(fi)
    End Sub

    ''' <summary>
    ''' Draws the crop rectangle as a two-pixel-thick outline in bitmap coordinates; rows are
    ''' flipped with ch - cy because FreeImage counts rows from the bottom.
    ''' </summary>
    Private Sub dosquare(ByVal sqdib As FreeImageAPI.FIBITMAP)
        Dim x, y, ch, cw As Integer, cx1, cx2, cy1, cy2 As Integer, rr As Boolean, c1 As FreeImageAPI.RGBQUAD
        Dim cx, cy As Long
        c1.rgbBlue = 0 : c1.rgbGreen = 160 : c1.rgbRed = 255 : c1.rgbReserved = 255
        ch = FreeImage.GetHeight(sqdib) : cw = FreeImage.GetWidth(sqdib)
        cx1 = ((crx1 - srcx) * jscale) : cy1 = ((cry1 - srcy) * jscale)
        cx2 = ((crx2 - srcx) * jscale) : cy2 = ((cry2 - srcy) * jscale)
        For cx = cx1 To cx2
            For cy = cy1 To cy1 + 1
                If cx >= 0 And cx <= cw And cy >= 0 And cy <= ch Then
                    rr = FreeImage.SetPixelColor(sqdib, cx, ch - cy, c1)
                    cx = cx
                End If
            Next
        Next
        For cx = cx1 To cx2
            For cy = cy2 - 1 To cy2
                If cx >= 0 And cx <= cw And cy >= 0 And cy <= ch Then
                    rr = FreeImage.SetPixelColor(sqdib, cx, ch - cy, c1)
                    cx = cx
                End If
            Next
        Next
        For cx = cx1 To cx1 + 1
            For cy = cy1 To cy2
                If cx >= 0 And cx <= cw And cy >= 0 And cy <= ch Then
                    rr = FreeImage.SetPixelColor(sqdib, cx, ch - cy, c1)
                    cx = cx
                End If
            Next
        Next
        For cx = cx2 - 1 To cx2
            For cy = cy1 To cy2
                If cx >= 0 And cx <= cw And cy >= 0 And cy <= ch Then
                    rr = FreeImage.SetPixelColor(sqdib, cx, ch - cy, c1)
                    cx = cx
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Recomputes each waypoint's pixel position from its lat/lon, joins consecutive waypoints with
    ''' orange lines, draws a leader line to any offset icon, and places each icon at its offset.
    ''' The length label sums UTM distances between consecutive waypoints and divides by 1000.
    ''' </summary>
    Private Sub doicons(ByVal dib As FreeImageAPI.FIBITMAP)
        Dim i, ch As Integer, ks, kf, kl As Single
        Dim savcol As FreeImageAPI.RGBQUAD
        ch = FreeImage.GetHeight(dib)
        ' tthresh is held at 0 while drawing and restored at the end.
        utthresh = tthresh
        tthresh = 0
        tz = 999
        tkl = 0
        For i = 1 To ngw
            ll2xy(gwlat(i), gwlon(i), ks, kf, p2p)
            gwx(i) = ks
            gwy(i) = kf
        Next
        For i = 1 To ngw
            dash = 16
            ' Unless ticon is set, the line colour is read from the icon pixel at half its width
            ' and row 2; orange is swapped in only for the joining line.
            If Not ticon Then pixel_colour(gwdib(i), FreeImage.GetWidth(gwdib(i)) / 2, 2, tcolour)
            savcol = tcolour
            tcolour = orange
            If i < ngw Then
                drawline(dib, ch, (gwx(i) - srcx) * jscale, (gwy(i) - srcy) * jscale, (gwx(i + 1) - srcx) * jscale, (gwy(i + 1) - srcy) * jscale, 2, 0)
            End If
            tcolour = savcol
            If gwxoff(i) <> 0 Or gwyoff(i) <> 0 Then
                drawline(dib, ch, (gwx(i) - srcx) * jscale, (gwy(i) - srcy) * jscale, (gwx(i) + gwxoff(i) - srcx) * jscale, (gwy(i) + gwyoff(i) - srcy) * jscale, 2, 0)
            End If
            iconmark(dib, ch, (gwx(i) + gwxoff(i) - srcx) * jscale, (gwy(i) + gwyoff(i) - srcy) * jscale, gwdib(i), False)
            ll2utm(gwlat(i), gwlon(i), tz, gwn(i), gwe(i))
            If i > 1 Then tkl = tkl + Math.Sqrt((gwn(i) - gwn(i - 1)) ^ 2 + (gwe(i) - gwe(i - 1)) ^ 2)
        Next
        tthresh = utthresh
        Label2.Text = "Track length (km) = " & Format(tkl / 1000, "###.00")
    End Sub

    ''' <summary>
    ''' Copies each visible, undeleted overlay onto the view at scale 1, offset by the origin. A
    ''' pixel is skipped where its alpha is 1, or where its colour with alpha cleared equals
    ''' 16777215. The selected overlay is drawn entirely in oc. Rows are read from ovh - y and
    ''' written to ch - cx because FreeImage rows run bottom up.
    ''' </summary>
    Friend Sub dooverlays(ByVal dib As FreeImageAPI.FIBITMAP)
        Dim i, x, y, w, h, ch, cx, cw As Integer
        Dim xc As FreeImageAPI.RGBQUAD
        Dim oc As FreeImageAPI.RGBQUAD
        ch = FreeImage.GetHeight(dib) : cw = FreeImage.GetWidth(dib)
        oc.rgbRed = 255 : oc.rgbGreen = 128 : oc.rgbBlue = 0 : oc.rgbReserved = 255
        For i = 1 To nov
            ' ovh > 0 excludes deleted overlays; the next tests drop overlays lying wholly left of
            ' or above the view.
            If ovh(i) > 0 AndAlso ovx(i) - srcx + ovw(i) > 0 AndAlso ovy(i) - srcy + ovh(i) > 0 Then
                If ovy(i) - srcy - ovh(i) < ch AndAlso ovx(i) - srcx - ovw(i) < cw Then
                    For x = 0 To ovw(i) - 1
                        For y = 0 To ovh(i) - 1
                            cx = ovy(i) - srcy + y
                            If FreeImage.GetPixelColor(ovdibs(i), x, ovh(i) - y, xc) AndAlso cx >= 0 AndAlso cx < ch AndAlso xc.rgbReserved <> 1 Then
                                xc.rgbReserved = 0
                                Dim j As Integer = CInt(xc)
                                xc.rgbReserved = 255
                                If j <> 16777215 Then
                                    If i = ovsel Then xc = oc
                                    If ovx(i) - srcx + x >= 0 And ovx(i) - srcx + x < cw Then
                                        FreeImage.SetPixelColor(dib, ovx(i) - srcx + x, ch - cx, xc)
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the overlays permanently into the full map at their source positions and sets
    ''' mapchanged. A palettised map is first replaced, through the ByRef dib, by a 24-bit copy so
    ''' true colours can be written, and the old bitmap is released. Pixels are skipped as in
    ''' dooverlays; overlays whose top-left is at 0 or outside the map are left out.
    ''' </summary>
    Friend Sub burnoverlays(ByRef dib As FreeImageAPI.FIBITMAP)
        Dim x, y, i, ch, cw As Integer, xc As FreeImageAPI.RGBQUAD, c2 As Boolean
        Dim udib, fi As FreeImageAPI.FIBITMAP
        If FreeImage.GetColorsUsed(dib) Then
            udib = FreeImage.ConvertTo24Bits(dib)
            If udib.IsNull Then
                lmsgbox("Unable to convert map to 24 bits")
                Exit Sub
            End If
            fi = dib
            freeimage_unload(fi)
            dib = udib
        End If
        ch = FreeImage.GetHeight(dib) : cw = FreeImage.GetWidth(dib)
        Form1.disptt("Merging overlays")
        For i = 1 To nov
            If ovh(i) > 0 AndAlso ovx(i) > 0 AndAlso ovy(i) > 0 AndAlso ovy(i) < ch AndAlso ovx(i) < cw Then
                For x = 0 To ovw(i)
                    For y = 0 To ovh(i)
                        Dim cx As Integer = ovy(i) + y
                        c2 = FreeImage.GetPixelColor(ovdibs(i), x, ovh(i) - y, xc)
                        If xc.rgbReserved <> 1 Then
                            If c2 AndAlso cx >= 0 AndAlso cx < ch Then
                                xc.rgbReserved = 0
                                Dim j As Integer = CInt(xc)
                                xc.rgbReserved = 255
                                If j <> 16777215 AndAlso cx >= 0 And cx < ch AndAlso xc.rgbReserved <> 0 AndAlso ovx(i) + x >= 0 And ovx(i) + x < cw Then
                                    c2 = FreeImage.SetPixelColor(dib, ovx(i) + x, ch - cx, xc)
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Next
        Form1.disptt("Merged overlays")
        mapchanged = True
    End Sub

    ''' <summary>
    ''' Walks each track's linked list from tlpoint(i) through tspoint until 0, with x and y holding
    ''' the previous point. A point flagged tsnewt only moves there, which starts a new segment, and
    ''' a zero-length step neither draws nor moves. A segment is drawn when either end's row lies
    ''' within the bitmap. The drawline width is 1 for tlwide 2, 4 for tlwide 4, and 2 otherwise.
    ''' </summary>
    Friend Sub dotracks(ByVal dib As FreeImageAPI.FIBITMAP)
        Dim ts, i, ch, kl, x, y, tp, ta, dp As Integer
        Dim ks, kf, tx2, ty2 As Single
        Dim tcol As FreeImageAPI.RGBQUAD
        ch = FreeImage.GetHeight(dib)
        utthresh = tthresh
        tthresh = 0
        tz = 999
        tkl = 0
        For i = 1 To tln
            tp = tlpoint(i)
            ta = 2
            If tlwide(i) = 2 Then ta = 1
            If tlwide(i) = 4 Then ta = 4
            dash = tldash(i)
            dp = 0
            If tp <> 0 Then
                Do
                    ts = tspoint(tp)
                    tcolour = tlcolour(i)
                    If Not tsnewt(tp) Then
                        kl = Math.Sqrt(((x - tsx(tp)) * jscale) ^ 2 + ((y - tsy(tp)) * jscale) ^ 2)
                        If kl <> 0 Then
                            ks = (x - srcx) * jscale : kf = (y - srcy) * jscale
                            tx2 = (tsx(tp) - srcx) * jscale : ty2 = (tsy(tp) - srcy) * jscale
                            If kf >= 0 And kf <= ch Or ty2 >= 0 And ty2 <= ch Then drawline(dib, ch, ks, kf, tx2, ty2, ta, dp)
                            x = tsx(tp) : y = tsy(tp)
                        End If
                    Else
                        x = tsx(tp) : y = tsy(tp)
                    End If
                    tp = ts
                Loop While tp <> 0
            End If
        Next
        tthresh = utthresh
    End Sub

    ''' <summary>
    ''' Same walk and drawing as dotracks, except that 21 is passed as the drawline width for every
    ''' track.
    ''' </summary>
    Friend Sub doptracks(ByVal dib As FreeImageAPI.FIBITMAP)
        Dim ts, i, ch, kl, x, y, tp, ta, dp As Integer
        Dim ks, kf, tx2, ty2 As Single
        Dim tcol As FreeImageAPI.RGBQUAD
        ch = FreeImage.GetHeight(dib)
        utthresh = tthresh
        tthresh = 0
        tz = 999
        tkl = 0
        For i = 1 To tln
            tp = tlpoint(i)
            ta = 2
            If tlwide(i) = 2 Then ta = 1
            If tlwide(i) = 4 Then ta = 4
            ta = 21
            dash = tldash(i)
            dp = 0
            If tp <> 0 Then
                Do
                    ts = tspoint(tp)
                    tcolour = tlcolour(i)
                    If Not tsnewt(tp) Then
                        kl = Math.Sqrt(((x - tsx(tp)) * jscale) ^ 2 + ((y - tsy(tp)) * jscale) ^ 2)
                        If kl <> 0 Then
                            ks = (x - srcx) * jscale : kf = (y - srcy) * jscale
                            tx2 = (tsx(tp) - srcx) * jscale : ty2 = (tsy(tp) - srcy) * jscale
                            If kf >= 0 And kf <= ch Or ty2 >= 0 And ty2 <= ch Then drawline(dib, ch, ks, kf, tx2, ty2, ta, dp)
                            x = tsx(tp) : y = tsy(tp)
                        End If
                    Else
                        x = tsx(tp) : y = tsy(tp)
                    End If
                    tp = ts
                Loop While tp <> 0
            End If
        Next
        tthresh = utthresh
    End Sub

    ''' <summary>
    ''' Draws a thick line by stepping along its length a one pixel at a time and offsetting each
    ''' step perpendicular by 0..linewidth. From (0,0) to (30,40), a = 50; step 10 lands at (6,8),
    ''' and each unit of width moves it by (-0.8, 0.6). Rows are flipped with h - j.
    ''' </summary>
    Private Sub drawcrop(ByVal chdib As FreeImageAPI.FIBITMAP, ByVal chx As Integer, ByVal chy As Integer, ByVal chxx As Long, ByVal chyy As Long, ByVal linewidth As Integer)
        Dim xi, yi, a, i, w, h, j As Integer, cx1, cx2, cy1, cy2 As Integer
        cx1 = (chx - srcx) * jscale : cx2 = (chxx - srcx) * jscale : cy1 = (chy - srcy) * jscale : cy2 = (chyy - srcy) * jscale
        h = FreeImage.GetHeight(chdib) : w = FreeImage.GetWidth(chdib)
        a = Math.Sqrt((cx2 - cx1) ^ 2 + (cy2 - cy1) ^ 2)
        If a <> 0 Then
            For xi = 0 To a
                For yi = 0 To linewidth
                    i = cx1 + (cx2 - cx1) * xi / a - (cy2 - cy1) * yi / a
                    j = cy1 + (cy2 - cy1) * xi / a + (cx2 - cx1) * yi / a
                    If i >= 0 And i <= w And j >= 0 And j <= h Then
                        If FreeImage.SetPixelColor(chdib, i, h - j, orange) Then xi = xi
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a 256-pixel thumbnail around clat/clon(jpts + 1) at zoom thz into pdib, from OSM
    ''' tiles when mapsupp is "x" or otherwise from one of two static-map services with the API key.
    ''' It then pastes the zoom icons at (10,10) and (214,10) and a centre crosshair. Any exception
    ''' leaves pdib null, so no thumbnail shows.
    ''' </summary>
    Private Sub showthumb()
        Dim client As WebClient = New WebClient()
        clon(jpts + 1) = unaleut(clon(jpts + 1))
        If CStr(mapsupp) = "x" Then
            pdib = osmthumb(clat(jpts + 1), clon(jpts + 1))
            FreeImage.Paste(pdib, zm, 10, 10, 256)
            FreeImage.Paste(pdib, zp, 214, 10, 256)
            crosshairs(pdib, 256, 128, 128)
            Exit Sub
        End If
        Try
            Dim c As String, raw As Byte()
            If mapsupp = "t" Then
                c = "http://api.tomtom.com/map/1/staticimage?key=" & googleapikey & "&zoom=" & thz & "&center=" & lformat(clon(jpts + 1), "###0.000000") & "," & lformat(clat(jpts + 1), "###0.000000") & "&format=png&layer=basic&style=main&width=256&height=256&view=Unified"
            Else
                c = "https://maps.googleapis.com/maps/api/staticmap?center=" & lformat(clat(jpts + 1), "###0.000000") & "," & lformat(clon(jpts + 1), "###0.000000") & "&zoom=" & thz & "&size=256x256&maptype=hybrid&key=" & googleapikey
                If prefgoogleroad Then c = Replace(c, "hybrid", "roadmap")
            End If
            ' The debug log masks the API key.
            If debug Then ldisptt(Replace(c, googleapikey, "***"))
            raw = client.DownloadData(c)
            ' The download goes to a temp file named by logno and is read back with FreeImage,
            ' then converted to 24 bits before the icons are pasted.
            File.WriteAllBytes(Path.GetTempPath & "\thumb" & logno & ".png", raw)
            If Not pdib.IsNull Then FreeImage.Unload(pdib)
            Dim p8dib As FreeImageAPI.FIBITMAP = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, Path.GetTempPath & "\thumb" & logno & ".png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If p8dib.IsNull Then lmsgbox("p8dib is null")
            pdib = FreeImage.ConvertTo24Bits(p8dib)
            If pdib.IsNull Then lmsgbox("pdib is null")
            FreeImage.Paste(pdib, zm, 10, 10, 256)
            FreeImage.Paste(pdib, zp, 214, 10, 256)
            crosshairs(pdib, 256, 128, 128)
            FreeImage.Unload(p8dib)
        Catch
            pdib.SetNull()
        End Try

    End Sub

    ''' <summary>
    ''' ll2xyz gives fractional tile coordinates; subtracting 0.5 picks the 2x2 block that holds a
    ''' 256-pixel window centred on the point. For txx 10.3, it becomes 9.8, so tiles 9 and 10 are
    ''' joined and the copy starts at 0.8 * 256 = 204.8. The point sits at (10.3 - 9) * 256 = 332.8,
    ''' which is the window's middle.
    ''' </summary>
    Friend Function osmthumb(ByVal wlat As Double, ByVal wlon As Double) As FreeImageAPI.FIBITMAP
        Dim nf1, nf2, nf3, nf4, nf As FreeImageAPI.FIBITMAP, txx, tyy As Double
        ll2xyz(txx, tyy, thz, wlat, wlon)
        If debug Then ldisptt("osmth " & txx & " " & tyy & " " & thz & " " & wlat & " " & wlon)
        txx = txx - 0.5 : tyy = tyy - 0.5
        nf1 = getosmtile(Int(txx), Int(tyy), thz)
        nf2 = getosmtile(Int(txx) + 1, Int(tyy), thz)
        nf3 = getosmtile(Int(txx), Int(tyy) + 1, thz)
        nf4 = getosmtile(Int(txx) + 1, Int(tyy) + 1, thz)
        Dim omerge As FreeImageAPI.FIBITMAP = FreeImage.Allocate(512, 512, 24)
        FreeImage.Paste(omerge, nf1, 0, 0, 256)
        FreeImage.Paste(omerge, nf2, 256, 0, 256)
        FreeImage.Paste(omerge, nf3, 0, 256, 256)
        FreeImage.Paste(omerge, nf4, 256, 256, 256)
        nf = FreeImage.Copy(omerge, (txx - Int(txx)) * 256, (tyy - Int(tyy)) * 256, (txx - Int(txx)) * 256 + 256, (tyy - Int(tyy)) * 256 + 256)
        If Not omerge.IsNull Then FreeImage.Unload(omerge)
        If Not nf4.IsNull Then FreeImage.Unload(nf4)
        If Not nf3.IsNull Then FreeImage.Unload(nf3)
        If Not nf2.IsNull Then FreeImage.Unload(nf2)
        If Not nf1.IsNull Then FreeImage.Unload(nf1)
        osmthumb = nf
    End Function

    ''' <summary>
    ''' load_do returns a local file for the tile, or an empty string when there is none, in which
    ''' case a null bitmap is returned. Palettised tiles, and non-24-bit tiles when prefmaptrans is
    ''' off, become 24-bit; 512-pixel tiles are scaled to 256.
    ''' </summary>
    Friend Function getosmtile(ByVal x As Integer, ByVal y As Integer, ByVal z As Integer) As FreeImageAPI.FIBITMAP
        Dim nf, f2 As FreeImageAPI.FIBITMAP, ft As String
        ft = load_do(z, x, y, "http://tile.osmand.net/{z}/{x}/{y}.png", "")
        If ft = "" Then
            f2.SetNull()
            getosmtile = f2
            Exit Function
        End If
        f2 = FreeImage.Load(FreeImage.GetFileType(ft, 0), ft, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        If FreeImage.GetColorsUsed(f2) Then
            Dim nf2 As FreeImageAPI.FIBITMAP
            nf2 = FreeImage.ConvertTo24Bits(f2)
            FreeImage.Unload(f2)
            f2 = nf2
        ElseIf FreeImage.GetBPP(f2) <> 24 And Not prefmaptrans Then
            Dim nf2 As FreeImageAPI.FIBITMAP
            nf2 = FreeImage.ConvertTo24Bits(f2)
            FreeImage.Unload(f2)
            f2 = nf2
        End If
        If FreeImage.GetWidth(f2) = 512 Then
            Dim nf2 As FreeImageAPI.FIBITMAP
            nf2 = FreeImage.Rescale(f2, 256, 256, FREE_IMAGE_FILTER.FILTER_BICUBIC)
            FreeImage.Unload(f2)
            f2 = nf2
        End If
        nf = f2
        getosmtile = nf
    End Function

    ''' <summary>
    ''' Dots a lat/lon grid over the view. The step starts at half a minute and doubles until the
    ''' view's latitude span holds at most 8 steps, with 16 replaced by 15. A 30-minute span goes
    ''' 0.5, 1, 2, then 4, since 30/4 = 7.5. Signs follow the span's direction, so descending loops
    ''' work. Each line is dotted at 60 points per step. Any exception shows a message once, guarded
    ''' by gridok.
    ''' </summary>
    Private Sub dogrid(ByVal gdib As FreeImageAPI.FIBITMAP)
        Try
            Dim fi, fj As Double, ch, kf, kl As Single, gch, k_1, l_1 As Double
            Dim minl, maxl, minf, maxf As Double
            Dim ign, ilg As Integer, vx As Boolean
            Dim ix, iy, gcp As Integer
            gch = FreeImage.GetHeight(gdib) : gcp = 0
            xy2ll(srcx, srcy, minf, minl, p2ll)
            xy2ll(srcx + picw / jscale, srcy + pich / jscale, maxf, maxl, p2ll)
            ign = Math.Sign(maxf - minf)
            ilg = Math.Sign(maxl - minl)
            k_1 = ign / 2 : l_1 = ilg / 2
            vx = False
            Do While Not vx
                If Math.Abs((maxf - minf) * 60 / k_1) > 8 Then
                    k_1 = k_1 * 2 : l_1 = l_1 * 2
                    If Math.Abs(k_1) = 16 Then
                        k_1 = 15 * ign : l_1 = 15 * ilg
                    End If
                Else
                    vx = True
                End If
            Loop
            k_1 = k_1 / 60 : l_1 = l_1 / 60
            minf = Int(minf / k_1) * k_1 : minl = Int(minl / l_1) * l_1
            For fi = minf - k_1 * 2 To maxf + k_1 * 2 Step k_1
                For fj = minl - l_1 * 2 To maxl + l_1 * 2 Step l_1 / 60
                    ll2xy(fi, fj, kl, kf, p2p)
                    ix = kl : iy = kf : gcp = gcp + 1
                    griddot(gdib, gch, (ix - srcx) * jscale, (iy - srcy) * jscale)
                Next
            Next
            For fj = minl - l_1 * 2 To maxl + l_1 * 2 Step l_1
                For fi = minf - k_1 * 2 To maxf + k_1 * 2 Step k_1 / 60
                    ll2xy(fi, fj, kl, kf, p2p)
                    ix = kl : iy = kf : gcp = gcp + 1
                    griddot(gdib, gch, (ix - srcx) * jscale, (iy - srcy) * jscale)
                Next
            Next
        Catch
            If gridok Then
                MsgBox("Unable to draw grid - possible calibration problem")
                gridok = False
            End If
        End Try
    End Sub

    Private Sub griddot(ByVal chdib As FreeImageAPI.FIBITMAP, ByVal Height As Integer, ByVal chx As Integer, ByVal chy As Integer)
        Dim c1 As FreeImageAPI.RGBQUAD, cr As Boolean
        ' Dots outside the scaled image width or the bitmap height are dropped; rows are flipped
        ' for FreeImage.
        If chx < 0 Or chy < 0 Or chx > iwide * jscale Or chy > Height Then Exit Sub
        c1.rgbBlue = 0 : c1.rgbGreen = 0 : c1.rgbRed = 1 : c1.rgbReserved = 255
        cr = FreeImage.SetPixelColor(chdib, chx, Height - chy, c1)
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        ' degf selects the coordinate format form_coordinates uses.
        degf = 1
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        degf = 2
    End Sub

    Private Sub Button3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click
        degf = 3
    End Sub

    Private Sub PictureBox1_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles PictureBox1.MouseLeave
        ' Leaving the map ends any drag.
        m_button = 0
    End Sub


    ''' <summary>
    ''' Each mode gives the button its own action: the track manager in mode 1, finishing in modes
    ''' 2, 3 and 9, accepting the crop in modes 4 to 6, ending the track in mode 7, and copying
    ''' photo coordinates in mode 8.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button4.Click
        If debug Then ldisptt(form2mode & " button4 " & Button4.Text)
        If form2mode = 1 Then
            Form29.ShowDialog()
            rexy()
            LoseSavedDib()
            load_picture()
        End If
        If form2mode = 2 And jpts >= 2 Then
            Me.Close()
        End If
        If form2mode = 3 Then
            Button4.Visible = False
            showthumb()
            LoseSavedDib()
            load_picture()
        End If
        If form2mode = 4 Or form2mode = 5 Or form2mode = 6 Then
            ' docr asks for a crop only when the rectangle differs from the full image or the
            ' polygon has more than 2 vertices.
            If crx1 <> 0 Or cry1 <> 0 Or crx2 <> iwide Or cry2 <> ihigh Then docr = True
            If ncvert > 2 Then docr = True
            Me.Close()
        End If
        If form2mode = 7 Then 'end and save track
            ' Ending a track that has no points removes the empty track; drawing ends either way.
            If tlpoint(tln) = 0 Then
                tln = tln - 1
            End If
            reset_1()
        End If
        Dim s As String, a As String
        Dim i As Integer, c As Integer
        Dim k1 As String, k, ky2, l As Double
        If form2mode = 8 Then 'copy cords
            s = ""
            ' A photo with a nonzero latitude contributes its file name and coordinates; a grid
            ' reference is appended for every photo, British grid inside the GB area and UTM
            ' elsewhere.
            For i = 1 To jpn
                If jplat(i) Then
                    s = s & jpfiles(i) & " " & form_coordinates(jplat(i), jplon(i), degf)
                End If
                If ingb(jplat(i), jplon(i)) Then
                    ll2os(jplat(i), jplon(i), k1, ky2, k)
                    a = k1 & " " & Format(k, "00000") & " " & Format(ky2, "00000")
                Else
                    'UTM(regular or UPS)
                    c = 999
                    ll2utm(jplat(i), jplon(i), c, l, k)
                    ' The UTM band letter comes from 8-degree steps starting at -80: latitude 51.5
                    ' gives Int(131.5 / 8) + 1 = 17, which is U.
                    k1 = Mid("CDEFGHJKLMNPQRSTUVWXxxx", Int((jplat(i) + 80) / 8) + 1, 1)
                    ' Southern northings are shown with the standard 10,000,000 m false northing
                    ' added.
                    If l < 0 Then l = 10000000 + l
                    a = Format(c, "00") & k1 & " " & Format(k, "000000") & " " & Format(l, "0000000")
                End If
                ' For grid values above 0, or -5, the reference becomes the p2pe and p2pn values
                ' instead.
                If p2p.grid > 0 Or p2p.grid = -5 Then
                    a = "Grid : " & Format(p2pe, "######0") & " " & Format(p2pn, "######0")
                End If
                s = s & " " & a & vbCrLf
            Next
            Clipboard.Clear()
            Clipboard.SetText(s) ' copy coordinates to clipboard
        End If
        ' In mode 9, with no points the button just hides; with 3 or more, it closes the window.
        If form2mode = 9 And jpts = 0 Then
            Button4.Visible = False
            LoseSavedDib()
            load_picture()
        End If
        If form2mode = 9 And jpts >= 3 Then
            Me.Close()
        End If
    End Sub

    Private Sub Button5_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button5.Click
        Dim s1, s2 As String, i As Integer
        If debug Then ldisptt(form2mode & " button5 " & Button5.Text)
        If form2mode = 1 Then 'save track
            form10mode = 4
            Form10.ShowDialog()
            If Not form10OK Then Exit Sub
            Button4.Text = "End track"
            Button5.Text = "Close and end track"
            ' A new track entry takes the current colour, width type and dash, with an empty point
            ' list; mode 7 then appends clicks to it.
            tln = tln + 1
            tlname(tln) = Now
            tlcolour(tln) = tcolour
            tlpoint(tln) = 0
            tlwide(tln) = ttype
            tledit(tln) = True
            tldash(tln) = dash
            form2mode = 7
            ' -1 keeps the mode 7 rubber band off until the first point is added.
            tsnew = -1
        ElseIf form2mode = 7 Then 'close track
            ' Closing appends a copy of the first point after the last one, tsp, so the track ends
            ' where it began. An empty track is removed instead, and drawing ends too.
            If tlpoint(tln) = 0 Then
                tln = tln - 1
                reset_1()
            Else
                tsnew = tsadd()
                tspoint(tsp) = tsnew
                tspoint(tsnew) = 0
                tsx(tsnew) = tsx(tlpoint(tln))
                tsy(tsnew) = tsy(tlpoint(tln))
                tslat(tsnew) = tslat(tlpoint(tln))
                tslon(tsnew) = tslon(tlpoint(tln))
                tstime(tsnew) = "" : tssecs(tsnew) = -1
                reset_1()
            End If
        Else
            ' In the other modes, the button starts polygon vertex entry.
            cropstate = 2
        End If
        If form2mode = 8 Then 'georeference
            Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Label2.Visible = True
            ' Runs the prefexif tool hidden and waits for it, once per photo with a nonzero
            ' latitude, writing absolute decimal degrees with N/S and E/W references taken from
            ' their signs.
            For i = 1 To jpn
                If jplat(i) Then
                    If jplat(i) > 0 Then s1 = "N" Else s1 = "S"
                    If jplon(i) > 0 Then s2 = "E" Else s2 = "W"
                    s1 = " -exif:gpslatituderef=" & s1 & " -exif:gpslongituderef=" & s2 & " -exif:gpslatitude=" & Trim(Math.Abs(jplat(i))) & " -exif:gpslongitude=" & Trim(Math.Abs(jplon(i)))
                    s1 = s1 & " """ & jpfiles(i) & """"
                    Label2.Text = "GEOCoding " & Path.GetFileName(jpfiles(i))
                    ldisptt(s1)
                    Shell(prefexif & s1, AppWinStyle.Hide, True)
                End If
            Next
            Windows.Forms.Cursor.Current = Cursors.Default
            Button5.Enabled = False
            Label2.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Returns to mode 1 with its button captions and labels, then rebuilds the view.
    ''' </summary>
    Private Sub reset_1()
        form2mode = 1
        Button4.Visible = True
        Button4.Text = "Track Manager"
        Button5.Visible = True
        Button5.Text = "Draw New Track"
        TextBox1.Text = ""
        TextBox2.Visible = True
        Label2.Visible = True
        Label2.Text = "   Zoom with Mouse Wheel or CTRL +/-"
        LoseSavedDib()
        load_picture()
    End Sub

    ''' <summary>
    ''' Changes the scale by a step, or to fits the fixed scale fjscale, keeping the source point
    ''' under (ex, ey) in place. It then resizes the box and scroll bars, flushes the tile cache,
    ''' moves the cursor onto the anchor and rebuilds.
    ''' </summary>
    Private Sub dozoom(edelta As Integer, ex As Integer, ey As Integer, fjscale As Single)
        'edelta specifies +/- !
        Dim sjscale As Single, ax, ay, ack, ak As Integer
        Dim i As Integer
        sjscale = jscale
        ay = ey / (jscale / dscale) + srcy : ax = ex / (jscale / dscale) + srcx
        ' The difference between the screen and client positions lets the cursor be moved back
        ' over the same map point afterwards.
        ack = Windows.Forms.Cursor.Position.X - ex
        ak = Windows.Forms.Cursor.Position.Y - ey
        If fjscale <> 0 And mapsource = 0 Then
            jscale = fjscale
        Else
            If edelta < 0 Then 'shrinking
                If mapsource = 0 Then
                    ' Each step multiplies or divides by 0.7. Zooming out from 1.2 gives 0.84,
                    ' which snaps to 1 because it crosses 1; the scale never goes below the fit
                    ' scale.
                    jscale = jscale * 0.7
                    If sjscale > 1 And jscale < 1 Then jscale = 1
                    If jscale < savejscale Then jscale = savejscale
                ElseIf mapsource = 1 And s_z > sqminzoom Then
                    ' Tile maps step to the next lower level that has tiles (sqsxmax not -1),
                    ' halving the anchor and doubling p2p.tf1 and tf4 for each level passed.
                    For i = s_z - 1 To sqminzoom Step -1
                        ax = ax / 2 : ay = ay / 2
                        p2p.tf1 = p2p.tf1 * 2 : p2p.tf4 = p2p.tf4 * 2
                        If sqsxmax(i) <> -1 Then
                            s_z = i
                            Exit For
                        End If
                    Next
                End If
            End If
            If edelta > 0 Then 'enlarging
                If mapsource = 0 Then
                    jscale = jscale / 0.7
                    ' Zooming in from 0.8 gives 1.14, which snaps back to 1 because it crosses 1.
                    If sjscale < 1 And jscale > 1 Then jscale = 1
                ElseIf mapsource = 1 And s_z <= sqmaxzoom Then
                    ' Stepping up accepts the first level with tiles, or sqmaxzoom + 1, doubling
                    ' the anchor for each level passed.
                    For i = s_z + 1 To sqmaxzoom + 1
                        ax = ax * 2 : ay = ay * 2
                        p2p.tf1 = p2p.tf1 / 2 : p2p.tf4 = p2p.tf4 / 2
                        If sqsxmax(i) <> -1 Or i = sqmaxzoom + 1 Then
                            s_z = i
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        PictureBox1.Width = min(pwmax, iwide * (jscale / dscale) * dpm / 3780)
        PictureBox1.Height = min(phmax, ihigh * (jscale / dscale) * dpm / 3780)
        VScrollBar1.Left = PictureBox1.Width + PictureBox1.Left + 4
        VScrollBar1.Height = PictureBox1.Height
        HScrollBar1.Width = PictureBox1.Width
        HScrollBar1.Top = PictureBox1.Height + PictureBox1.Top + 4
        HScrollBar1.Value = 0
        VScrollBar1.Value = 0
        If form2mode = 8 Then
            PictureBox3.Height = phmax - 50
            PictureBox3.Width = 100
            Dim mp As System.Drawing.Point
            mp.X = PictureBox1.Location.X + PictureBox1.Width + 32
            mp.Y = PictureBox3.Location.Y
            PictureBox3.Location = mp
            mp.Y = Button6.Location.Y
            Button6.Location = mp
            mp.Y = PictureBox3.Location.Y + PictureBox3.Height + 2
            Button7.Location = mp
            jpp = -1
            dib3.SetNull()
        End If
        picw = PictureBox1.Width
        pich = PictureBox1.Height
        HScrollBar1.Enabled = iwide * (jscale / dscale) > picw + 1 And mapsource = 0
        VScrollBar1.Enabled = ihigh * (jscale / dscale) > pich + 1 And mapsource = 0
        ' Re-anchors the view: with ax 1500 under ex 300 at a new scale of 0.5, srcx becomes 1500
        ' - 300 / 0.5 = 900. val_xy may still shift it at the image edges.
        srcy = ay - ey / (jscale / dscale) : srcx = ax - ex / (jscale / dscale)
        val_xy()
        If HScrollBar1.Enabled Then HScrollBar1.Value = max(0, min(1000, 1000 * srcx / (iwide - (picw / (jscale / dscale)))))
        If VScrollBar1.Enabled Then VScrollBar1.Value = max(0, min(1000, 1000 * srcy / (ihigh - (pich / (jscale / dscale)))))
        ' Cached tiles hold the old scale, so they are all released.
        unload_tiles(True)
        ' The cursor lands where the anchor now appears, which differs from before only when
        ' val_xy clamped the origin.
        Windows.Forms.Cursor.Position = New System.Drawing.Point(ack + (ax - srcx) * (jscale / dscale), ak + (ay - srcy) * (jscale / dscale))
        LoseSavedDib()
        rexy()
        load_picture()
    End Sub

    Private Sub PictureBox1_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PictureBox1.MouseWheel
        ' The sign of the wheel delta picks zoom in or out.
        dozoom(e.Delta, e.X, e.Y, 0)
    End Sub

    Private Sub form2_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

    End Sub

    Private Sub form2_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        resize2()
    End Sub

    ''' <summary>
    ''' Recomputes the limits and the fit scale for the new window size, drops the cached fit image,
    ''' and rebuilds the view.
    ''' </summary>
    Private Sub resize2()
        If resizeable Then
            FreeImage.Unload(vcdib)
            vcdib.SetNull()
            pwmax = Me.Width - 50
            phmax = Me.Height - 100
            loffx = -100 : loffy = -100
            If form2mode = 8 Then
                pwmax = Me.Width - 150
                PictureBox3.Height = phmax - 50
                PictureBox3.Width = 100
                Dim mp As System.Drawing.Point
                mp.X = PictureBox1.Location.X + pwmax + 32
                mp.Y = PictureBox3.Location.Y
                PictureBox3.Location = mp
                mp.Y = Button6.Location.Y
                Button6.Location = mp
                mp.Y = PictureBox3.Location.Y + PictureBox3.Height + 2
                Button7.Location = mp
                jpp = -1
                dib3.SetNull()
            End If
            VScrollBar1.Left = pwmax + PictureBox1.Left + 4
            VScrollBar1.Height = phmax
            HScrollBar1.Width = pwmax
            HScrollBar1.Top = phmax + PictureBox1.Top + 4
            If pwmax / phmax < iwide / ihigh Then
                ' The fit scale is capped at 1, so a small image is never enlarged to fit.
                savejscale = pwmax / iwide
            Else
                savejscale = phmax / ihigh
            End If
            savejscale = min(savejscale, 1)
            ' With prefrefit, a single image refits on every resize; otherwise the scale is only
            ' raised to the fit scale if it was below it.
            If prefrefit And mapsource = 0 Then
                jscale = savejscale
            Else
                If jscale < savejscale Then jscale = savejscale
            End If
            PictureBox1.Width = min(pwmax, iwide * (jscale / dscale))
            PictureBox1.Height = min(phmax, ihigh * (jscale / dscale))
            picw = PictureBox1.Width
            pich = PictureBox1.Height
            HScrollBar1.Enabled = iwide * (jscale / dscale) > picw + 1 And mapsource = 0
            VScrollBar1.Enabled = ihigh * (jscale / dscale) > pich + 1 And mapsource = 0
            val_xy()
            LoseSavedDib()
            load_picture()
        End If
    End Sub

    Private Sub waypoint_context()
        buttonMenu = New ContextMenu()
        AddContextMenu("Insert before", True)
        AddContextMenu("Insert after", True)
        AddContextMenu("Delete", True)
        ' The menu opens at the picked point's screen position, from the source pixel stored at
        ' mouse down.
        buttonMenu.Show(Me.PictureBox1, New System.Drawing.Point((pixx - srcx) * (jscale / dscale), (pixy - srcy) * (jscale / dscale)))
    End Sub

    Private Sub AddContextMenu(ByVal Caption As String, Optional ByVal IsEnabled As Boolean = True)

        Dim MI As MenuItem = New MenuItem()
        MI.Text = Caption
        MI.Enabled = IsEnabled
        buttonMenu.MenuItems.Add(MI)
        AddHandler MI.Click, AddressOf CMenuClick

    End Sub

    Private Sub CMenuClick(ByVal sender As Object, ByVal e As EventArgs)
        Select Case CType(sender, MenuItem).Text
            Case "Insert after"
                change_icons("IA")
            Case "Insert before"
                change_icons("IB")
            Case "Delete"
                change_icons("D")
        End Select
        buttonMenu.Dispose()
    End Sub

    ''' <summary>
    ''' Applies a context menu choice to the picked track point (mgw 0) or the picked waypoint, then
    ''' drops the cached fit image and rebuilds.
    ''' </summary>
    Private Sub change_icons(ByVal s As String)
        Dim a As FreeImageAPI.FIBITMAP = Nothing, i As Integer
        If mgw = 0 Then
            Dim catp As Integer = tlpoint(tld)
            tlmod(tld) = True
            Dim ch As Boolean = False
            ' Removing the head moves it to the next point; the freed point is pushed onto a list
            ' headed by tlpoint(0), and its tsnewt flag passes to its successor so a segment start
            ' is kept.
            If s = "D" Then 'delete make catp the pointer to the one before tsd
                If catp = tsd Then
                    Dim k_1 As Integer = tspoint(catp)
                    If k_1 = 0 Then MsgBox("Cannot delete only point") : Exit Sub
                    tlpoint(tld) = k_1
                    tspoint(tsd) = tlpoint(0)
                    tlpoint(0) = tsd : tsnewt(k_1) = tsnewt(tsd)
                Else
                    ' For other points, the predecessor is found by walking the list and then
                    ' relinked past tsd.
                    Dim k_2 As Integer, k_3 As Integer
                    Do
                        k_2 = tspoint(catp)
                        If k_2 = tsd Then
                            tspoint(catp) = tspoint(k_2)
                            k_3 = tlpoint(0)
                            tlpoint(0) = tsd : tspoint(tsd) = k_3
                            tsnewt(tspoint(catp)) = tsnewt(tsd)
                            ch = True
                        Else
                            catp = k_2
                        End If
                    Loop While ch = False
                    Label2.Text = "Track length " & Format(tslen(tld) / 1000, "####0.00") & " km"
                End If
            End If
            ' A new point is placed midway between tsd and its successor, in both lat/lon and
            ' pixels, and linked in between.
            If s = "IA" Then 'insert after
                Dim k_2 As Integer, tsd2 As Integer
                Do
                    k_2 = tspoint(catp)
                    If catp = tsd Then
                        tsd2 = tsadd() : tspoint(tsd) = tsd2
                        tspoint(tsd2) = k_2 : tsnewt(tsd2) = False
                        tslat(tsd2) = (tslat(catp) + tslat(k_2)) / 2 : tslon(tsd2) = (tslon(catp) + tslon(k_2)) / 2
                        tsx(tsd2) = (tsx(catp) + tsx(k_2)) / 2 : tsy(tsd2) = (tsy(catp) + tsy(k_2)) / 2
                        tstime(tsd2) = "" : tssecs(tsd2) = -1
                        ch = True
                    End If
                    catp = k_2
                Loop While ch = False
            End If
            ' A new point is placed midway between tsd and its predecessor; the head has no
            ' predecessor and is refused.
            If s = "IB" Then 'insert before
                Dim ckp As Integer
                If catp = tsd Then
                    MsgBox("can't insert before first point")
                    Exit Sub
                End If
                Do
                    ckp = tspoint(catp)
                    If ckp = tsd Then
                        Dim tsd2 As Integer
                        tsd2 = tsadd() : tspoint(catp) = tsd2
                        tspoint(tsd2) = ckp
                        tsnewt(tsd2) = False
                        tslat(tsd2) = (tslat(catp) + tslat(ckp)) / 2 : tslon(tsd2) = (tslon(catp) + tslon(ckp)) / 2
                        tsx(tsd2) = (tsx(catp) + tsx(ckp)) / 2 : tsy(tsd2) = (tsy(catp) + tsy(ckp)) / 2
                        tstime(tsd2) = "" : tssecs(tsd2) = -1
                        ch = True
                    End If
                    catp = ckp
                Loop While ch = False
            End If
        Else
            If s = "D" Then
                ' Later waypoints shift down one slot, and the last icon is released.
                For i = mgw To ngw - 1
                    gwx(i) = gwx(i + 1) : gwy(i) = gwy(i + 1)
                    gwxoff(i) = gwxoff(i + 1) : gwyoff(i) = gwyoff(i + 1)
                    gwlat(i) = gwlat(i + 1) : gwlon(i) = gwlon(i + 1)
                Next
                FreeImage.Unload(gwdib(ngw))
                gwdib(ngw).SetNull()
                mgw = 0
                ngw = ngw - 1
            End If
            ' Later waypoints shift up one slot and the new one takes the midpoint of its
            ' neighbours, wrapping at the ends through slots 0 and ngw + 1. With 3 waypoints,
            ' inserting before waypoint 1 makes slot 0 a copy of the old waypoint 3, so the new
            ' point lies midway between the old last and first.
            If s = "IA" Or s = "IB" Then
                If s = "IA" Then mgw = mgw + 1
                For i = ngw + 1 To mgw + 1 Step -1
                    gwx(i) = gwx(i - 1) : gwy(i) = gwy(i - 1)
                    gwxoff(i) = gwxoff(i - 1) : gwyoff(i) = gwyoff(i - 1)
                    gwlat(i) = gwlat(i - 1) : gwlon(i) = gwlon(i - 1)
                Next
                ngw = ngw + 1
                gwlat(0) = gwlat(ngw)
                gwlon(0) = gwlon(ngw)
                gwlat(ngw + 1) = gwlat(1)
                gwlon(ngw + 1) = gwlon(1)
                gwlat(mgw) = (gwlat(mgw - 1) + gwlat(mgw + 1)) / 2 : gwlon(mgw) = (gwlon(mgw - 1) + gwlon(mgw + 1)) / 2
                gwxoff(mgw) = 0 : gwyoff(mgw) = 0
                ll2xy(gwlat(mgw), gwlon(mgw), gwx(mgw), gwy(mgw), p2p) 'xy of new point
                load_icon(ngw)
                FreeImage.Unload(a)
            End If
        End If
        If Not vcdib.IsNull Then FreeImage.Unload(vcdib)
        vcdib.SetNull()
        fromsnap = False
        load_picture()
    End Sub

    ''' <summary>
    ''' Screen pixel to source pixel.
    ''' </summary>
    Private Sub pq2xy(ByVal p As Integer, ByVal q As Integer, ByRef x As Integer, ByRef y As Integer)
        y = q / (jscale / dscale) + srcy
        x = p / (jscale / dscale) + srcx
    End Sub

    ''' <summary>
    ''' Source pixel to screen pixel.
    ''' </summary>
    Private Sub xy2pq(ByVal x As Integer, ByVal y As Integer, ByRef p As Integer, ByRef q As Integer)
        p = (x - srcx) * (jscale / dscale)
        q = (y - srcy) * (jscale / dscale)
    End Sub

    ''' <summary>
    ''' Only nulls the handles, which is right after ReDim; tiles that are held are released by
    ''' unload_tiles.
    ''' </summary>
    Private Sub clear_tiles()
        For i = 0 To tw
            For j = 0 To th
                tiles(i, j).SetNull()
            Next
        Next
    End Sub

    Private Sub unload_tiles(ByVal loff As Boolean)
        Dim i, j As Integer
        For i = 0 To tw
            For j = 0 To th
                If Not tiles(i, j).IsNull Then
                    FreeImage.Unload(tiles(i, j))
                    tiles(i, j).SetNull()
                End If
            Next
        Next
        ' loff also marks the cache as empty, so build_tiles refills every tile.
        If loff Then
            loffx = -100
            loffy = -100
        End If
    End Sub


    ''' <summary>
    ''' Assembles a picw by pichbitmap from the tile cache. Edge tiles are cut to fit: with srcx *
    ''' jscale = 700, offxd is 188, so tile 0 starts at x -188 and only its columns 188 to 256 are
    ''' pasted at 0.
    ''' </summary>
    Private Function build_image() As FreeImageAPI.FIBITMAP
        Dim i, j, x, y, yy, xx, xh, xw As Integer, wu As FreeImageAPI.FIBITMAP
        build_tiles()
        offxd = CInt(srcx * jscale) Mod 256
        offyd = CInt(srcy * jscale) Mod 256
        Dim nil As FreeImageAPI.FIBITMAP
        ' A 32-bit view keeps map transparency when prefmaptrans is set.
        If prefmaptrans Then
            nil = FreeImage.Allocate(picw, pich, 32)
        Else
            nil = FreeImage.Allocate(picw, pich, 24)
        End If
        For i = 0 To (picw + offxd) \ 256
            For j = 0 To (pich + offyd) \ 256
                x = i * 256 - offxd : y = j * 256 - offyd
                If x < 0 Or y < 0 Or x + 256 > picw Or y + 256 > pich Then
                    xx = 0 : yy = 0 : xw = 256 : xh = 256
                    If x < 0 Then xx = x * -1 : x = 0
                    If y < 0 Then yy = y * -1 : y = 0
                    If x + 256 > picw Then xw = picw - x
                    If y + 256 > pich Then xh = pich - y
                    wu = FreeImage.Copy(tiles(i, j), xx, yy, xw, xh)
                    FreeImage.Paste(nil, wu, x, y, 256)
                    FreeImage.Unload(wu)
                Else
                    FreeImage.Paste(nil, tiles(i, j), x, y, 256)
                End If
            Next
        Next
        build_image = nil
    End Function

    ''' <summary>
    ''' Makes sure the tile cache covers the view. offx is the view's bitmap offset rounded down to
    ''' 256: 700 gives 512. A cache at another offset is slid one column or row at a time, releasing
    ''' tiles pushed off the grid, and then the empty slots are filled.
    ''' </summary>
    Private Sub build_tiles()
        Dim atx, aty, i, j, wtx, wty, x As Integer, y As Integer, c As FreeImageAPI.RGBQUAD
        Dim ws(255) As FreeImageAPI.RGBTRIPLE
        offx = srcx * jscale : offx = offx - offx Mod 256
        offy = srcy * jscale : offy = offy - offy Mod 256
        If loffx = offx And loffy = offy Then Exit Sub
        If loffx = -100 And loffy = -100 Then
            unload_tiles(True)
        Else
            Do
                If loffx < offx Then
                    For j = 0 To th
                        FreeImage.Unload(tiles(0, j))
                        For i = 0 To tw - 1
                            tiles(i, j) = tiles(i + 1, j)
                        Next
                        tiles(tw, j).SetNull()
                    Next
                    loffx = loffx + 256
                ElseIf loffx > offx Then
                    For j = 0 To th
                        FreeImage.Unload(tiles(tw, j))
                        For i = tw - 1 To 0 Step -1
                            tiles(i + 1, j) = tiles(i, j)
                        Next
                        tiles(0, j).SetNull()
                    Next
                    loffx = loffx - 256
                ElseIf loffy < offy Then
                    For i = 0 To tw
                        FreeImage.Unload(tiles(i, 0))
                        For j = 0 To th - 1
                            tiles(i, j) = tiles(i, j + 1)
                        Next
                        tiles(i, th).SetNull()
                    Next
                    loffy = loffy + 256
                ElseIf loffy > offy Then
                    For i = 0 To tw
                        FreeImage.Unload(tiles(i, th))
                        For j = th - 1 To 0 Step -1
                            tiles(i, j + 1) = tiles(i, j)
                        Next
                        tiles(i, 0).SetNull()
                    Next
                    loffy = loffy - 256
                Else
                    Exit Do
                End If
            Loop
        End If
        loffx = offx : loffy = offy
        If mapsource = 0 Then
            For i = 0 To tw
                For j = 0 To th
                    If tiles(i, j).IsNull Then
                        tiles(i, j) = FreeImage.Allocate(256, 256, 24)
                        For y = 0 To 255
                            For x = 0 To 255
                                ' Nearest-pixel sampling from the source image. With offx 512 and
                                ' jscale 0.5, tile column 1 at x 10 reads source x (512 + 10 +
                                ' 256) / 0.5 = 1556.
                                wtx = (offx + x + i * 256) / jscale
                                wty = (offy + y + j * 256) / jscale
                                ' Source rows are counted from the bottom in FreeImage, hence
                                ' ihigh - wty.
                                If Not pixel_colour24(fidib, wtx, ihigh - wty, ws(x)) Then
                                    c.rgbRed = 255
                                End If
                            Next
                            ' Each finished row is copied to scanline 255 - y, because scanlines
                            ' run bottom up.
                            FreeImage.CopyMemory(FreeImage.GetScanLine(tiles(i, j), 255 - y), ws, 256 * 3)
                        Next
                    End If
                Next
            Next
        ElseIf mapsource = 1 Then
            For i = 0 To tw
                For j = 0 To th
                    If tiles(i, j).IsNull Then
                        ' Tile map tiles are numbered from srcx \ 256, so slot i holds tile srcx \
                        ' 256 + i; a missing tile is left blank.
                        atx = srcx \ 256 + i
                        aty = srcy \ 256 + j
                        tiles(i, j) = loadtile.source_get_tile(s_z, atx, aty)
                        If tiles(i, j).IsNull Then
                            tiles(i, j) = FreeImage.Allocate(256, 256, 24)
                            freeimage_clear(tiles(i, j))
                        End If
                    End If
                Next
            Next
        Else
            lmsgbox("Logic error mapsource")
        End If
    End Sub

    ''' <summary>
    ''' Resizes the box and scroll bars for the current scale, clamps the origin, flushes the tile
    ''' cache and rebuilds the view.
    ''' </summary>
    Private Sub reset_picture()
        PictureBox1.Width = min(pwmax, iwide * (jscale / dscale))
        PictureBox1.Height = min(phmax, ihigh * (jscale / dscale))
        VScrollBar1.Left = PictureBox1.Width + PictureBox1.Left + 4
        VScrollBar1.Height = PictureBox1.Height
        HScrollBar1.Width = PictureBox1.Width
        HScrollBar1.Top = PictureBox1.Height + PictureBox1.Top + 4
        HScrollBar1.Value = 0
        VScrollBar1.Value = 0
        picw = PictureBox1.Width
        pich = PictureBox1.Height
        HScrollBar1.Enabled = iwide * (jscale / dscale) > picw + 1 And mapsource = 0
        VScrollBar1.Enabled = ihigh * (jscale / dscale) > pich + 1 And mapsource = 0
        val_xy()
        If HScrollBar1.Enabled Then HScrollBar1.Value = max(0, min(1000, 1000 * srcx / (iwide - (picw / (jscale / dscale)))))
        If VScrollBar1.Enabled Then VScrollBar1.Value = max(0, min(1000, 1000 * srcy / (ihigh - (pich / (jscale / dscale)))))
        unload_tiles(True)
        LoseSavedDib()
        load_picture()
    End Sub

    ''' <summary>
    ''' Recomputes every track point's pixel position from its lat/lon through the current
    ''' calibration.
    ''' </summary>
    Friend Sub rexy()
        Dim ti, ax, ay As Single, tp As Integer
        For k = 1 To tln
            tp = tlpoint(k)
            If tp <> 0 Then
                Do
                    ll2xy(tslat(tp), tslon(tp), ax, ay, p2p)
                    tsx(tp) = ax : tsy(tp) = ay
                    tp = tspoint(tp)
                Loop While tp <> 0
            End If
        Next
    End Sub

    Private Sub hovertext()
        ' Writes the picked track point's time at the cursor.
        If tsd <> 0 Then
            Dim mfont As New System.Drawing.Font("Microsoft Sans Serif", 12)
            Dim c As New SolidBrush(Color.Red)
            PictureBox1.CreateGraphics().DrawString(tstime(tsd), mfont, c, m_X1, m_Y1)
        End If
    End Sub

    Private Sub drawsel()
        Dim rect As New Rectangle, c As SolidBrush
        rect.Width = 5 : rect.Height = 5
        ' A 5-pixel square centred on the picked track point.
        rect.X = (tsx(tsd) - srcx) * jscale / dscale - 2
        rect.Y = (tsy(tsd) - srcy) * jscale / dscale - 2
        c = New SolidBrush(Color.Cyan)
        PictureBox1.CreateGraphics().FillRectangle(c, rect)
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Opens the link's target with the shell.
        Dim psi As New System.Diagnostics.ProcessStartInfo(e.Link.LinkData.ToString())
        System.Diagnostics.Process.Start(psi)
    End Sub

    Private Sub PictureBox3_MouseClick(sender As Object, e As MouseEventArgs) Handles PictureBox3.MouseClick
        ' Mono also raises a click where a drag onto the map is released outside the strip.
        If Not PictureBox3.ClientRectangle.Contains(e.Location) Then Exit Sub
        ' The photo row comes from the click height: e.Y 150 with jpi 2 gives 160 \ 80 + 2 + 1 =
        ' photo 5.
        jpd = (e.Y + 10) \ 80 + jpi + 1
        If jpd > jpn Then Exit Sub
        Try
            System.Diagnostics.Process.Start(jpfiles(jpd))
        Catch ex As Exception
            MsgBox("Unable to open " & jpfiles(jpd))
        End Try
    End Sub

    Private Sub PictureBox3_MouseDown(sender As Object, e As MouseEventArgs) Handles PictureBox3.MouseDown
        ' -8 marks a photo drag, which PictureBox1_MouseEnter treats as a drop; a press below the
        ' last photo cancels it.
        m_button = -8
        jpd = (e.Y + 1) \ 80 + jpi + 1
        If jpd > jpn Then m_button = 0
    End Sub


    ''' <summary>
    ''' A photo dropped on the map aligns photo times to track times. The track point nearest the
    ''' drop (within 20 source pixels) gives the offset k2 as the photo's time minus the point's
    ''' time. Each photo then takes the position of the track point whose time is nearest its time
    ''' minus k2, or 0,0 if none is within 60 seconds. A photo at 1000 s dropped on a point at 900 s
    ''' gives k2 = 100, so a photo at 1500 s matches a point near 1400 s.
    ''' </summary>
    Private Sub PictureBox1_MouseEnter(sender As Object, e As EventArgs) Handles PictureBox1.MouseEnter
        If m_button = -8 Then
            Dim min, k1 As Double, i, j, j1, mi As Integer, k2 As Long
            Dim xx, xy As Single
            ' The drop point is in picture box pixels at this stage, and is converted to source
            ' pixels here.
            pixx = pixx / (jscale / dscale) + srcx
            pixy = pixy / (jscale / dscale) + srcy
            m_button = 0
            min = 9999999
            For i = 1 To tln
                j = tlpoint(i)
                Do
                    ll2xy(tslat(j), tslon(j), xx, xy, p2p)
                    k1 = Math.Sqrt((xx - pixx) ^ 2 + (xy - pixy) ^ 2)
                    If k1 < min Then
                        min = k1
                        tsd = j
                        tld = i
                    End If
                    j = tspoint(j)
                Loop While j <> 0
            Next
            If Not min > 20 Then
                Button4.Enabled = True : Button5.Enabled = True
                k2 = jpsecs(jpd) - tssecs(tsd)
                ldisptt("Time offset " & k2 & " seconds")
                For j = 1 To jpn
                    min = 9999999
                    For i = 1 To tln
                        mi = tlpoint(i)
                        Do
                            k1 = Math.Abs(tssecs(mi) - jpsecs(j) + k2)
                            If k1 < min Then
                                min = k1
                                tsd = mi
                            End If
                            mi = tspoint(mi)
                        Loop While mi <> 0
                    Next
                    If min < 60 Then
                        jplat(j) = tslat(tsd)
                        jplon(j) = tslon(tsd)
                    Else
                        jplat(j) = 0
                        jplon(j) = 0
                    End If
                Next
                reset_picture()
            End If
        End If
    End Sub

    Private Sub PictureBox3_MouseUp(sender As Object, e As MouseEventArgs) Handles PictureBox3.MouseUp
        ' A release inside the strip cancels the drag; a release to its left, over the map, keeps
        ' the drag alive for MouseEnter.
        If e.X >= 0 Then
            m_button = 0
        Else
            ' Mono gives e.Y as -1 where e.X is negative, so the height comes from the cursor.
            pixy = PictureBox1.PointToClient(MousePosition).Y
            ' The drop x is rebased from strip coordinates to picture box coordinates.
            pixx = e.X + PictureBox3.Location.X - PictureBox1.Location.X
        End If
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        ' Scrolls the strip one photo and keeps jpi within 0 to jpn - 1; dobox3 then redraws it.
        jpi = jpi + 1
        If jpi < 0 Then jpi = 0
        If jpi > jpn - 1 Then jpi = jpn - 1
        load_picture()
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        jpi = jpi - 1
        If jpi < 0 Then jpi = 0
        If jpi > jpn - 1 Then jpi = jpn - 1
        load_picture()
    End Sub

    Private Sub PictureBox2_Click(sender As Object, e As EventArgs) Handles PictureBox2.Click
        ' Confirms the point held by a Shift-click in mode 2, with the same calibration steps as a
        ' plain click.
        If pmarked Then
            pmarked = False
            addpoint(mpix, mpiy)
            If jpts < 2 Then Button4.Visible = False
            If jpts >= 3 Then
                Form1.calccal(False)
                form2mode = 1
                thz = calc_zoom(Math.Cos(Math.Abs(lat(1)) * kdeg2rad))
                Refresh()
                form2mode = 2
                Button4.Visible = True
                Button4.Text = "Click to finish"
            End If
            LoseSavedDib()
            load_picture()
        End If
    End Sub

End Class
