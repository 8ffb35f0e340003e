Imports System.IO
Imports System.Runtime.InteropServices

Public Class form8

    Private Sub form8_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' mspath is only set when the merged map is saved, remerge only when another map follows.
        mspath = ""
        remerge = False
        CheckBox1.Checked = False
        Label1.Text = "Base map : " & mpath1 & "  (" & widea & " x " & higha & ")"
        Label2.Text = "Merge map : " & mpath2 & "  (" & wideb & " x " & highb & ")"
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim s As String
        Dim fif As FREE_IMAGE_FORMAT
        Cursor.Current = Cursors.WaitCursor
        If Not merge() Then
            Cursor.Current = Cursors.Default
            Exit Sub
        End If
        Cursor.Current = Cursors.Default
        If CheckBox1.Checked Then
            remerge = True
        ElseIf CheckBox2.Checked Then
            s = Form1.putfile("Save merged map", Path.GetFileNameWithoutExtension(mpath1) & "_merged", "PNG files|*.png|TIF files|*.tif|JPG files|*.jpg")
            If s <> "" Then
                fif = FreeImage.GetFIFFromFilename(s)
                If fif = FREE_IMAGE_FORMAT.FIF_JPEG Then
                    If Not FreeImage.Save(fif, fidib, s, jq) Then lmsgbox("Unable to save " & s) : s = ""
                Else
                    If Not FreeImage.Save(fif, fidib, s, FREE_IMAGE_SAVE_FLAGS.DEFAULT) Then lmsgbox("Unable to save " & s) : s = ""
                End If
            End If
            If s <> "" Then
                mspath = s
                ipath = s
                fipath = s
                fstem = Path.GetDirectoryName(s)
            End If
        End If
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Merges map B (dibb, mb, wideb x highb) into the calibration of base map A (diba, ma,
    ''' widea x higha). The new image spans both maps at A's scale: A is pasted in, then B is
    ''' warped onto it by warp_piece and drawn over A wherever B has pixels. The result is left in
    ''' fidib/diba, p2p/ma, iwide/widea and ihigh/higha, and the old images are freed.
    ''' </summary>
    Private Function merge() As Boolean
        Dim minx, miny, maxx, maxy As Single
        Dim bminx, bminy, bmaxx, bmaxy As Single
        Dim mnlat, mxlat, mnlon, mxlon, mnn, mxn, mne, mxe As Double
        Dim la, lo, gn, ge As Double
        Dim px, py As Single
        Dim bx, by As Integer
        Dim ox, oy, nw, nh, bx1, bx2, by1, by2 As Integer
        Dim pw As world
        Dim canvas, adib, piece As FIBITMAP
        Dim usegrid As Boolean
        Dim row() As Byte
        Dim pline As IntPtr
        Dim tb, tg, tr As Byte

        ' B's outline is sampled at eight steps along each edge, in A's pixels, in latitude and
        ' longitude and in B's grid.
        bminx = 1.0E+30 : bminy = 1.0E+30 : bmaxx = -1.0E+30 : bmaxy = -1.0E+30
        mnlat = 999 : mxlat = -999 : mnlon = 999 : mxlon = -999
        mnn = 1.0E+300 : mxn = -1.0E+300 : mne = 1.0E+300 : mxe = -1.0E+300
        For i As Integer = 0 To 31
            Dim f As Double = (i Mod 8) / 8
            Select Case i \ 8
                Case 0 : bx = f * (wideb - 1) : by = 0
                Case 1 : bx = wideb - 1 : by = f * (highb - 1)
                Case 2 : bx = (1 - f) * (wideb - 1) : by = highb - 1
                Case Else : bx = 0 : by = (1 - f) * (highb - 1)
            End Select
            xy2ll(bx, by, la, lo, mb)
            mnlat = Math.Min(mnlat, la) : mxlat = Math.Max(mxlat, la)
            mnlon = Math.Min(mnlon, lo) : mxlon = Math.Max(mxlon, lo)
            xy2g(bx, by, gn, ge, mb)
            mnn = Math.Min(mnn, gn) : mxn = Math.Max(mxn, gn)
            mne = Math.Min(mne, ge) : mxe = Math.Max(mxe, ge)
            ll2xy(la, lo, px, py, ma)
            If Single.IsNaN(px) Or Single.IsNaN(py) Then
                lmsgbox("Unable to place merge map on base map")
                Return False
            End If
            bminx = Math.Min(bminx, px) : bminy = Math.Min(bminy, py)
            bmaxx = Math.Max(bmaxx, px) : bmaxy = Math.Max(bmaxy, py)
        Next
        ' The new image covers A (0..widea - 1, 0..higha - 1) and B's outline.
        minx = Math.Min(0, bminx) : miny = Math.Min(0, bminy)
        maxx = Math.Max(widea - 1, bmaxx) : maxy = Math.Max(higha - 1, bmaxy)
        ' ox, oy (zero or negative) is where the new image starts in A's pixels.
        ox = Int(minx)
        oy = Int(miny)
        nw = Int(maxx) - ox + 1
        nh = Int(maxy) - oy + 1
        Form1.disptt("Merged map will be " & nw & " pixels wide by " & nh & " high")

        ' A's calibration moved to the new origin. With X = x + ox and Y = y + oy,
        ' x0 + X*tf1 + Y*tf3 + X*Y*tfxy regroups into the same form in x and y.
        pw = ma
        pw.x0 = ma.x0 + ox * ma.tf1 + oy * ma.tf3 + ox * oy * ma.tfxy
        pw.y0 = ma.y0 + ox * ma.tf2 + oy * ma.tf4 + ox * oy * ma.tfyx
        pw.tf1 = ma.tf1 + oy * ma.tfxy
        pw.tf3 = ma.tf3 + ox * ma.tfxy
        pw.tf2 = ma.tf2 + oy * ma.tfyx
        pw.tf4 = ma.tf4 + ox * ma.tfyx
        pw.wide = nw
        pw.high = nh
        pw.diag = Math.Sqrt(CDbl(nw) * nw + CDbl(nh) * nh)

        canvas = FreeImage.Allocate(nw, nh, 24)
        If canvas.IsNull Then
            lmsgbox("Unable to allocate memory for merged map " & nw & " x " & nh)
            Return False
        End If
        ' The background is the transparent colour, in FreeImage's blue, green, red byte order.
        tb = preftransrgb.rgbBlue : tg = preftransrgb.rgbGreen : tr = preftransrgb.rgbRed
        ReDim row(nw * 3 - 1)
        For x As Integer = 0 To nw - 1
            row(x * 3) = tb : row(x * 3 + 1) = tg : row(x * 3 + 2) = tr
        Next
        For y As Integer = 0 To nh - 1
            Marshal.Copy(row, 0, FreeImage.GetScanLine(canvas, y), nw * 3)
        Next
        adib = FreeImage.ConvertTo24Bits(diba)
        If adib.IsNull OrElse Not FreeImage.Paste(canvas, adib, -ox, -oy, 256) Then
            lmsgbox("Unable to paste base map into merged map")
            freeimage_unload(adib)
            freeimage_unload(canvas)
            Return False
        End If
        freeimage_unload(adib)

        ' warp_piece reads B through the globals: ma is its source calibration, p2p decides a
        ' direct copy at the same scale, fidib/iwide/ihigh are B's image, and the bounds are in
        ' grid units when it works in the grid, otherwise in latitude/longitude.
        p2pw = pw
        ma = mb
        p2p = mb
        fidib = dibb
        iwide = wideb
        ihigh = highb
        usegrid = (p2pw.grid = mb.grid And p2pw.datum = mb.datum And p2pw.zone = mb.zone) _
            And Not (p2pw.grid = 0 Or p2pw.grid = -3 Or p2pw.grid = -8)
        If usegrid Then
            minlata = mnn : maxlata = mxn : minlona = mne : maxlona = mxe
        Else
            minlata = mnlat : maxlata = mxlat : minlona = mnlon : maxlona = mxlon
        End If
        ' Only B's part of the new image is warped: its box in new pixels, one pixel wider.
        bx1 = Math.Max(0, Int(bminx) - ox - 1)
        by1 = Math.Max(0, Int(bminy) - oy - 1)
        bx2 = Math.Min(nw - 1, Int(bmaxx) - ox + 1)
        by2 = Math.Min(nh - 1, Int(bmaxy) - oy + 1)
        ' warp_piece hands back the shared dibtile or dib520 for 256 and 520 square pieces.
        If (bx2 - bx1 + 1 = 256 Or bx2 - bx1 + 1 = 520) And (by2 - by1 + 1 = 256 Or by2 - by1 + 1 = 520) Then
            If bx1 > 0 Then bx1 = bx1 - 1 Else bx2 = bx2 - 1
        End If
        piece = Form1.warp_piece(bx1, bx2, by1, by2, 16, 24, preftransrgb, True)

        ' B's pixels go over the canvas except where B is the transparent colour. The piece's
        ' scanlines run bottom-up from by2, the canvas's from nh - 1.
        Dim pwid As Integer = bx2 - bx1 + 1
        Dim prow(pwid * 3 - 1) As Byte
        Dim crow(pwid * 3 - 1) As Byte
        For iy As Integer = by1 To by2
            Marshal.Copy(FreeImage.GetScanLine(piece, by2 - iy), prow, 0, pwid * 3)
            pline = IntPtr.Add(FreeImage.GetScanLine(canvas, nh - 1 - iy), bx1 * 3)
            Marshal.Copy(pline, crow, 0, pwid * 3)
            For x As Integer = 0 To pwid - 1
                If prow(x * 3) <> tb Or prow(x * 3 + 1) <> tg Or prow(x * 3 + 2) <> tr Then
                    crow(x * 3) = prow(x * 3)
                    crow(x * 3 + 1) = prow(x * 3 + 1)
                    crow(x * 3 + 2) = prow(x * 3 + 2)
                End If
            Next
            Marshal.Copy(crow, 0, pline, pwid * 3)
        Next
        freeimage_unload(piece)

        freeimage_unload(dibb)
        freeimage_unload(diba)
        If Not vcdib.IsNull Then freeimage_unload(vcdib)
        diba = canvas
        fidib = canvas
        ma = pw
        p2p = pw
        iwide = nw
        ihigh = nh
        widea = nw
        higha = nh
        inproj = inproja

        ' Corner points and the latitude/longitude fit for the merged map, clockwise from top-left.
        pix(1) = 0 : piy(1) = 0
        pix(2) = iwide - 1 : piy(2) = 0
        pix(3) = iwide - 1 : piy(3) = ihigh - 1
        pix(4) = 0 : piy(4) = ihigh - 1
        jpts = 4
        For j As Integer = 1 To jpts
            xy2ll(pix(j), piy(j), lat(j), lon(j), p2p)
            plat(j) = p2pn
            plon(j) = p2pe
            lld(j) = "WGS 84"
            lln(j) = wgs84
        Next
        p2ll.Initialize()
        p2ll.grid = 0
        Form1.fit(lat, lon, pix, piy, p2ll, "L", jpts)
        p2ll.datum = p2p.datum
        mall = p2ll
        mapchanged = True
        calchanged = True
        Form1.disptt("Done merge")
        Return True
    End Function
End Class
