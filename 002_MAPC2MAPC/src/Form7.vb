' Shows a dialog for adjusting one calibration point, indexed by ni, in the shared point arrays.
' On load it saves the point's pixel and coordinate values, then draws a crop of fidib around it
' with crosshairs and, if enabled, a 256-pixel map thumbnail centred on its position. Arrow
' buttons and numpad keys move the pixel position one step at a time, and clicks on the map move
' lat/lon. FormClosed writes the saved values back to the arrays, so Command6 undoes the edits;
' Command7 and Command1 refresh the saved values first so the current state is kept and nudged is
' set.
Option Strict Off
Option Explicit On
Partial Friend Class Form7
	Inherits System.Windows.Forms.Form
	Dim i As Integer
    Dim jj As Integer
    ''' <summary>
    ''' Left and top offsets of the point inside the crop: 100, or less near the image's top-left
    ''' edge, so the crop never starts below zero.
    ''' </summary>
    Dim nox As Integer
    ''' <summary>
    ''' nx, ny, nlat, nlon, nplat and nplon hold the values FormClosed restores; nx and ny also fix
    ''' where the crop window sits.
    ''' </summary>
    Dim ny As Integer
	Dim nx As Integer
	Dim noy As Integer
	Dim ndib As FreeImageAPI.FIBITMAP
	Dim ndab As FreeImageAPI.FIBITMAP
    Dim d As datum
    ''' <summary>
    ''' Point position converted to WGS 84 for the map request.
    ''' </summary>
    Dim wlat As Double
    Dim wlon As Double
    Dim nlat As Double
    Dim nlon As Double
    Dim nplat As Double
    Dim nplon As Double
    ''' <summary>
    ''' Last mouse position over Picture2, read by the click handler because Click does not pass
    ''' coordinates.
    ''' </summary>
    Dim wy As Integer
    Dim wx As Integer
    ''' <summary>
    ''' One WebClient reused for every thumbnail download.
    ''' </summary>
    Dim X As New Net.WebClient
    ''' <summary>
    ''' KeyPreview, set in Load, sends numpad keys here even when a control has focus; 8/2 move
    ''' up/down and 4/6 move left/right, the same as Command2 to Command5.
    ''' </summary>
    Private Sub form7_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.NumPad2 Then
            piy(ni) = piy(ni) + 1
            new_nudge()
        ElseIf e.KeyCode = Keys.NumPad8 Then
            piy(ni) = piy(ni) - 1
            new_nudge()

        ElseIf e.KeyCode = Keys.NumPad4 Then
            pix(ni) = pix(ni) - 1
            new_nudge()

        ElseIf e.KeyCode = Keys.NumPad6 Then
            pix(ni) = pix(ni) + 1
            new_nudge()
        End If
    End Sub

    Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
        ' Deletes point ni by shifting every later entry down one slot across all eight parallel
        ' arrays; jpts drops by one when ni is within 1 to jpts.
        jj = 0
        For i = 1 To jpts
            If i <> ni Then
                jj = jj + 1
                pix(jj) = pix(i)
                piy(jj) = piy(i)
                lat(jj) = lat(i)
                lon(jj) = lon(i)
                lld(jj) = lld(i)
                lln(jj) = lln(i)
                plat(jj) = plat(i)
                plon(jj) = plon(i)
            End If
        Next
        jpts = jj
        ' Copying what now sits at index ni means FormClosed writes those values back unchanged
        ' rather than undoing the compaction.
        nx = pix(ni)
        ny = piy(ni)
        nlat = lat(ni)
        nlon = lon(ni)
        nplat = plat(ni)
        nplon = plon(ni)
        nudged = True
        Me.Close()
    End Sub

    Private Sub Command2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command2.Click
        piy(ni) = piy(ni) - 1
        new_nudge()
    End Sub

	Private Sub Command3_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command3.Click
        piy(ni) = piy(ni) + 1
        new_nudge()
	End Sub
	
	Private Sub Command4_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command4.Click
        pix(ni) = pix(ni) + 1
        new_nudge()
	End Sub
	
	Private Sub Command5_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command5.Click
        pix(ni) = pix(ni) - 1
        new_nudge()
    End Sub

    Private Sub Command6_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command6.Click
        Close()
    End Sub

    Private Sub Command7_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command7.Click
        nx = pix(ni)
        ny = piy(ni)
        nlat = lat(ni)
        nlon = lon(ni)
        nplat = plat(ni)
        nplon = plon(ni)
        nudged = True
        Me.Close()
    End Sub

    Private Sub Form7_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' First line shows formatted coordinates and datum name, second line the grid reference.
        Text1.Text = form_coordinates(lat(ni), lon(ni), degf) & " " & Trim(lld(ni))
        Text1.Text = Text1.Text & vbCrLf & form_grid(lat(ni), lon(ni))
        Label1.Font = New System.Drawing.Font("Arial", fsize, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        Me.KeyPreview = True
        nx = pix(ni)
        ny = piy(ni)
        nlat = lat(ni)
        nlon = lon(ni)
        nplat = plat(ni)
        nplon = plon(ni)

        ' If nx is 40, nox becomes 40 and the crop starts at column 0; if nx is 500, it starts at
        ' 400 and the unmoved point sits 100 pixels in.
        nox = 100
        noy = 100
        If nx < 100 Then
            nox = nx
        End If
        If ny < 100 Then
            noy = ny
        End If
        Me.Text = "Adjust calibration point " & ni
        showthumb()
        new_nudge()
    End Sub

    ''' <summary>
    ''' The crop window stays at its load-time place (nx, ny), and only the crosshair moves: it is
    ''' drawn at pix(ni) - nx + nox, so one nudge shifts it by one crop pixel. The right and bottom
    ''' edges are clipped to iwide-1 and ihigh-1.
    ''' </summary>
    Private Sub new_nudge()
        ndib = Image_copy(fidib, nx - nox, ny - noy, min(nx + 100, iwide - 1), min(ny + 100, ihigh - 1))
        ' A nonzero palette count triggers a 24-bit conversion before the crosshairs are drawn.
        If FreeImageAPI.FreeImage.GetColorsUsed(ndib) Then
            ndab = FreeImageAPI.FreeImage.ConvertTo24Bits(ndib)
            FreeImageAPI.FreeImage.Unload(ndib)
            ndib = ndab
        End If
        If ndib.IsNull Then
            ' End stops the whole application, not just this form.
            lmsgbox("Unable to extract thumbnail")
            End
        End If
        If (aware Or win81) And Not dpioverride Then
            FreeImageAPI.FreeImage.SetDotsPerMeterX(ndib, 3780) ' 96dpi
        Else
            FreeImageAPI.FreeImage.SetDotsPerMeterX(ndib, form2.dpm)
        End If
        If (aware Or win81) And Not dpioverride Then
            FreeImageAPI.FreeImage.SetDotsPerMeterY(ndib, 3780)
        Else
            FreeImageAPI.FreeImage.SetDotsPerMeterY(ndib, form2.dpm)
        End If
        TextBox1.Text = piy(ni)
        TextBox2.Text = pix(ni)
        crosshairs(ndib, FreeImageAPI.FreeImage.GetHeight(ndib), pix(ni) - nx + nox, piy(ni) - ny + noy)
        ' The old bitmap is disposed only after the new one is assigned, so the PictureBox never
        ' shows a disposed image.
        Dim oldimg As System.Drawing.Image = Picture1.Image
        Picture1.Image = FreeImageAPI.FreeImage.GetBitmap(ndib)
        If oldimg IsNot Nothing Then oldimg.Dispose()
        FreeImageAPI.FreeImage.Unload(ndib)
    End Sub

    Private Sub Form7_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Restores the values saved in Load, or the ones refreshed by Command7 or Command1.
        pix(ni) = nx
        piy(ni) = ny
        lat(ni) = nlat
        lon(ni) = nlon
        plat(ni) = nplat
        plon(ni) = nplon
        Me.Close()
    End Sub

    Private Sub showthumb()
        ' On Error GoTo L0
        If Not prefthumb Then
            ' With thumbnails off, the form is shortened to hide the map area.
            Me.Height = 310
            Exit Sub
        End If
        wlat = lat(ni)
        wlon = lon(ni)
        ' Map services take WGS 84 positions, so other datums are converted with x2wgs first.
        If lld(ni) <> "WGS 84" Then
            d = datums(lln(ni))
            x2wgs(d, wlat, wlon, 0)
        End If
        If mapsupp = "x" Then
            Dim ndib As FreeImageAPI.FIBITMAP
            ndib = form2.osmthumb(wlat, wlon)
            ' zm and zp are pasted over the map at (10,10) and (214,10); Picture2_Click treats
            ' those 32-pixel squares as zoom buttons.
            FreeImageAPI.FreeImage.Paste(ndib, zm, 10, 10, 256)
            FreeImageAPI.FreeImage.Paste(ndib, zp, 214, 10, 256)
            crosshairs(ndib, 256, 128, 128)
            Picture2.BackgroundImageLayout = Windows.Forms.ImageLayout.None
            If Picture2.BackgroundImage IsNot Nothing Then Picture2.BackgroundImage.Dispose()
            Picture2.BackgroundImage = FreeImageAPI.FreeImage.GetBitmap(ndib)
            FreeImageAPI.FreeImage.Unload(ndib)
            Label5.Visible = False
            Exit Sub
        End If
        Dim thurl As String
        If googleapikey <> "" Then
            If mapsupp = "t" Then
                ' The TomTom URL lists longitude before latitude, and the Google URL lists
                ' latitude first.
                thurl = "http://api.tomtom.com/map/1/staticimage?key=" & googleapikey & "&zoom=" & thz & "&center=" & lformat(wlon, "###0.000000") & "," & lformat(wlat, "###0.000000") & "&format=png&layer=basic&style=main&width=256&height=256&view=Unified"
            Else
                thurl = "https://maps.googleapis.com/maps/api/staticmap?center=" & lformat(wlat, "###0.000000") & "," & lformat(wlon, "###0.000000") & "&zoom=" & thz & "&size=256x256&maptype=hybrid&key=" & googleapikey
                If prefgoogleroad Then
                    thurl = Replace(thurl, "hybrid", "roadmap")
                End If
            End If
            ldisptt(thurl)
            Dim by() As Byte
            Try
                ' If the download fails, Label5 stays visible in place of the map and the older
                ' thumbnail is kept.
                by = X.DownloadData(thurl)
            Catch
                Label5.Visible = True
                Exit Sub
            End Try
            ' The PNG goes to a temp file named with logno so FreeImage can load it from disk.
            System.IO.File.WriteAllBytes(System.IO.Path.GetTempPath & "\thumb" & logno & ".png", by)
            Dim pdib1 As FreeImageAPI.FIBITMAP
            Dim ndib1 As FreeImageAPI.FIBITMAP
            pdib1 = FreeImageAPI.FreeImage.Load(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, System.IO.Path.GetTempPath & "\thumb" & logno & ".png", FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            ndib1 = FreeImageAPI.FreeImage.ConvertTo24Bits(pdib1)
            FreeImageAPI.FreeImage.Paste(ndib1, zm, 10, 10, 256)
            FreeImageAPI.FreeImage.Paste(ndib1, zp, 214, 10, 256)
            crosshairs(ndib1, 256, 128, 128)
            FreeImageAPI.FreeImage.Unload(pdib1)
            Picture2.BackgroundImageLayout = Windows.Forms.ImageLayout.None
            If Picture2.BackgroundImage IsNot Nothing Then Picture2.BackgroundImage.Dispose()
            Picture2.BackgroundImage = FreeImageAPI.FreeImage.GetBitmap(ndib1)
            FreeImageAPI.FreeImage.Unload(ndib1)
            Label5.Visible = False
            Exit Sub
        End If
        ' With no API key and no "x" source, only Label5 is shown.
        Label5.Visible = True
        Exit Sub
L0:
        pdib.SetNull()
    End Sub

    Private Sub Picture2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Picture2.Click
        Dim lpx As Double
        Dim coords As Single
        Dim coordn As Single
        Dim lat1 As Double
        Dim deltax As Double
        If wx >= 10 And wx <= 42 And wy >= 10 And wy <= 42 Then ' inside -
            ' Zoom is kept between 8 and 17.
            If thz > 8 Then
                thz = thz - 1
            End If
            showthumb()
            Exit Sub
        ElseIf wx >= 214 And wx <= 246 And wy >= 10 And wy <= 42 Then ' +
            If thz < 17 Then
                thz = thz + 1
            End If
            showthumb()
            Exit Sub
        End If
        ' Spherical Mercator: a 256-pixel image at zoom thz spans 2*kpi/2^thz radians, so at zoom
        ' 10 one pixel is 360/(1024*256), about 0.00137 degrees; clicking 10 pixels right of
        ' centre adds about 0.0137 degrees of longitude.
        deltax = kpi * 2 / (2 ^ thz) / 256
        ' Forward Mercator y for the current latitude; a screen offset below centre lowers y, and
        ' the inverse 2*atan(exp(y)) - kpi/2 gives the new latitude.
        lpx = Math.Log((1 + Math.Sin(lat(ni) * kdeg2rad)) / (1 - Math.Sin(lat(ni) * kdeg2rad))) / 2
        lat1 = lon(ni) * kdeg2rad
        lpx = lpx - (wy - 128) * deltax
        coordn = (lat1 + (wx - 128) * deltax) / kdeg2rad
        coords = (2 * Math.Atan(Math.Exp(lpx)) - kpi / 2) / kdeg2rad
        lat(ni) = coords
        lon(ni) = coordn


        Text1.Text = form_coordinates(lat(ni), lon(ni), degf) & " " & Trim(lld(ni))
        Text1.Text = Text1.Text & vbCrLf & form_grid(lat(ni), lon(ni))
        Dim pixx As Single
        Dim piyy As Single
        ' plat and plon are taken from p2pn and p2pe after the ll2xy call; pixx and piyy are not
        ' used afterwards.
        ll2xy(lat(ni), lon(ni), pixx, piyy, p2p)
        plat(ni) = p2pn
        plon(ni) = p2pe
        showthumb()
    End Sub

    Private Sub Picture2_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Picture2.MouseMove
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = eventArgs.X
        Dim Y As Single = eventArgs.Y
        ' Saves the pointer position for the next Picture2 click.
        wx = X
        wy = Y

    End Sub

End Class
