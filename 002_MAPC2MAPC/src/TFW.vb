Public Class TFW
    ' ListBox1: 0 UTM, 1 OS Great Britain, 2 Mercator, 3 web Mercator, 4 Swiss grid, then
    ' grids(1..grcount). tfz is the zone for UTM, 0, -1, -2, -3 for the next four and -(grid + 3)
    ' for a grid, so that tfwtfw's grno = -tfz - 3 gives the grid back.

    Private Sub TFW_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Integer
        TextBox2.Text = formtfwmess
        While ListBox1.Items.Count <> 0
            ListBox1.Items.RemoveAt(0)
        End While
        ListBox1.Items.Add("UTM")
        ListBox1.Items.Add("OS Great Britain")
        ListBox1.Items.Add("Mercator")
        ListBox1.Items.Add("Web Mercator")
        ListBox1.Items.Add("Swiss Grid")
        For i As Integer = 1 To grcount
            ListBox1.Items.Add(grids(i).grname)
        Next
        If ListBox2.Items.Count = 0 Then
            ListBox2.Items.Add("Metres")
            ListBox2.Items.Add("US survey feet")
            ListBox2.Items.Add("International feet")
        End If
        ' The current values are shown, so OK without changes keeps them.
        TextBox1.Text = ""
        If tfz > 0 Then
            ListBox1.SelectedIndex = 0
            TextBox1.Text = tfz
        ElseIf tfz >= -3 Then
            ListBox1.SelectedIndex = 1 - tfz
        Else
            g = -tfz - 3
            If g >= 1 And g <= grcount Then ListBox1.SelectedIndex = 4 + g Else ListBox1.SelectedIndex = 0
        End If
        If unitsfeet >= 1 And unitsfeet <= 3 Then ListBox2.SelectedIndex = unitsfeet - 1 Else ListBox2.SelectedIndex = 0
        CheckBox1.Checked = hemis
        CheckBox2.Checked = (tfx = 2)
        CheckBox3.Checked = (tfx = 3)
        sel1()
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        sel1()
    End Sub

    Private Sub CheckBox3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged
        sel1()
    End Sub

    Private Sub sel1()
        ' A new grid is defined in Form18, so the list, zone and units are not used then.
        Dim utm As Boolean = (ListBox1.SelectedIndex = 0 And Not CheckBox3.Checked)
        ListBox1.Enabled = Not CheckBox3.Checked
        ListBox2.Enabled = Not CheckBox3.Checked
        TextBox1.Visible = utm
        Label2.Visible = utm
        CheckBox1.Visible = utm
        CheckBox2.Visible = utm
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim sel As Integer = ListBox1.SelectedIndex
        If CheckBox3.Checked Then
            tfx = 3
            Me.Close()
            Exit Sub
        End If
        If sel < 0 Then
            MsgBox("Choose a coordinate system")
            Exit Sub
        End If
        If sel = 0 Then
            If Val(TextBox1.Text) < 1 Or Val(TextBox1.Text) > 60 Then
                MsgBox("Invalid UTM zone")
                Exit Sub
            End If
            tfz = Val(TextBox1.Text)
            hemis = CheckBox1.Checked
            If CheckBox2.Checked Then tfx = 2 Else tfx = 1
        Else
            tfz = 1 - sel
            tfx = 1
        End If
        unitsfeet = ListBox2.SelectedIndex + 1
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
