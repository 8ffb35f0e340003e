''' <summary>
''' Number of JNX pieces: sets jnxw (columns) and jnxh (rows), each at least 1, and form31OK.
''' </summary>
Public Class Form31

    Private Sub Form31_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form31OK = False
        TextBox1.Text = max(jnxw, 1)
        TextBox2.Text = max(jnxh, 1)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Val(TextBox1.Text) < 1 Or Val(TextBox2.Text) < 1 Then
            MsgBox("Columns and rows must be at least 1")
            Exit Sub
        End If
        jnxw = Int(Val(TextBox1.Text))
        jnxh = Int(Val(TextBox2.Text))
        form31OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
