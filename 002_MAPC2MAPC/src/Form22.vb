''' <summary>
''' Lets the user edit a working copy of the first myturls entries of the shared 1-based turl array,
''' then either commit it or close without saving. Load copies those entries into localurls. Each
''' button or list selection sets state and calls recycle, which rebuilds the list and sets the
''' controls for idle (1), adding (2), selected (3) or editing (4). Button2 writes the copy back and
''' shifts the other shared entries so they stay after it. Button1 closes without writing anything.
''' </summary>
Public Class Form22
    Dim i, ii, j, state As Integer
    Dim localurls(40) As String
    ''' <summary>
    ''' nlocal counts the entries in the 1-based localurls; sel is the 1-based position of the
    ''' chosen entry.
    ''' </summary>
    Dim nlocal, sel As Integer
    ''' <summary>
    ''' Set while recycle fills the list, so the handler ignores selection changes that recycle
    ''' itself causes.
    ''' </summary>
    Dim adding As Boolean

    Private Sub Form22_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        state = 1
        For i As Integer = 1 To myturls
            localurls(i) = turl(i)
        Next
        nlocal = myturls
        recycle()
        sel = 0
        adding = False
    End Sub

    Private Sub recycle()
        Do While ListBox1.Items.Count
            ListBox1.Items.RemoveAt(0)
        Loop
        adding = True
        For i As Integer = 1 To nlocal
            ListBox1.Items.Add(localurls(i))
        Next
        ' Reselects the chosen entry after the rebuild, converting sel back to the list's 0-based
        ' index.
        If state = 3 Then
            ListBox1.SelectedIndex = sel - 1
        End If
        adding = False

        If state = 1 Then
            ListBox1.SelectedIndex = -1
            Button3.Enabled = False
            Button4.Enabled = False
            Button5.Enabled = True
            Button6.Enabled = False
            TextBox1.Visible = False
        End If

        If state = 2 Then    '   adding a new one
            ListBox1.SelectedIndex = -1
            Button3.Enabled = False
            Button4.Enabled = False
            Button5.Enabled = True
            Button6.Enabled = True
            TextBox1.Visible = True
            TextBox1.Text = ""
            ' Each time add mode is entered, both arrays gain one slot.
            ReDim Preserve localurls(UBound(localurls) + 1)
            ReDim Preserve turl(UBound(turl) + 1)
        End If

        If state = 3 Then   ' editing one
            Button3.Enabled = True
            Button4.Enabled = True
            Button5.Enabled = True
            Button6.Enabled = False
            TextBox1.Visible = False
            TextBox1.Text = ""
        End If

        If state = 4 Then   ' editing one
            Button3.Enabled = False
            Button4.Enabled = False
            Button5.Enabled = True
            Button6.Enabled = True
            TextBox1.Visible = True
        End If

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' j is the change in the working list's length. For example, with myturls 3, nturl 5 and
        ' nlocal 4, j is 1.
        j = nlocal - myturls
        If j < 0 Then
            ' When shrinking, copy in ascending order so that each source is read before it is
            ' overwritten. With j = -1 and nturl 5, entries 4..5 move to 3..4.
            For i As Integer = 1 To nturl + j   '   less than 40
                turl(i) = turl(i - j)
            Next
        End If
        If j > 0 Then
            ' When growing, copy in descending order for the same reason. With j = 1 and nturl 5,
            ' entries 1..5 move to 2..6, and the first 4 are then overwritten from localurls.
            For i As Integer = nturl + j To j + 1 Step -1   '   less than 40
                turl(i) = turl(i - j)
            Next
        End If
        nturl = nturl + j
        myturls = nlocal

        For i As Integer = 1 To nlocal
            turl(i) = localurls(i)
        Next
        Me.Close()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Deletes the entry at sel by shifting the later entries down one place.
        For i As Integer = sel To nlocal - 1
            localurls(i) = localurls(i + 1)
        Next
        nlocal = nlocal - 1
        state = 1
        recycle()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        sel = ListBox1.SelectedIndex + 1
        TextBox1.Text = ListBox1.Items(ListBox1.SelectedIndex)
        state = 4
        recycle()
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        state = 2
        recycle()
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        'validate that the string contains a "|", and if it has a *.sqlitedb  or a *.mbtiles at the end, that the file exists
        Dim i As Integer = InStr(TextBox1.Text, "|")
        If i = 0 Then
            MsgBox("Must contain |")
            Exit Sub
        End If
        ' For a tile database or cache.conf path, the text after the first "|" must name an
        ' existing file.
        If Microsoft.VisualBasic.Right(LCase(TextBox1.Text), 8) = "sqlitedb" Or Microsoft.VisualBasic.Right(LCase(TextBox1.Text), 7) = "mbtiles" Or Microsoft.VisualBasic.Right(LCase(TextBox1.Text), 10) = "cache.conf" Then
            If Not IO.File.Exists(Mid(TextBox1.Text, i + 1)) Then
                MsgBox("File not found")
                Exit Sub
            End If
        End If

        ' A new entry is appended in add mode, and the entry at sel is replaced in edit mode.
        If state = 2 Then
            nlocal = nlocal + 1
            localurls(nlocal) = TextBox1.Text
            state = 1
        ElseIf state = 4 Then
            localurls(sel) = TextBox1.Text
            state = 1
        End If
        recycle()
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        If Not adding Then
            ' Clearing the selection (-1) leaves the state unchanged.
            If ListBox1.SelectedIndex <> -1 Then
                sel = ListBox1.SelectedIndex + 1
                state = 3
                recycle()
            End If
        End If
    End Sub

End Class
