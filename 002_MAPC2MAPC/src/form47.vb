''' <summary>
''' Converts one point from a chosen source system (latitude/longitude, UTM/MGRS, OS Great Britain,
''' Swiss grid or one of the user grids in grids) into a chosen target system, going through WGS84.
''' The list handlers call sel1 and sel2. These store the source and target indices in s1 and s2,
''' show the matching input controls and copy the selected grid into g1 or g2. Convert then reads
''' the inputs for s1 into lat1/lon1 and shifts a copy to WGS84 in lat2/lon2. It shows that pair
''' with a plus code, then converts a further copy into lat3/lon3 and grid values for s2. Results
''' are only correct after sel1 and sel2 have run for the current selections, because convert relies
''' on the state they set.
''' </summary>
Public Class Form47
    ''' <summary>
    ''' s1 and s2 hold the source and target list indices set by sel1 and sel2; i and j are reused
    ''' as loop counters and as the CH-1903 datum index.
    ''' </summary>
    Dim i, j, k, s1, s2, d1, d2 As Integer
    Dim q1, q2 As String
    Dim z2 As Int16
    ''' <summary>
    ''' lat1/lon1 hold the point on the source datum, lat2/lon2 hold it in WGS84, and lat3/lon3 hold
    ''' it on the target datum.
    ''' </summary>
    Dim n1, n2, e1, e2, lat1, lat2, lat3, lon1, lon2, lon3 As Double
    Dim zone As Integer
    ''' <summary>
    ''' g1 and g2 are copied from grids only when index 4 or higher is selected, so they are stale
    ''' for the other choices.
    ''' </summary>
    Dim g1, g2 As grid
    Dim w1, w2 As world
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' degf picks the output format passed to form_coordinates; the three buttons set 1, 2 or 3
        ' and redo the conversion at once.
        degf = 1
        convert()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        degf = 2
        convert()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        degf = 3
        convert()
    End Sub
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Me.Close()
    End Sub

    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label4.Click

    End Sub

    Private Sub Form47_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When form47clear is set, all lists and result labels are emptied so the lists below are
        ' rebuilt; the flag is reset so this happens only once per request.
        If form47clear Then
            Do Until ListBox1.Items.Count = 0
                ListBox1.Items.RemoveAt(0)
            Loop
            Do Until ListBox2.Items.Count = 0
                ListBox2.Items.RemoveAt(0)
            Loop
            Do Until ListBox3.Items.Count = 0
                ListBox3.Items.RemoveAt(0)
            Loop
            Do Until ListBox4.Items.Count = 0
                ListBox4.Items.RemoveAt(0)
            Loop
            Label15.Text = ""
            Label18.Text = ""
            Label19.Text = ""
            Label20.Text = ""
            form47clear = False
        End If
        ' Lists are filled only when empty, so reopening the form keeps its selections. The four
        ' fixed entries come first, so list index k of 4 or more maps to grids(k-3); for example,
        ' index 4 is grids(1).
        If ListBox1.Items.Count = 0 Then
            ListBox1.Items.Add("Latitude/longitude")
            ListBox1.Items.Add("UTM/MGRS")
            ListBox1.Items.Add("OS Great Britain")
            ListBox1.Items.Add("Swiss Grid")
            For i = 1 To grcount
                ListBox1.Items.Add(grids(i).grname)
            Next
            ListBox1.SelectedIndex = 0
            Label20.Text = ""
            sel1(0)
        End If
        If ListBox3.Items.Count = 0 Then
            ListBox3.Items.Add("Latitude/longitude")
            ListBox3.Items.Add("UTM/MGRS")
            ListBox3.Items.Add("OS Great Britain")
            ListBox3.Items.Add("Swiss Grid")
            For i = 1 To grcount
                ListBox3.Items.Add(grids(i).grname)
            Next
            ListBox3.SelectedIndex = 0
        End If
        ' The first character of prefcalzone becomes the N/S hemisphere letter and the last
        ' becomes the E/W letter.
        Text7.Text = UCase(Strings.Left(prefcalzone, 1))
        Text8.Text = UCase(Strings.Right(prefcalzone, 1))
    End Sub


    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        sel1(ListBox1.SelectedIndex)
    End Sub
    Private Sub sel1(ByVal sel As Integer)
        s1 = sel
        Label18.Text = ""
        Label19.Text = ""
        Label20.Text = ""
        ' Index 0 shows the degree/minute/second boxes. Index 1 adds the zone box, the
        ' southern-hemisphere checkbox and the MGRS button. Index 2 shows the third box for the OS
        ' letters. Index 4 and above shows the unit label.
        Label21.Visible = (sel >= 4)
        CheckBox1.Visible = (sel = 1)
        Button6.Visible = (sel = 1)
        TextBox1.Visible = (sel <> 0)
        TextBox2.Visible = (sel <> 0)
        TextBox3.Visible = (sel = 1 Or sel = 2)
        Label16.Visible = True
        Label11.Visible = (sel = 0)
        Label12.Visible = (sel = 0)
        Label13.Visible = (sel = 0)
        Label14.Visible = (sel = 0)
        Label5.Visible = (sel = 0)
        Label6.Visible = (sel = 0)
        Label7.Visible = (sel = 0)
        Label8.Visible = (sel = 0)
        Label9.Visible = (sel = 0)
        Label10.Visible = (sel = 0)
        Label2.Visible = (sel = 1 Or sel = 2)
        Label3.Visible = (sel > 0)
        Label4.Visible = (sel > 0)
        Text1.Visible = (sel = 0)
        Text2.Visible = (sel = 0)
        Text3.Visible = (sel = 0)
        Text4.Visible = (sel = 0)
        Text5.Visible = (sel = 0)
        Text6.Visible = (sel = 0)
        Text7.Visible = (sel = 0)
        Text8.Visible = (sel = 0)
        Text1.Visible = (sel = 0)

        If sel = 0 Then
            TextBox1.Visible = False
            TextBox2.Visible = False
            TextBox3.Visible = False
            builddatums()
            ListBox2.Visible = True
            w1.grid = 0
        End If
        If sel = 1 Then
            builddatums()
            ListBox2.Visible = True
            w1.grid = -2
        End If
        If sel = 2 Then
            ListBox2.Visible = False
            Label16.Text = "Ord Srvy Grt Britn"
            w1.grid = -1
        End If
        If sel = 3 Then
            ListBox2.Visible = False
            Label16.Text = "CH-1903"
            w1.grid = -5
        End If
        If sel >= 4 Then
            ListBox2.Visible = False
            ' Grid index sel-3 selects the user grid, and a grunit of 1 is labelled metres while
            ' any other value is labelled feet.
            Label16.Text = grids(sel - 3).grdatum.name
            w1.grid = -(sel - 3)
            g1 = grids(-w1.grid)
            If g1.grunit = 1 Then Label21.Text = "Metres" Else Label21.Text = "Feet"
        End If

    End Sub
    ''' <summary>
    ''' The datum list is filled once; its index is one less than the datums index, so wgs84-1
    ''' preselects WGS84.
    ''' </summary>
    Private Sub builddatums()
        Label16.Visible = False
        If ListBox2.Items.Count = 0 Then
            For i = 1 To nd
                ListBox2.Items.Add(datums(i).name)
            Next
            ListBox2.SelectedIndex = wgs84 - 1
        End If
    End Sub
    Private Sub builddatums2()
        Label17.Visible = False
        If ListBox4.Items.Count = 0 Then
            For i = 1 To nd
                ListBox4.Items.Add(datums(i).name)
            Next
            ListBox4.SelectedIndex = wgs84 - 1
        End If
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        If Not regok Then
            form47count = form47count + 1
        End If
        ' The counter only grows for unregistered use, and on the fourth press End stops the whole
        ' program before converting.
        If form47count > 3 Then MsgBox("Unregistered users limited to 3 conversions - restart the program", MsgBoxStyle.OkOnly) : End
        convert()
    End Sub
    Function rval(ByVal tt As String) As Double
        ' A comma decimal is accepted by swapping it for a point before Val, so "12,5" gives 12.5;
        ' an empty or non-numeric text gives 0.
        rval = Val(Replace(tt, ",", "."))
    End Function
    Private Sub convert()
        Label20.Font = New Font("Times New Roman", 14, FontStyle.Bold)
        If s1 = 2 Then
            e1 = rval(TextBox1.Text)
            n1 = rval(TextBox2.Text)
            q1 = TextBox3.Text
            ' The os2ll result is shifted to the OSGB datum for display, and a copy is shifted
            ' back with x2wgs to give the WGS84 pair.
            os2ll(q1, n1, e1, lat1, lon1)
            wgs2x(osd, lat1, lon1)
            Label20.Text = "Ord Svy Grt Britn " + form_coordinates(lat1, lon1, degf)
            lat2 = lat1
            lon2 = lon1
            x2wgs(osd, lat2, lon2)
        ElseIf s1 = 1 Then
            d1 = ListBox2.SelectedIndex + 1
            e1 = rval(TextBox1.Text)
            n1 = rval(TextBox2.Text)
            ' A ticked CheckBox1 means the northing was entered with the 10,000,000 southern
            ' offset, so 9000000 becomes -1000000 before utmx2ll.
            If CheckBox1.Checked Then n1 = n1 - 10000000
            ' The zone comes from TextBox3, and the ellipsoid values da and df come from the
            ' selected datum.
            utmx2ll(Val(TextBox3.Text), n1, e1, datums(d1).da, datums(d1).df, lat1, lon1)
            Label20.Text = datums(d1).name + " " + form_coordinates(lat1, lon1, degf)
            lat2 = lat1 : lon2 = lon1
            x2wgs(datums(d1), lat2, lon2)
        ElseIf s1 = 0 Then
            d1 = ListBox2.SelectedIndex + 1
            If UCase(Text7.Text) <> "N" And UCase(Text7.Text) <> "S" Then
                MsgBox("Not North nor South")
                Exit Sub
            End If
            If UCase(Text8.Text) <> "E" And UCase(Text8.Text) <> "W" Then
                MsgBox("Not East nor West")
                Exit Sub
            End If
            Text1.Text = Replace(Text1.Text, ",", ".")
            Text2.Text = Replace(Text2.Text, ",", ".")
            Text3.Text = Replace(Text3.Text, ",", ".")
            Text4.Text = Replace(Text4.Text, ",", ".")
            Text5.Text = Replace(Text5.Text, ",", ".")
            Text6.Text = Replace(Text6.Text, ",", ".")
            ' A negative degree value with blank minutes and seconds switches the hemisphere
            ' letter and drops the sign, so "-33.5" becomes 33.5 S. If minutes are filled in, the
            ' sign stays and the range check below rejects it.
            If Val(Text1.Text) < 0 AndAlso (Trim(Text2.Text) = "" And Trim(Text3.Text) = "") Then
                Text7.Text = "S"
                Text1.Text = Replace(Text1.Text, "-", "")
            End If
            If Val(Text4.Text) < 0 AndAlso (Trim(Text5.Text) = "" And Trim(Text6.Text) = "") Then
                Text8.Text = "W"
                Text4.Text = Replace(Text4.Text, "-", "")
            End If
            ' Latitude degrees are limited to 0 to 89, longitude degrees to 0 to 180, and minutes
            ' and seconds to at least 0 and below 60.
            If Val(Text1.Text) > 89 Or Val(Text1.Text) < 0 Then
                MsgBox("Invalid latitude degrees") : Exit Sub
            End If
            If Val(Text2.Text) >= 60 Or Val(Text2.Text) < 0 Then
                MsgBox("Invalid latitude minutes") : Exit Sub
            End If
            If Val(Text3.Text) >= 60 Or Val(Text3.Text) < 0 Then
                MsgBox("Invalid latitude seconds") : Exit Sub
            End If
            If Val(Text4.Text) > 180 Or Val(Text4.Text) < 0 Then
                MsgBox("Invalid longitude degrees") : Exit Sub
            End If
            If Val(Text5.Text) >= 60 Or Val(Text5.Text) < 0 Then
                MsgBox("Invalid longitude minutes") : Exit Sub
            End If
            If Val(Text6.Text) >= 60 Or Val(Text6.Text) < 0 Then
                MsgBox("Invalid longitude seconds") : Exit Sub
            End If
            ' 51° 30' 36" gives 51 + 30/60 + 36/3600 = 51.51; the hemisphere letter then sets the
            ' sign.
            lat1 = Val(Text1.Text) + Val(Text2.Text) / 60 + Val(Text3.Text) / 3600
            If UCase(Text7.Text) = "S" Then lat1 = -lat1
            lon1 = Val(Text4.Text) + Val(Text5.Text) / 60 + Val(Text6.Text) / 3600
            If UCase(Text8.Text) = "W" Then lon1 = -lon1
            lat2 = lat1
            lon2 = lon1
            x2wgs(datums(d1), lat2, lon2)
        ElseIf s1 = 3 Then
            e1 = rval(TextBox1.Text)
            n1 = rval(TextBox2.Text)
            sw2ll(n1, e1, lat1, lon1)
            ' finddatum on Form1 returns the index of the CH-1903 datum in j.
            Dim S As Form1 = My.Forms.Form1
            S.finddatum("CH-1903", j)
            wgs2x(datums(j), lat1, lon1)
            Label20.Text = "CH-1903 " + form_coordinates(lat1, lon1, degf)
            lat2 = lat1
            lon2 = lon1
            x2wgs(datums(j), lat2, lon2)

        Else
            ' Inputs are multiplied by grunit before g2ll, and outputs are divided by grunit in
            ' the target branch.
            e1 = rval(TextBox1.Text) * g1.grunit
            n1 = rval(TextBox2.Text) * g1.grunit
            g2ll(g1, "", n1, e1, lat1, lon1)
            Label20.Text = g1.grdatum.name + " " + form_coordinates(lat1, lon1, degf)
            lat2 = lat1
            lon2 = lon1
            x2wgs(g1.grdatum, lat2, lon2)

        End If
        Label15.Font = New Font("Times New Roman", 14, FontStyle.Bold)
        ' The plus code is always built from the WGS84 pair with a code length of 10, whatever the
        ' target system.
        Label15.Text = "WGS84 " + form_coordinates(lat2, lon2, degf) + "  Plus: " + OLCEncode(lat2, lon2, 10)
        lat3 = lat2
        lon3 = lon2
        Label18.Font = New Font("Times New Roman", 14, FontStyle.Bold)
        Label19.Font = New Font("Times New Roman", 14, FontStyle.Bold)
        If s2 = 2 Then
            wgs2x(osd, lat3, lon3)
            Label18.Text = "Ord Svy Grt Britn " + form_coordinates(lat3, lon3, degf)
            ' wgs2x changed lat3/lon3 in place, so they are reset to the WGS84 pair before ll2os.
            lat3 = lat2 : lon3 = lon2
            ll2os(lat3, lon3, q2, n2, e2)
            Label19.Text = "OSGB " + q2 + " " + metres(e2) + " " + metres(n2)
        ElseIf s2 = 1 Then
            d2 = ListBox4.SelectedIndex + 1
            wgs2x(datums(d2), lat3, lon3)
            Label18.Text = datums(d2).name + " " + form_coordinates(lat3, lon3, degf)
            z2 = 999
            ll2utmx(lat3, lon3, datums(d2).da, datums(d2).df, z2, n2, e2)
            Dim s3 As String
            utm2mgrs(s3, z2, e2, n2)
            ' The MGRS text is built from the signed northing first. A negative (southern)
            ' northing is then shown with 10,000,000 added, so -1000000 is shown as 9000000.
            If n2 < 0 Then n2 = 10000000 + n2

            Label19.Text = "UTM " + CStr(z2) + " " + metres(e2) + " " + metres(n2) + "  MGRS:" + s3
        ElseIf s2 = 0 Then
            d2 = ListBox4.SelectedIndex + 1
            wgs2x(datums(d2), lat3, lon3)
            Label18.Text = datums(d2).name + " " + form_coordinates(lat3, lon3, degf)
            Label19.Text = ""
        ElseIf s2 = 3 Then
            Dim S As Form1 = My.Forms.Form1
            S.finddatum("CH-1903", j)
            wgs2x(datums(j), lat3, lon3)
            Label18.Text = datums(j).name + " " + form_coordinates(lat3, lon3, degf)
            ' ll2sw takes the WGS84 pair lat2/lon2, not the CH-1903 values shown in Label18.
            ll2sw(lat2, lon2, n2, e2)
            Label19.Text = "Swiss " + metres(e2) + " " + metres(n2)
        ElseIf s2 >= 4 Then
            wgs2x(g2.grdatum, lat3, lon3)
            Label18.Text = g2.grdatum.name + " " + form_coordinates(lat3, lon3, degf)
            ll2g(g2, lat3, lon3, n2, e2, True)
            Label19.Text = g2.grname + " " + metres(e2 / g2.grunit) + " " + metres(n2 / g2.grunit)
            If g2.grunit = 1 Then
                Label19.Text = Label19.Text + " Metres"
            Else
                Label19.Text = Label19.Text + " Feet"
            End If


        End If
        ' The hemisphere letters used in this conversion are stored in calzone as two upper-case
        ' characters, for example "NE".
        calzone = UCase(Strings.Left(Text7.Text, 1)) + UCase(Strings.Left(Text8.Text, 1))

    End Sub
    ''' <summary>
    ''' With CheckBox2 ticked, 123.456 gives "123.46". Otherwise CInt rounds to a whole number,
    ''' giving "123", and a half rounds to the even neighbour.
    ''' </summary>
    Private Function metres(ByVal m As Double) As String
        If CheckBox2.Checked Then
            metres = Trim(Format(m, "#######0.00"))
        Else
            metres = CInt(m)
        End If
    End Function

    Private Sub ListBox3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox3.SelectedIndexChanged
        sel2(ListBox3.SelectedIndex)
    End Sub
    ''' <summary>
    ''' sel2 mirrors sel1 for the target side but changes only the datum list and label, because the
    ''' target needs no input boxes.
    ''' </summary>
    Private Sub sel2(ByVal sel As Integer)
        s2 = sel
        Label17.Visible = True

        If sel = 0 Then
            builddatums2()
            ListBox4.Visible = True
            w2.grid = 0
        End If
        If sel = 1 Then
            builddatums2()
            ListBox4.Visible = True
            w2.grid = -2
        End If
        If sel = 2 Then
            ListBox4.Visible = False
            Label17.Text = "Ord Srvy Grt Britn"
            w2.grid = -1
        End If
        If sel = 3 Then
            ListBox4.Visible = False
            Label17.Text = "CH-1903"
            w2.grid = -5
        End If
        If sel >= 4 Then
            ListBox4.Visible = False
            Label17.Text = grids(sel - 3).grdatum.name
            w2.grid = -(sel - 3)
            g2 = grids(-w2.grid)
        End If

    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        ' After the dialog confirms with form40OK, its zone, easting and northing fill the UTM
        ' inputs. A negative northing is shown with 10,000,000 added and CheckBox1 ticked, so
        ' convert subtracts the offset again.
        Form40.ShowDialog()
        If form40OK Then
            TextBox3.Text = mgz
            TextBox1.Text = Int(mge)
            If mgn < 0 Then
                TextBox2.Text = 10000000 + Int(mgn)
                CheckBox1.Checked = True
            Else
                TextBox2.Text = Int(mgn)
                CheckBox1.Checked = False
            End If
        End If
    End Sub

End Class
