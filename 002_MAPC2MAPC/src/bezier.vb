Option Strict Off
Option Explicit On

Module bezier


    ' this module implements a method for numerically approximating
    ' a conic as a cubic bezier curve. 

    ' for a nice treatment of bezier curves, see
    ' http://www2.jpl.nasa.gov/graphics/wedge/intro.html

    Friend Sub makebezier(ByRef px() As Double, ByRef py() As Double, ByRef np As Integer)
        'inputs: an array of x,y pairs
        'outputs: a bezier approximation to the shape described by the pairs

        Dim x1 As Double
        Dim y1 As Double
        Dim x4 As Double
        Dim y4 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim dx1 As Double
        Dim dy1 As Double
        Dim dx4 As Double
        Dim dy4 As Double
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim a As Single
        Dim t As Double

        'add more points so that interpolation is more accurate
        morepoints(px, py, np)

        ' With a = 2 an interior tangent is half the chord between its two neighbours. For x = 0,
        ' 1, 4 the middle tangent is 2.
        a = 2 'the algoritm breaks down if this is too large

        'first, get tangent vectors for the endpoints
        Dim tanx() As Double
        Dim tany() As Double
        Dim tx() As Double
        Dim ty() As Double
        ReDim tanx(np), tany(np), tx(np), ty(np)
        ' Needs at least two points here. Arrays are 1-based and index 0 is unused. The end
        ' tangents use one-sided differences because there is no outer neighbour.
        dx1 = px(2) - px(1)
        dy1 = py(2) - py(1)
        For i = 2 To np - 1
            dx4 = px(i + 1) - px(i - 1)
            dy4 = py(i + 1) - py(i - 1)
            tanx(i) = dx4 / a
            tany(i) = dy4 / a
        Next i
        dx4 = px(np) - px(np - 1)
        dy4 = py(np) - py(np - 1)
        tanx(1) = dx1 / a
        tany(1) = dy1 / a
        tanx(np) = dx4 / a
        tany(np) = dy4 / a

        'next, construct cubic control points:
        Dim bx() As Double
        Dim by() As Double
        Dim cx() As Double
        Dim cy() As Double
        ReDim bx(np), by(np), cx(np), cy(np)
        ' Putting control points a third of the tangent in from each end makes every segment pass
        ' through its two points. The tangent is then continuous where segments join.
        For i = 1 To np - 1
            bx(i) = px(i) + tanx(i) / 3
            cx(i) = px(i + 1) - tanx(i + 1) / 3
            by(i) = py(i) + tany(i) / 3
            cy(i) = py(i + 1) - tany(i + 1) / 3
        Next i

        'we're going to over-write px and py with the approximation,
        'since we're done with them.
        Dim ax() As Double
        Dim ay() As Double
        ReDim ax(np), ay(np)
        For i = 1 To np 'transfer the old points to new arrays
            ax(i) = px(i) 'that will be the end-pts
            ay(i) = py(i)
        Next i

        ' Four samples per segment plus the final point, so np = 3 gives 9.
        j = (np * 4) - 3
        ReDim px(j), py(j)

        k = 0
        ' Steps of 0.25 are exact in binary, so t takes exactly four values and k ends at j - 1.
        ' That leaves slot j for the last original point.
        For i = 1 To np - 1
            't is a curve location parameter
            For t = 0 To 0.75 Step 0.25
                k = k + 1
                px(k) = CDbl(((1 - t) ^ 3) * ax(i) + 3 * ((1 - t) ^ 2) * t * bx(i) _
                    + 3 * (1 - t) * t * t * cx(i) + (t ^ 3) * ax(i + 1))
                py(k) = CDbl(((1 - t) ^ 3) * ay(i) + 3 * ((1 - t) ^ 2) * t * by(i) _
                    + 3 * (1 - t) * t * t * cy(i) + (t ^ 3) * ay(i + 1))
            Next t
        Next i
        px(j) = ax(np)
        py(j) = ay(np)

        ' np is ByRef, and px and py now refer to the new arrays.
        np = j 'return value
    End Sub

    Private Sub morepoints(ByRef px() As Double, ByRef py() As Double, ByRef np As Integer)
        'a subroutine to add more points to those already described
        'the routine used here inserts points in each line segment
        'proportional to the extent of the segment. The target resolution
        'is one point per pixel

        Dim ddx As Double
        Dim ddy As Double
        Dim dx As Double
        Dim dy As Double
        Dim i As Integer
        Dim j As Integer
        Dim inx As Integer
        Dim iny As Integer
        Dim hold_np As Integer
        Dim k As Integer
        Dim niyh As Integer
        Dim hpx() As Double
        Dim hpy() As Double
        ' These are sized before the early exits. On those exits the caller's arrays and np come
        ' back unchanged.
        ReDim hpx(np), hpy(np)

        If np < 3 Then Exit Sub 'not enough points to mess with

        ddx = 0
        ddy = 0
        'the following two loops make it less likely that you'll
        ' get a div0 error
        For i = 1 To np - 1
            ddx = ddx + Math.Abs(px(i) - px(i + 1))
            ddy = ddy + Math.Abs(py(i) - py(i + 1))
        Next i
        ' A zero total means every point shares one x or one y. The divisions by ddx and ddy below
        ' need both nonzero.
        If ddx = 0 Or ddy = 0 Then Exit Sub 'points look fishy
        ddx = ddx / (np - 1) 'there're np-1 line segments
        ddy = ddy / (np - 1) 'there're np-1 line segments
        niyh = 0
        For i = 1 To np - 1
            dx = Math.Abs(px(i) - px(i + 1))
            dy = Math.Abs(py(i) - py(i + 1))

            ' A segment longer than the average gets Int(dx/ddx)+1 pieces, and one at or under it
            ' gets 0. For example, dx = 2.5 * ddx gives 3 pieces, so 2 inserted points.
            If (dx > ddx) Then inx = CInt(Int(dx / ddx) + 1) Else inx = 0

            If (dy > ddy) Then iny = CInt(Int(dy / ddy) + 1) Else iny = 0

            ' niyh counts inserted points, one fewer than the pieces.
            If max(inx, iny) > 1 Then 'there are more pixels than lines
                'this code increments the number of control points
                'by the greater of the two above

                niyh = CInt(niyh + max(inx, iny) - 1)
            End If
        Next i

        For i = 1 To np
            hpx(i) = px(i)
            hpy(i) = py(i)
        Next i
        hold_np = np 'number of orig control points

        np = np + niyh 'new total

        ReDim px(np), py(np)

        k = 0
        ' This must use the same piece count as the counting loop, so k ends at np - 1 before the
        ' last point fills slot np.
        For i = 1 To hold_np - 1
            k = k + 1
            px(k) = hpx(i)
            py(k) = hpy(i)

            dx = Math.Abs(hpx(i) - hpx(i + 1))

            dy = Math.Abs(hpy(i) - hpy(i + 1))

            If (dx > ddx) Then inx = CInt(Int(dx / ddx) + 1) Else inx = 0

            If (dy > ddy) Then iny = CInt(Int(dy / ddy) + 1) Else iny = 0

            niyh = CInt(max(inx, iny))
            If niyh > 1 Then
                For j = 1 To niyh - 1
                    k = k + 1
                    px(k) = hpx(i) + ((hpx(i + 1) - hpx(i)) * j / niyh)
                    py(k) = hpy(i) + ((hpy(i + 1) - hpy(i)) * j / niyh)
                Next j
            End If
        Next i
        px(np) = hpx(hold_np)
        py(np) = hpy(hold_np)

    End Sub

End Module
