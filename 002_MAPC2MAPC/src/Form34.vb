''' <summary>
''' Maps API key: sets googleapikey and mapsupp ("g" Google, "t" TomTom, "x" none). putini saves
''' them.
''' </summary>
Public Class Form34

    Private Sub Form34_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBox1.Text = googleapikey
        If mapsupp = "g"c Then
            RadioButton1.Checked = True
        ElseIf mapsupp = "t"c Then
            RadioButton2.Checked = True
        Else
            RadioButton3.Checked = True
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If RadioButton1.Checked Then
            mapsupp = "g"c
        ElseIf RadioButton2.Checked Then
            mapsupp = "t"c
        Else
            mapsupp = "x"c
        End If
        googleapikey = Trim(TextBox1.Text)
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
