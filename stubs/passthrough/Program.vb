' Stand-in for the Windows programs gdal_translate.exe, gdalinfo.exe, 7z.exe and ExifTool.exe that
' MAPC2MAPC runs (found through GDAL= with gdalinfo.exe beside gdal_translate.exe, 7zip=, EXIF=). Each
' is this one program built under that name (stubs/gdal_translate, gdalinfo, 7z, ExifTool): it hands
' its arguments on to Debian's tool of the same name in lower case (/usr/bin/gdal_translate, gdalinfo
' from gdal-bin, 7z from p7zip-full, exiftool from libimage-exiftool-perl) and returns its exit code;
' the tool writes to the same console, so the caller reads its output as before. The caller builds
' Windows command lines, so each argument is first made fit for Linux: "\" becomes "/", and spaces or
' a stray quote at the end are dropped (as Windows drops them from file names).
Module Program

    Function Main(ByVal args() As String) As Integer
        ' The Debian tool of the same name as this program, in lower case.
        Dim psi As New ProcessStartInfo("/usr/bin/" & Reflection.Assembly.GetEntryAssembly().GetName().Name.ToLowerInvariant())
        psi.UseShellExecute = False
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
