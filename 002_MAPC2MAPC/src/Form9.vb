' Lets the user pick which tiles of a grid over the loaded map to keep, drawing a scaled preview
' with a grid and a tick or cross on each tile. Load sizes the window from the screen work areas,
' works out the display scale jscale, builds the base preview once in loadfipicture and then calls
' redraw. Redraw draws the grid and marks on a fresh copy of that preview each time. The count
' buttons, mouse clicks and drags, invert and .gts load all change tw9/th9 or the zzor bit in
' dotiles and then call redraw. Command5 copies the tile size back to gtw/gth and sets form9OK
' before closing.
Imports FreeImageAPI

Friend Class Form9
    ''' <summary>
    ''' Mark images loaded in Load and unloaded in FormClosed; ttick and tcross only point at
    ''' whichever pair redraw picked, so they are never unloaded themselves.
    ''' </summary>
    Dim scross, cross, tick, stick, tcross, ttick As FIBITMAP
    ''' <summary>
    ''' dib is the scaled base preview, kept until a resize or close; dab is a copy made and
    ''' unloaded inside each redraw.
    ''' </summary>
    Dim dib, dab As FIBITMAP

    Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
        'increase number of tiles horizontal
        tw9 = tw9 + 1
        redraw()
    End Sub
    Private Sub Command2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command2.Click
        'reduce number tiles horizontal
        If tw9 > 1 Then tw9 = tw9 - 1
        redraw()
    End Sub
    Private Sub Command3_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command3.Click
        'increase number of tiles vertical
        th9 = th9 + 1
        redraw()
    End Sub
    Private Sub Command4_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command4.Click
        'reduce number tiles vertical
        If th9 > 1 Then th9 = th9 - 1
        redraw()
    End Sub
    Private Sub Command5_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command5.Click
        ' Commits the tile size that redraw derived from the tile counts, not the counts
        ' themselves.
        form9OK = True
        gth = gth9
        gtw = gtw9
        form9nomore = CheckBox1.Checked
        Me.Close()
    End Sub
    Dim dt, wk As Integer, s As String
    Dim tinyicon As Boolean, resizeable As Boolean = False
    Dim pixx, pixy, picw, pich As Integer
    Dim jscale, sjs As Double, cpic As Image
    ''' <summary>
    ''' gtw9/gth9 are tile width and height in source pixels; tw9/th9 are how many tiles fit across
    ''' and down.
    ''' </summary>
    Dim gtw9, gth9, tw9, th9 As Integer
    Private Sub Form9_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Command1.Font = New System.Drawing.Font("Arial", fsize, FontStyle.Regular, GraphicsUnit.Point, 0)
        Command2.Font = New System.Drawing.Font("Arial", fsize, FontStyle.Regular, GraphicsUnit.Point, 0)
        Command3.Font = New System.Drawing.Font("Arial", fsize, FontStyle.Regular, GraphicsUnit.Point, 0)
        Command4.Font = New System.Drawing.Font("Arial", fsize, FontStyle.Regular, GraphicsUnit.Point, 0)
        Button1.Font = New System.Drawing.Font("Arial", fsize, FontStyle.Regular, GraphicsUnit.Point, 0)
        Button2.Font = New System.Drawing.Font("Arial", fsize, FontStyle.Regular, GraphicsUnit.Point, 0)
        Button3.Font = New System.Drawing.Font("Arial", fsize, FontStyle.Regular, GraphicsUnit.Point, 0)
        CheckBox1.Visible = False
        ' Only mode 1 shows the tile count controls; mode 2 adds the checkbox; mode 3 keeps the
        ' incoming tile size fixed in redraw.
        If form9mode <> 1 Then
            Command1.Visible = False
            Command2.Visible = False
            Command3.Visible = False
            Command4.Visible = False
            Label1.Visible = False
            Label2.Visible = False
            Label3.Visible = False
            Text1.Visible = False
            Text2.Visible = False
            CheckBox1.Visible = False
            Me.Text = "Mobile Atlas Tile Selection"
        End If
        If form9mode = 3 Then Me.Text = "Print page selection"
        If form9mode = 2 Then CheckBox1.Visible = True
        CheckBox1.Checked = False
        Button1.Visible = IO.File.Exists(fstem + "\" + fname + ".gts")
        form9OK = False
        gtw9 = gtw
        gth9 = gth
        ' Ceiling division: iwide 1000 and gtw 256 give Int(1255/256) = 4 tiles across.
        tw9 = Int((iwide + gtw - 1) / gtw)
        th9 = Int((ihigh + gth - 1) / gth)
        ldisptt(ihigh & " 9tiles " & gth)
        ldisptt(tw9 & " 9tiles " & th9)

        Dim rx As Rectangle
        Dim bx, by As Integer
        bx = 0
        by = 0
        ' Width and height are maximised separately, so they may come from different screens.
        For Each scr In Screen.AllScreens
            rx = scr.WorkingArea
            bx = max(bx, rx.Width)
            by = max(by, rx.Height)
        Next
        ldisptt("Window debug " & bx & " " & by)
        Me.Width = bx - 100
        Me.Left = 50
        Me.Height = by - 100
        Me.Top = 50
        Picture1.Width = Me.Width - 40
        Picture1.Height = Me.Height - 90

        ' Scales by whichever side limits the fit: a 1000x800 box and a 4000x2000 image give
        ' ratios 1.25 < 2, so jscale = 1000/4000 = 0.25.
        If Picture1.Width / Picture1.Height < iwide / ihigh Then
            jscale = Picture1.Width / iwide
        Else
            jscale = Picture1.Height / ihigh
        End If
        picw = Picture1.Width
        pich = Picture1.Height
        ' The preview is never enlarged beyond source size.
        If jscale > 1 Then jscale = 1
        ' loadfipicture needs jscale set first, and redraw needs both dib and the mark images
        ' loaded.
        loadfipicture()
        cross = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, My.Application.Info.DirectoryPath + "\cross.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        tick = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, My.Application.Info.DirectoryPath + "\tick.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        scross = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, My.Application.Info.DirectoryPath + "\scross.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        stick = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, My.Application.Info.DirectoryPath + "\stick.png", FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        redraw()
        ' Set last so the SizeChanged raised by the size assignments above does not rebuild the
        ' preview before dib and the mark images exist.
        resizeable = True
    End Sub
    Private Sub loadfipicture()
        Dim x, y, c As Integer
        Dim xh, yh, lat, lon As Double
        Dim lx, ly As Single
        Dim cc As RGBQUAD
        dib = FreeImage.Allocate(jscale * iwide, jscale * ihigh, 24)

        freeimage_clear(dib)
        If dib.IsNull Then
            MsgBox("Unable to create picture(1)")
            End
        End If
        ' Source row count used to flip ly before sampling fidib.
        c = iihigh
        For x = 0 To jscale * iwide - 1
            For y = 0 To jscale * ihigh - 1
                ' Each preview pixel is scaled back to source coordinates, converted to lon/lat
                ' with p2p9 and back to source pixels with p2p, then sampled; pixels pixel_colour
                ' rejects stay cleared.
                xy2ll(x / jscale, y / jscale, lon, lat, p2p9)
                ll2xy(lon, lat, lx, ly, p2p)
                If pixel_colour(fidib, lx, c - ly, cc) Then
                    ' FreeImage rows run bottom-up, so the preview row is flipped.
                    FreeImage.SetPixelColor(dib, x, ihigh * jscale - 1 - y, cc)
                End If

            Next
        Next
        ' Lends form2 this form's scale and a zero origin so dotracks draws onto dib at preview
        ' scale, then restores form2's scale.
        sjs = form2.jscale
        form2.jscale = jscale
        form2.srcx = 0
        form2.srcy = 0
        form2.dotracks(dib)
        form2.jscale = sjs
    End Sub
    Private Sub redraw()
        Dim j, x, y, i1, i2, j1, j2, tnw, tnh As Integer
        Dim cc As RGBQUAD
        Dim returnValue As Boolean 'placeholder

        cc.rgbBlue = 0
        cc.rgbGreen = &HA0
        cc.rgbRed = &HFF

        ' Drawing on a clone keeps grid and marks from piling up on dib between redraws.
        dab = FreeImage.Clone(dib)
        If dab.IsNull Then
            MsgBox("Unable to create picture(2)")
            End
        End If
        tnh = FreeImage.GetHeight(dab)
        'draw grid
        If form9mode <> 3 Then
            ' Ceiling tile size from the counts: iwide 1000 with 3 tiles gives Int(1002/3) = 334
            ' pixels.
            gtw9 = Int((iwide + tw9 - 1) / tw9)
            gth9 = Int((ihigh + th9 - 1) / th9)
        End If
        Text1.Text = tw9
        Text2.Text = th9
        Label3.Text = "Tiles " & gtw9 & " x " & gth9
        ' Warns when a tile has more pixels than the incoming gtw by gth size.
        If gth9 * gtw9 > gth * gtw Then
            Label3.Text = Label3.Text & "  Tiles too big?? "
        End If

        ' Vertical grid lines every gtw9 source pixels, scaled to preview and flipped against the
        ' bitmap height.
        For x = 0 To iwide Step gtw9
            For y = 0 To ihigh
                returnValue = FreeImage.SetPixelColor(dab, x * jscale, tnh - y * jscale, cc)
            Next
        Next
        For x = 0 To iwide
            For y = 0 To ihigh Step gth9
                returnValue = FreeImage.SetPixelColor(dab, x * jscale, tnh - y * jscale, cc)
            Next
        Next

        dt = 0
        nt9 = 0
        tinyicon = False
        ' Tiles under 100 preview pixels on either side get the small mark images.
        If gtw9 * jscale < 100 Or gth9 * jscale < 100 Then tinyicon = True
        If tinyicon Then ttick = stick Else ttick = tick
        If tinyicon Then tcross = scross Else tcross = cross
        ' Above 5000 tiles the dialog commits as if OK and sets form9nomore, so no selection is
        ' drawn.
        If tw9 * th9 > 5000 Then
            lmsgbox("More than 5000 tiles-no more selections possible")
            form9OK = True
            gth = gth9
            gtw = gtw9
            form9nomore = True
            Me.Close()
        Else
            ' dotiles is 1-based and column-major: tile (i1, j1) sits at j1 + i1*th9 + 1, so with
            ' th9 = 2 tile (1,0) is entry 3; the mouse handlers and .gts routines use the same
            ' order.
            For i1 = 0 To tw9 - 1  '' for each tile required
                For j1 = 0 To th9 - 1
                    dt = dt + 1
                    If (dotiles(dt) And zzor) = zzor Then
                        ' Pastes at the tile's top-left in preview coordinates, blended with alpha
                        ' 128.
                        returnValue = -FreeImage.Paste(dab, ttick, i1 * gtw9 * jscale, j1 * gth9 * jscale, 128)
                    Else
                        returnValue = -FreeImage.Paste(dab, tcross, i1 * gtw9 * jscale, j1 * gth9 * jscale, 128)
                    End If
                    If (dotiles(dt) And zzor) = zzor Then nt9 = nt9 + 1
                Next
            Next
        End If
        Label3.Text = "Tiles (" & nt9 & ") " & gtw9 & " x " & gth9
        If gth9 * gtw9 > gth * gtw Then
            Label3.Text = Label3.Text & Chr(13) & "  Tiles too big?? "
        End If
        ' The old image is disposed only after the new one is assigned, so the picture box never
        ' holds a disposed image.
        Dim oldimg As Image = Picture1.Image
        Picture1.Image = FreeImage.GetBitmap(dab)
        If oldimg IsNot Nothing Then oldimg.Dispose()
        FreeImage.Unload(dab)
    End Sub
    Private Sub Form9_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        FreeImage.Unload(cross)
        FreeImage.Unload(tick)
        FreeImage.Unload(scross)
        FreeImage.Unload(stick)
        FreeImage.Unload(dib)
    End Sub
    Dim downx, downy As Single, downb As Short
    Private Sub Picture1_MouseDown(ByVal sender As Object, ByVal eventargs As System.Windows.Forms.MouseEventArgs) Handles Picture1.MouseDown
        Dim Button As Short = eventargs.Button \ &H100000

        ' downb is 2 for a right press and 1 for any other button.
        downb = 1
        If eventargs.Button = Windows.Forms.MouseButtons.Right Then downb = 2
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = eventargs.X
        Dim Y As Single = eventargs.Y
        ' Press point kept in source pixels so MouseUp can compare it with the release point.
        downy = Y / jscale
        downx = X / jscale
    End Sub
    Private Sub Picture1_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Picture1.MouseUp
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = eventArgs.X
        Dim Y As Single = eventArgs.Y
        Dim xx, yy, xl, xh, yl, yh As Integer
        Y = Y / jscale
        X = X / jscale
        ' Tile under the release point, floored at zero.
        pixx = max(0, Int(X / gtw9))
        pixy = max(0, Int(Y / gth9))
        ' Less than 2 source pixels of movement counts as a click: a left click toggles one tile,
        ' a right click does nothing.
        If Math.Abs(Y - downy) < 2 And Math.Abs(X - downx) < 2 Then
            If downb = 1 Then
                dotiles(pixy + pixx * th9 + 1) = dotiles(pixy + pixx * th9 + 1) Xor zzor
            End If
        Else
            ' Orders the press and release tiles into a low-to-high rectangle, whichever way the
            ' drag went.
            If Int(downx / gtw9) < pixx Then
                xl = Int(downx / gtw9)
                xh = pixx
            Else
                xh = Int(downx / gtw9)
                xl = pixx
            End If
            If Int(downy / gth9) < pixy Then
                yl = Int(downy / gth9)
                yh = pixy
            Else
                yh = Int(downy / gth9)
                yl = pixy
            End If
            For xx = xl To xh
                For yy = yl To yh
                    ' Right drag copies the whole dotiles value of the tile where the drag began
                    ' onto every tile in the rectangle; left drag toggles each tile's zzor bit.
                    If downb = 2 Then
                        dotiles(yy + xx * th9 + 1) = dotiles(Int(downy / gth9) + Int(downx / gtw9) * th9 + 1)

                    Else
                        dotiles(yy + xx * th9 + 1) = dotiles(yy + xx * th9 + 1) Xor zzor
                    End If
                Next yy
            Next xx
        End If
        redraw()
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim infil As String
        Dim fnum As Integer
        ' .gts layout: width, height, tiles across, tiles down, then one line per column holding
        ' one 0/1 digit per tile down.
        infil = fstem + "\" + fname + ".gts"
        fnum = FreeFile()
        FileOpen(fnum, infil, OpenMode.Input)
        s = LineInput(fnum)
        ' A file saved for a different image size is rejected before any tile is changed.
        If Val(Trim(s)) <> iwide Then MsgBox("Width mismatch") : FileClose(fnum) : Exit Sub
        s = LineInput(fnum)
        If Val(Trim(s)) <> ihigh Then MsgBox("Height mismatch") : FileClose(fnum) : Exit Sub
        s = LineInput(fnum)
        ' The saved counts replace the current ones; redraw then recomputes the tile size from
        ' them.
        tw9 = Val(Trim(s))
        s = LineInput(fnum)
        th9 = Val(Trim(s))
        dt = 0
        For i1 = 0 To tw9 - 1  '' for each tile required
            s = LineInput(fnum)
            For j1 = 0 To th9 - 1
                dt = dt + 1
                ' Only the zzor bit is cleared and set, so other bits in dotiles keep their value.
                dotiles(dt) = dotiles(dt) And Not zzor
                If Val(Mid(s, j1 + 1, 1)) = 1 Then dotiles(dt) = dotiles(dt) Or zzor
            Next
        Next
        FileClose(fnum)
        redraw()
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim infil As String
        Dim fnum As Integer
        infil = fstem + "\" + fname + ".gts"
        ' The overwrite prompt appears only when prefwarnor is set.
        If IO.File.Exists(infil) And prefwarnor Then
            If MsgBox("OK to overwrite " & infil, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        fnum = FreeFile()
        FileOpen(fnum, infil, OpenMode.Output)
        PrintLine(fnum, iwide)
        PrintLine(fnum, ihigh)
        PrintLine(fnum, tw9)
        PrintLine(fnum, th9)
        dt = 0
        For i1 = 0 To tw9 - 1  '' for each tile required
            s = ""
            For j1 = 0 To th9 - 1
                dt = dt + 1
                If (dotiles(dt) And zzor) = zzor Then s = s & "1" Else s = s & "0"
            Next
            PrintLine(fnum, s)
        Next

        FileClose(fnum)
        ' A file now exists, so the load button is shown.
        Button1.Visible = True
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        ' Inverts the selection of every tile in the current grid.
        dt = 0
        For i1 = 0 To tw9 - 1  '' for each tile required
            For j1 = 0 To th9 - 1
                dt = dt + 1
                dotiles(dt) = dotiles(dt) Xor zzor
            Next
        Next
        redraw()
    End Sub
    Private Sub Form9_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        If resizeable Then
            ' Recomputes jscale the same way as Load and rebuilds the preview at the new scale.
            Picture1.Width = Me.Width - 50
            Picture1.Height = Me.Height - 100
            If Picture1.Width / Picture1.Height < iwide / ihigh Then
                jscale = Picture1.Width / iwide
            Else
                jscale = Picture1.Height / ihigh
            End If
            jscale = min(jscale, 1)
            picw = Picture1.Width
            pich = Picture1.Height
            ' The old preview is unloaded before loadfipicture allocates its replacement.
            FreeImage.Unload(dib)
            loadfipicture()
            redraw()
        End If
    End Sub
End Class
