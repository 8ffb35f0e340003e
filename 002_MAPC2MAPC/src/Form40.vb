Public Class Form40

    Private Sub Form40_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form40OK = False
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' mgrs2utm gives the UTM zone, easting and northing (negative in the south), and zone -1
        ' after it has shown what is wrong with the reference.
        mgrs2utm(TextBox1.Text, mgz, mge, mgn)
        If mgz = -1 Then Exit Sub
        form40OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
