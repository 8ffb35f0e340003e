''' <summary>
''' Wizard tools list: the applications read from wizard.txt's "=Name:mode" lines (exapps and
''' exmode, 0 to nexapps - 1). OK sets batchmode to the chosen entry's mode and form32ok.
''' </summary>
Public Class Form32
    Public form32ok As Boolean

    Private Sub Form32_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form32ok = False
        ListBox1.Items.Clear()
        For i As Integer = 0 To nexapps - 1
            ListBox1.Items.Add(exapps(i))
        Next
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Nothing selected")
            Exit Sub
        End If
        batchmode = exmode(ListBox1.SelectedIndex)
        form32ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub ListBox1_DoubleClick(sender As Object, e As EventArgs) Handles ListBox1.DoubleClick
        If ListBox1.SelectedIndex >= 0 Then Button1_Click(sender, e)
    End Sub
End Class
