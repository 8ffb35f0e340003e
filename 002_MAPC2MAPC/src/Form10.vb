''' <summary>
''' Track and overlay style. form10mode 1 (load_track) offers every output type with the
''' brightness threshold and the icon file; form10mode 4 offers the line widths only. OK sets
''' ttype, dash, tcolour and, in mode 1, tthresh, prefpoi and ticon.
''' </summary>
Public Class Form10
    ''' <summary>
    ''' Holds the colour picked with Button3 until OK, because tcolour is written only in
    ''' Button1_Click, so Cancel leaves tcolour unchanged.
    ''' </summary>
    Dim colour As Color

    Private Sub Form10_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim mode1 As Boolean = (form10mode = 1)
        form10OK = False

        ComboBox1.Items.Clear()
        If mode1 Then
            ComboBox1.Items.Add("Marks")
        End If
        ComboBox1.Items.Add("Thin line")
        ComboBox1.Items.Add("Medium line")
        ComboBox1.Items.Add("Thick line")
        If mode1 Then
            ComboBox1.Items.Add("Icons")
            ComboBox1.Items.Add("Waypoints")
            ComboBox1.Items.Add("Track icons")
        End If
        ' The list starts at ttype 1 in mode 1 and at ttype 2 in mode 4.
        If mode1 And ttype >= 1 And ttype <= 7 Then
            ComboBox1.SelectedIndex = ttype - 1
        ElseIf Not mode1 And ttype >= 2 And ttype <= 4 Then
            ComboBox1.SelectedIndex = ttype - 2
        ElseIf mode1 Then
            ' Index 2 in the mode 1 list is "Medium line", which is ttype 3.
            ComboBox1.SelectedIndex = 2
        Else
            ' Index 1 in the mode 4 list is also "Medium line", so both modes fall back to ttype
            ' 3.
            ComboBox1.SelectedIndex = 1
        End If

        ' dash is the on-length times 16 plus the off-length; 16 is a solid line.
        If dash \ 16 = 0 Then
            TextBox1.Text = "1"
            TextBox2.Text = "0"
        Else
            TextBox1.Text = dash \ 16
            TextBox2.Text = dash Mod 16
        End If

        colour = Color.FromArgb(tcolour.rgbRed, tcolour.rgbGreen, tcolour.rgbBlue)
        Panel1.BackColor = colour

        ' These fields are filled in both modes, but OK reads them back only in mode 1.
        TextBox3.Text = tthresh
        TextBox4.Text = prefpoi
        CheckBox1.Checked = ticon

        Label4.Visible = mode1
        TextBox3.Visible = mode1
        Label5.Visible = mode1
        TextBox4.Visible = mode1
        Button4.Visible = mode1
        CheckBox1.Visible = mode1
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim don, doff, th As Integer
        don = Val(TextBox1.Text)
        doff = Val(TextBox2.Text)
        ' These ranges keep don * 16 + doff between 16 and 255, so CByte below cannot overflow;
        ' for example, 15 and 15 give 255.
        If don < 1 Or don > 15 Or doff < 0 Or doff > 15 Then
            MsgBox("Dash lengths must be 1-15 (on) and 0-15 (off)")
            Exit Sub
        End If
        If form10mode = 1 Then
            th = Val(TextBox3.Text)
            ' 765 is 3 × 255.
            If th < 0 Or th > 765 Then
                MsgBox("Brightness threshold must be 0-765")
                Exit Sub
            End If
        End If

        ' In mode 4 only ttype, dash and tcolour change, and tthresh, prefpoi and ticon keep their
        ' old values.
        If form10mode = 1 Then
            ttype = ComboBox1.SelectedIndex + 1
            tthresh = th
            prefpoi = Trim(TextBox4.Text)
            ticon = CheckBox1.Checked
        Else
            ttype = ComboBox1.SelectedIndex + 2
        End If
        ' Packs the two lengths into one byte; for example, on 3 and off 5 give 53.
        dash = CByte(don * 16 + doff)
        tcolour.rgbRed = colour.R
        tcolour.rgbGreen = colour.G
        tcolour.rgbBlue = colour.B
        ' form10OK becomes True only here; Cancel or closing the window leaves the False set on
        ' load.
        form10OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim cd As New ColorDialog
        cd.Color = colour
        If cd.ShowDialog() = DialogResult.OK Then
            colour = cd.Color
            Panel1.BackColor = colour
        End If
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim od As New OpenFileDialog
        od.Title = "Icon file"
        od.Filter = "PNG files (*.png)|*.png"
        ' The full path goes into TextBox4 and becomes prefpoi only when OK is pressed.
        If od.ShowDialog() = DialogResult.OK Then TextBox4.Text = od.FileName
    End Sub
End Class
