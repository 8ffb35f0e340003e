Public Class Form44

    Private Sub Form44_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form44ok = False
        TextBox1.Text = form44scale
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The scale is appended to the batch directive, e.g. "50000" gives "-kap50000", so only
        ' digits may be given.
        If Trim(TextBox1.Text) Like "*[!0-9]*" Then
            MsgBox("The scale must be digits only")
            Exit Sub
        End If
        form44scale = Trim(TextBox1.Text)
        form44ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
