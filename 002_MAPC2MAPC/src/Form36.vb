''' <summary>
''' KAP chart header: KAPname, KAPid, KAPscale and kaps(0..5) (units, sounding datum, edition,
''' date, zero base, "Y" to warp to Mercator first). OK updates KAPzbase and KAPPLY from kaps as
''' loadini does, and sets form36ok.
''' </summary>
Public Class Form36

    Private Sub Form36_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form36ok = False
        ' kaps has six fields from loadini; a shorter array is padded so every box has one.
        If UBound(kaps) < 5 Then ReDim Preserve kaps(5)
        TextBox1.Text = KAPname
        TextBox2.Text = KAPid
        ' The scale defaults to d3 times 10000, rounded.
        TextBox3.Text = CStr(CInt(d3 * 10000))
        TextBox4.Text = kaps(0)
        TextBox5.Text = kaps(1)
        TextBox6.Text = kaps(2)
        TextBox7.Text = kaps(3)
        TextBox8.Text = kaps(4)
        CheckBox1.Checked = (LCase(kaps(5)) = "y")
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Trim(TextBox1.Text) = "" Then
            MsgBox("Chart name must not be empty")
            Exit Sub
        End If
        If Val(TextBox3.Text) <= 0 Then
            MsgBox("Invalid scale")
            Exit Sub
        End If
        KAPname = Trim(TextBox1.Text)
        KAPid = Trim(TextBox2.Text)
        KAPscale = CStr(CInt(Val(TextBox3.Text)))
        ' "|" separates the kaps fields when putini stores them, so it cannot be part of a value.
        kaps(0) = Replace(Trim(TextBox4.Text), "|", "")
        kaps(1) = Replace(Trim(TextBox5.Text), "|", "")
        kaps(2) = Replace(Trim(TextBox6.Text), "|", "")
        kaps(3) = Replace(Trim(TextBox7.Text), "|", "")
        kaps(4) = UCase(Replace(Trim(TextBox8.Text), "|", ""))
        If CheckBox1.Checked Then kaps(5) = "Y" Else kaps(5) = "N"
        KAPPLY = (LCase(kaps(5)) = "y")
        KAPzbase = kaps(4)
        form36ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
