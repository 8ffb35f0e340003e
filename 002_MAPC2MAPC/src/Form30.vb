''' <summary>
''' Edits the batch file list. Load copies batchlist(1 to UBound) into the list box, and Button3
''' deletes the selected entries. OK writes the remaining entries back in order and sets form30ok,
''' while Cancel leaves batchlist as it was.
''' </summary>
Public Class Form30
    Dim i As Integer

    Private Sub Form30_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form30ok = False
        ListBox1.Items.Clear()
        ' batchlist is 1-based; slot 0 is never used.
        For i = 1 To UBound(batchlist)
            ListBox1.Items.Add(batchlist(i))
        Next
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Removing from the end keeps the lower selected indices valid.
        For i = ListBox1.SelectedIndices.Count - 1 To 0 Step -1
            ListBox1.Items.RemoveAt(ListBox1.SelectedIndices(i))
        Next
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' ReDim to Count gives slots 0 to Count, so slot 0 stays unused. An emptied list leaves
        ' only slot 0.
        ReDim batchlist(ListBox1.Items.Count)
        For i = 1 To ListBox1.Items.Count
            batchlist(i) = ListBox1.Items(i - 1)
        Next
        form30ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
