Imports System.Drawing.Printing

''' <summary>
''' Prints the loaded map (fidib). The map is cut into pages of the printable area at prefprdpi
''' dots per inch; Form9 in mode 3 shows the pages (gtw by gth map pixels, selection in dotiles bit
''' zzor) and the selected ones are printed in column order, with a latitude/longitude grid when
''' printgrid is set.
''' </summary>
Public Class Form21
    Dim pagecol(), pagerow() As Integer
    Dim npages, pageno, dpi As Integer

    Private Sub Form21_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBox1.Text = prefprdpi
        CheckBox1.Checked = printgrid
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim doc As New PageImagePrintDocument
        Dim area As Rectangle
        Dim tw, th, i1, j1, dt As Integer
        Dim s As String

        If fidib.IsNull Then
            MsgBox("No map loaded")
            Exit Sub
        End If
        If Val(TextBox1.Text) < 10 Then
            MsgBox("Invalid resolution")
            Exit Sub
        End If
        dpi = Val(TextBox1.Text)
        prefprdpi = dpi
        printgrid = CheckBox1.Checked

        ' The printable area is in hundredths of an inch, so a page holds area * dpi / 100 map
        ' pixels. For example, 7.27 inches at 100 dpi gives 727 pixels.
        area = doc.printable_area()
        gtw = Int(area.Width * dpi / 100)
        gth = Int(area.Height * dpi / 100)
        tw = Int((iwide + gtw - 1) / gtw)
        th = Int((ihigh + gth - 1) / gth)

        ' Every page starts selected; Form9 toggles bit zzor of dotiles, column by column from 1.
        If UBound(dotiles) < tw * th Then ReDim dotiles(tw * th)
        zzor = 1
        For dt = 1 To UBound(dotiles)
            dotiles(dt) = 1
        Next
        form9mode = 3
        p2p9 = p2p
        iihigh = ihigh
        Form9.ShowDialog()
        If Not form9OK Then Exit Sub

        ReDim pagecol(tw * th)
        ReDim pagerow(tw * th)
        npages = 0
        dt = 0
        For i1 = 0 To tw - 1
            For j1 = 0 To th - 1
                dt = dt + 1
                If (dotiles(dt) And zzor) = zzor Then
                    pagecol(npages) = i1
                    pagerow(npages) = j1
                    npages = npages + 1
                End If
            Next
        Next
        If npages = 0 Then
            MsgBox("No pages selected")
            Exit Sub
        End If

        pageno = 0
        doc.DocumentName = fname
        doc.outpath = temppath
        AddHandler doc.PrintPage, AddressOf print_page
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        doc.PrintOut(dpi)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        If doc.pagefiles.Count > 0 Then
            s = "Printed " & doc.pagefiles.Count & " pages to " & doc.outpath
        Else
            s = "Printed " & npages & " pages"
        End If
        ldisptt(s)
        Form1.disptt(s)
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Draws page pageno: its piece of fidib at dpi, from the top left of the printable area.
    ''' </summary>
    Private Sub print_page(sender As Object, e As PrintPageEventArgs)
        Dim x0, y0, w, h As Integer
        Dim piece As FIBITMAP
        Dim bmp As Bitmap
        Dim dest As RectangleF

        x0 = pagecol(pageno) * gtw
        y0 = pagerow(pageno) * gth
        ' The last column and row may be narrower than a full page.
        w = Math.Min(gtw, iwide - x0)
        h = Math.Min(gth, ihigh - y0)
        dest = New RectangleF(e.MarginBounds.Left, e.MarginBounds.Top, w * 100.0F / dpi, h * 100.0F / dpi)
        piece = FreeImage.Copy(fidib, x0, y0, x0 + w, y0 + h)
        If Not piece.IsNull Then
            bmp = FreeImage.GetBitmap(piece)
            e.Graphics.DrawImage(bmp, dest)
            bmp.Dispose()
            freeimage_unload(piece)
        End If
        If printgrid Then print_grid(e.Graphics, dest, x0, y0, w, h)
        pageno = pageno + 1
        e.HasMorePages = pageno < npages
    End Sub

    ''' <summary>
    ''' Latitude/longitude lines over one page. The spacing starts at half a minute and doubles
    ''' (16 becomes 15) until no more than 8 lines span the page's latitude range; each line is
    ''' drawn through 40 points mapped with ll2xy and labelled where it enters the page, longitudes
    ''' from the top.
    ''' </summary>
    Private Sub print_grid(g As Graphics, dest As RectangleF, x0 As Integer, y0 As Integer, w As Integer, h As Integer)
        Dim minlat, maxlat, minlon, maxlon, la, lo, k As Double
        Dim cx(3), cy(3), i As Integer
        Dim pts(40) As PointF
        Dim px, py As Single
        Dim labelled As Boolean
        Dim pn As New Pen(Color.Black, 0.5F)
        Dim fnt As New Font("Arial", 7)

        cx(0) = x0 : cy(0) = y0
        cx(1) = x0 + w : cy(1) = y0
        cx(2) = x0 : cy(2) = y0 + h
        cx(3) = x0 + w : cy(3) = y0 + h
        minlat = 999 : maxlat = -999 : minlon = 999 : maxlon = -999
        For i = 0 To 3
            xy2ll(cx(i), cy(i), la, lo, p2p)
            minlat = Math.Min(minlat, la) : maxlat = Math.Max(maxlat, la)
            minlon = Math.Min(minlon, lo) : maxlon = Math.Max(maxlon, lo)
        Next
        If maxlat <= minlat Or maxlon <= minlon Then Exit Sub

        k = 0.5
        Do While (maxlat - minlat) * 60 / k > 8
            k = k * 2
            If k = 16 Then k = 15
        Loop
        k = k / 60

        g.SetClip(dest)
        la = Math.Floor(minlat / k) * k
        Do While la <= maxlat
            labelled = False
            For i = 0 To 40
                ll2xy(la, minlon + (maxlon - minlon) * i / 40, px, py, p2p)
                pts(i) = New PointF(dest.Left + (px - x0) * 100.0F / dpi, dest.Top + (py - y0) * 100.0F / dpi)
                If Not labelled And dest.Contains(pts(i)) Then
                    g.DrawString(lformat(la, "0.0###"), fnt, Brushes.Black, pts(i))
                    labelled = True
                End If
            Next
            g.DrawLines(pn, pts)
            la = la + k
        Loop
        lo = Math.Floor(minlon / k) * k
        Do While lo <= maxlon
            labelled = False
            For i = 0 To 40
                ll2xy(maxlat - (maxlat - minlat) * i / 40, lo, px, py, p2p)
                pts(i) = New PointF(dest.Left + (px - x0) * 100.0F / dpi, dest.Top + (py - y0) * 100.0F / dpi)
                If Not labelled And dest.Contains(pts(i)) Then
                    g.DrawString(lformat(lo, "0.0###"), fnt, Brushes.Black, pts(i))
                    labelled = True
                End If
            Next
            g.DrawLines(pn, pts)
            lo = lo + k
        Loop
        g.ResetClip()
        pn.Dispose()
        fnt.Dispose()
    End Sub
End Class
