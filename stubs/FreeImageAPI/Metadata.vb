' Part of a small replacement for the FreeImage .NET wrapper over Debian's libfreeimage.so.3:
' the comment and GeoTIFF metadata models the map program reads and writes, kept as FreeImage
' tags (FreeImage_SetMetadata/GetMetadata) under the keys libfreeimage itself uses.
Imports System.Text

Namespace FreeImageAPI.Metadata

    ''' <summary>Reads and writes single tags of one metadata model of a bitmap.</summary>
    Friend NotInheritable Class TagStore
        ' FREE_IMAGE_MDTYPE values.
        Friend Const FIDT_ASCII As Integer = 2
        Friend Const FIDT_SHORT As Integer = 3
        Friend Const FIDT_DOUBLE As Integer = 12

        Private Sub New()
        End Sub

        ''' <summary>The raw value bytes of the tag under key, or Nothing when there is none.</summary>
        Friend Shared Function GetBytes(model As Integer, dib As FIBITMAP, key As String) As Byte()
            If dib.IsNull Then Return Nothing
            Dim tag As IntPtr = IntPtr.Zero
            If Not FreeImageNative.GetMetadata(model, dib.Ptr, key, tag) OrElse tag = IntPtr.Zero Then Return Nothing
            Dim len As Integer = CInt(FreeImageNative.GetTagLength(tag))
            Dim value As IntPtr = FreeImageNative.GetTagValue(tag)
            Dim result(len - 1) As Byte
            If len > 0 AndAlso value <> IntPtr.Zero Then Marshal.Copy(value, result, 0, len)
            Return result
        End Function

        ''' <summary>Stores a tag under key (or removes it when data is Nothing).</summary>
        Friend Shared Sub SetBytes(model As Integer, dib As FIBITMAP, key As String, id As UShort, type As Integer, count As Integer, data As Byte())
            If dib.IsNull Then Exit Sub
            If data Is Nothing Then
                FreeImageNative.SetMetadata(model, dib.Ptr, key, IntPtr.Zero)
                Exit Sub
            End If
            Dim tag As IntPtr = FreeImageNative.CreateTag()
            Try
                FreeImageNative.SetTagKey(tag, key)
                FreeImageNative.SetTagID(tag, id)
                FreeImageNative.SetTagType(tag, type)
                FreeImageNative.SetTagCount(tag, CUInt(count))
                FreeImageNative.SetTagLength(tag, CUInt(data.Length))
                FreeImageNative.SetTagValue(tag, data)
                FreeImageNative.SetMetadata(model, dib.Ptr, key, tag)
            Finally
                FreeImageNative.DeleteTag(tag)
            End Try
        End Sub

        Friend Shared Function GetString(model As Integer, dib As FIBITMAP, key As String) As String
            Dim b() As Byte = GetBytes(model, dib, key)
            If b Is Nothing Then Return Nothing
            Return Encoding.UTF8.GetString(b).TrimEnd(ChrW(0))
        End Function

        Friend Shared Sub SetString(model As Integer, dib As FIBITMAP, key As String, id As UShort, value As String)
            If value Is Nothing Then
                SetBytes(model, dib, key, id, FIDT_ASCII, 0, Nothing)
                Exit Sub
            End If
            Dim b() As Byte = Encoding.UTF8.GetBytes(value & ChrW(0))
            SetBytes(model, dib, key, id, FIDT_ASCII, b.Length, b)
        End Sub

        Friend Shared Function GetDoubles(model As Integer, dib As FIBITMAP, key As String) As Double()
            Dim b() As Byte = GetBytes(model, dib, key)
            If b Is Nothing Then Return Nothing
            Dim result(b.Length \ 8 - 1) As Double
            Buffer.BlockCopy(b, 0, result, 0, result.Length * 8)
            Return result
        End Function

        Friend Shared Sub SetDoubles(model As Integer, dib As FIBITMAP, key As String, id As UShort, value As Double())
            If value Is Nothing Then
                SetBytes(model, dib, key, id, FIDT_DOUBLE, 0, Nothing)
                Exit Sub
            End If
            Dim b(value.Length * 8 - 1) As Byte
            Buffer.BlockCopy(value, 0, b, 0, b.Length)
            SetBytes(model, dib, key, id, FIDT_DOUBLE, value.Length, b)
        End Sub

        Friend Shared Function GetUShorts(model As Integer, dib As FIBITMAP, key As String) As UShort()
            Dim b() As Byte = GetBytes(model, dib, key)
            If b Is Nothing Then Return Nothing
            Dim result(b.Length \ 2 - 1) As UShort
            Buffer.BlockCopy(b, 0, result, 0, result.Length * 2)
            Return result
        End Function

        Friend Shared Sub SetUShorts(model As Integer, dib As FIBITMAP, key As String, id As UShort, value As UShort())
            If value Is Nothing Then
                SetBytes(model, dib, key, id, FIDT_SHORT, 0, Nothing)
                Exit Sub
            End If
            Dim b(value.Length * 2 - 1) As Byte
            Buffer.BlockCopy(value, 0, b, 0, b.Length)
            SetBytes(model, dib, key, id, FIDT_SHORT, value.Length, b)
        End Sub
    End Class

    ''' <summary>The comment of a bitmap (model FIMD_COMMENTS, key "Comment").</summary>
    Public Class MDM_COMMENTS
        Private Const FIMD_COMMENTS As Integer = 0
        Private Const CommentKey As String = "Comment"
        Private ReadOnly dib As FIBITMAP

        Public Sub New(dib As FIBITMAP)
            Me.dib = dib
        End Sub

        ''' <summary>The comment text, Nothing when the bitmap has none; setting Nothing removes it.</summary>
        Public Property Comment As String
            Get
                Return TagStore.GetString(FIMD_COMMENTS, dib, CommentKey)
            End Get
            Set(value As String)
                TagStore.SetString(FIMD_COMMENTS, dib, CommentKey, 0, value)
            End Set
        End Property
    End Class

    ''' <summary>The GeoTIFF tags of a bitmap (model FIMD_GEOTIFF), written into and read from TIFF
    ''' files by libfreeimage. A property is Nothing when the tag is absent; setting Nothing removes it.</summary>
    Public Class MDM_GEOTIFF
        Private Const FIMD_GEOTIFF As Integer = 8
        Private ReadOnly dib As FIBITMAP

        Public Sub New(dib As FIBITMAP)
            Me.dib = dib
        End Sub

        ''' <summary>ModelTiepointTag (33922): I, J, K, X, Y, Z per tie point.</summary>
        Public Property ModelTiePoints As Double()
            Get
                Return TagStore.GetDoubles(FIMD_GEOTIFF, dib, "GeoTiePoints")
            End Get
            Set(value As Double())
                TagStore.SetDoubles(FIMD_GEOTIFF, dib, "GeoTiePoints", 33922, value)
            End Set
        End Property

        ''' <summary>ModelPixelScaleTag (33550): ScaleX, ScaleY, ScaleZ.</summary>
        Public Property ModelPixelScale As Double()
            Get
                Return TagStore.GetDoubles(FIMD_GEOTIFF, dib, "GeoPixelScale")
            End Get
            Set(value As Double())
                TagStore.SetDoubles(FIMD_GEOTIFF, dib, "GeoPixelScale", 33550, value)
            End Set
        End Property

        ''' <summary>GeoKeyDirectoryTag (34735).</summary>
        Public Property GeoKeyDirectory As UShort()
            Get
                Return TagStore.GetUShorts(FIMD_GEOTIFF, dib, "GeoKeyDirectory")
            End Get
            Set(value As UShort())
                TagStore.SetUShorts(FIMD_GEOTIFF, dib, "GeoKeyDirectory", 34735, value)
            End Set
        End Property

        ''' <summary>GeoDoubleParamsTag (34736).</summary>
        Public Property GeoDoubleParams As Double()
            Get
                Return TagStore.GetDoubles(FIMD_GEOTIFF, dib, "GeoDoubleParams")
            End Get
            Set(value As Double())
                TagStore.SetDoubles(FIMD_GEOTIFF, dib, "GeoDoubleParams", 34736, value)
            End Set
        End Property

        ''' <summary>GeoAsciiParamsTag (34737).</summary>
        Public Property GeoASCIIParams As String
            Get
                Return TagStore.GetString(FIMD_GEOTIFF, dib, "GeoASCIIParams")
            End Get
            Set(value As String)
                TagStore.SetString(FIMD_GEOTIFF, dib, "GeoASCIIParams", 34737, value)
            End Set
        End Property
    End Class

End Namespace
