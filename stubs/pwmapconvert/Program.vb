' Plain stand-in for Pathaway's PWMapConvert.exe, a Windows program no registry serves. MAPC2MAPC
' (putprc, Form1.44.vb) runs it with one comma-separated argument list:
'   "image.jpg",bits,"out.prc",0,0,0,0,1,,north,west,south,east,,1,1
' and reads nothing back. This stand-in does not make a real Pathaway map: it writes out.prc as a
' zip holding the image and a text file with the bounds, so the job runs through and leaves its
' file. Windows paths ("\") are read as Linux ones ("/").
Imports System.IO.Compression

Module Program

    Function Main(ByVal args() As String) As Integer
        Dim fields() As String = String.Join(" ", args).Split(","c).Select(Function(f) f.Trim().Trim(""""c).Replace("\", "/")).ToArray()
        If fields.Length < 13 OrElse Not File.Exists(fields(0)) OrElse fields(2) = "" Then
            Console.Error.WriteLine("usage: pwmapconvert ""image"",bits,""output.prc"",0,0,0,0,1,,north,west,south,east,,1,1")
            Return 1
        End If
        Dim prc As String = fields(2)
        If File.Exists(prc) Then File.Delete(prc)
        Using z As ZipArchive = ZipFile.Open(prc, ZipArchiveMode.Create)
            z.CreateEntryFromFile(fields(0), Path.GetFileName(fields(0)))
            Using w As New StreamWriter(z.CreateEntry("bounds.txt").Open())
                w.WriteLine("bits=" & fields(1))
                w.WriteLine("north=" & fields(9))
                w.WriteLine("west=" & fields(10))
                w.WriteLine("south=" & fields(11))
                w.WriteLine("east=" & fields(12))
            End Using
        End Using
        Console.WriteLine("Written " & prc)
        Return 0
    End Function

End Module
