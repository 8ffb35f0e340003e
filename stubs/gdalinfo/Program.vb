' Stand-in for gdalinfo.exe, an outside program MAPC2MAPC runs. The program looks for it beside
' gdal_translate.exe (prefgdal, GDAL=). It hands its arguments on to Debian's /usr/bin/gdalinfo
' (package gdal-bin) and returns that program's exit code; the tool writes to the same console, so
' the caller reads its output as before. The caller builds Windows command lines, so each argument
' is first made fit for Linux: "\" becomes "/", and spaces or a stray quote at the end are dropped
' (as Windows drops them from file names).
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim psi As New ProcessStartInfo("/usr/bin/gdalinfo")
        psi.UseShellExecute = False
        psi.Arguments = String.Join(" ", args.Select(Function(a) Quote(LinuxArg(a))))
        ' The caller points PROJ_LIB and --config GDAL_DATA at folders beside the Windows program;
        ' where those do not exist here the tool is left to its own (Debian) data.
        Dim projlib As String = Environment.GetEnvironmentVariable("PROJ_LIB")
        If projlib IsNot Nothing AndAlso Not Directory.Exists(LinuxArg(projlib)) Then psi.EnvironmentVariables.Remove("PROJ_LIB")
        Dim kept As New List(Of String)
        For i As Integer = 0 To args.Length - 1
            If i + 2 < args.Length AndAlso args(i) = "--config" AndAlso args(i + 1).ToUpper() = "GDAL_DATA" AndAlso Not Directory.Exists(LinuxArg(args(i + 2))) Then
                i += 2
            Else
                kept.Add(args(i))
            End If
        Next
        psi.Arguments = String.Join(" ", kept.Select(Function(a) Quote(LinuxArg(a))))
        Using p As Process = Process.Start(psi)
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Function LinuxArg(ByVal a As String) As String
        Return a.TrimEnd(" "c, """"c).Replace("\", "/")
    End Function

    ' Mono splits Arguments as a shell does, so each argument goes in double quotes.
    Function Quote(ByVal a As String) As String
        Return """" & a.Replace("""", "\""") & """"
    End Function

End Module
