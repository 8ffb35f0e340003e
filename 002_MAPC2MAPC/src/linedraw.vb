' Draws antialiased, optionally dashed lines into a FreeImage bitmap, and marks the map tiles that
' lie near a line segment. drawlinea records the target bitmap and its size in module fields, then
' walks the line with an integer error term. At each step it passes plotpixel one or more pixels
' across the line, each with a value derived from that pixel's distance to the line's centre.
' drawgboxes works on a byte grid instead, setting a cell for every sampled point within 60 units
' either side of the segment.
Option Strict Off
Option Explicit On

Imports FreeImageAPI

Module linedraw

    ''' <summary>
    ''' Size of the current drawing target, set by drawlinea before any plotting: 256 by 256 when
    ''' drawtocache is set, otherwise the image's dimensions.
    ''' </summary>
    Friend ldwide As Long
    Friend ldhigh As Long
    Friend lddib As FreeImageAPI.FIBITMAP
    Friend ldcol As RGBQUAD

    '----------------------------------------------------------------
    ' Sub name: drawlinea
    '----------------------------------------------------------------
    ' Purpose:  Draws a line from (chx,chy) to (chxx,chyy).
    '
    ' Inputs:   chx  - X coordinate of line start
    '           chy  - Y coordinate of line start
    '           chxx - X coordinate of line end
    '           chyy - Y coordinate of line end
    '
    ' Notes:    Antialiased - Wu Algorithm
    '           Fast  - optimized to reduce multiplications
    '           Based on paper by Xiaolin Wu
    '           "An Efficient Antialiasing Technique"
    '           SIGGRAPH `91 Proceedings, ACM, July 1991, pp 143-152
    '----------------------------------------------------------------

    Public Sub drawlinea(ByVal chdib As FreeImageAPI.FIBITMAP, ByVal high As Integer, ByRef chx As Double, ByRef chy As Double, ByRef chxx As Double, ByRef chyy As Double, ByVal linewidth As Short, ByRef dd As Integer)
        ' Wu Line Drawing

        Dim dx As Long
        Dim dy As Long

        Dim xd1 As Long
        Dim yd1 As Long
        Dim xdir As Long
        Dim ydir As Long
        Dim ddx As Long
        Dim ddy As Long
        Dim ErrorAdj As Long
        Dim ErrorAcc As Long
        Dim xStart As Long
        Dim yStart As Long
        Dim xEnd As Long
        Dim ErrorAccTemp As Double
        Dim Weighting As Double
        Dim WeightingComplementMask As Double

        ' A segment whose length rounds to zero is not drawn; the end point is snapped to the
        ' start through ByRef, and dd is left unchanged.
        If CLng(Math.Sqrt((chxx - chx) ^ 2 + (chyy - chy) ^ 2)) = 0 Then
            chxx = chx
            chyy = chy
            Exit Sub
        End If

        If drawtocache Then
            ldwide = 256
            ldhigh = 256
        Else
            lddib = chdib
            ' For the main image FIDIBVM the size comes from Module1; other bitmaps use the passed
            ' height and their own width.
            If chdib.Equals(VMImage.FIDIBVM) Then
                ldhigh = Module1.ihigh
                ldwide = Module1.iwide
            Else
                ldhigh = high
                ldwide = FreeImage.GetWidth(lddib)
            End If
        End If

        Dim x1 As Long
        Dim y1 As Long
        Dim x2 As Long
        Dim y2 As Long

        x1 = CLng(chx)
        x2 = CLng(chxx)
        y1 = CLng(chy)
        y2 = CLng(chyy)

        dx = x2 - x1
        dy = y2 - y1
        ' The axis with the larger span is the major axis. ddx/ddy step one pixel along it on each
        ' iteration, and xdir/ydir give the one-pixel step across it, signed by the direction of
        ' the minor span. xd1 and yd1 are the major and minor lengths; for example, (0,0) to
        ' (10,3) gives xd1 10, yd1 3, ddx 1 and ydir 1.
        If Math.Abs(dx) > Math.Abs(dy) Then
            'Horizontal - step horizontally
            xd1 = Math.Abs(dx)
            yd1 = Math.Abs(dy)
            xStart = x2
            yStart = y2
            xdir = 0
            ydir = 1
            ddx = 1
            ddy = 0
            If dx < 0 Then
                ddx = -ddx
            End If
            If dy < 0 Then
                ydir = -ydir
            End If
        Else
            'Vertical - step vertically
            xd1 = Math.Abs(dy)
            yd1 = Math.Abs(dx)
            xStart = y2
            yStart = x2
            xdir = 1
            ydir = 0
            ddx = 0
            ddy = 1
            If dy < 0 Then
                ddy = -ddy
            End If
            If dx < 0 Then
                xdir = -xdir
            End If
        End If
        'First Pixel
        If xd1 <> 0 Then
            ' The loop runs xd1 times, from the start pixel to one pixel short of the end pixel;
            ' xStart and yStart serve only as counters. ErrorAdj is the Bresenham decision value,
            ' starting at 2*minor - major and rising by 2*minor each step.
            xEnd = xStart + xd1
            ErrorAdj = 2 * yd1 - xd1
            ErrorAcc = 2 * yd1
            ErrorAccTemp = 0
            '-----
            'Weighting calculation
            '-----
            Weighting = 1 / (2 * Math.Sqrt(xd1 * xd1 + yd1 * yd1))
            WeightingComplementMask = 2 * (xd1 * Weighting)
            '-----
            Do
                ' Dash pattern for dashed line
                Dim dash1 As Short
                Dim dash2 As Short
                ' dash holds the on-length as dash \ 16 and the off-length as dash Mod 16, both
                ' scaled by linewidth + 1. dd counts steps across calls, so the pattern continues
                ' from one segment to the next. dash 16 gives 1 on and 0 off, a solid line; dash
                ' 68 at width 1 gives 8 on and 8 off. The on and off lengths must not sum to zero,
                ' since the sum is used with Mod.
                dash1 = CShort(dash \ 16)
                dash2 = CShort(dash Mod 16)
                dash1 = CShort(dash1 * (linewidth + 1))
                dash2 = CShort(dash2 * (linewidth + 1))
                dd = dd + 1
                ' Widths 0 to 5 plot 1, 3, 4, 5, 6 and 7 pixels across the line. Inner pixels get
                ' 0, and each edge pixel gets its offset from the line, the error term plus or
                ' minus the neighbour spacing. Larger widths plot nothing, though dd still
                ' advances.
                If dd Mod (dash1 + dash2) < dash1 Then
                    If linewidth = 0 Then
                        plotpixel(x1, y1, 0)
                    Else
                        If linewidth = 1 Then
                            plotpixel(x1, y1, ErrorAccTemp * Weighting)
                            plotpixel(x1 + xdir, y1 + ydir, WeightingComplementMask - ErrorAccTemp * Weighting)
                            plotpixel(x1 - xdir, y1 - ydir, WeightingComplementMask + ErrorAccTemp * Weighting)
                        Else
                            If linewidth = 2 Then
                                plotpixel(x1, y1, ErrorAccTemp * Weighting)
                                plotpixel(x1 + xdir, y1 + ydir, min(ErrorAccTemp * Weighting, 1.5 - (WeightingComplementMask - ErrorAccTemp * Weighting)))
                                plotpixel(x1 + xdir * 2, y1 + ydir * 2, WeightingComplementMask - ErrorAccTemp * Weighting)
                                plotpixel(x1 - xdir, y1 - ydir, WeightingComplementMask + ErrorAccTemp * Weighting)
                            Else
                                If linewidth = 3 Then
                                    plotpixel(x1, y1, 0)
                                    plotpixel(x1 + xdir, y1 + ydir, ErrorAccTemp * Weighting)
                                    plotpixel(x1 - xdir, y1 - ydir, ErrorAccTemp * Weighting)
                                    plotpixel(x1 + xdir * 2, y1 + ydir * 2, WeightingComplementMask - ErrorAccTemp * Weighting)
                                    plotpixel(x1 - xdir * 2, y1 - ydir * 2, WeightingComplementMask + ErrorAccTemp * Weighting)
                                Else
                                    If linewidth = 4 Then
                                        plotpixel(x1, y1, 0)
                                        plotpixel(x1 + xdir, y1 + ydir, 0)
                                        plotpixel(x1 + xdir * 2, y1 + ydir * 2, ErrorAccTemp * Weighting)
                                        plotpixel(x1 - xdir, y1 - ydir, ErrorAccTemp * Weighting)
                                        plotpixel(x1 + xdir * 3, y1 + ydir * 3, WeightingComplementMask - ErrorAccTemp * Weighting)
                                        plotpixel(x1 - xdir * 2, y1 - ydir * 2, WeightingComplementMask + ErrorAccTemp * Weighting)
                                    Else
                                        If linewidth = 5 Then
                                            plotpixel(x1, y1, 0)
                                            plotpixel(x1 + xdir, y1 + ydir, 0)
                                            plotpixel(x1 + xdir * 2, y1 + ydir * 2, ErrorAccTemp * Weighting)
                                            plotpixel(x1 - xdir, y1 - ydir, ErrorAccTemp * Weighting)
                                            plotpixel(x1 + xdir * 3, y1 + ydir * 3, WeightingComplementMask - ErrorAccTemp * Weighting)
                                            plotpixel(x1 - xdir * 2, y1 - ydir * 2, WeightingComplementMask + ErrorAccTemp * Weighting)
                                            plotpixel(x1 - xdir * 3, y1 - ydir * 3, WeightingComplementMask + ErrorAccTemp * Weighting)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' A non-negative decision value means the line has crossed into the next row or
                ' column, so the position steps by xdir/ydir and 2*major is subtracted.
                ' ErrorAccTemp keeps the signed error that the next pixel's distances use; the
                ' first pixel uses 0.
                If ErrorAdj < 0 Then
                    ErrorAccTemp = ErrorAdj + xd1
                    ErrorAdj = ErrorAdj + ErrorAcc
                Else
                    ErrorAccTemp = ErrorAdj - xd1
                    ErrorAdj = ErrorAdj + ErrorAcc - 2 * xd1
                    yStart = yStart + 1
                    x1 = x1 + xdir
                    y1 = y1 + ydir
                End If
                xStart = xStart + 1
                x1 = x1 + ddx
                y1 = y1 + ddy
            Loop While xStart < xEnd
        End If

    End Sub

    ''' <summary>
    ''' Marks with 1 every cell of otiles whose tile contains a point within 60 units either side of
    ''' the segment from (chx,chy) to (chxx,chyy), sampling d+1 points along it and 121 across. Cell
    ''' indices are 1-based, so a point at xx = 2*topt + 5 falls in column 3. Points on or beyond
    ''' the grid edges are skipped, and a segment of rounded length 0 snaps its end to its start and
    ''' marks nothing.
    ''' </summary>
    Public Sub drawgboxes(ByRef otiles(,) As Byte, ByRef chx As Single, ByRef chy As Single, ByRef chxx As Single, ByRef chyy As Single)

        Dim x As Integer
        Dim yf As Single
        Dim d As Integer
        Dim chigh As Integer
        Dim cwide As Integer

        ' The grid covers UBound cells of topt units each in each direction.
        cwide = UBound(otiles, 1) * topt
        chigh = UBound(otiles, 2) * topt

        d = CInt(Math.Sqrt((chxx - chx) ^ 2 + (chyy - chy) ^ 2))
        If d = 0 Then
            chxx = chx
            chyy = chy
            Exit Sub
        End If

        Dim xx As Integer
        Dim yy As Integer

        For x = 0 To d
            For yf = -60 To 60
                ' (-(chyy-chy), chxx-chx)/d is the unit vector perpendicular to the segment, so yf
                ' is the distance across it in the same units as the coordinates.
                xx = CInt(chx + (chxx - chx) * x / d - (chyy - chy) * yf / d)
                yy = CInt(chy + (chyy - chy) * x / d + (chxx - chx) * yf / d)
                If xx > 0 And xx < cwide And yy > 0 And yy < chigh Then
                    otiles(xx \ topt + 1, yy \ topt + 1) = 1

                End If
            Next
        Next

    End Sub


End Module
