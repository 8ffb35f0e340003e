Public Class Form54
    Dim i As Integer
    Dim zooms() As Integer

    Private Sub Form54_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form54ok = False
        ListBox1.Items.Clear()
        ReDim zooms(0)
        ' The scan marks each zoom that holds tiles in sqszoom and its tile ranges in sqsxmin to
        ' sqsymax. For .mbtiles the rows are still unflipped, so min may lie above max.
        For i = sqminzoom To sqmaxzoom
            If sqszoom(i) Then
                ReDim Preserve zooms(ListBox1.Items.Count)
                zooms(ListBox1.Items.Count) = i
                ListBox1.Items.Add("Zoom " & i & " : " & _
                    (Math.Abs(sqsxmax(i) - sqsxmin(i)) + 1) * (Math.Abs(sqsymax(i) - sqsymin(i)) + 1) & " tiles")
                If i = preftzl Then ListBox1.SelectedIndex = ListBox1.Items.Count - 1
            End If
        Next
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Choose a zoom level")
            Exit Sub
        End If
        preftzl = zooms(ListBox1.SelectedIndex)
        form54ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
