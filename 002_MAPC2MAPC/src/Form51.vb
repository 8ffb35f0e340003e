' Lets the user create or edit a text overlay stored as a FreeImage bitmap in the shared ov*
' arrays. On load it fills the colour, font and style lists once. In edit mode (f51mode = 2) it
' also restores the controls from the caret-separated comment in the selected overlay's metadata.
' Button1 validates the inputs and renders the text through text2dib, which draws with GDI+, saves
' a PNG to a temporary file and reloads it into FreeImage. It then rotates the bitmap if needed,
' writes a fresh comment into its metadata, and appends or replaces the overlay. f51ok is cleared
' on every load and set only after a successful save, so the caller can tell OK from cancel.
Imports System.Windows.Forms
Imports System.Drawing.CharacterRange
Imports FreeImageAPI.FreeImage
Imports Ionic.Zip

Public Class Form51
    ''' <summary>
    ''' Fields of the edited overlay's comment, split on "^". Button1 reuses ss(0) and ss(1), so
    ''' Load must have filled this in edit mode.
    ''' </summary>
    Dim ss() As String
    Dim s As String

    Private Sub Form51_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Static keeps First for this form instance, so a repeated Load does not add the list
        ' items twice.
        Static First As Integer = 0
        ' Cleared here so that closing through Button2 or the window leaves it False.
        f51ok = False
        If First = 0 Then
            First = 1

            ListBox1.Items().Add("Black")
            ListBox1.Items().Add("Blue")
            ListBox1.Items().Add("Red")
            ListBox1.Items().Add("Green")
            ListBox1.SelectedIndex = 0

            ListBox2.Items().Add("Ariel")
            ListBox2.Items().Add("Ariel Narrow")
            ListBox2.Items().Add("Times")
            ListBox2.SelectedIndex = 0

            ListBox3.Items().Add("Regular")
            ListBox3.Items().Add("Bold")
            ListBox3.Items().Add("Italic")
            ListBox3.Items().Add("Bold Italic")
            ListBox1.SelectedIndex = 0

            TextBox2.Text = 15
            TextBox3.Text = 0
        End If

        If f51mode = 2 Then 'EDIT
            Dim metadata As New FreeImageAPI.Metadata.MDM_COMMENTS(ovdibs(ovsel))
            ' For example, "0^0^Hello^r^t^r^15^45" restores the text Hello, Red, Times, Regular,
            ' size 15 and angle 45.
            ss = Split(metadata.Comment, "^")

            TextBox1.Text = ss(2)
            If ss(3) = "b" Then ListBox1.SelectedIndex = 0
            If ss(3) = "bl" Then ListBox1.SelectedIndex = 1
            If ss(3) = "r" Then ListBox1.SelectedIndex = 2
            If ss(3) = "g" Then ListBox1.SelectedIndex = 3
            If ss(4) = "a" Then ListBox2.SelectedIndex = 0
            If ss(4) = "an" Then ListBox2.SelectedIndex = 1
            If ss(4) = "t" Then ListBox2.SelectedIndex = 2
            If ss(5) = "r" Then ListBox3.SelectedIndex = 0
            If ss(5) = "b" Then ListBox3.SelectedIndex = 1
            If ss(5) = "i" Then ListBox3.SelectedIndex = 2
            If ss(5) = "bi" Then ListBox3.SelectedIndex = 3
            TextBox2.Text = ss(6)
            ' A comment with only seven fields has no angle, so the angle defaults to 0.
            If UBound(ss) > 6 Then
                TextBox3.Text = ss(7)
            Else
                TextBox3.Text = "0"
            End If

        End If
    End Sub

 
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim font, colour As String

        If Trim(TextBox1.Text) = "" Then
            MsgBox("Text must not be empty")
            Exit Sub
        End If
        ' Val gives 0 for text that is not a number, and CInt rounds "0.4" to 0, so both are
        ' rejected.
        If CInt(Val(TextBox2.Text)) <= 0 Then
            MsgBox("Invalid font size")
            Exit Sub
        End If
        If Val(TextBox3.Text) < -180 Or Val(TextBox3.Text) > 180 Then
            MsgBox("Invalid angle")
            Exit Sub
        End If

        If f51mode = 2 Then
            ' An edit keeps the first two fields of the existing comment, while a new overlay
            ' starts them as "0^0^".
            s = ss(0) & "^" & ss(1) & "^"
        Else
            s = "0^0^"
        End If
        s = s & TextBox1.Text & "^"

        If ListBox1.SelectedIndex = 0 Then colour = "b"
        If ListBox1.SelectedIndex = 1 Then colour = "bl"
        If ListBox1.SelectedIndex = 2 Then colour = "r"
        If ListBox1.SelectedIndex = 3 Then colour = "g"
        If ListBox2.SelectedIndex = 0 Then font = "a"
        If ListBox2.SelectedIndex = 1 Then font = "an"
        If ListBox2.SelectedIndex = 2 Then font = "t"

        Dim style As String
        ' The size is converted to text2dib's Integer parameter, so fractional sizes are rounded.
        ' The angle passed is 0 because rotation happens below.
        Dim dib As FreeImageAPI.FIBITMAP = text2dib(TextBox1.Text, Val(TextBox2.Text), font, colour, 0, style)
        Dim backCol As FreeImageAPI.RGBQUAD

        ' rotate image if needed
        If Val(TextBox3.Text) <> 0 Then
            ' White fills the corners exposed by rotation, matching the white background drawn in
            ' text2dib.
            backCol.Color = Color.White
            Dim newdib As FreeImageAPI.FIBITMAP = Rotate(Of FreeImageAPI.RGBQUAD)(dib, Val(TextBox3.Text), backCol)
            ' A FIBITMAP is a native handle, so the unrotated bitmap must be unloaded explicitly
            ' once the rotated copy exists.
            Unload(dib)
            dib = newdib
        End If

        ' The angle is stored rounded by CInt, so "-30.6" is saved as -31. This is the same string
        ' format that Load splits in edit mode.
        s = s & colour & "^" & font & "^r^" & Val(TextBox2.Text) & "^" & CInt(Val(TextBox3.Text))
        ' The comment travels with the bitmap, which is how a later edit recovers its settings.
        Dim metadata As New FreeImageAPI.Metadata.MDM_COMMENTS(dib)
        metadata.Comment = s

        If f51mode = 1 Then 'NEW
            ' The count is raised before ovredim and before the new slot nov is filled.
            nov = nov + 1
            ovredim()
            ovdibs(nov) = dib
            ovx(nov) = f51x
            ovy(nov) = f51y
            ovw(nov) = GetWidth(dib)
            ovh(nov) = GetHeight(dib)
            ovtext(nov) = TextBox1.Text
        Else 'EDIT
            ' The old bitmap is freed before being replaced. ovx and ovy are untouched, so an
            ' edited overlay keeps its position.
            FreeImageAPI.FreeImage.Unload(ovdibs(ovsel))
            ovdibs(ovsel) = dib
            ovw(ovsel) = GetWidth(dib)
            ovh(ovsel) = GetHeight(dib)
            ovtext(ovsel) = TextBox1.Text
        End If

        f51ok = True
        Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Close()
    End Sub

    ''' <summary>
    ''' Builds style as colour^font^r^size, for example "r^t^r^15" for red Times at size 15.
    ''' </summary>
    Private Function text2dib(ss As String, spxx As Integer, pfont As String, pcolour As String, angle As Single, ByRef style As String) As FreeImageAPI.FIBITMAP
        Dim loopy As Integer
        Dim a As Integer
        Dim x As Integer

        loopy = Len(ss) + 1

        If Len(ss) > 22 Then x = InStr(CInt(Len(ss) / 1.9), ss, " ")

        a = spxx * 2

        ' a is spxx doubled, so Int(a / 2) gives spxx back as the point size.
        Dim myFont As New Font("Arial", Int(a / 2))
        myFont.Dispose()
        If pfont = "an" Then
            myFont = New Font("Arial Narrow", Int(a / 2), FontStyle.Regular, GraphicsUnit.Point)
            style = "an^r^" & Int(a / 2)
        ElseIf pfont = "t" Then
            myFont = New Font("Times New Roman", Int(a / 2), FontStyle.Regular, GraphicsUnit.Point)
            style = "t^r^" & Int(a / 2)
        Else
            myFont = New Font("Arial", Int(a / 2), FontStyle.Regular, GraphicsUnit.Point)
            style = "a^r^" & Int(a / 2)
        End If

        Dim myBrush As New SolidBrush(Color.Yellow)
        Dim myBrush2 As New SolidBrush(Color.Yellow)

        myBrush.Dispose()
        ' The colour is matched by prefix, with "bl" tested before the single letters. "b" and any
        ' unknown code fall through to black.
        If Strings.Left(pcolour, 2) = "bl" Then
            myBrush = New SolidBrush(Color.Blue)
            style = "bl^" & style
        ElseIf Strings.Left(pcolour, 1) = "r" Then
            myBrush = New SolidBrush(Color.Red)
            style = "r^" & style
        ElseIf Strings.Left(pcolour, 1) = "g" Then
            myBrush = New SolidBrush(Color.Green)
            style = "g^" & style
        Else
            myBrush = New SolidBrush(Color.Black)
            style = "b^" & style
        End If
        myBrush2.Dispose()
        myBrush2 = New SolidBrush(Color.White)

        Dim pointF1 As New PointF(0.0, 0.0)
        Dim bm1 As New System.Drawing.Bitmap(100, 100)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bm1)
        Dim rc As New Rectangle
        Dim stringF As New StringFormat()

        Dim layoutRectangle1 As SizeF
        ' The measurement is limited to a 2000 by 100 layout. The size it returns becomes the
        ' bitmap size below.
        layoutRectangle1.Width = 2000
        layoutRectangle1.Height = 100
        stringF.Alignment = StringAlignment.Near

        Dim pcha As Int32, plin As Int32

        layoutRectangle1 = g.MeasureString(ss, myFont, layoutRectangle1, stringF, pcha, plin)
        g.Dispose()
        bm1.Dispose()

        ' CInt rounds the measured width and height.
        Dim bm2 As New Bitmap(CInt(layoutRectangle1.Width), CInt(layoutRectangle1.Height))
        Dim g2 As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bm2)
        rc.X = 0
        rc.Y = 0
        rc.Width = CInt(layoutRectangle1.Width)
        rc.Height = CInt(layoutRectangle1.Height)
        g2.FillRectangle(myBrush2, rc)
        pointF1.X = 0
        pointF1.Y = 0
        stringF.Alignment = StringAlignment.Near
        g2.DrawString(ss, myFont, myBrush, pointF1, stringF)
        g2.Dispose()
        myFont.Dispose()
        myBrush.Dispose()
        myBrush2.Dispose()

        ' The same fixed file name in the local application data folder is overwritten on every
        ' call.
        Dim TDIR As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        bm2.Save(TDIR & "\timage.png")
        bm2.Dispose()

        Dim dib2 As FreeImageAPI.FIBITMAP
        Dim dib3 As FreeImageAPI.FIBITMAP = FreeImageAPI.FreeImage.Load(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, TDIR & "\timage.png", FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        ' Every returned overlay is 32 bits per pixel, which matches the RGBQUAD background colour
        ' Button1 uses when rotating.
        dib2 = ConvertTo32Bits(dib3)
        Unload(dib3)
        Return dib2
    End Function

End Class
