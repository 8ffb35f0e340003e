' Offers zlib-style compress and uncompress calls on byte arrays. Each managed function runs the
' data through an Ionic.Zlib stream into memory, copies the result into the caller's buffer,
' reports its size through destLen and gives a status code as the return value. Two serializable
' exception types are declared alongside. The datummatch module keeps a growable list of name
' pairs: init resets it, add fills it, and match and gridmatch look names up in it ignoring case.
Option Explicit On
Option Strict Off
Imports System.Math

Namespace MelsaLix.DotZLibCompressor

    Class NativeMethods

        ''' <summary>
        ''' destLen is the capacity of dest going in and the compressed size coming out. A return of
        ''' 0 means success. Done in managed code (Ionic.Zlib gives the same zlib stream), since no
        ''' zlib.DLL can be loaded here; -5 is zlib's Z_BUF_ERROR when dest is too small.
        ''' </summary>
        Public Shared Function CompressByteArray(ByVal dest As Byte(), ByRef destLen As Int32, ByVal src As Byte(), ByVal srcLen As Int32, ByVal level As Integer) As Integer
            Dim ms As New IO.MemoryStream()
            ' The final True keeps ms open when the Using block disposes zs. Disposing is what
            ' flushes the last compressed block, so ms is read only after End Using. The integer
            ' level is cast straight to Ionic's CompressionLevel.
            Using zs As New Ionic.Zlib.ZlibStream(ms, Ionic.Zlib.CompressionMode.Compress, CType(level, Ionic.Zlib.CompressionLevel), True)
                zs.Write(src, 0, srcLen)
            End Using
            ' The size is checked before copying, so on -5 both dest and destLen keep their old
            ' contents.
            If ms.Length > destLen Then Return -5
            ms.ToArray().CopyTo(dest, 0)
            destLen = CInt(ms.Length)
            Return 0
        End Function

        <System.Runtime.InteropServices.DllImport("zlib.DLL", EntryPoint:="compress2")> _
        Public Shared Function CompressByteArray(ByVal dest As Byte(), ByRef destLen As Int32, ByVal src As Int32(), ByVal srcLen As Int32, ByVal level As Integer) As Integer
        End Function

        ''' <summary>
        ''' The uncompressed size must be known beforehand. If dest is too small, -5 (zlib's
        ''' Z_BUF_ERROR) is returned. Done in managed code like CompressByteArray above.
        ''' </summary>
        Friend Shared Function UncompressByteArray(ByVal dest As Byte(), ByRef destLen As Int32, ByVal src As Byte(), ByVal srcLen As Int32) As Integer
            Dim ms As New IO.MemoryStream()
            ' Writing compressed bytes into a decompressing stream leaves the inflated bytes in
            ' ms, which stays open after the Using for the same reason as above.
            Using zs As New Ionic.Zlib.ZlibStream(ms, Ionic.Zlib.CompressionMode.Decompress, True)
                zs.Write(src, 0, srcLen)
            End Using
            If ms.Length > destLen Then Return -5
            ms.ToArray().CopyTo(dest, 0)
            destLen = CInt(ms.Length)
            Return 0
        End Function

        <System.Runtime.InteropServices.DllImport("zlib.DLL", EntryPoint:="uncompress")> _
        Friend Shared Function UncompressByteArray(ByRef dest As UInt32, ByRef destLen As Int32, ByVal src As Byte(), ByVal srcLen As Int32) As Integer
        End Function

        ''' <summary>
        ''' The private constructor stops instances being made, so callers use the shared functions.
        ''' </summary>
        Private Sub New()

        End Sub

    End Class

    <System.Serializable()> _
    Public Class ZLibCompressException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub

        ''' <summary>
        ''' This constructor, together with the Serializable attribute, lets the exception be
        ''' serialized and rebuilt.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

    ''' <summary>
    ''' Built the same way as ZLibCompressException.
    ''' </summary>
    <System.Serializable()> _
    Public Class ZLibDecompressException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub

        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace

Module datummatch
    ''' <summary>
    ''' These are parallel arrays used from index 1: md1(k) holds a name and md2(k) its partner.
    ''' Index 0 is never filled, and nmd counts the pairs.
    ''' </summary>
    Friend md1(10), md2(10) As String
    Friend nmd As Integer = 0
    Friend Sub add(ByVal d1 As String, ByVal d2 As String)
        ' The arrays grow by 10 when full. With the initial upper bound of 10, the eleventh add
        ' enlarges both arrays to 20 before storing.
        If nmd = UBound(md1) Then
            ReDim Preserve md1(nmd + 10), md2(nmd + 10)
        End If
        nmd = nmd + 1
        md1(nmd) = d1
        md2(nmd) = d2
    End Sub
    Friend Sub init()
        ReDim md1(10), md2(10)
        nmd = 0
    End Sub
    ''' <summary>
    ''' Only the first pair whose name matches ignoring case counts, and d1 is overwritten with its
    ''' partner.
    ''' </summary>
    Friend Function match(ByRef d1 As String) As Boolean
        Dim i As Integer
        For i = 1 To nmd
            If LCase(md1(i)) = LCase(d1) Then
                d1 = md2(i)
                Return True
            End If
        Next
        Return False
    End Function
    Friend Function gridmatch(ByRef d1 As String) As Integer
        Dim i, j As Integer
        For i = 1 To nmd
            If LCase(md1(i)) = LCase(d1) Then
                ' The partner name is looked up among grids(1) to grids(grcount) by grname,
                ' ignoring case.
                For j = 1 To grcount
                    If LCase(grids(j).grname) = LCase(md2(i)) Then
                        Return j
                    End If
                Next
                ' Only the first matching pair is tried. If its partner names no grid, later pairs
                ' with the same name are not checked.
                Return -1
            End If
        Next
        Return -1
    End Function
End Module
