Public Class Form18
    ' Projection types in the order of grid.grt: list index i is grt i + 1.

    Private Sub Form18_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        form18ok = False
        If ListBox2.Items.Count = 0 Then
            ListBox2.Items.Add("Transverse Mercator")
            ListBox2.Items.Add("Lambert Conformal Conic")
            ListBox2.Items.Add("Albers Equal Area")
            ListBox2.Items.Add("Polyconic")
            ListBox2.Items.Add("Stereographic")
            ListBox2.Items.Add("Oblique Mercator")
            ListBox2.Items.Add("Bonne")
            ListBox2.SelectedIndex = 0
            TextBox6.Text = "1"
            TextBox9.Text = "1"
        End If
        ' datums() is 1-based and the list 0-based; rebuilt as user datums may have changed.
        While ListBox1.Items.Count <> 0
            ListBox1.Items.RemoveAt(0)
        End While
        For i As Integer = 1 To nd
            ListBox1.Items.Add(datums(i).name)
        Next
        If wgs84 >= 1 And wgs84 <= nd Then ListBox1.SelectedIndex = wgs84 - 1
    End Sub

    ''' <summary>
    ''' Commas are accepted as decimal points.
    ''' </summary>
    Private Function rval(ByVal tt As String) As Double
        rval = Val(Replace(tt, ",", "."))
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim u As Double
        If Trim(TextBox1.Text) = "" Then
            MsgBox("Grid name must not be empty")
            Exit Sub
        End If
        If ListBox1.SelectedIndex < 0 Then
            MsgBox("Choose a datum")
            Exit Sub
        End If
        If ListBox2.SelectedIndex < 0 Then
            MsgBox("Choose a projection")
            Exit Sub
        End If
        If rval(TextBox6.Text) <= 0 Then
            MsgBox("Invalid scale factor")
            Exit Sub
        End If
        If rval(TextBox9.Text) < 0 Then
            MsgBox("Invalid unit")
            Exit Sub
        End If

        grids(grno).grname = UCase(Trim(TextBox1.Text))
        grids(grno).grdatum = datums(ListBox1.SelectedIndex + 1)
        grids(grno).grt = ListBox2.SelectedIndex + 1
        grids(grno).grmade = True
        grids(grno).grtolat = rval(TextBox2.Text)
        grids(grno).grtolon = rval(TextBox3.Text)
        grids(grno).grfe = rval(TextBox4.Text)
        grids(grno).grfn = rval(TextBox5.Text)
        grids(grno).grsf = rval(TextBox6.Text)
        grids(grno).grsz = 0
        grids(grno).grse = 7
        grids(grno).grsn = 7
        grids(grno).grlat1 = rval(TextBox7.Text)
        grids(grno).grlat2 = rval(TextBox8.Text)
        ' As loadgrids: a zero or blank unit counts as 1 and the false origin is scaled to metres.
        u = rval(TextBox9.Text)
        If u = 0.0 Then u = 1.0
        grids(grno).grunit = u
        grids(grno).grfe = grids(grno).grfe * u
        grids(grno).grfn = grids(grno).grfn * u
        If u <> 1.0 Then
            ' The world file is in the grid's unit too, so it is scaled to metres as gettfw does
            ' for a .prj unit.
            p2ll.tf1 = p2ll.tf1 * u
            p2ll.tf2 = p2ll.tf2 * u
            p2ll.tf3 = p2ll.tf3 * u
            p2ll.tf4 = p2ll.tf4 * u
            p2ll.x0 = p2ll.x0 * u
            p2ll.y0 = p2ll.y0 * u
            p2p.tf1 = p2p.tf1 * u
            p2p.tf2 = p2p.tf2 * u
            p2p.tf3 = p2p.tf3 * u
            p2p.tf4 = p2p.tf4 * u
            p2p.x0 = p2p.x0 * u
            p2p.y0 = p2p.y0 * u
        End If
        ' Conic constants cached for the last grid computed are not valid for this one.
        grcalcd = "x"
        form18ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
