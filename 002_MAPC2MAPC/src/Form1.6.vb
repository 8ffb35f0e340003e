' Turns map calibration points into two transforms, p2ll from pixels to latitude/longitude and p2p
' from pixels to projected coordinates, then applies any cropping, collar removal, darkening and
' shift set in the preferences. calccal first converts every point to WGS 84. For maps that cross
' 180 degrees it also moves longitudes into one continuous range. It then tries a bilinear or
' fitted solution and falls back to a two-point rotation-and-scale solution when there are only
' two points or a fit fails. Cropping and the final scale read p2p and p2ll, so they run after
' both are set. getbline separately reads one CR-ended line from a file.
Option Compare Text
Imports System.Math
Imports MAPC2MAPC.mmod
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports FreeImageAPI
Imports BitMiracle.LibTiff.Classic
Imports BitMiracle.TiffColormap
Imports System
Imports System.IO.Path
Imports Microsoft.Win32


Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' loading is used only to decide whether the collar is removed.
    ''' </summary>
    Friend Sub calccal(ByVal loading As Boolean)
        Dim gline As String
        Dim aleu As Boolean
        Dim lat0, lon0 As Double
        Dim x0, y0 As Single
        Dim os5 As String
        Dim os4, ose As Double
        Dim lat1, lon1, l10, l1plon, dp, dpp, tp, tp2 As Double
        Dim refit As Boolean = False
        disptt("Input datum is " + datums(p2p.datum).name)

        ' For a gridded input that is not p2g or tab, the grid takes the input datum and grcalcd
        ' is marked "x".
        If grno > 0 And inext <> "p2g" And inext <> "tab" Then
            grids(grno).grdatum = datums(indati)
            grcalcd = "x"
        End If
        aleut = False
        If jpts = 2 Then aleu = True
        If debug Then
            For kp As Integer = 1 To jpts
                ldisptt(lat(kp) & " calccal " & lon(kp))
            Next
        End If
        disptt("Map is " & iwide & " wide by " & ihigh & " high")
        Dim st As String
        For kp As Integer = 1 To jpts

            st = "Calibration point " & lformat(lat(kp), "##0.000000") & " " & lformat(lon(kp), "##0.000000") & " " _
                & Format(pix(kp), "####0") & " " & Format(piy(kp), "####0")
            ' Each point is converted in place and relabelled WGS 84 at 56, so a repeated call
            ' skips the conversion.
            If lld(kp) <> "WGS 84" Then
                x2wgs(datums(lln(kp)), lat(kp), lon(kp))
                st = st & " " & Trim(lld(kp)) & " converted to " & lformat(lat(kp), "##0.000000") & " " & lformat(lon(kp), "##0.000000")
            End If
            If ingb(lat(kp), lon(kp)) Then
                ll2os(lat(kp), lon(kp), os5, ose, os4)
                st = st & " (OS) " & os5 & " " & lformat(os4, "00000.00") & " " & lformat(ose, "00000.00")
            End If
            disptt(st)

            lld(kp) = "WGS 84"
            If lon(kp) > 180 Or lon(kp) < -180 Then aleut = True
        Next
        If aleut And batchmode <> "-mt" And Not prefdateline Then
            lmsgbox("This version may not handle maps across 180E/180W")
        End If
        ' Negative longitudes gain 360 so the range is continuous: -179.5 becomes 180.5, next to
        ' 179.5. For Mercator, plon moves by 2π to match.
        If aleut Then
            For kp As Integer = 1 To jpts
                If lon(kp) < 0 Then
                    lon(kp) = lon(kp) + 360
                    If inproj = "mercator" Then plon(kp) = plon(kp) + 2 * kpi
                End If
            Next
        End If
        ' The two-point solution at l0 does not set these cross terms, so they stay zero there.
        p2p.tfxy = 0
        p2p.tfyx = 0
        p2ll.tfxy = 0
        p2ll.tfyx = 0
        Do
            If p2p.grid = 0 Then p2p.datum = indati
            ' With two points, Mercator adds a corner point that takes point 1's longitude and
            ' pixel x and point 2's latitude and pixel y. For example, (50,0) and (51,1) add
            ' (51,0). This lets x and y scale separately.
            If ((p2p.grid = 0) Or (p2p.grid = -3)) And inproj = "mercator" Then
                p2p.grid = -3
                If jpts = 2 Then
                    lon(3) = lon(1) : pix(3) = pix(1)
                    lat(3) = lat(2) : piy(3) = piy(2)
                    jpts = 3
                End If
                For kp As Integer = 1 To jpts
                    plon(kp) = lon(kp) * kdeg2rad
                    plat(kp) = lat2merc(lat(kp))
                Next
            End If
            ' Grid -8 uses the same corner point, but projected latitude is ln((1+sin φ)/(1−sin
            ' φ))/2, the isometric latitude on a sphere.
            If p2p.grid = -8 And inproj = "mercator" Then
                If jpts = 2 Then
                    lon(3) = lon(1) : pix(3) = pix(1)
                    lat(3) = lat(2) : piy(3) = piy(2)
                    jpts = 3
                End If
                For kp As Integer = 1 To jpts
                    plon(kp) = lon(kp) * kdeg2rad
                    plat(kp) = Log((1 + Sin(lat(kp) * kdeg2rad)) / (1 - Sin(lat(kp) * kdeg2rad))) / 2
                Next
            End If
            ' Stretching adds the same corner point and also copies its projected values.
            If jpts = 2 And prefstretch Then
                lon(3) = lon(1) : plon(3) = plon(1) : pix(3) = pix(1)
                lat(3) = lat(2) : plat(3) = plat(2) : piy(3) = piy(2)
                jpts = 3
            End If
            disptt("Projection " & inproj)
            If p2p.grid = 0 Then
                For kp As Integer = 1 To jpts
                    plat(kp) = lat(kp)
                    plon(kp) = lon(kp)
                Next
            End If

            If jpts > 2 Then
                ' Bilinear needs exactly four points accepted by bilok. p2ll then takes p2p's
                ' setup and all lat/lon fitting is skipped.
                If prefbilinear And jpts = 4 AndAlso bilok() Then

                    bi_setup(p2p)
                    disptt("Using BiLinear interpolation")

                    p2ll = p2p
                    GoTo l1
                End If
                ' Only these cases refit p2p: tfw Mercator with projection data, pdf Mercator, and
                ' any extension other than p2g, tfw, pdf or qct.
                If inext = "tfw" And inproj = "mercator" And prjdata <> "no prj" Then
                    fit(plat, plon, pix, piy, p2p, "L", jpts)
                End If
                If inext = "pdf" And inproj = "mercator" Then
                    fit(plat, plon, pix, piy, p2p, "L", jpts)
                End If
                If (inext <> "p2g") And (inext <> "tfw") And (inext <> "pdf") And (inext <> "qct") And jpts > 2 Then
                    fit(plat, plon, pix, piy, p2p, "L", jpts)
                End If
                ' The synthesised point 3 gets its lat/lon from the projected fit, so the lat/lon
                ' fit agrees with it.
                If aleu And p2p.grid <> 0 And prefstretch Then xy2ll(pix(3), piy(3), lat(3), lon(3), p2p)
                Dim el As Boolean = False
                ' qct never fits lat/lon, so el stays False and the loop exits.
                If inext <> "qct" Then el = Not fit(lat, lon, pix, piy, p2ll, "L", jpts)
                ' When the lat/lon fit fails, the loop runs once more with two points and
                ' stretching off; if that fails too, the two-point solution is used.
                If Not el Then Exit Do
                If refit Then jpts = 2 : GoTo l0
                lmsgbox("Unable to calculate fit : result may not be accurate")
                jpts = 2
                prefstretch = False
                refit = True
            Else
                GoTo l0
            End If
        Loop
        ' A successful fit always marks p2ll as plain lat/lon.
        p2ll.grid = 0
        GoTo l1
l0:
        la1 = 1 : la2 = 2
        lat1 = (lat(la1) + lat(la2)) / 2 : lon1 = (lon(la1) + lon(la2)) / 2
        ' From their use in d1 and in the metres/pixel output, l10 and l1plon are metres per
        ' degree of longitude and latitude at the midpoint.
        aspect(lat1, unaleut(lon1), l10, l1plon)
        dp = l1plon / l10
        ' d1 is the ground distance in metres and d2 the pixel distance, so d3 is metres per
        ' pixel. For example, 1500 m over 500 pixels gives 3.
        d1 = Sqrt((l1plon * (lat(la1) - lat(la2))) ^ 2 + (l10 * (lon(la1) - lon(la2))) ^ 2)
        ldisptt("d1=" & d1)
        d2 = Sqrt((piy(la2) - piy(la1)) ^ 2 + (pix(la2) - pix(la1)) ^ 2)
        d3 = d1 / d2
        ldisptt("d1= " & d1) : ldisptt("d2= " & d2)
        disptt("d3= " & d3 & " metres/pixel")
        tp = 0
        ' An exact π/2 stands in for vertical lines to avoid dividing by zero. Latitude is negated
        ' in dpp and ddp because pixel y grows downward. tp2 and tp1 are the image rotation
        ' against lat/lon and projected axes.
        If pix(la1) = pix(la2) Then tp = 1.570795 Else tp = Atan((piy(la2) - piy(la1)) / (pix(la2) - pix(la1)))
        dpp = 0
        If lon(la2) = lon(la1) Then dpp = 1.570795 Else dpp = Atan(dp * -1 * (lat(la2) - lat(la1)) / (lon(la2) - lon(la1)))
        Dim ddp, tp1 As Double
        ddp = 0
        If plon(la2) = plon(la1) Then ddp = 1.570795 Else ddp = Atan(-1 * (plat(la2) - plat(la1)) / (plon(la2) - plon(la1)))
        tp2 = tp - dpp
        tp1 = tp - ddp
        ldisptt("t1= " & tp)
        ldisptt("t2= " & dpp & " " & ddp)
        disptt("t3= " & tp2 & " rotation " & tp2 * 180 / 3.14159 & " degrees")
        disptt("t3p= " & tp1 & " rotation " & tp1 * 180 / 3.14159 & " degrees")
        ' w1 and w2 give degrees per pixel. w2 is negative because latitude falls as y rises.
        w2 = d3 / l1plon * -1
        ldisptt("w2= " & w2)
        w1 = d3 / l10
        ldisptt("w1= " & w1)
        ldisptt("cost3 " & Cos(tp2))
        ldisptt("sint3 " & Sin(tp2))

        ' The result is lon = x0 + x·tf1 + y·tf3 and lat = y0 + x·tf2 + y·tf4. With tp2 = 0 this
        ' reduces to tf1 = w1, tf4 = w2 and no cross terms.
        p2ll.tf1 = w1 * Cos(tp2)
        p2ll.tf2 = -1 * w2 * Sin(tp2)
        p2ll.tf3 = w1 * Sin(tp2)
        p2ll.tf4 = w2 * Cos(tp2)

        p2p.tf1 = d3 * Cos(tp1)
        p2p.tf2 = d3 * Sin(tp1)
        p2p.tf3 = d3 * Sin(tp1)
        p2p.tf4 = -1 * d3 * Cos(tp1)


        ' The offsets make point 1 map exactly onto its coordinates, and point 2 follows from
        ' scale and rotation. The x2calc and y2calc output checks this.
        p2ll.x0 = lon(la1) - pix(la1) * p2ll.tf1 - piy(la1) * p2ll.tf3
        p2ll.y0 = lat(la1) - pix(la1) * p2ll.tf2 - piy(la1) * p2ll.tf4
        p2p.x0 = plon(la1) - pix(la1) * p2p.tf1 - piy(la1) * p2p.tf3
        p2p.y0 = plat(la1) - pix(la1) * p2p.tf2 - piy(la1) * p2p.tf4
        If p2p.grid = 0 Then p2p = p2ll

        ldisptt(pix(la1) & " xy " & piy(la1))
        ldisptt(pix(la2) & " xy " & piy(la2))
        ldisptt(lon(la1) & " xy " & lat(la1))
        ldisptt(lon(la2) & " xy " & lat(la2))
        ldisptt(plon(la1) & " xy " & plat(la1))
        ldisptt(plon(la2) & " xy " & plat(la2))

        ldisptt("x2calc " & lon(la1) + (pix(la2) - pix(la1)) * p2ll.tf1 + (piy(la2) - piy(la1)) * p2ll.tf3)
        ldisptt("y2calc " & lat(la1) + (pix(la2) - pix(la1)) * p2ll.tf2 + (piy(la2) - piy(la1)) * p2ll.tf4)
        ldisptt("tf1=" & p2ll.tf1)
        ldisptt("tf2=" & p2ll.tf2)
        ldisptt("tf3=" & p2ll.tf3)
        ldisptt("tf4=" & p2ll.tf4)
        ldisptt("x0calc " & p2ll.x0)
        ldisptt("y0calc " & p2ll.y0)

l1:
        Cursor.Current = Cursors.WaitCursor
        ' For these formats the crop outline is held in lat/lon and converted to pixels. kap, wci
        ' and qct use ll2xy; pdf and tif use g2xy. Four or more vertices set polygon state 3.
        If inext = "kap" Or inext = "pdf" Or inext = "wci" Or inext = "tif" Or inext = "qct" Then
            For n As Integer = 1 To ncvert
                If inext = "kap" Or inext = "wci" Or inext = "qct" Then
                    ll2xy(cvlat(n), doaleut(cvlon(n)), x0, y0, p2p)
                Else
                    g2xy(cvlat(n), doaleut(cvlon(n)), x0, y0, p2p)
                End If
                cvertx(n) = Int(x0)
                cverty(n) = Int(y0)
                ldisptt(x0 & " crx " & y0)
            Next
            If ncvert > 3 Then
                cropstate = 3
                If prefcropkap Then do_crop()
            End If
            ' The pdf vertices go to pixels and back, with CInt rounding, so their lat/lon lie on
            ' whole pixels.
            If inext = "pdf" Then
                For n As Integer = 1 To ncvert
                    g2xy(cvlat(n), cvlon(n), x0, y0, p2p)
                    xy2ll(CInt(x0), CInt(y0), cvlat(n), cvlon(n), p2p)

                Next
            End If
        ElseIf jpts = 4 And prefcropmap Then
            For i As Integer = 1 To 4
                cvertx(i) = pix(i)
                cverty(i) = piy(i)
            Next
            ncvert = 4 : cropstate = 3 : do_crop()
        End If
        ' Entries 101 onward hold the map crop outline. prefcropmpx fills their lat/lon from their
        ' pixels.
        If inext = "map" And (prefcropmpl Or prefcropmpx Or prefcropmpc) Then
            For i As Integer = 1 To mpts
                If prefcropmpx Then xy2ll(pix(100 + i), piy(100 + i), lat(100 + i), lon(100 + i), p2p)
            Next
            ' A projected map (grid not 0 or -3) is first warped to lat/lon. ma holds the source
            ' transform and mb the grid-0 copy. Undo is dropped afterwards.
            If p2p.grid <> 0 And p2p.grid <> -3 Then
                aspect(p2ll.y0, p2ll.x0, l10, l1plon)
                d3 = l10 * Sqrt(Math.Pow(p2ll.tf1, 2) + Math.Pow(p2ll.tf3, 2))
                ma = p2p
                p2p.grid = 0
                mb = p2p
                warp_map()
                lose_undo()
            End If
            ' The box starts inverted so the first point sets both edges. For example, x values 40
            ' and 900 give crx1 40 and crx2 900.
            crx2 = 0 : cry2 = 0
            crx1 = iwide - 1 : cry1 = ihigh - 1
            If prefcropmpc Then mpts = jpts
            For i As Integer = 1 To mpts
                If prefcropmpc Then
                    lat(100 + i) = lat(i)
                    lon(100 + i) = lon(i)
                End If
                ll2xy(lat(100 + i), lon(100 + i), x0, y0, p2p)
                cvertx(i) = x0 : cverty(i) = y0
                crx1 = min(Int(x0), crx1) : cry1 = min(Int(y0), cry1)
                ldisptt(crx1 & " cr1 " & cry1)
                crx2 = max(x0, crx2) : cry2 = max(y0, cry2)
                ldisptt(crx2 & " cr2 " & cry2)
            Next
            cropstate = 1
            ' More than four points crop to the polygon; otherwise the rectangle is used.
            If mpts > 4 Then ncvert = mpts : cropstate = 3
            do_crop()
            lose_undo()
            UndoToolStripMenuItem.Text = "Undo ...."
            UndoToolStripMenuItem.Enabled = False
        End If

        If prefkillcollar And loading Then kill_collar(True)
        If prefdmult <> 0 Then dmult = prefdmult : autodarken()
        Cursor.Current = Cursors.Default
        ' Scale is measured at the image centre as l10 times the length of the per-pixel longitude
        ' step (tf1, tf3).
        xy2ll(iwide / 2, ihigh / 2, lat1, lon1, p2ll)
        aspect(lat1, unaleut(lon1), l10, l1plon)
        d3 = l10 * Sqrt(Math.Pow(p2ll.tf1, 2) + Math.Pow(p2ll.tf3, 2))
        und3 = d3
        disptt("Metres/pixel(mm1b)=" & d3)
        If jpts > 2 Then ave = averr()

        If inext = "map" Then
            ' For map files p2p's scale terms grow by n/(n−1). A width of 1000 gives a factor of
            ' 1.001.
            p2p.tf1 = p2p.tf1 * inw / (inw - 1)
            p2p.tf2 = p2p.tf2 * inh / (inh - 1)
            p2p.tf3 = p2p.tf3 * inw / (inw - 1)
            p2p.tf4 = p2p.tf4 * inh / (inh - 1)
        End If
        state = 1
        ' With no image loaded, state returns to 0.
        If iwide = 0 Then lmsgbox("Unable to proceed without matching image") : state = 0
        For gw As Integer = 1 To ngw
            freeimage_unload(gwdib(gw))
        Next
        ngw = 0 : fittedcoord = False
        ldisptt("p2p.grid=" & p2p.grid)
        TextBox1.Text = tt
        ' Rubber sheeting needs the preference and more than four points.
        p2p.rubber = prefrubber And jpts > 4
        If p2p.rubber Then disptt("Calibration processed as Rubber Sheeting")
        p2p.wide = iwide : p2p.high = ihigh
        p2p.diag = Math.Sqrt((Math.Pow(p2p.wide, 2) + Math.Pow(p2p.high, 2)))
        ' gdiag is the projected distance from the origin to the far image corner; diag is the
        ' pixel diagonal.
        Dim x1 As Double = p2p.x0 + p2p.wide * p2p.tf1 + p2p.high * p2p.tf3
        Dim y1 As Double = p2p.y0 + p2p.wide * p2p.tf2 + p2p.high * p2p.tf4
        p2p.gdiag = Math.Sqrt(Math.Pow((p2p.x0 - x1), 2) + Math.Pow((p2p.y0 - y1), 2))

        ' The shift is applied last, once the transform is complete, and the corners are then
        ' recalculated.
        If shiftx <> 0 Or shifty <> 0 Then Form46.doshift(shiftx, shifty) : recalc_corners() _
            : disptt("Calibration shifted " & lstr(shiftx) & " metres east " & lstr(shifty) & " metres north")
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Characters are read until CR or end of file, and any character with code 13 or below is
    ''' dropped. In CRLF files, the LF that opens the next line is therefore discarded. eog is true
    ''' once the file is exhausted.
    ''' </summary>
    Public Function getbline(ByRef gline As String, filenog As Integer, ByRef eog As Boolean) As String
        Dim hld As String
        Dim ch As String
        hld = ""
        ' ch starts as one non-CR character so the loop is entered.
        ch = "x"
        Do Until EOF(filenog) Or ch = vbCr
            FileGet(filenog, ch)
            If Asc(ch) > 13 Then hld = hld & ch
        Loop
        eog = EOF(filenog)
        getbline = hld
    End Function

 End Class
