Imports System.Reflection
Imports System.Windows.Forms
Imports MAPC2MAPC

' The jobs of the File menu reached from the main window: each through its menu item or the
' routine the handler calls, with the program's dialogs answered as a user answers them.
Public Class MenuJobTests

    ' --- Dialog answers -------------------------------------------------------------------

    ' Runs act while a timer answers, in order, the modal windows it opens. An answer returns
    ' True when the window was its own. A window no answer takes within 10 s is closed and the
    ' test fails, so a path that opens an unexpected window never blocks the run.
    Friend Shared Sub Answering(act As Action, ParamArray answers() As Func(Of Form, Boolean))
        Dim n As Integer = 0
        Dim stray As String = ""
        Dim seen As New Dictionary(Of Form, Date)
        Dim t As New Timer() With {.Interval = 50}
        AddHandler t.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If Not f.Visible Or f Is Program() Then Continue For
                    If n < answers.Length AndAlso answers(n)(f) Then
                        n += 1
                    ElseIf Not seen.ContainsKey(f) Then
                        seen(f) = Now
                    ElseIf (Now - seen(f)).TotalSeconds > 10 Then
                        stray &= f.GetType().Name & " " & f.Text & " " & Said(f) & "; "
                        If f.Modal Then f.DialogResult = DialogResult.Cancel Else f.Close()
                    End If
                Next
            End Sub
        t.Start()
        Try
            act()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Assert.True(stray = "", "Unanswered windows: " & stray)
        Assert.True(n = answers.Length, "Windows answered: " & n & " of " & answers.Length)
    End Sub

    ' The strings a window holds (for a message box, its text).
    Friend Shared Function Said(f As Form) As String
        Dim s As String = ""
        Dim ty As Type = f.GetType()
        While ty IsNot Nothing AndAlso ty IsNot GetType(Form)
            For Each fi As FieldInfo In ty.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
                If fi.FieldType Is GetType(String) Then s &= CStr(fi.GetValue(f)) & "|"
            Next
            ty = ty.BaseType
        End While
        Return s
    End Function

    ' The file dialog of the main window answered with a file name (OK).
    Friend Shared Function FileAnswer(dlg As FileDialog, file As String) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   Dim df As Object = GetType(CommonDialog).GetField("form", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg)
                   If f IsNot df Then Return False
                   ' Typed into the name box and Open/Save pressed, as a user does.
                   DirectCast(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg), ComboBox).Text = file
                   GetType(FileDialog).GetMethod("OnClickOpenSaveButton", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dlg, New Object() {Nothing, EventArgs.Empty})
                   Return True
               End Function
    End Function

    ' A message box (or any window of that kind) whose text holds part, answered with button b.
    Friend Shared Function BoxAnswer(part As String, Optional ok As Boolean = True) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   If Not f.GetType().FullName.Contains("MessageBox") OrElse Not Said(f).Contains(part) Then Return False
                   f.DialogResult = If(ok, DialogResult.OK, DialogResult.Cancel)
                   Return True
               End Function
    End Function

    ' A dialog of type T filled and confirmed by fill.
    Friend Shared Function FormAnswer(Of T As Form)(fill As Action(Of T)) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   If Not TypeOf f Is T Then Return False
                   fill(DirectCast(f, T))
                   Return True
               End Function
    End Function

    ' Form5 given its corners (latitude, longitude pairs, signed decimal degrees) one after another.
    Friend Shared Function CornerAnswer(ParamArray ll() As Double) As Func(Of Form, Boolean)
        Return FormAnswer(Of Form5)(
            Sub(f)
                For i As Integer = 0 To ll.Length - 1 Step 2
                    f.Text1.Text = ll(i).ToString(Globalization.CultureInfo.InvariantCulture)
                    f.Text4.Text = ll(i + 1).ToString(Globalization.CultureInfo.InvariantCulture)
                    f.Text7.Text = "N" : f.Text8.Text = "E"
                    f.Button1.PerformClick()
                Next
            End Sub)
    End Function

    ' Form3 with latitude/longitude on WGS 84 chosen.
    Friend Shared Function LatLongAnswer() As Func(Of Form, Boolean)
        Return FormAnswer(Of Form3)(
            Sub(f)
                f.ListBox1.SelectedIndex = 0
                f.ListBox2.SelectedIndex = Module1.wgs84 - 1
                f.Button1.PerformClick()
            End Sub)
    End Function

    Friend Shared Sub Reset()
        Program()
        Module1.mapchanged = False
        Module1.calchanged = False
        Module1.batchmode = ""
    End Sub

    ' A field of the main window, private too.
    Friend Shared Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Program())
    End Function

    Friend Shared Sub Corner(x As Integer, y As Integer, ByRef lat As Double, ByRef lon As Double)
        geofunctions.xy2ll(x, y, lat, lon, Module1.p2p)
    End Sub

    ' --- File › Load Calibrated Map --------------------------------------------------------

    <Fact>
    Public Sub LoadCalibratedMapFromTheMenuLoadsAndCalibratesTheMap()
        Dim dir As String = NewDir()
        MakeMap(dir, "lc", 120, 80, 50.0, 1.0, 49.0, 3.0)
        Reset()
        Answering(Sub() Program().OpenCalibrationToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "lc.map")))
        Assert.Equal(1, CInt(Field("state")))
        Assert.Equal(120, Module1.iwide)
        Assert.Equal(80, Module1.ihigh)
        Dim la, lo As Double
        Corner(119, 79, la, lo)
        Assert.Equal(49.0, la, 2)
        Assert.Equal(3.0, lo, 2)
    End Sub

    ' --- File › Load image for calibration › Four corners ------------------------------------

    <Fact>
    Public Sub FourCornersCalibratesTheImageAndWritesItsMap()
        Dim dir As String = NewDir()
        MakeMap(dir, "fc", 100, 60, 0, 0, 0, 0)
        File.Delete(Path.Combine(dir, "fc.map"))
        Reset()
        Answering(Sub() Program().FourCornersToolStripMenuItem.PerformClick(),
                  FileAnswer(Program().dlgFileOpen, Path.Combine(dir, "fc.png")),
                  LatLongAnswer(),
                  CornerAnswer(45, 6, 45, 8, 44, 8, 44, 6))
        Assert.Equal(4, Module1.jpts)
        Dim la, lo As Double
        Corner(99, 59, la, lo)
        Assert.Equal(44.0, la, 2)
        Assert.Equal(8.0, lo, 2)
        Assert.True(File.Exists(Path.Combine(dir, "fc.map")))
    End Sub

End Class
