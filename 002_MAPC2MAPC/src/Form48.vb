''' <summary>
''' Edits a working copy of the global datum entries from ud to nd, kept as one-based strings of the
''' form name;da;df;dx;dy;dz in localdatums. The field state drives the buttons and text boxes: 1 is
''' nothing selected, 2 is adding, 3 is an entry selected and 4 is editing it. Every change rewrites
''' the array, then calls recycle to refill the list and set the controls. Button2 writes the copy
''' back into datums and sets form47clear, while Button1 closes without saving.
''' </summary>
Public Class Form48
    Dim i, ii, j As Integer
    Dim state As Integer
    Dim localdatums(40) As String
    Dim nlocal As Integer
    Dim sel As Integer
    Dim adding As Boolean

    Private Sub Form22_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        state = 1

        ' Maps global index ud to slot 1, so with ud=5 and nd=7 the slots 1 to 3 are filled and
        ' nlocal becomes 3.
        For i As Integer = ud To nd
            localdatums(i - ud + 1) = datums(i).name & ";" & lstr(datums(i).da) & ";" & lstr(datums(i).df) & ";" _
                & lstr(datums(i).dx) & ";" & lstr(datums(i).dy) & ";" & lstr(datums(i).dz)

        Next

        nlocal = nd - ud + 1
        recycle()


        sel = 0
        adding = False

    End Sub
    Private Sub recycle()
        While ListBox1.Items.Count <> 0
            ListBox1.Items.RemoveAt(0)
        End While
        ' Setting SelectedIndex while adding is True makes ListBox1_SelectedIndexChanged ignore
        ' the change, so it cannot call recycle again.
        adding = True
        For i As Integer = 1 To nlocal
            ListBox1.Items.Add(localdatums(i))
        Next

        If state = 3 Then ListBox1.SelectedIndex = sel - 1
        adding = False


        If state = 1 Then
            ' This runs after adding is reset, but the handler ignores index -1, so the state is
            ' not changed.
            ListBox1.SelectedIndex = -1

            Button3.Enabled = False
            Button4.Enabled = False
            Button5.Enabled = True
            Button6.Enabled = False
            tbv(False)
        End If
        If state = 2 Then
            ListBox1.SelectedIndex = -1
            Button3.Enabled = False
            Button4.Enabled = False
            Button5.Enabled = True
            Button6.Enabled = True
            tbv(True)
            TextBox1.Text = ""
            TextBox2.Text = ""
            TextBox3.Text = ""
            TextBox4.Text = ""
            TextBox5.Text = ""
            TextBox6.Text = ""
            ' Grows the array by one slot each time add mode is entered, so the slot nlocal+1
            ' written by Button6 stays in bounds beyond the first 40.
            ReDim Preserve localdatums(UBound(localdatums) + 1)


        End If
        If state = 3 Then
            Button3.Enabled = True
            Button4.Enabled = True
            Button5.Enabled = True
            Button6.Enabled = False
            tbv(False)
            TextBox1.Text = ""
        End If
        If state = 4 Then
            Button3.Enabled = False
            Button4.Enabled = False
            Button5.Enabled = True
            Button6.Enabled = True
            tbv(True)

        End If
    End Sub

    Private Sub tbv(ByVal vis As Boolean)
        TextBox1.Visible = vis
        TextBox2.Visible = vis
        TextBox3.Visible = vis
        TextBox4.Visible = vis
        TextBox5.Visible = vis
        TextBox6.Visible = vis
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim subs() As String
        ' Starts one below ud so the first entry lands at ud and nd ends at ud+nlocal-1, which is
        ' ud-1 when the list is empty.
        nd = ud - 1
        For j = 1 To nlocal
            subs = Split(localdatums(j), ";")

            nd = nd + 1
            datums(nd).name = subs(0)
            datums(nd).da = Val(subs(1))
            datums(nd).df = Val(subs(2))
            datums(nd).dx = Val(subs(3))
            datums(nd).dy = Val(subs(4))
            datums(nd).dz = Val(subs(5))
        Next
        form47clear = True
        Me.Close()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Shifts later entries down over the deleted one. With sel=2 and nlocal=4, slots 2 and 3
        ' take the old 3 and 4.
        For i As Integer = sel To nlocal - 1
            localdatums(i) = localdatums(i + 1)
        Next
        nlocal = nlocal - 1
        state = 1
        recycle()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim subs() As String
        sel = ListBox1.SelectedIndex + 1

        ' TextBox6 holds the name and TextBoxes 1 to 5 hold da, df, dx, dy and dz, the same order
        ' that maketext rebuilds.
        subs = Split(ListBox1.Items(ListBox1.SelectedIndex), ";")
        TextBox6.Text = subs(0)
        TextBox1.Text = subs(1)
        TextBox2.Text = subs(2)
        TextBox3.Text = subs(3)
        TextBox4.Text = subs(4)
        TextBox5.Text = subs(5)

        state = 4
        recycle()
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        state = 2
        recycle()
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click

        If state = 2 Then
            nlocal = nlocal + 1
            localdatums(nlocal) = maketext()
            state = 1
        ElseIf state = 4 Then
            ' Editing leaves state at 4, so the boxes stay open for further changes to the same
            ' entry.
            localdatums(sel) = maketext()

        End If
        recycle()
    End Sub

    Private Function cvt(ByVal tb As String) As String
        ' Commas become dots before Val, which reads only dots. The number turns back into text
        ' and commas become dots again, so "1,5" is stored as "1.5".
        cvt = Replace(Val(Trim(Replace(tb, ",", "."))), ",", ".")
    End Function
    Private Function maketext() As String
        Dim t As String
        t = Trim(TextBox6.Text) & ";" & cvt(TextBox1.Text) & ";" & cvt(TextBox2.Text) & ";" & cvt(TextBox3.Text) & ";" & cvt(TextBox4.Text) & ";" & cvt(TextBox5.Text)
        maketext = t
    End Function

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If adding = False Then
            If ListBox1.SelectedIndex <> -1 Then
                sel = ListBox1.SelectedIndex + 1
                state = 3
                recycle()
            End If
        End If
    End Sub
End Class
