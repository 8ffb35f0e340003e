Public Class Form4
    ' k counts the points entered so far; point k goes to slot j45 + k and is titled form45title(k).
    Dim k As Integer

    Private Sub Form4_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        form45OK = False
        k = 0
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = form45loc
        ' caltype 2 UTM, 3 OS Great Britain, 4 the grid grno, 5 Swiss grid.
        TextBox3.Visible = (caltype = 2 Or caltype = 3)
        Label2.Visible = TextBox3.Visible
        CheckBox1.Visible = (caltype = 2)
        If caltype = 2 Then
            Label2.Text = "Zone"
            Label5.Text = "UTM  " & datums(indati).name
            CheckBox1.Checked = hemis
        ElseIf caltype = 3 Then
            ' Two letters give coordinates inside that 100 km square; blank means full metres.
            Label2.Text = "Square"
            Label5.Text = "OS Great Britain"
        ElseIf caltype = 5 Then
            Label5.Text = "Swiss Grid"
        ElseIf caltype = 4 Then
            If grids(grno).grunit = 1 Then
                Label5.Text = grids(grno).grname & "  (Metres)"
            Else
                Label5.Text = grids(grno).grname & "  (Feet)"
            End If
        End If
        Label1.Text = form45title(0)
        TextBox1.Text = ""
        TextBox2.Text = ""
    End Sub

    ''' <summary>
    ''' Commas are accepted as decimal points.
    ''' </summary>
    Private Function rval(ByVal tt As String) As Double
        rval = Val(Replace(tt, ",", "."))
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim j As Integer
        Dim e1, n1, la, lo, da, df As Double
        Dim zone As Int16
        Dim sq As String

        If Trim(TextBox1.Text) = "" Then
            MsgBox("Invalid easting")
            Exit Sub
        End If
        If Trim(TextBox2.Text) = "" Then
            MsgBox("Invalid northing")
            Exit Sub
        End If
        e1 = rval(TextBox1.Text)
        n1 = rval(TextBox2.Text)
        j = j45 + k

        If caltype = 2 Then
            If Val(TextBox3.Text) < 1 Or Val(TextBox3.Text) > 60 Then
                MsgBox("Invalid zone")
                Exit Sub
            End If
            zone = Val(TextBox3.Text)
            ' Southern northings are held without the 10,000,000 m false northing, as utmx2ll expects.
            If CheckBox1.Checked Then n1 = n1 - 10000000.0#
            da = datums(indati).da
            df = datums(indati).df
            utmx2ll(zone, n1, e1, da, df, la, lo)
            ' The result is on the chosen datum, which calccal converts to WGS 84 through lld/lln.
            If Not sane(la, lo) Then Exit Sub
            lld(j) = datums(indati).name
            lln(j) = indati
            p2p.grid = -2
            p2p.zone = CStr(zone)
            hemis = CheckBox1.Checked
        ElseIf caltype = 3 Then
            sq = UCase(Trim(TextBox3.Text))
            If sq = "" Then sq = "00"
            os2ll(sq, n1, e1, la, lo)
            If Not sane(la, lo) Then Exit Sub
            ' os2ll hands e1 and n1 back as entered, so the square's offset is added here to
            ' give full metres, e.g. TQ 30000 80000 is 530000 180000.
            If sq <> "00" Then
                Dim gx, gy As Integer
                grid2m(sq, gx, gy)
                e1 = e1 + gx
                n1 = n1 + gy
            End If
            lld(j) = "WGS 84"
            lln(j) = wgs84
            p2p.grid = -1
        ElseIf caltype = 5 Then
            sw2ll(n1, e1, la, lo)
            If Not sane(la, lo) Then Exit Sub
            lld(j) = "WGS 84"
            lln(j) = wgs84
            p2p.grid = -5
        Else
            ' Grid entries are in the grid's unit; the grid itself works in metres.
            e1 = e1 * grids(grno).grunit
            n1 = n1 * grids(grno).grunit
            Dim ge As Double = e1
            Dim gn As Double = n1
            sq = ""
            g2ll(grids(grno), sq, gn, ge, la, lo)
            If Not sane(la, lo) Then Exit Sub
            lld(j) = "WGS 84"
            lln(j) = wgs84
            p2p.grid = grno
        End If
        p2p.datum = indati
        lat(j) = la
        lon(j) = lo
        plat(j) = n1
        plon(j) = e1

        k = k + 1
        If k > UBound(form45title) Then
            form45OK = True
            Me.Close()
        Else
            Label1.Text = form45title(k)
            TextBox1.Text = ""
            TextBox2.Text = ""
            TextBox1.Focus()
        End If
    End Sub

    Private Function sane(ByVal la As Double, ByVal lo As Double) As Boolean
        ' NaN fails both tests, so it is refused too.
        If Not (Math.Abs(la) <= 90) Or Not (Math.Abs(lo) <= 360) Then
            MsgBox("Invalid coordinates")
            Return False
        End If
        Return True
    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Form4_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        form45loc = Me.Location
    End Sub
End Class
