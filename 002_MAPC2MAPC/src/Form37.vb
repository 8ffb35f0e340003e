Public Class Form37

    Private Sub Form37_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form37ok = False
        TextBox1.Text = form37t2p
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The caller reads the zoom level from TextBox2; an empty table name makes mobat2t2p use
        ' the last folder name.
        form37t2p = Trim(TextBox1.Text)
        form37ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
