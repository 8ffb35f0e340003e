''' <summary>
''' Mobile atlas format and zoom range. form15mode 1 is write_mobile_atlas, which fills minz and
''' maxz beforehand; form15mode 2 is the batch builder, where 0 - 0 leaves the zooms to the
''' program. OK sets mobat, minz, maxz, mobdtodev, mobts (mode 1 only) and form15OK.
''' </summary>
Public Class Form15

    Private Sub Form15_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form15OK = False
        ' Item n - 1 is mobat n, the numbering write_mobile_atlas and the batch builder use.
        ComboBox1.Items.Clear()
        ComboBox1.Items.Add("1  Tiles z\x\y.png.tile")
        ComboBox1.Items.Add("2  Tiles z\x\y.png.andnav")
        ComboBox1.Items.Add("3  Tiles z\x\y.png (or .jpg)")
        ComboBox1.Items.Add("4  Tiles z\x\y.png.bcnav")
        ComboBox1.Items.Add("5  Tiles z\x\y (no extension)")
        ComboBox1.Items.Add("6  OruxMaps folder")
        ComboBox1.Items.Add("7  SQLite (*.sqlitedb)")
        ComboBox1.Items.Add("8  AlpineQuest (*.aqm)")
        ComboBox1.Items.Add("9  Tiles zZ\y\x.png")
        ComboBox1.Items.Add("10 MGMaps (cache.conf)")
        ComboBox1.Items.Add("11 GEMF (*.gemf)")
        ComboBox1.Items.Add("12 AFTrack/Multiplans (*.osz)")
        ComboBox1.Items.Add("13 OruxMaps SQLite (OruxMapsImages.db)")
        ComboBox1.Items.Add("14 MBTiles (*.mbtiles)")
        ComboBox1.Items.Add("15 Time2Place server")
        ComboBox1.Items.Add("16 NMAP (*.nmap)")
        ComboBox1.Items.Add("17 SQLite (*.sqlite)")
        ComboBox1.Items.Add("18 Naviator (*.chart)")
        If mobat >= 1 And mobat <= 18 Then
            ComboBox1.SelectedIndex = mobat - 1
        ElseIf prefmobat >= 1 And prefmobat <= 18 Then
            ComboBox1.SelectedIndex = prefmobat - 1
        Else
            ComboBox1.SelectedIndex = 0
        End If
        TextBox1.Text = minz
        TextBox2.Text = maxz
        CheckBox1.Checked = (mobdtodev <> 0)
        CheckBox2.Checked = False
        ' Tile selection (Form9) is offered only when the atlas is written here and now.
        CheckBox2.Visible = (form15mode = 1)
        Label4.Visible = (form15mode = 2)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim z1, z2 As Integer
        z1 = Val(TextBox1.Text)
        z2 = Val(TextBox2.Text)
        If z1 < 0 Or z2 > 24 Or z1 > z2 Then
            MsgBox("Invalid zoom range")
            Exit Sub
        End If
        mobat = ComboBox1.SelectedIndex + 1
        minz = z1
        maxz = z2
        If CheckBox1.Checked Then mobdtodev = 1 Else mobdtodev = 0
        If form15mode = 1 And CheckBox2.Checked Then mobts = 1 Else mobts = 0
        form15OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
