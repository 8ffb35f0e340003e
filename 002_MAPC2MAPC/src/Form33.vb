''' <summary>
''' Edits preftmargin. Load shows it, and OK accepts any non-negative number and sets form33OK.
''' Cancel leaves both unchanged.
''' </summary>
Public Class Form33

    Private Sub Form33_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form33OK = False
        TextBox1.Text = preftmargin
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' load_place("coords") widens the clicked point by this many tiles on each side.
        If Val(TextBox1.Text) < 0 Then
            MsgBox("Invalid margin")
            Exit Sub
        End If
        ' Val reads only leading digits, so "3x" gives 3 and blank text gives 0.
        preftmargin = Val(TextBox1.Text)
        form33OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
