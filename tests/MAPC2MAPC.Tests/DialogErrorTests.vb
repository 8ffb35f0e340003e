Imports System.Reflection
Imports System.Windows.Forms
Imports MAPC2MAPC

' The checks the dialogs make on what is typed before OK is taken (Form40 MGRS reference, Form44
' chart scale, Form53 batch crop corners, Form28 crop rectangle). Each dialog is made but not
' shown: its Load handler runs, the fields are filled and OK is clicked; a message box the check
' opens is read and closed.
Public Class DialogErrorTests

    ''' <summary>
    ''' Runs the named private Load handler through reflection, passing the form as sender, so the
    ''' fields are filled as on opening, but nothing is shown.
    ''' </summary>
    Private Shared Sub Load(f As Form, name As String)
        f.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, New Object() {f, EventArgs.Empty})
    End Sub

    ' Clicks the button and returns the text of the message box it opened, or "" if none.
    Private Shared Function Click(b As Button) As String
        Dim said As String = ""
        ' The message box is modal, so the click does not return while the box is open. This
        ' Windows Forms timer ticks every 50 ms inside the box's message loop, finds the box and
        ' closes it; without it the test would hang.
        Dim t As New Timer() With {.Interval = 50}
        AddHandler t.Tick,
            Sub()
                ' The open forms are copied to a list first, because closing a box changes the
                ' collection while it is being looped over.
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.GetType().FullName.Contains("MessageBox") Then
                        Dim ty As Type = f.GetType()
                        ' Collects every string field from the box's type up to Form, joined with
                        ' "|". The result holds the message along with the caption and other
                        ' strings, so the tests check it with Contains.
                        While ty IsNot Nothing AndAlso ty IsNot GetType(Form)
                            For Each fi As FieldInfo In ty.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
                                If fi.FieldType Is GetType(String) Then said &= CStr(fi.GetValue(f)) & "|"
                            Next
                            ty = ty.BaseType
                        End While
                        f.Close()
                    End If
                Next
            End Sub
        t.Start()
        Try
            ' OnClick is protected, so it is reached by reflection. The handler's own exception is
            ' rethrown without the reflection wrapper.
            GetType(Button).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(b, New Object() {EventArgs.Empty})
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        Finally
            ' Stopping the timer here keeps it from closing a box opened later by another click.
            t.Stop()
            t.Dispose()
        End Try
        Return said
    End Function

    <Fact>
    Public Sub MgrsDialogRefusesShortOrWrongReferences()
        Program()
        Using f As New Form40()
            Load(f, "Form40_Load")
            f.TextBox1.Text = ""
            Assert.Contains("MGRS too short", Click(f.Button1))
            Assert.False(Module1.form40OK)
            ' Checks the column letter: "I" is refused, while the length passes.
            f.TextBox1.Text = "31UIS1234567890"
            Assert.Contains("Invalid column", Click(f.Button1))
            Assert.False(Module1.form40OK)
            ' Spaces are allowed. Column E in zone 31 gives 500000 + 12345 = 512345. The northing
            ' is expected as 5600000 + 67890.
            f.TextBox1.Text = "31U ES 12345 67890"
            Assert.Equal("", Click(f.Button1))
            Assert.True(Module1.form40OK)
            Assert.Equal(31, Module1.mgz)
            Assert.Equal(512345, Module1.mge)
            Assert.Equal(5667890, Module1.mgn)
        End Using
    End Sub

    <Fact>
    Public Sub ScaleDialogTakesDigitsOnly()
        Program()
        Module1.form44scale = "25000"
        Using f As New Form44()
            Load(f, "Form44_Load")
            Assert.Equal("25000", f.TextBox1.Text)
            ' A space inside the digits is refused, and form44scale keeps the 25000 it had.
            f.TextBox1.Text = "50 000"
            Assert.Contains("digits only", Click(f.Button1))
            Assert.False(Module1.form44ok)
            Assert.Equal("25000", Module1.form44scale)
            ' Spaces at the ends are trimmed before the digits are checked.
            f.TextBox1.Text = " 50000 "
            Assert.Equal("", Click(f.Button1))
            Assert.True(Module1.form44ok)
            Assert.Equal("50000", Module1.form44scale)
        End Using
    End Sub

    <Fact>
    Public Sub BatchCropDialogRefusesAnEmptyRectangle()
        Program()
        Using f As New Form53()
            Load(f, "Form53_Load")
            ' Left and right are both 10, so the rectangle has no width. crx1 stays at -1.
            f.TextBox1.Text = "10" : f.TextBox2.Text = "20" : f.TextBox3.Text = "10" : f.TextBox4.Text = "50"
            Assert.Contains("Invalid crop rectangle", Click(f.Button1))
            Assert.Equal(-1, Module1.crx1)
            ' An empty left box is taken as 0, giving columns 0 to 30 and rows 20 to 50.
            f.TextBox1.Text = "" : f.TextBox3.Text = "30"
            Assert.Equal("", Click(f.Button1))
            Assert.Equal(0, Module1.crx1)
            Assert.Equal(20, Module1.cry1)
            Assert.Equal(30, Module1.crx2)
            Assert.Equal(50, Module1.cry2)
        End Using
    End Sub

    <Fact>
    Public Sub CropDialogKeepsTheRectangleInsideTheMap()
        Program()
        ' TextBox1 to TextBox4 are left, top, right and bottom. On a 200 x 100 map, Load puts the
        ' width into the right box, and 201 is past it.
        Module1.iwide = 200
        Module1.ihigh = 100
        Using f As New Form28()
            Load(f, "Form28_Load")
            Assert.Equal("200", f.TextBox3.Text)
            f.TextBox3.Text = "201"
            Assert.Contains("Invalid left or right", Click(f.Button1))
            ' A top of 100 equals the map's height, so it is refused.
            f.TextBox3.Text = "150" : f.TextBox2.Text = "100"
            Assert.Contains("Invalid top or bottom", Click(f.Button1))
            Assert.False(Module1.form28ok)
            f.TextBox1.Text = "5" : f.TextBox2.Text = "6" : f.TextBox4.Text = "90"
            Assert.Equal("", Click(f.Button1))
            Assert.True(Module1.form28ok)
            Assert.Equal(5, Module1.crx1)
            Assert.Equal(6, Module1.cry1)
            Assert.Equal(150, Module1.crx2)
            Assert.Equal(90, Module1.cry2)
        End Using
    End Sub

End Class
