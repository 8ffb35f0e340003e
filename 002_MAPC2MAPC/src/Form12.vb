Public Class Form12

    Private Sub Form12_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        form12OK = False
        ' grids() is 1-based and the list 0-based, so list index i is grids(i + 1).
        While ListBox1.Items.Count <> 0
            ListBox1.Items.RemoveAt(0)
        End While
        For i As Integer = 1 To grcount
            ListBox1.Items.Add(grids(i).grname)
        Next
        If grno >= 1 And grno <= grcount Then ListBox1.SelectedIndex = grno - 1
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Choose a grid")
            Exit Sub
        End If
        grno = ListBox1.SelectedIndex + 1
        ' The input datum becomes the grid's own, as calccal gives grids(grno) the datum indati.
        indatn = grids(grno).grdatum.name
        Form1.finddatum(indatn, indati)
        form12OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
