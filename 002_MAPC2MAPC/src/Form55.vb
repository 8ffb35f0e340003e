''' <summary>
''' Lets the user pick the defined grid that matches an unrecognised projection from a list of every
''' grid name; OK stores the chosen grid number in grno and sets form55ok, while Cancel or closing
''' the window leaves form55ok False.
''' </summary>
Public Class Form55

    Private Sub Form55_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Reset on every load, so a dialog closed without OK reports no choice.
        form55ok = False
        Label1.Text = "Unknown projection : " & inproj & vbCrLf & "Choose the matching grid"
        ' grids() is 1-based and the list 0-based, so list index i is grids(i + 1).
        While ListBox1.Items.Count <> 0
            ListBox1.Items.RemoveAt(0)
        End While
        For i As Integer = 1 To grcount
            ListBox1.Items.Add(grids(i).grname)
        Next
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' With nothing selected, OK keeps the dialog open.
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Choose a grid")
            Exit Sub
        End If
        grno = ListBox1.SelectedIndex + 1
        form55ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
