Public Class Form3
    ' List index of ListBox1 to caltype: latitude/longitude 1, UTM 2, OS Great Britain 3,
    ' Swiss grid 5, another grid 4 (chosen next in Form12).
    Dim kinds() As Integer = {1, 2, 3, 5, 4}

    Private Sub Form3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Left at 0 when Cancel closes the dialog, meaning no calibration was chosen.
        caltype = 0
        If ListBox1.Items.Count = 0 Then
            ListBox1.Items.Add("Latitude/longitude")
            ListBox1.Items.Add("UTM")
            ListBox1.Items.Add("OS Great Britain")
            ListBox1.Items.Add("Swiss Grid")
            ListBox1.Items.Add("Other grid")
            ListBox1.SelectedIndex = 0
        End If
        ' The datum list is rebuilt each time, as user datums may have been edited in between.
        While ListBox2.Items.Count <> 0
            ListBox2.Items.RemoveAt(0)
        End While
        For i As Integer = 1 To nd
            ListBox2.Items.Add(datums(i).name)
        Next
        ' lastdatum is the 0-based list index of the datum last chosen, -1 when none is stored.
        If lastdatum >= 0 And lastdatum < nd Then
            ListBox2.SelectedIndex = lastdatum
        ElseIf wgs84 >= 1 And wgs84 <= nd Then
            ListBox2.SelectedIndex = wgs84 - 1
        End If
        sel1(ListBox1.SelectedIndex)
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        sel1(ListBox1.SelectedIndex)
    End Sub

    Private Sub sel1(ByVal sel As Integer)
        ' Only latitude/longitude and UTM take a datum from the list; the other kinds have their own.
        ' Warp (form3mode 2) makes latitude/longitude WGS 84, so offers no list for it.
        ListBox2.Visible = (sel = 0 And form3mode <> 2) Or sel = 1
        Label2.Visible = ListBox2.Visible
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim sel As Integer = ListBox1.SelectedIndex
        Dim s As String
        If sel < 0 Then
            MsgBox("Choose a calibration type")
            Exit Sub
        End If
        If sel = 0 Or sel = 1 Then
            If ListBox2.SelectedIndex < 0 Then
                MsgBox("Choose a datum")
                Exit Sub
            End If
            lastdatum = ListBox2.SelectedIndex
            indati = ListBox2.SelectedIndex + 1
            indatn = datums(indati).name
        ElseIf sel = 2 Then
            s = "Ord srvy grt britn"
            Form1.finddatum(s, indati)
            indatn = datums(indati).name
        ElseIf sel = 3 Then
            s = "CH-1903"
            Form1.finddatum(s, indati)
            indatn = datums(indati).name
        End If
        ' For another grid the datum is the grid's own, set once Form12 has chosen it.
        caltype = kinds(sel)
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
