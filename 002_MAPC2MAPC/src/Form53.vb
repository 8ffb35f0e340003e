Public Class Form53

    Private Sub Form53_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' crx1 = -1 tells the batch builder that no crop was given.
        crx1 = -1
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Pixel corners of the crop, written to the batch line as "-cr x1 y1 x2 y2".
        If Val(TextBox1.Text) < 0 Or Val(TextBox2.Text) < 0 Or Val(TextBox3.Text) <= Val(TextBox1.Text) Or Val(TextBox4.Text) <= Val(TextBox2.Text) Then
            MsgBox("Invalid crop rectangle")
            Exit Sub
        End If
        crx1 = Val(TextBox1.Text)
        cry1 = Val(TextBox2.Text)
        crx2 = Val(TextBox3.Text)
        cry2 = Val(TextBox4.Text)
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        crx1 = -1
        Me.Close()
    End Sub
End Class
