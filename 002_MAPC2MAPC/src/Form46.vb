Public Class Form46

    Private Sub Form46_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        form46ok = False
        TextBox1.Text = lstr(shiftx)
        TextBox2.Text = lstr(shifty)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Commas are read as decimal points; blank text gives 0, meaning no shift.
        shiftx = Val(Replace(TextBox1.Text, ",", "."))
        shifty = Val(Replace(TextBox2.Text, ",", "."))
        form46ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Moves the origin of p2p by dx metres east and dy metres north, in the grid's own units:
    ''' degrees for latitude/longitude (metres per degree from aspect at the map centre), metres
    ''' divided by 6378137 for the Mercator grids (as tfwtfw scales them), metres otherwise.
    ''' </summary>
    Public Sub doshift(ByVal dx As Single, ByVal dy As Single)
        Dim clat, clon, mpde, mpdn As Double
        If p2p.grid = Grid_LL Then
            xy2ll(iwide / 2, ihigh / 2, clat, clon, p2p)
            Form1.aspect(clat, unaleut(clon), mpde, mpdn)
            p2p.x0 = p2p.x0 + dx / mpde
            p2p.y0 = p2p.y0 + dy / mpdn
        ElseIf p2p.grid = Grid_Mercator Or p2p.grid = Grid_SphMerc Then
            p2p.x0 = p2p.x0 + dx / 6378137.0#
            p2p.y0 = p2p.y0 + dy / 6378137.0#
        Else
            p2p.x0 = p2p.x0 + dx
            p2p.y0 = p2p.y0 + dy
        End If
    End Sub
End Class
