''' <summary>
''' JNX level scale: shows form17mess (which level), edits form17scale and sets form17OK.
''' </summary>
Public Class Form17

    Private Sub Form17_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form17OK = False
        Label1.Text = form17mess
        TextBox1.Text = form17scale
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Val(TextBox1.Text) <= 0 Then
            MsgBox("Invalid scale")
            Exit Sub
        End If
        form17scale = Val(TextBox1.Text)
        form17OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
