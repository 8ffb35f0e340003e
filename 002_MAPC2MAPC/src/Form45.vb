''' <summary>
''' Chooses the tile output format for a batch run. formats and names are parallel, so list row i
''' shows names(i) and stands for format number formats(i). For example, row 5 is "7 SQLite", which
''' is 7. Load preselects mobat, or else prefmobat. OK stores the number in mobat and the check box
''' in prefwjpg, and sets form045ok.
''' </summary>
Public Class Form45
    Dim i As Integer
    ' The formats huge_map turns into a batch directive, in list order: 1 -mm, 2 -mv, 3 -ma,
    ' 4 -mb, 5 -my, 7 -mt, 10 -mg, 14 -mi.
    Dim formats() As Integer = {1, 2, 3, 4, 5, 7, 10, 14}
    Dim names() As String = {"1  Tiles z\x\y.png.tile", "2  Tiles z\x\y.png.andnav", "3  Tiles z\x\y.png (or .jpg)", _
        "4  Tiles z\x\y.png.bcnav", "5  Tiles z\x\y (no extension)", "7  SQLite (*.sqlitedb)", "10 MGMaps (cache.conf)", _
        "14 MBTiles (*.mbtiles)"}

    Private Sub Form45_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form045ok = False
        ListBox1.Items.Clear()
        For i = 0 To UBound(formats)
            ListBox1.Items.Add(names(i))
            If formats(i) = mobat Then ListBox1.SelectedIndex = i
        Next
        ' If neither mobat nor prefmobat is one of the listed numbers, nothing is selected, and OK
        ' then asks for a choice.
        If ListBox1.SelectedIndex < 0 Then
            For i = 0 To UBound(formats)
                If formats(i) = prefmobat Then ListBox1.SelectedIndex = i
            Next
        End If
        CheckBox1.Checked = prefwjpg
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Choose an output format")
            Exit Sub
        End If
        mobat = formats(ListBox1.SelectedIndex)
        prefwjpg = CheckBox1.Checked
        form045ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
