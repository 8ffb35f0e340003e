''' <summary>
''' Lighten/darken factor. dmult -1 stretches the levels; any other value is the factor module1
''' darken applies to each channel as 252 - (252 - v) * dmult.
''' </summary>
Public Class Form16

    Private Sub Form16_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form16OK = False
        CheckBox1.Checked = (dmult = -1)
        If dmult > 0 Then
            TextBox1.Text = lstr(dmult)
        Else
            TextBox1.Text = "1"
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim f As Single
        If CheckBox1.Checked Then
            dmult = -1
        Else
            ' Val reads only a period as the decimal mark, so "1,5" is taken as 1.5.
            f = Val(Replace(Trim(TextBox1.Text), ",", "."))
            If f <= 0 Then
                MsgBox("Invalid factor")
                Exit Sub
            End If
            dmult = f
        End If
        form16OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        TextBox1.Enabled = Not CheckBox1.Checked
    End Sub
End Class
