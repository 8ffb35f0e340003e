Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Test data made by the tests, the built program run as its users run it, and the program's
' own Form1 routines reached in this process.
Friend Module TestKit

    Friend ReadOnly ProgramDir As String = AppDomain.CurrentDomain.BaseDirectory

    Friend Function NewDir() As String
        ' No 9s: the icon jobs read "99" in a path as the point's number.
        Dim d As String = Path.Combine(Path.GetTempPath(), "m2m" & Guid.NewGuid().ToString("N").Substring(0, 12).Replace("9", "a"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ' A w x h 24-bit PNG of colour bands, and an OziExplorer .map calibrating its corners as
    ' latitude/longitude (WGS 84) from north, west, south and east.
    Friend Sub MakeMap(dir As String, name As String, w As Integer, h As Integer,
                       north As Double, west As Double, south As Double, east As Double)
        Dim dib As FIBITMAP = FreeImage.Allocate(w, h, 24)
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                Dim c As New RGBQUAD(Drawing.Color.FromArgb((x * 255) \ w, (y * 255) \ h, 128))
                FreeImage.SetPixelColor(dib, CUInt(x), CUInt(y), c)
            Next
        Next
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib, Path.Combine(dir, name & ".png"), FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        FreeImage.Unload(dib)
        Dim pts(,) As Double = {{0, 0, north, west}, {w - 1, 0, north, east}, {w - 1, h - 1, south, east}, {0, h - 1, south, west}}
        Dim sb As New Text.StringBuilder()
        sb.AppendLine("OziExplorer Map Data File Version 2.2")
        sb.AppendLine(name & ".png")
        sb.AppendLine(name & ".png")
        sb.AppendLine("1 ,Map Code,")
        sb.AppendLine("WGS 84,WGS 84,   0.0000,   0.0000,WGS 84")
        sb.AppendLine("Reserved 1")
        sb.AppendLine("Reserved 2")
        sb.AppendLine("Magnetic Variation,,,E")
        sb.AppendLine("Map Projection,Latitude/Longitude,PolyCal,No,AutoCalOnly,No,BSBUseWPX,No")
        For i As Integer = 0 To 29
            If i < 4 Then
                Dim la As Double = pts(i, 2), lo As Double = pts(i, 3)
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture,
                    "Point{0:00},xy,{1,5},{2,5},in, deg,{3,4},{4:0.000000},{5},{6,4},{7:0.000000},{8}, grid,   ,           ,           ,N",
                    i + 1, CInt(pts(i, 0)), CInt(pts(i, 1)), Math.Floor(Math.Abs(la)), (Math.Abs(la) - Math.Floor(Math.Abs(la))) * 60, If(la >= 0, "N", "S"),
                    Math.Floor(Math.Abs(lo)), (Math.Abs(lo) - Math.Floor(Math.Abs(lo))) * 60, If(lo >= 0, "E", "W")))
            Else
                sb.AppendLine(String.Format("Point{0:00},xy,     ,     ,in, deg,    ,        ,N,    ,        ,W, grid,   ,           ,           ,N", i + 1))
            End If
        Next
        sb.AppendLine("Projection Setup,,,,,,,,,,")
        sb.AppendLine("Map Feature = MF ; Map Comment = MC     These follow if they exist")
        sb.AppendLine("Track File = TF      These follow if they exist")
        sb.AppendLine("Moving Map Parameters = MM?    These follow if they exist")
        sb.AppendLine("MM0,Yes")
        sb.AppendLine("MMPNUM,4")
        For i As Integer = 0 To 3
            sb.AppendLine(String.Format("MMPXY,{0},{1},{2}", i + 1, CInt(pts(i, 0)), CInt(pts(i, 1))))
        Next
        For i As Integer = 0 To 3
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "MMPLL,{0},{1:0.000000},{2:0.000000}", i + 1, pts(i, 3), pts(i, 2)))
        Next
        sb.AppendLine("IWH,Map Image Width/Height," & w & "," & h)
        File.WriteAllText(Path.Combine(dir, name & ".map"), sb.ToString().Replace(vbCrLf, vbCr & vbLf))
    End Sub

    Private home As String
    Private form As MAPC2MAPC.Form1

    ' The program's main form in this process, loaded once as the program loads it (Form1_Load:
    ' ini, datums, grids, menus) with its own home, and the routines of Form1 reached through it.
    Friend Function Program() As MAPC2MAPC.Form1
        If form Is Nothing Then
            home = NewDir()
            ' Mono keeps its file dialogs' last folder in ~/.mono/mwf_config (the real home, read at
            ' start): a dialog that opens on a folder of images an earlier run left hangs on closing.
            File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".mono", "mwf_config"))
            Directory.CreateDirectory(Path.Combine(home, ".local", "share"))
            Environment.SetEnvironmentVariable("HOME", home)
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(home, ".local", "share"))
            ' The program started with no arguments (not the test host's).
            Dim app As Object = MAPC2MAPC.My.MyProject.Application
            app.GetType().GetProperty("InternalCommandLine", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(app, New ObjectModel.ReadOnlyCollection(Of String)(New String() {}))
            form = New MAPC2MAPC.Form1()
            Run("Form1_Load", form, EventArgs.Empty)
        End If
        Return form
    End Function

    Friend Function Run(name As String, ParamArray args() As Object) As Object
        Dim f As MAPC2MAPC.Form1 = Program()
        Dim m As MethodInfo = GetType(MAPC2MAPC.Form1).GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Try
            Return m.Invoke(f, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ' The built program as its users start it, in the map's folder, with its own home.
    Friend Function ProgramStart(dir As String, args() As String) As ProcessStartInfo
        Dim home As String = Path.Combine(dir, "home")
        Directory.CreateDirectory(Path.Combine(home, ".local", "share"))
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(ProgramDir, "MAPC2MAPC.exe") & """ " & String.Join(" ", args))
        psi.WorkingDirectory = dir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("HOME") = home
        psi.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(home, ".local", "share")
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return psi
    End Function

    ' The built program run to its end; what it printed.
    Friend Function RunProgram(dir As String, ParamArray args() As String) As String
        Dim p As Process = Process.Start(ProgramStart(dir, args))
        Dim err As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
        Dim said As String = p.StandardOutput.ReadToEnd()
        If Not p.WaitForExit(180000) Then
            p.Kill()
            Throw New TimeoutException("MAPC2MAPC " & String.Join(" ", args) & " did not end")
        End If
        Return said
    End Function

    ' A GDAL program of Debian's run to its end; what it printed. An earlier GDAL job of this
    ' process points PROJ_LIB at the Windows program's folder, so it runs without that.
    Friend Function RunGdal(tool As String, args As String) As String
        Dim gi As New ProcessStartInfo(tool, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        gi.EnvironmentVariables.Remove("PROJ_LIB")
        Dim p As Process = Process.Start(gi)
        Dim err As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
        Dim said As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return said & err.Result
    End Function

End Module
