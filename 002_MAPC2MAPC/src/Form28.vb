''' <summary>
''' Asks for a crop rectangle in map pixels, starting from the whole map. OK checks it against iwide
''' and ihigh, stores it in crx1, cry1, crx2 and cry2, and sets form28ok. Cancel leaves form28ok
''' False, which callers read after the dialog closes.
''' </summary>
Public Class Form28

    Private Sub Form28_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        form28ok = False
        Label5.Text = "Map is " & iwide & " wide by " & ihigh & " high"
        ' The whole map to start with: right and bottom are exclusive, so they equal width and height.
        TextBox1.Text = 0
        TextBox2.Text = 0
        TextBox3.Text = iwide
        TextBox4.Text = ihigh
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim x1, y1, x2, y2 As Integer
        x1 = Val(TextBox1.Text)
        y1 = Val(TextBox2.Text)
        x2 = Val(TextBox3.Text)
        y2 = Val(TextBox4.Text)
        ' Val gives 0 for text that is not a number. For a map 800 wide, left 0 with right 800
        ' passes. Right 801 fails, and a left equal to the right fails as an empty width.
        If x1 < 0 Or x2 > iwide Or x1 >= x2 Then
            MsgBox("Invalid left or right")
            Exit Sub
        End If
        If y1 < 0 Or y2 > ihigh Or y1 >= y2 Then
            MsgBox("Invalid top or bottom")
            Exit Sub
        End If
        crx1 = x1
        cry1 = y1
        crx2 = x2
        cry2 = y2
        form28ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
