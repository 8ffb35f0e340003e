' Stand-in for ExifTool.exe, an outside program MAPC2MAPC runs. The program finds it through
' prefexif (EXIF=). It hands its arguments on to Debian's /usr/bin/exiftool (package
' libimage-exiftool-perl) and returns that program's exit code; the tool writes to the same console,
' so the caller reads its output as before. The caller builds Windows command lines, so each
' argument is first made fit for Linux: "\" becomes "/", and spaces or a stray quote at the end are
' dropped (as Windows drops them from file names).
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim psi As New ProcessStartInfo("/usr/bin/exiftool")
        psi.UseShellExecute = False
        psi.Arguments = String.Join(" ", args.Select(Function(a) Quote(LinuxArg(a))))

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
