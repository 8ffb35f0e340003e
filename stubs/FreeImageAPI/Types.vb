' Part of a small replacement for the FreeImage .NET wrapper over Debian's libfreeimage.so.3:
' the handle types, colour structures, palette view and enumerations, laid out as the C API
' (FreeImage.h) defines them, with only the members the map program uses.
Namespace FreeImageAPI

    ''' <summary>Handle to a FreeImage bitmap (FIBITMAP* in the C API).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FIBITMAP
        Private data As IntPtr

        Friend Sub New(ptr As IntPtr)
            data = ptr
        End Sub

        Friend ReadOnly Property Ptr As IntPtr
            Get
                Return data
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return data = IntPtr.Zero
            End Get
        End Property

        Public Sub SetNull()
            data = IntPtr.Zero
        End Sub

        Public Shared Operator =(left As FIBITMAP, right As FIBITMAP) As Boolean
            Return left.data = right.data
        End Operator

        Public Shared Operator <>(left As FIBITMAP, right As FIBITMAP) As Boolean
            Return left.data <> right.data
        End Operator

        Public Overloads Function Equals(other As FIBITMAP) As Boolean
            Return data = other.data
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is FIBITMAP AndAlso Equals(CType(obj, FIBITMAP))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return data.GetHashCode()
        End Function
    End Structure

    ''' <summary>Handle to a FreeImage memory stream (FIMEMORY* in the C API).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FIMEMORY
        Private data As IntPtr

        Friend Sub New(ptr As IntPtr)
            data = ptr
        End Sub

        Friend ReadOnly Property Ptr As IntPtr
            Get
                Return data
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return data = IntPtr.Zero
            End Get
        End Property

        Public Sub SetNull()
            data = IntPtr.Zero
        End Sub

        Public Shared Operator =(left As FIMEMORY, right As FIMEMORY) As Boolean
            Return left.data = right.data
        End Operator

        Public Shared Operator <>(left As FIMEMORY, right As FIMEMORY) As Boolean
            Return left.data <> right.data
        End Operator

        Public Overloads Function Equals(other As FIMEMORY) As Boolean
            Return data = other.data
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is FIMEMORY AndAlso Equals(CType(obj, FIMEMORY))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return data.GetHashCode()
        End Function
    End Structure

    ''' <summary>A 32-bit colour as FreeImage stores it: blue, green, red, reserved (alpha).</summary>
    <StructLayout(LayoutKind.Explicit, Size:=4)>
    Public Structure RGBQUAD
        <FieldOffset(0)> Public rgbBlue As Byte
        <FieldOffset(1)> Public rgbGreen As Byte
        <FieldOffset(2)> Public rgbRed As Byte
        <FieldOffset(3)> Public rgbReserved As Byte
        <FieldOffset(0)> Public uintValue As UInteger

        Public Sub New(color As Color)
            uintValue = 0
            rgbBlue = color.B
            rgbGreen = color.G
            rgbRed = color.R
            rgbReserved = color.A
        End Sub

        Public Property Color As Color
            Get
                Return Color.FromArgb(rgbReserved, rgbRed, rgbGreen, rgbBlue)
            End Get
            Set(value As Color)
                rgbBlue = value.B
                rgbGreen = value.G
                rgbRed = value.R
                rgbReserved = value.A
            End Set
        End Property

        Public Shared Operator =(left As RGBQUAD, right As RGBQUAD) As Boolean
            Return left.uintValue = right.uintValue
        End Operator

        Public Shared Operator <>(left As RGBQUAD, right As RGBQUAD) As Boolean
            Return left.uintValue <> right.uintValue
        End Operator

        Public Shared Widening Operator CType(value As UInteger) As RGBQUAD
            Dim q As RGBQUAD
            q.uintValue = value
            Return q
        End Operator

        Public Shared Widening Operator CType(value As RGBQUAD) As UInteger
            Return value.uintValue
        End Operator

        Public Shared Widening Operator CType(value As Color) As RGBQUAD
            Return New RGBQUAD(value)
        End Operator

        Public Shared Widening Operator CType(value As RGBQUAD) As Color
            Return value.Color
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is RGBQUAD AndAlso CType(obj, RGBQUAD).uintValue = uintValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return uintValue.GetHashCode()
        End Function
    End Structure

    ''' <summary>A 24-bit colour as FreeImage stores it: blue, green, red.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure RGBTRIPLE
        Public rgbtBlue As Byte
        Public rgbtGreen As Byte
        Public rgbtRed As Byte

        Public Shared Widening Operator CType(value As UInteger) As RGBTRIPLE
            Dim t As RGBTRIPLE
            t.rgbtBlue = CByte(value And &HFFUI)
            t.rgbtGreen = CByte((value >> 8) And &HFFUI)
            t.rgbtRed = CByte((value >> 16) And &HFFUI)
            Return t
        End Operator

        Public Shared Widening Operator CType(value As Color) As RGBTRIPLE
            Dim t As RGBTRIPLE
            t.rgbtBlue = value.B
            t.rgbtGreen = value.G
            t.rgbtRed = value.R
            Return t
        End Operator
    End Structure

    ''' <summary>The palette of a bitmap of 8 bits or less per pixel.</summary>
    Public Class Palette
        Private ReadOnly dib As FIBITMAP

        ''' <summary>
        ''' This stub's constructor accepts any handle without checks, so a null handle is only
        ''' noticed when AsArray runs. The FreeImage .NET wrapper's Palette constructor instead
        ''' throws ArgumentNullException for a null handle.
        ''' </summary>
        Public Sub New(dib As FIBITMAP)
            Me.dib = dib
        End Sub

        ''' <summary>A copy of the palette entries (empty when the bitmap has no palette).</summary>
        Public ReadOnly Property AsArray As RGBQUAD()
            Get
                Dim n As Integer = CInt(FreeImage.GetColorsUsed(dib))
                Dim p As IntPtr = FreeImageNative.GetPalette(dib.Ptr)
                ' A bitmap without a palette gives an empty array here. The count from
                ' GetColorsUsed is dropped, so ReadInt32 is never called on a zero pointer.
                If p = IntPtr.Zero Then n = 0
                Dim result(n - 1) As RGBQUAD
                For i As Integer = 0 To n - 1
                    result(i).uintValue = CUInt(Marshal.ReadInt32(p, i * 4) And &HFFFFFFFFL)
                Next
                Return result
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Only a few of FreeImage's formats are named here, with the numbers FreeImage.h gives them. A
    ''' format the library reports that is not listed still arrives as its plain integer, without a
    ''' name.
    ''' </summary>
    Public Enum FREE_IMAGE_FORMAT
        FIF_UNKNOWN = -1
        FIF_BMP = 0
        FIF_JPEG = 2
        FIF_PNG = 13
        FIF_TIFF = 18
        FIF_RAW = 34
    End Enum

    ''' <summary>
    ''' Only DEFAULT is defined here. The wrapper's other load flags are absent.
    ''' </summary>
    Public Enum FREE_IMAGE_LOAD_FLAGS
        [DEFAULT] = 0
    End Enum

    <Flags>
    Public Enum FREE_IMAGE_SAVE_FLAGS
        [DEFAULT] = 0
        JPEG_QUALITYSUPERB = &H80
        JPEG_QUALITYGOOD = &H100
        JPEG_QUALITYNORMAL = &H200
        JPEG_QUALITYAVERAGE = &H400
        JPEG_QUALITYBAD = &H800
        JPEG_SUBSAMPLING_411 = &H1000
        JPEG_SUBSAMPLING_420 = &H4000
        JPEG_SUBSAMPLING_422 = &H8000
        JPEG_SUBSAMPLING_444 = &H10000
        TIFF_DEFLATE = &H200
        TIFF_LZW = &H4000
    End Enum

    Public Enum FREE_IMAGE_QUANTIZE
        FIQ_WUQUANT = 0
        FIQ_NNQUANT = 1
    End Enum

    Public Enum FREE_IMAGE_FILTER
        FILTER_BOX = 0
        FILTER_BICUBIC = 1
        FILTER_BILINEAR = 2
    End Enum

    Public Enum FREE_IMAGE_COLOR_OPTIONS
        FICO_DEFAULT = 0
    End Enum

    Public Enum FREE_IMAGE_TYPE
        FIT_UNKNOWN = 0
        FIT_BITMAP = 1
    End Enum

    ''' <summary>How CloneMetadataEx treats the target's metadata; COPY replaces it with the source's.</summary>
    Public Enum FREE_IMAGE_METADATA_COPY
        COPY = 0
    End Enum

End Namespace
