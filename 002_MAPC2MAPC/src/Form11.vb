''' <summary>
''' JNX properties, asked for each JNX written (putjnx, form11mode 2). The fields start from the
''' preferences; OK sets jnxpid, jnxgtitle, jnxmapname and jnxcopy for this file only.
''' </summary>
Public Class Form11

    Private Sub Form11_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form11OK = False
        TextBox1.Text = prefjnxpid
        TextBox2.Text = prefjnxgtitle
        TextBox3.Text = prefjnxmapname
        TextBox4.Text = prefjnxcopy
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        jnxpid = Val(TextBox1.Text)
        jnxgtitle = TextBox2.Text
        jnxmapname = TextBox3.Text
        jnxcopy = TextBox4.Text
        form11OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
