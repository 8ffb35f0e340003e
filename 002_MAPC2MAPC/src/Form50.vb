' Asks for a page number from 1 to mxftif and stores the choice in form50page, which stays 0 if
' the form closes without a valid pick.
Imports System.Data.SQLite

Public Class Form50

    Private Sub Form50_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Label1.Text = "Choose page number : 1-" & mxftif
        TextBox1.Text = ""
        ' Reset so closing without a valid choice leaves 0, not an earlier page.
        form50page = 0
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Val reads leading digits, so "3abc" gives 3, while empty text gives 0 and fails the
        ' lower bound.
        If Val(TextBox1.Text) >= 1 And Val(TextBox1.Text) <= mxftif Then
            form50page = Val(TextBox1.Text)
            Me.Close()
        Else
            MsgBox("Invalid page number")
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
