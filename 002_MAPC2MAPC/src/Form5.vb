''' <summary>
''' Collects calibration points as latitude and longitude in degrees, minutes and seconds with
''' hemisphere letters, one point per OK click. Point k is titled form45title(k) and stored at slot
''' j45 + k of lat, lon, plat, plon, lld and lln. After the last title, form45OK is set and the form
''' closes. Form4 shares the window position through form45loc. Cancel closes with form45OK False,
''' but points already accepted stay in the arrays.
''' </summary>
Public Class Form5
    ' k counts the points entered so far; point k goes to slot j45 + k and is titled form45title(k).
    Dim k As Integer

    Private Sub Form5_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        form45OK = False
        k = 0
        ' A manual start position makes Location take effect, so the dialog reopens where it was
        ' last closed.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = form45loc
        Label1.Text = form45title(0)
        Label13.Text = "Datum  " & datums(indati).name
        clearpoint()
    End Sub

    Private Sub clearpoint()
        Text1.Text = ""
        Text2.Text = ""
        Text3.Text = ""
        Text4.Text = ""
        Text5.Text = ""
        Text6.Text = ""
        ' The hemisphere boxes take the first and last letters of prefcalzone, e.g. "NE".
        Text7.Text = UCase(Strings.Left(prefcalzone, 1))
        Text8.Text = UCase(Strings.Right(prefcalzone, 1))
        ' Focus goes back to the latitude degrees, so the next point can be typed straight away.
        Text1.Focus()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim j As Integer
        Dim lat1, lon1 As Double

        ' Every check runs before anything is stored, so a rejected point leaves k and the arrays
        ' as they were.
        If UCase(Text7.Text) <> "N" And UCase(Text7.Text) <> "S" Then
            MsgBox("Not North nor South")
            Exit Sub
        End If
        If UCase(Text8.Text) <> "E" And UCase(Text8.Text) <> "W" Then
            MsgBox("Not East nor West")
            Exit Sub
        End If
        ' Commas are read as decimal points, so "51,512" is 51.512.
        Text1.Text = Replace(Text1.Text, ",", ".")
        Text2.Text = Replace(Text2.Text, ",", ".")
        Text3.Text = Replace(Text3.Text, ",", ".")
        Text4.Text = Replace(Text4.Text, ",", ".")
        Text5.Text = Replace(Text5.Text, ",", ".")
        Text6.Text = Replace(Text6.Text, ",", ".")
        If Trim(Text1.Text) = "" Or Trim(Text4.Text) = "" Then
            MsgBox("Enter latitude and longitude degrees")
            Exit Sub
        End If
        ' A signed decimal degree with blank minutes and seconds sets the hemisphere letter and
        ' drops the sign; for example, "-33.5" becomes 33.5 S.
        If Val(Text1.Text) < 0 AndAlso (Trim(Text2.Text) = "" And Trim(Text3.Text) = "") Then
            Text7.Text = "S"
            Text1.Text = Replace(Text1.Text, "-", "")
        End If
        If Val(Text4.Text) < 0 AndAlso (Trim(Text5.Text) = "" And Trim(Text6.Text) = "") Then
            Text8.Text = "W"
            Text4.Text = Replace(Text4.Text, "-", "")
        End If
        ' Degrees, minutes and seconds are checked one by one. A value such as 90 30 0 passes
        ' here, but it gives 90.5 and is refused by the combined check below.
        If Val(Text1.Text) > 90 Or Val(Text1.Text) < 0 Then
            MsgBox("Invalid latitude degrees") : Exit Sub
        End If
        ' Blank minutes or seconds read as 0 through Val.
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
        ' For example, 51 3 2.5 gives 51 + 3/60 + 2.5/3600 = 51.050694.
        lat1 = Val(Text1.Text) + Val(Text2.Text) / 60 + Val(Text3.Text) / 3600
        ' The hemisphere letter carries the sign, so 33 30 0 S gives -33.5.
        If UCase(Text7.Text) = "S" Then lat1 = -lat1
        lon1 = Val(Text4.Text) + Val(Text5.Text) / 60 + Val(Text6.Text) / 3600
        If UCase(Text8.Text) = "W" Then lon1 = -lon1
        If Math.Abs(lat1) > 90 Or Math.Abs(lon1) > 180 Then
            MsgBox("Invalid coordinates") : Exit Sub
        End If

        ' The point is on the input datum indati; calccal converts it to WGS 84 through lld/lln.
        j = j45 + k
        lat(j) = lat1
        lon(j) = lon1
        ' plat and plon get the same degrees as lat and lon. Form4 puts grid metres in them
        ' instead.
        plat(j) = lat1
        plon(j) = lon1
        lld(j) = datums(indati).name
        lln(j) = indati

        ' Once k passes UBound(form45title), the dialog ends. For example, with titles 0 to 2, the
        ' third accepted point sets form45OK.
        k = k + 1
        If k > UBound(form45title) Then
            form45OK = True
            Me.Close()
        Else
            Label1.Text = form45title(k)
            clearpoint()
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The position is saved on every close, whether by OK or Cancel, so both this form and Form4
    ''' reopen at the same place.
    ''' </summary>
    Private Sub Form5_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        form45loc = Me.Location
    End Sub
End Class
