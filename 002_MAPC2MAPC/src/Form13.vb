''' <summary>
''' Lists each waypoint not yet marked in csel, with its name and coordinates in the degf format.
''' idx records which waypoint each list row stands for. OK or a double-click returns that
''' waypoint's clat and clon in form13lat and form13lon, sets csel so later openings leave it out,
''' and sets form13ok.
''' </summary>
Public Class Form13
    ' idx(i) is the waypoint number (1..cj) shown at list index i.
    Dim idx(100) As Integer

    Private Sub Form13_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim n As Integer = 0
        form13ok = False
        While ListBox1.Items.Count <> 0
            ListBox1.Items.RemoveAt(0)
        End While
        ' Waypoints already used as calibration points are marked in csel and left out.
        For i As Integer = 1 To cj
            If csel(i) = 0 Then
                ListBox1.Items.Add(cname(i) & "  " & form_coordinates(clat(i), clon(i), degf))
                idx(n) = i
                n = n + 1
            End If
        Next
        ' With every waypoint already used the list has no selection, so OK only shows the
        ' message.
        If n > 0 Then ListBox1.SelectedIndex = 0
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim i As Integer
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Choose a waypoint")
            Exit Sub
        End If
        ' If waypoint 1 is already used, list index 0 maps to waypoint 2.
        i = idx(ListBox1.SelectedIndex)
        form13lat = clat(i)
        form13lon = clon(i)
        csel(i) = 1
        form13ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub ListBox1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.DoubleClick
        ' A double-click takes the same path as OK, including the empty-selection check.
        Button1_Click(sender, e)
    End Sub
End Class
