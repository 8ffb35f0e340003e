Public Class Form19
    Dim i As Integer

    Private Sub Form19_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form19OK = False
        ListBox1.Items.Clear()
        ' turl is 1-based: the user's own entries 1..myturls come first, then those of tileurls.txt.
        ' Each entry is "name|url"; the list shows the name.
        For i = 1 To nturl
            ListBox1.Items.Add(Split(turl(i), "|")(0))
            If Mid(turl(i), InStr(turl(i), "|") + 1) = prefturl Then ListBox1.SelectedIndex = i - 1
        Next
        TextBox1.Text = preftzl
        ' Mode 1 builds from an area and may browse instead; mode 2 fetches tiles at waypoints.
        CheckBox1.Visible = (form19mode = 1)
        CheckBox1.Checked = (map19 = 1)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Choose a map tile source")
            Exit Sub
        End If
        If Val(TextBox1.Text) < 1 Or Val(TextBox1.Text) > 22 Then
            MsgBox("Invalid zoom level")
            Exit Sub
        End If
        ' The source is the part after the first "|", as LOADTILE expects it.
        i = ListBox1.SelectedIndex + 1
        prefturl = Mid(turl(i), InStr(turl(i), "|") + 1)
        preftzl = Val(TextBox1.Text)
        If form19mode = 1 Then
            If CheckBox1.Checked Then map19 = 1 Else map19 = 0
        End If
        form19OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
