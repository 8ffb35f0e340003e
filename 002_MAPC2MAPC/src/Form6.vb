Public Class Form6

    Private Sub Form6_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Left at 0 when Cancel closes the dialog, meaning no rescale.
        rspercent = 0
        Label2.Text = "Map is " & iwide & " wide by " & ihigh & " high"
        TextBox1.Text = ""
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim p As Double = Val(Replace(TextBox1.Text, ",", "."))
        ' Val gives 0 for blank or non-numeric text, so both are refused.
        If p <= 0 Or p > 1000 Then
            MsgBox("Invalid percentage")
            Exit Sub
        End If
        rspercent = p
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
