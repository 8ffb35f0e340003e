''' <summary>
''' Returns the MD5 hash of a string, encoded with the system default code page, as 32 lowercase hex
''' digits; null or empty input throws ArgumentNullException.
''' </summary>
Module module3
    Public Function Md5FromString(Source As String) As String
        Dim HashBytes As Byte()
        Dim sBuilder As New Text.StringBuilder

        If String.IsNullOrEmpty(Source) = True Then Throw New ArgumentNullException()

        HashBytes = Text.Encoding.Default.GetBytes(Source)
        HashBytes = Security.Cryptography.MD5.Create.ComputeHash(HashBytes)

        For i As Integer = 0 To HashBytes.Length - 1
            sBuilder.Append(HashBytes(i).ToString("x2"))
        Next
        Return sBuilder.ToString

    End Function
End Module
