' Plain stand-in for Navikey's 7WaysConvC.exe, a Windows program no registry serves (it turned a
' calibrated map into a 7 Ways .7wr map). MAPC2MAPC's write_navikey runs it on an OziExplorer .map
' and the image it names. This stand-in takes, in any order:
'   the .map file (required), the image (else the one named on line 3 of the .map),
'   the output: a name ending .7wr, or a folder (else the .map's name with .7wr beside it)
' and writes the .7wr as a zip holding the .map and the image, so the job runs through and leaves
' its file. It is not the real format. Windows paths ("\") are read as Linux ones ("/").
Imports System.IO.Compression

Module Program

    Function Main(ByVal args() As String) As Integer
        Dim mapfile As String = "", image As String = "", outfile As String = ""
        Dim imagetypes() As String = {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff"}
        For Each a0 As String In args
            Dim a As String = a0.Trim().Trim(""""c).Replace("\", "/")
            Dim ext As String = Path.GetExtension(a).ToLowerInvariant()
            If ext = ".map" Then
                mapfile = a
            ElseIf ext = ".7wr" Then
                outfile = a
            ElseIf imagetypes.Contains(ext) Then
                image = a
            ElseIf Directory.Exists(a) Then
                outfile = a
            End If
        Next
        If mapfile = "" OrElse Not File.Exists(mapfile) Then
            Console.Error.WriteLine("usage: 7WaysConvC map.map [image] [output.7wr | output folder]")
            Return 1
        End If
        If image = "" Then
            Dim lines() As String = File.ReadAllLines(mapfile)
            If lines.Length > 2 Then image = lines(2).Trim().Replace("\", "/")
            If Not File.Exists(image) Then image = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(mapfile)), Path.GetFileName(image))
        End If
        If Not File.Exists(image) Then
            Console.Error.WriteLine("image not found: " & image)
            Return 1
        End If
        If outfile = "" Then
            outfile = Path.ChangeExtension(mapfile, ".7wr")
        ElseIf Directory.Exists(outfile) Then
            outfile = Path.Combine(outfile, Path.GetFileNameWithoutExtension(mapfile) & ".7wr")
        End If
        If File.Exists(outfile) Then File.Delete(outfile)
        Using z As ZipArchive = ZipFile.Open(outfile, ZipArchiveMode.Create)
            z.CreateEntryFromFile(mapfile, Path.GetFileName(mapfile))
            z.CreateEntryFromFile(image, Path.GetFileName(image))
        End Using
        Console.WriteLine("Written " & outfile)
        Return 0
    End Function

End Module
