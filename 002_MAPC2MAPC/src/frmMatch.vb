Public Class frmMatch

    Private Sub frmMatch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Left at 0 when Cancel closes the dialog, meaning no datum was chosen.
        mdi = 0
        Label1.Text = "Unknown datum : " & mddatum & vbCrLf & "Choose the matching datum"
        ' datums() is 1-based and the list 0-based, so mdi is SelectedIndex + 1.
        While ListBox1.Items.Count <> 0
            ListBox1.Items.RemoveAt(0)
        End While
        For i As Integer = 1 To nd
            ListBox1.Items.Add(datums(i).name)
        Next
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Choose a datum")
            Exit Sub
        End If
        mdi = ListBox1.SelectedIndex + 1
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
