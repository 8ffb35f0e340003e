''' <summary>
''' Registration key entry. OK sets regkey, trimmed and in upper case; do_register checks it.
''' Cancel leaves regkey as it was.
''' </summary>
Public Class Form14

    Private Sub Form14_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBox1.Text = ""
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        regkey = UCase(Trim(TextBox1.Text))
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
