' Converts between pixel coordinates and latitude/longitude using four reference points whose
' pixel positions are held in pix and piy and whose geographic positions are in plat and plon,
' indexed 1 to 4. bilinear interpolates a single pixel to lat/lon, and bi_setup samples it at the
' unit square's corners to store polynomial coefficients in a geofunctions.world. revbilinear then
' uses only those stored coefficients to go from lat/lon back to pixels. bilok runs the same
' corner test as bilinear without showing a message, so it can be checked before the other
' routines are used.
Option Strict Off
Option Explicit On

Module bi_linear

    ''' <summary>
    ''' Evaluates bilinear at pixels (0,0), (1,0), (0,1) and (1,1). It stores the coefficients of
    ''' lat = y0 + tf2*x + tf4*y + tfyx*x*y and lon = x0 + tf1*x + tf3*y + tfxy*x*y.
    ''' </summary>
    Friend Sub bi_setup(ByRef b2b As geofunctions.world)
        Dim lat0 As Double
        Dim lat1 As Double
        Dim lat2 As Double
        Dim lat3 As Double
        Dim lon0 As Double
        Dim lon1 As Double
        Dim lon2 As Double
        Dim lon3 As Double
        Dim lat As Double
        Dim lon As Double

        bilinear(0, 0, lat, lon)
        lat0 = lat
        lon0 = lon

        bilinear(1, 0, lat, lon)
        lat1 = lat - lat0
        lon1 = lon - lon0

        bilinear(0, 1, lat, lon)
        lat2 = lat - lat0
        lon2 = lon - lon0

        ' At (1,1) the polynomial equals lat0+lat1+lat2+lat3, so subtracting the other three terms
        ' leaves the cross coefficient.
        bilinear(1, 1, lat, lon)
        lat3 = lat - lat0 - lat1 - lat2
        lon3 = lon - lon0 - lon1 - lon2

        b2b.x0 = lon0

        b2b.tf1 = lon1

        b2b.tf3 = lon2

        b2b.tfxy = lon3
        b2b.y0 = lat0

        b2b.tf2 = lat1

        b2b.tf4 = lat2
        b2b.tfyx = lat3
    End Sub

    ''' <summary>
    ''' Interpolates along the top and bottom edges at column px, then between the two edges at row
    ''' py. If the corner test fails, blat and blon keep their incoming values.
    ''' </summary>
    Friend Sub bilinear(ByVal px As Integer, ByVal py As Integer, ByRef blat As Double, ByRef blon As Double)
        ' This is the basic transpose
        Dim ullon, ullat, urlon, urlat As Double
        Dim lllon, lllat, lrlon, lrlat As Double
        Dim ptx, pty As Double
        Dim x1, x3, xx1, xx3 As Double
        Dim avex, avey As Double
        Dim lfx As Integer
        Dim rtx As Integer
        Dim tpy As Integer
        Dim bmy As Integer
        Dim i As Integer

        ' transform to a quadrilateral in lat-lon
        avex = (pix(1) + pix(2) + pix(3) + pix(4)) / 4
        avey = (piy(1) + piy(2) + piy(3) + piy(4)) / 4

        For i = 1 To 4
            If (pix(i) < avex And piy(i) < avey) Then lfx = i 'upper left
            If (pix(i) < avex And piy(i) > avey) Then tpy = i 'lower left
            If (pix(i) > avex And piy(i) < avey) Then rtx = i 'upper right
            If (pix(i) > avex And piy(i) > avey) Then bmy = i 'lower right
        Next i

        ' The four labels sum to 1+2+3+4 only when every quadrant got a point. A point lying
        ' exactly on a centroid line gets no label.
        If (lfx + tpy + rtx + bmy <> 10) Then
            MsgBox("Unable to calculate bilinear trans")
            Exit Sub
        End If

        ' For the top edge at px, xx1 is its pixel row and x1 is its latitude. xx3 and x3 are the
        ' same for the bottom edge. With px halfway between the corners, each weight is 0.5.
        xx1 = ((pix(rtx) - px) / (pix(rtx) - pix(lfx))) * piy(lfx) + ((px - pix(lfx)) / (pix(rtx) - pix(lfx))) * piy(rtx)
        xx3 = ((pix(bmy) - px) / (pix(bmy) - pix(tpy))) * piy(tpy) + ((px - pix(tpy)) / (pix(bmy) - pix(tpy))) * piy(bmy)
        x1 = ((pix(rtx) - px) / (pix(rtx) - pix(lfx))) * plat(lfx) + ((px - pix(lfx)) / (pix(rtx) - pix(lfx))) * plat(rtx)
        x3 = ((pix(bmy) - px) / (pix(bmy) - pix(tpy))) * plat(tpy) + ((px - pix(tpy)) / (pix(bmy) - pix(tpy))) * plat(bmy)
        blat = ((xx3 - py) / (xx3 - xx1)) * x1 + ((py - xx1) / (xx3 - xx1)) * x3

        ullon = ((pix(rtx) - px) / (pix(rtx) - pix(lfx))) * plon(lfx) + ((px - pix(lfx)) / (pix(rtx) - pix(lfx))) * plon(rtx)
        lllon = ((pix(bmy) - px) / (pix(bmy) - pix(tpy))) * plon(tpy) + ((px - pix(tpy)) / (pix(bmy) - pix(tpy))) * plon(bmy)
        blon = ((xx3 - py) / (xx3 - xx1)) * ullon + ((py - xx1) / (xx3 - xx1)) * lllon

        End Sub

    ''' <summary>
    ''' Inverts the coefficient polynomials from bi_setup. The result is a fractional pixel
    ''' position, returned as Single.
    ''' </summary>
    Friend Sub revbilinear(ByRef px As Single, ByRef py As Single, ByVal blat As Double, ByVal blon As Double, ByVal b2b As geofunctions.world)

        Dim lon0 As Double
        Dim lon1 As Double
        Dim lon2 As Double
        Dim lon3 As Double
        Dim lat0 As Double
        Dim lat1 As Double
        Dim lat2 As Double
        Dim lat3 As Double
        Dim aa As Double
        Dim bb As Double
        Dim cc As Double
        Dim ee As Double
        Dim dd As Double
        Dim A1, B1, A2, B2, d1, d2, df1, df2 As Double
        Dim x1, x2, y1, y2 As Double

        lon0 = b2b.x0

        lon1 = b2b.tf1

        lon2 = b2b.tf3

        lon3 = b2b.tfxy
        lat0 = b2b.y0

        lat1 = b2b.tf2

        lat2 = b2b.tf4
        lat3 = b2b.tfyx

        ' The lat equation is solved for y and substituted into the lon equation, which leaves
        ' aa*x^2 + bb*x + cc = 0.
        aa = -(lat1 * lon3 - lat3 * lon1)
        bb = BLAT * lon3 - BLON * lat3 + LON0 * lat3 _
             - LAT0 * lon3 - LAT1 * lon2 + LAT2 * lon1
        cc = BLAT * lon2 - BLON * lat2 _
             - LAT0 * lon2 + LAT2 * lon0

        ' Both roots are tried. If aa = 0 the equation is linear and its single root is used for
        ' both. If the discriminant is negative, NaN results and every check below fails.
        If aa = 0 Then
            dd = -cc / bb
            ee = dd
        Else
            dd = (-bb - Math.Sqrt(bb * bb - 4 * aa * cc)) / (2 * aa)
            ee = (-bb + Math.Sqrt(bb * bb - 4 * aa * cc)) / (2 * aa)
        End If

        ' Each candidate x gives y from the lat equation. The denominator is zero when lat2 +
        ' lat3*x is zero.
        B1 = (BLAT - LAT0 - LAT1 * dd) / (LAT2 + LAT3 * dd)
        B2 = (BLAT - LAT0 - LAT1 * ee) / (LAT2 + LAT3 * ee)

        Dim newlat1, newlat2, newlon1, newlon2 As Double
        newlat1 = LAT0 + LAT1 * dd + LAT2 * B1 + LAT3 * dd * B1
        newlon1 = LON0 + LON1 * dd + LON2 * B1 + LON3 * dd * B1
        newlat2 = LAT0 + LAT1 * ee + LAT2 * B2 + LAT3 * ee * B2
        newlon2 = LON0 + LON1 * ee + LON2 * B2 + LON3 * ee * B2

        ' A root is accepted only if the forward polynomial reproduces both inputs within 0.00001.
        ' If neither root does, End stops the whole program.
        If (Math.Abs(newlat1 - BLAT) < 0.00001 AndAlso Math.Abs(newlon1 - BLON) < 0.00001) Then
            PX = CSng(dd)
            PY = CSng(B1)
        ElseIf (Math.Abs(newlat2 - BLAT) < 0.00001 AndAlso Math.Abs(newlon2 - BLON) < 0.00001) Then
            PX = CSng(ee)
            PY = CSng(B2)
        Else
            MsgBox("inverse fail")
            End
        End If
    End Sub
    ''' <summary>
    ''' Returns the outcome of bilinear's corner test, so failure can be detected before bilinear
    ''' shows its message.
    ''' </summary>
    Friend Function bilok() As Boolean
        Dim avex As Double
        Dim avey As Double
        Dim lfx As Integer
        Dim rtx As Integer
        Dim i As Integer
        Dim tpy As Integer
        Dim bmy As Integer

        avex = (pix(1) + pix(2) + pix(3) + pix(4)) / 4
        avey = (piy(1) + piy(2) + piy(3) + piy(4)) / 4

        For i = 1 To 4
            If (pix(i) < avex And piy(i) < avey) Then lfx = i 'upper left
            If (pix(i) < avex And piy(i) > avey) Then tpy = i 'lower left
            If (pix(i) > avex And piy(i) < avey) Then rtx = i 'upper right
            If (pix(i) > avex And piy(i) > avey) Then bmy = i 'lower right
        Next i

        If (lfx + tpy + rtx + bmy <> 10) Then
            bilok = False
        Else
            bilok = True
        End If


    End Function


End Module
