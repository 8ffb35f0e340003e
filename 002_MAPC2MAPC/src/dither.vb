' Maps RGB pixels onto a palette one scan line at a time using Floyd–Steinberg error diffusion.
' setdither must run first: it stores the palette and line width, clears a 256×256×256
' nearest-colour cache and sizes a two-row error buffer. ditherline is then called for successive
' lines and carries error from each line into the next through that buffer. nearest resolves each
' corrected colour through the cache, and enddither shrinks the cache.
Option Explicit On
Option Strict Off
Module dither
    ''' <summary>
    ''' Caches the nearest palette index for each RGB triple. A value of 255 marks an entry not yet
    ''' computed, so colours whose nearest entry is index 255 are searched again on every lookup.
    ''' </summary>
    Dim dnear(,,) As Byte
    Dim dwide As Integer
    Dim dpal(255) As FreeImageAPI.RGBQUAD
    Dim dpalcols As Integer
    ''' <summary>
    ''' Indexed by column, channel (0 red, 1 green, 2 blue) and row (0 for the current line, 1 for
    ''' the next). The extra column dwide+1 absorbs rightward spreads from the last pixel.
    ''' </summary>
    Dim dline(,,) As Int16
    Friend Sub setdither(ByVal wide As Integer, ByVal pal() As FreeImageAPI.RGBQUAD, ByVal palcols As Integer)
        Dim r, g, b As Integer
        ReDim dnear(255, 255, 255)
        For r = 0 To 255
            For g = 0 To 255
                For b = 0 To 255
                    dnear(r, g, b) = 255
                Next
            Next
        Next
        dpal = pal
        dpalcols = palcols
        dwide = wide
        ReDim dline(0 To dwide + 1, 0 To 2, 0 To 1)
        For r = 0 To dwide
            For g = 0 To 2
                For b = 0 To 1
                    dline(r, g, b) = 0
                Next b
            Next g
        Next r
    End Sub
    Friend Sub ditherline(ByVal todither() As FreeImageAPI.RGBQUAD, ByVal dithered() As Byte)
        Dim i, j As Integer
        Dim near As Byte
        Dim rerr, gerr, berr As Int16
        For i = 0 To dwide
            For j = 0 To 2
                ' Error gathered for this line while the previous one was dithered becomes the
                ' starting value, and the next-line row is cleared.
                dline(i, j, 0) = dline(i, j, 1)
                dline(i, j, 1) = 0
            Next
            dline(i, 0, 0) = dline(i, 0, 0) + todither(i).rgbRed
            dline(i, 1, 0) = dline(i, 1, 0) + todither(i).rgbGreen
            dline(i, 2, 0) = dline(i, 2, 0) + todither(i).rgbBlue
        Next
        ' After the loop, i is dwide+1, so these lines clear both rows of the spare column that
        ' the previous line's last pixel spilled into.
        dline(i, 0, 1) = 0
        dline(i, 1, 1) = 0
        dline(i, 2, 1) = 0
        dline(i, 0, 0) = 0
        dline(i, 1, 0) = 0
        dline(i, 2, 0) = 0
        For i = 0 To dwide
            ' nearest takes these values ByRef and clamps them to 0..255 in place, so the error
            ' below is measured from the clamped colour.
            near = nearest(dline(i, 0, 0), dline(i, 1, 0), dline(i, 2, 0))
            dithered(i) = near
            rerr = dline(i, 0, 0) - dpal(near).rgbRed
            gerr = dline(i, 1, 0) - dpal(near).rgbGreen
            berr = dline(i, 2, 0) - dpal(near).rgbBlue
            ' Errors of 2 or less are dropped. Larger ones are spread 7/16 to the right, 3/16
            ' below-left, 5/16 below and 1/16 below-right, each truncated: rerr = 10 spreads 4, 1,
            ' 3 and 0.
            If Math.Abs(rerr) > 2 Then
                dline(i + 1, 0, 0) = dline(i + 1, 0, 0) + rerr * 7 \ 16
                If i > 0 Then
                    dline(i - 1, 0, 1) = dline(i - 1, 0, 1) + rerr * 3 \ 16
                End If
                dline(i, 0, 1) = dline(i, 0, 1) + rerr * 5 \ 16
                dline(i + 1, 0, 1) = dline(i + 1, 0, 1) + rerr \ 16
            End If
            If Math.Abs(gerr) > 2 Then
                dline(i + 1, 1, 0) = dline(i + 1, 1, 0) + gerr * 7 \ 16
                If i > 0 Then
                    dline(i - 1, 1, 1) = dline(i - 1, 1, 1) + gerr * 3 \ 16
                End If
                dline(i, 1, 1) = dline(i, 1, 1) + gerr * 5 \ 16
                dline(i + 1, 1, 1) = dline(i + 1, 1, 1) + gerr \ 16
            End If
            If Math.Abs(berr) > 2 Then
                dline(i + 1, 2, 0) = dline(i + 1, 2, 0) + berr * 7 \ 16
                If i > 0 Then
                    dline(i - 1, 2, 1) = dline(i - 1, 2, 1) + berr * 3 \ 16
                End If
                dline(i, 2, 1) = dline(i, 2, 1) + berr * 5 \ 16
                dline(i + 1, 2, 1) = dline(i + 1, 2, 1) + berr \ 16
            End If
        Next
    End Sub
    Friend Sub enddither()
        ' Once the cache is shrunk, setdither must run again before ditherline, because nearest
        ' indexes the full cache.
        ReDim dnear(1, 1, 1)
    End Sub
    Public Function nearest(ByRef r As Int16, ByRef g As Int16, ByRef b As Int16) As Byte
        If r > 255 Then
            r = 255
        ElseIf r < 0 Then
            r = 0
        End If
        If g > 255 Then
            g = 255
        ElseIf g < 0 Then
            g = 0
        End If
        If b > 255 Then
            b = 255
        ElseIf b < 0 Then
            b = 0
        End If
        Dim near As Byte = dnear(r, g, b)
        If near = 255 Then
            Dim c, nc, dist As Integer
            nc = 99999999
            For c = 0 To dpalcols - 1
                ' Uses squared Euclidean distance over the first dpalcols entries only. The strict
                ' comparison keeps the lowest-indexed entry on ties.
                dist = (r - dpal(c).rgbRed) ^ 2 + (g - dpal(c).rgbGreen) ^ 2 + (b - dpal(c).rgbBlue) ^ 2
                If dist < nc Then
                    nc = dist
                    near = c
                End If
            Next
            dnear(r, g, b) = near
        End If
        Return near
    End Function
End Module
