' Decompresses a bzip2 file into the caller's buffer b and returns it.
Imports System.IO
Imports Ionic.BZip2
Module unbzip
    Friend Function unbzip2(ByVal bpath As String, ByRef b() As Byte)
        Dim z As FileStream
        Dim fa As BZip2InputStream
        Dim rval As Integer = 0
        Dim wval As Integer
        z = New FileStream(bpath, FileMode.Open, FileAccess.Read)
        fa = New BZip2InputStream(z)
        wval = UBound(b) + 1
        ' A single Read, up to b's full length, starting at offset 0.
        fa.Read(b, rval, wval)
        fa.Dispose()
        z.Dispose()
        Return (b)
    End Function
End Module
