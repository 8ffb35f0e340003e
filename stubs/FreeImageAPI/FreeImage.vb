' A small replacement for the FreeImage .NET wrapper (namespace FreeImageAPI) over Debian's
' libfreeimage.so.3: the shared FreeImage methods the map program calls, P/Invoking the C API.
' File names go to libfreeimage as narrow strings (the wide-char entry points return nothing on
' Linux), with "\" turned into "/".
Imports System.Drawing.Imaging

Namespace FreeImageAPI

    ''' <summary>Kept for the program's import; the library needs no engine object.</summary>
    Public Class FreeImageEngine
    End Class

    ''' <summary>The C entry points of libfreeimage.so.3.</summary>
    Friend NotInheritable Class FreeImageNative
        Private Const FreeImageLib As String = "libfreeimage.so.3"

        Private Sub New()
        End Sub

        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Allocate")>
        Friend Shared Function Allocate(width As Integer, height As Integer, bpp As Integer, red_mask As UInteger, green_mask As UInteger, blue_mask As UInteger) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_AllocateEx")>
        Friend Shared Function AllocateEx(width As Integer, height As Integer, bpp As Integer, color As IntPtr, options As Integer, palette As RGBQUAD(), red_mask As UInteger, green_mask As UInteger, blue_mask As UInteger) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Clone")>
        Friend Shared Function Clone(dib As IntPtr) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Unload")>
        Friend Shared Sub Unload(dib As IntPtr)
        End Sub
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Load", CharSet:=CharSet.Ansi)>
        Friend Shared Function Load(fif As Integer, filename As String, flags As Integer) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Save", CharSet:=CharSet.Ansi)>
        Friend Shared Function Save(fif As Integer, dib As IntPtr, filename As String, flags As Integer) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetFileType", CharSet:=CharSet.Ansi)>
        Friend Shared Function GetFileType(filename As String, size As Integer) As Integer
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetFIFFromFilename", CharSet:=CharSet.Ansi)>
        Friend Shared Function GetFIFFromFilename(filename As String) As Integer
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_OpenMemory")>
        Friend Shared Function OpenMemory(data As IntPtr, size_in_bytes As UInteger) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_CloseMemory")>
        Friend Shared Sub CloseMemory(stream As IntPtr)
        End Sub
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_LoadFromMemory")>
        Friend Shared Function LoadFromMemory(fif As Integer, stream As IntPtr, flags As Integer) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SaveToMemory")>
        Friend Shared Function SaveToMemory(fif As Integer, dib As IntPtr, stream As IntPtr, flags As Integer) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_TellMemory")>
        Friend Shared Function TellMemory(stream As IntPtr) As Long
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SeekMemory")>
        Friend Shared Function SeekMemory(stream As IntPtr, offset As Long, origin As Integer) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_ReadMemory")>
        Friend Shared Function ReadMemory(<[In], Out> buffer As Byte(), size As UInteger, count As UInteger, stream As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_WriteMemory")>
        Friend Shared Function WriteMemory(buffer As Byte(), size As UInteger, count As UInteger, stream As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetScanLine")>
        Friend Shared Function GetScanLine(dib As IntPtr, scanline As Integer) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetPixelIndex")>
        Friend Shared Function GetPixelIndex(dib As IntPtr, x As UInteger, y As UInteger, ByRef value As Byte) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetPixelColor")>
        Friend Shared Function GetPixelColor(dib As IntPtr, x As UInteger, y As UInteger, ByRef value As RGBQUAD) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetPixelIndex")>
        Friend Shared Function SetPixelIndex(dib As IntPtr, x As UInteger, y As UInteger, ByRef value As Byte) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetPixelColor")>
        Friend Shared Function SetPixelColor(dib As IntPtr, x As UInteger, y As UInteger, ByRef value As RGBQUAD) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetColorsUsed")>
        Friend Shared Function GetColorsUsed(dib As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetBPP")>
        Friend Shared Function GetBPP(dib As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetWidth")>
        Friend Shared Function GetWidth(dib As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetHeight")>
        Friend Shared Function GetHeight(dib As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetPalette")>
        Friend Shared Function GetPalette(dib As IntPtr) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetDotsPerMeterX")>
        Friend Shared Function GetDotsPerMeterX(dib As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetDotsPerMeterY")>
        Friend Shared Function GetDotsPerMeterY(dib As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetDotsPerMeterX")>
        Friend Shared Sub SetDotsPerMeterX(dib As IntPtr, res As UInteger)
        End Sub
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetDotsPerMeterY")>
        Friend Shared Sub SetDotsPerMeterY(dib As IntPtr, res As UInteger)
        End Sub
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetTransparencyCount")>
        Friend Shared Function GetTransparencyCount(dib As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetTransparencyTable")>
        Friend Shared Function GetTransparencyTable(dib As IntPtr) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetTransparent")>
        Friend Shared Sub SetTransparent(dib As IntPtr, enabled As Boolean)
        End Sub
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetTransparentIndex")>
        Friend Shared Sub SetTransparentIndex(dib As IntPtr, index As Integer)
        End Sub
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetTransparentIndex")>
        Friend Shared Function GetTransparentIndex(dib As IntPtr) As Integer
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_ConvertTo24Bits")>
        Friend Shared Function ConvertTo24Bits(dib As IntPtr) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_ConvertTo32Bits")>
        Friend Shared Function ConvertTo32Bits(dib As IntPtr) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_ColorQuantize")>
        Friend Shared Function ColorQuantize(dib As IntPtr, quantize As Integer) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_ColorQuantizeEx")>
        Friend Shared Function ColorQuantizeEx(dib As IntPtr, quantize As Integer, PaletteSize As Integer, ReserveSize As Integer, ReservePalette As RGBQUAD()) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_ConvertFromRawBits")>
        Friend Shared Function ConvertFromRawBits(bits As IntPtr, width As Integer, height As Integer, pitch As Integer, bpp As UInteger, red_mask As UInteger, green_mask As UInteger, blue_mask As UInteger, topdown As Boolean) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_ConvertToRawBits")>
        Friend Shared Sub ConvertToRawBits(bits As IntPtr, dib As IntPtr, pitch As Integer, bpp As UInteger, red_mask As UInteger, green_mask As UInteger, blue_mask As UInteger, topdown As Boolean)
        End Sub
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Rotate")>
        Friend Shared Function Rotate(dib As IntPtr, angle As Double, bkcolor As IntPtr) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_RotateEx")>
        Friend Shared Function RotateEx(dib As IntPtr, angle As Double, x_shift As Double, y_shift As Double, x_origin As Double, y_origin As Double, use_mask As Boolean) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Rescale")>
        Friend Shared Function Rescale(dib As IntPtr, dst_width As Integer, dst_height As Integer, filter As Integer) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Copy")>
        Friend Shared Function Copy(dib As IntPtr, left As Integer, top As Integer, right As Integer, bottom As Integer) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_Paste")>
        Friend Shared Function Paste(dst As IntPtr, src As IntPtr, left As Integer, top As Integer, alpha As Integer) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_CloneMetadata")>
        Friend Shared Function CloneMetadata(dst As IntPtr, src As IntPtr) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_CreateTag")>
        Friend Shared Function CreateTag() As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_DeleteTag")>
        Friend Shared Sub DeleteTag(tag As IntPtr)
        End Sub
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetTagType")>
        Friend Shared Function GetTagType(tag As IntPtr) As Integer
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetTagCount")>
        Friend Shared Function GetTagCount(tag As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetTagLength")>
        Friend Shared Function GetTagLength(tag As IntPtr) As UInteger
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetTagValue")>
        Friend Shared Function GetTagValue(tag As IntPtr) As IntPtr
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetTagKey", CharSet:=CharSet.Ansi)>
        Friend Shared Function SetTagKey(tag As IntPtr, key As String) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetTagID")>
        Friend Shared Function SetTagID(tag As IntPtr, id As UShort) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetTagType")>
        Friend Shared Function SetTagType(tag As IntPtr, type As Integer) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetTagCount")>
        Friend Shared Function SetTagCount(tag As IntPtr, count As UInteger) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetTagLength")>
        Friend Shared Function SetTagLength(tag As IntPtr, length As UInteger) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetTagValue")>
        Friend Shared Function SetTagValue(tag As IntPtr, value As Byte()) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_SetMetadata", CharSet:=CharSet.Ansi)>
        Friend Shared Function SetMetadata(model As Integer, dib As IntPtr, key As String, tag As IntPtr) As Boolean
        End Function
        <DllImport(FreeImageLib, EntryPoint:="FreeImage_GetMetadata", CharSet:=CharSet.Ansi)>
        Friend Shared Function GetMetadata(model As Integer, dib As IntPtr, key As String, ByRef tag As IntPtr) As Boolean
        End Function
    End Class

    ''' <summary>The FreeImage functions the program calls, as shared methods.</summary>
    Public NotInheritable Class FreeImage
        ' Channel masks of 24- and 32-bit pixels on a little-endian machine (FI_RGBA_*_MASK).
        Private Const RedMask As UInteger = &HFF0000UI
        Private Const GreenMask As UInteger = &HFF00UI
        Private Const BlueMask As UInteger = &HFFUI

        Private Sub New()
        End Sub

        ' libfreeimage opens files itself, so Windows separators are turned into "/".
        Private Shared Function NativePath(filename As String) As String
            If filename Is Nothing Then Return Nothing
            Return filename.Replace("\"c, "/"c)
        End Function

        Public Shared Function Allocate(width As Integer, height As Integer, bpp As Integer, Optional red_mask As UInteger = 0, Optional green_mask As UInteger = 0, Optional blue_mask As UInteger = 0) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.Allocate(width, height, bpp, red_mask, green_mask, blue_mask))
        End Function

        Public Shared Function AllocateEx(width As Integer, height As Integer, bpp As Integer, color As Nullable(Of RGBQUAD), options As FREE_IMAGE_COLOR_OPTIONS, palette As RGBQUAD(), Optional red_mask As UInteger = 0, Optional green_mask As UInteger = 0, Optional blue_mask As UInteger = 0) As FIBITMAP
            Dim pcolor As IntPtr = IntPtr.Zero
            Try
                If color.HasValue Then
                    pcolor = Marshal.AllocHGlobal(4)
                    Marshal.StructureToPtr(color.Value, pcolor, False)
                End If
                Return New FIBITMAP(FreeImageNative.AllocateEx(width, height, bpp, pcolor, options, palette, red_mask, green_mask, blue_mask))
            Finally
                If pcolor <> IntPtr.Zero Then Marshal.FreeHGlobal(pcolor)
            End Try
        End Function

        Public Shared Function Clone(dib As FIBITMAP) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.Clone(dib.Ptr))
        End Function

        Public Shared Sub Unload(dib As FIBITMAP)
            FreeImageNative.Unload(dib.Ptr)
        End Sub

        Public Shared Function Load(fif As FREE_IMAGE_FORMAT, filename As String, Optional flags As FREE_IMAGE_LOAD_FLAGS = FREE_IMAGE_LOAD_FLAGS.DEFAULT) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.Load(fif, NativePath(filename), flags))
        End Function

        Public Shared Function Save(fif As FREE_IMAGE_FORMAT, dib As FIBITMAP, filename As String, Optional flags As FREE_IMAGE_SAVE_FLAGS = FREE_IMAGE_SAVE_FLAGS.DEFAULT) As Boolean
            Return FreeImageNative.Save(fif, dib.Ptr, NativePath(filename), flags)
        End Function

        Public Shared Function GetFileType(filename As String, Optional size As Integer = 0) As FREE_IMAGE_FORMAT
            Return CType(FreeImageNative.GetFileType(NativePath(filename), size), FREE_IMAGE_FORMAT)
        End Function

        Public Shared Function GetFIFFromFilename(filename As String) As FREE_IMAGE_FORMAT
            Return CType(FreeImageNative.GetFIFFromFilename(NativePath(filename)), FREE_IMAGE_FORMAT)
        End Function

        Public Shared Function GetWidth(dib As FIBITMAP) As UInteger
            Return FreeImageNative.GetWidth(dib.Ptr)
        End Function

        Public Shared Function GetHeight(dib As FIBITMAP) As UInteger
            Return FreeImageNative.GetHeight(dib.Ptr)
        End Function

        Public Shared Function GetBPP(dib As FIBITMAP) As UInteger
            Return FreeImageNative.GetBPP(dib.Ptr)
        End Function

        Public Shared Function GetColorsUsed(dib As FIBITMAP) As UInteger
            Return FreeImageNative.GetColorsUsed(dib.Ptr)
        End Function

        Public Shared Function GetDotsPerMeterY(dib As FIBITMAP) As UInteger
            Return FreeImageNative.GetDotsPerMeterY(dib.Ptr)
        End Function

        Public Shared Sub SetDotsPerMeterX(dib As FIBITMAP, res As UInteger)
            FreeImageNative.SetDotsPerMeterX(dib.Ptr, res)
        End Sub

        Public Shared Sub SetDotsPerMeterY(dib As FIBITMAP, res As UInteger)
            FreeImageNative.SetDotsPerMeterY(dib.Ptr, res)
        End Sub

        Public Shared Function ConvertTo24Bits(dib As FIBITMAP) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.ConvertTo24Bits(dib.Ptr))
        End Function

        Public Shared Function ConvertTo32Bits(dib As FIBITMAP) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.ConvertTo32Bits(dib.Ptr))
        End Function

        Public Shared Function Paste(dst As FIBITMAP, src As FIBITMAP, left As Integer, top As Integer, alpha As Integer) As Boolean
            Return FreeImageNative.Paste(dst.Ptr, src.Ptr, left, top, alpha)
        End Function

        Public Shared Function Copy(dib As FIBITMAP, left As Integer, top As Integer, right As Integer, bottom As Integer) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.Copy(dib.Ptr, left, top, right, bottom))
        End Function

        Public Shared Function Rescale(dib As FIBITMAP, dst_width As Integer, dst_height As Integer, filter As FREE_IMAGE_FILTER) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.Rescale(dib.Ptr, dst_width, dst_height, filter))
        End Function

        Public Shared Function Rotate(dib As FIBITMAP, angle As Double) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.Rotate(dib.Ptr, angle, IntPtr.Zero))
        End Function

        ''' <summary>Rotates with the uncovered corners filled with backgroundColor (a pixel value of the
        ''' bitmap's type, an RGBQUAD for 24 and 32 bits).</summary>
        Public Shared Function Rotate(Of T As Structure)(dib As FIBITMAP, angle As Double, backgroundColor As T) As FIBITMAP
            Dim p As IntPtr = Marshal.AllocHGlobal(Math.Max(Marshal.SizeOf(GetType(T)), 16))
            Try
                Marshal.StructureToPtr(backgroundColor, p, False)
                Return New FIBITMAP(FreeImageNative.Rotate(dib.Ptr, angle, p))
            Finally
                Marshal.FreeHGlobal(p)
            End Try
        End Function

        Public Shared Function RotateEx(dib As FIBITMAP, angle As Double, x_shift As Double, y_shift As Double, x_origin As Double, y_origin As Double, use_mask As Boolean) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.RotateEx(dib.Ptr, angle, x_shift, y_shift, x_origin, y_origin, use_mask))
        End Function

        Public Shared Function GetPixelColor(dib As FIBITMAP, x As UInteger, y As UInteger, ByRef value As RGBQUAD) As Boolean
            Return FreeImageNative.GetPixelColor(dib.Ptr, x, y, value)
        End Function

        Public Shared Function SetPixelColor(dib As FIBITMAP, x As UInteger, y As UInteger, ByRef value As RGBQUAD) As Boolean
            Return FreeImageNative.SetPixelColor(dib.Ptr, x, y, value)
        End Function

        Public Shared Function GetPixelIndex(dib As FIBITMAP, x As UInteger, y As UInteger, ByRef value As Byte) As Boolean
            Return FreeImageNative.GetPixelIndex(dib.Ptr, x, y, value)
        End Function

        Public Shared Function SetPixelIndex(dib As FIBITMAP, x As UInteger, y As UInteger, ByRef value As Byte) As Boolean
            Return FreeImageNative.SetPixelIndex(dib.Ptr, x, y, value)
        End Function

        Public Shared Function ColorQuantize(dib As FIBITMAP, quantize As FREE_IMAGE_QUANTIZE) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.ColorQuantize(dib.Ptr, quantize))
        End Function

        Public Shared Function ColorQuantizeEx(dib As FIBITMAP, quantize As FREE_IMAGE_QUANTIZE, PaletteSize As Integer, ReserveSize As Integer, ReservePalette As RGBQUAD()) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.ColorQuantizeEx(dib.Ptr, quantize, PaletteSize, ReserveSize, ReservePalette))
        End Function

        Public Shared Function GetScanLine(dib As FIBITMAP, scanline As Integer) As IntPtr
            Return FreeImageNative.GetScanLine(dib.Ptr, scanline)
        End Function

        Public Shared Sub SetTransparent(dib As FIBITMAP, enabled As Boolean)
            FreeImageNative.SetTransparent(dib.Ptr, enabled)
        End Sub

        Public Shared Function GetTransparentIndex(dib As FIBITMAP) As Integer
            Return FreeImageNative.GetTransparentIndex(dib.Ptr)
        End Function

        Public Shared Sub SetTransparentIndex(dib As FIBITMAP, index As Integer)
            FreeImageNative.SetTransparentIndex(dib.Ptr, index)
        End Sub

        ''' <summary>Copies the metadata of src onto dst (with COPY, replacing what dst held).</summary>
        Public Shared Function CloneMetadataEx(src As FIBITMAP, dst As FIBITMAP, flags As FREE_IMAGE_METADATA_COPY) As Boolean
            ' flags is ignored in this stub. libfreeimage's FreeImage_CloneMetadata replaces each
            ' metadata model that src holds in dst, whereas the FreeImage .NET wrapper uses flags
            ' to choose whether dst's existing tags are kept, replaced or cleared.
            Return FreeImageNative.CloneMetadata(dst.Ptr, src.Ptr)
        End Function

        Public Shared Function OpenMemory(Optional data As IntPtr = Nothing, Optional size_in_bytes As UInteger = 0) As FIMEMORY
            Return New FIMEMORY(FreeImageNative.OpenMemory(data, size_in_bytes))
        End Function

        Public Shared Sub CloseMemory(stream As FIMEMORY)
            FreeImageNative.CloseMemory(stream.Ptr)
        End Sub

        Public Shared Function LoadFromMemory(fif As FREE_IMAGE_FORMAT, stream As FIMEMORY, Optional flags As FREE_IMAGE_LOAD_FLAGS = FREE_IMAGE_LOAD_FLAGS.DEFAULT) As FIBITMAP
            Return New FIBITMAP(FreeImageNative.LoadFromMemory(fif, stream.Ptr, flags))
        End Function

        Public Shared Function SaveToMemory(fif As FREE_IMAGE_FORMAT, dib As FIBITMAP, stream As FIMEMORY, Optional flags As FREE_IMAGE_SAVE_FLAGS = FREE_IMAGE_SAVE_FLAGS.DEFAULT) As Boolean
            Return FreeImageNative.SaveToMemory(fif, dib.Ptr, stream.Ptr, flags)
        End Function

        Public Shared Function ReadMemory(buffer As Byte(), size As UInteger, count As UInteger, stream As FIMEMORY) As UInteger
            Return FreeImageNative.ReadMemory(buffer, size, count, stream.Ptr)
        End Function

        Public Shared Function WriteMemory(buffer As Byte(), size As UInteger, count As UInteger, stream As FIMEMORY) As UInteger
            Return FreeImageNative.WriteMemory(buffer, size, count, stream.Ptr)
        End Function

        Public Shared Function SeekMemory(stream As FIMEMORY, offset As Long, origin As IO.SeekOrigin) As Boolean
            Return FreeImageNative.SeekMemory(stream.Ptr, offset, origin)
        End Function

        Public Shared Function TellMemory(stream As FIMEMORY) As Long
            Return FreeImageNative.TellMemory(stream.Ptr)
        End Function

        ''' <summary>Copies len bytes from native memory into an array (of bytes or pixel structures).</summary>
        Public Shared Sub CopyMemory(dest As Array, src As IntPtr, len As Integer)
            Dim h As GCHandle = GCHandle.Alloc(dest, GCHandleType.Pinned)
            Try
                Dim buf(len - 1) As Byte
                Marshal.Copy(src, buf, 0, len)
                Marshal.Copy(buf, 0, h.AddrOfPinnedObject(), len)
            Finally
                h.Free()
            End Try
        End Sub

        ''' <summary>Copies len bytes from an array (of bytes or pixel structures) into native memory.</summary>
        Public Shared Sub CopyMemory(dest As IntPtr, src As Array, len As Integer)
            Dim h As GCHandle = GCHandle.Alloc(src, GCHandleType.Pinned)
            Try
                Dim buf(len - 1) As Byte
                Marshal.Copy(h.AddrOfPinnedObject(), buf, 0, len)
                Marshal.Copy(buf, 0, dest, len)
            Finally
                h.Free()
            End Try
        End Sub

        ''' <summary>A System.Drawing bitmap holding a copy of the pixels, with the palette and the
        ''' resolution of dib.</summary>
        Public Shared Function GetBitmap(dib As FIBITMAP) As Bitmap
            If dib.IsNull Then Return Nothing
            Dim bpp As UInteger = GetBPP(dib)
            Dim pf As PixelFormat
            Select Case bpp
                Case 1UI : pf = PixelFormat.Format1bppIndexed
                Case 4UI : pf = PixelFormat.Format4bppIndexed
                Case 8UI : pf = PixelFormat.Format8bppIndexed
                Case 24UI
                    ' libgdiplus draws no 24-bit bitmap onto Mono's double-buffered controls (a
                    ' PictureBox's Paint, its Image), so a 24-bit image comes back as 32 bits.
                    Dim t As FIBITMAP = ConvertTo32Bits(dib)
                    If t.IsNull Then Return Nothing
                    Try
                        Dim b As Bitmap = GetBitmap(t)
                        Dim rx As UInteger = FreeImageNative.GetDotsPerMeterX(dib.Ptr), ry As UInteger = GetDotsPerMeterY(dib)
                        If rx > 0UI AndAlso ry > 0UI Then b.SetResolution(CSng(rx * 0.0254), CSng(ry * 0.0254))
                        Return b
                    Finally
                        Unload(t)
                    End Try
                Case 32UI : pf = PixelFormat.Format32bppArgb
                Case Else
                    Dim t As FIBITMAP = ConvertTo24Bits(dib)
                    If t.IsNull Then Return Nothing
                    Try
                        Return GetBitmap(t)
                    Finally
                        Unload(t)
                    End Try
            End Select
            Dim w As Integer = CInt(GetWidth(dib)), h As Integer = CInt(GetHeight(dib))
            Dim bmp As New Bitmap(w, h, pf)
            Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, pf)
            Try
                FreeImageNative.ConvertToRawBits(bd.Scan0, dib.Ptr, bd.Stride, bpp, RedMask, GreenMask, BlueMask, True)
            Finally
                bmp.UnlockBits(bd)
            End Try
            If bpp <= 8UI Then
                Dim entries() As RGBQUAD = New Palette(dib).AsArray
                Dim tcount As Integer = CInt(FreeImageNative.GetTransparencyCount(dib.Ptr))
                Dim ttable As IntPtr = FreeImageNative.GetTransparencyTable(dib.Ptr)
                Dim cp As ColorPalette = bmp.Palette
                For i As Integer = 0 To Math.Min(entries.Length, cp.Entries.Length) - 1
                    Dim a As Integer = 255
                    If i < tcount AndAlso ttable <> IntPtr.Zero Then a = Marshal.ReadByte(ttable, i)
                    cp.Entries(i) = Color.FromArgb(a, entries(i).rgbRed, entries(i).rgbGreen, entries(i).rgbBlue)
                Next
                bmp.Palette = cp
            End If
            Dim dx As UInteger = FreeImageNative.GetDotsPerMeterX(dib.Ptr), dy As UInteger = GetDotsPerMeterY(dib)
            If dx > 0UI AndAlso dy > 0UI Then bmp.SetResolution(CSng(dx * 0.0254), CSng(dy * 0.0254))
            Return bmp
        End Function

        ''' <summary>A new FreeImage bitmap from a System.Drawing bitmap: 32 bits where it has alpha,
        ''' else 24 bits, with its resolution.</summary>
        Public Shared Function CreateFromBitmap(bitmap As Bitmap) As FIBITMAP
            If bitmap Is Nothing Then Return Nothing
            Dim alpha As Boolean = Image.IsAlphaPixelFormat(bitmap.PixelFormat)
            ' Every bitmap becomes 24 or 32 bits here, so an indexed bitmap loses its palette and
            ' bit depth. The FreeImage .NET wrapper instead keeps an indexed bitmap at its bit
            ' depth and copies its palette.
            Dim pf As PixelFormat = If(alpha, PixelFormat.Format32bppArgb, PixelFormat.Format24bppRgb)
            Dim bpp As UInteger = If(alpha, 32UI, 24UI)
            Dim w As Integer = bitmap.Width, h As Integer = bitmap.Height
            Dim dib As FIBITMAP
            Dim bd As BitmapData = bitmap.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, pf)
            Try
                dib = New FIBITMAP(FreeImageNative.ConvertFromRawBits(bd.Scan0, w, h, bd.Stride, bpp, RedMask, GreenMask, BlueMask, True))
            Finally
                bitmap.UnlockBits(bd)
            End Try
            If Not dib.IsNull Then
                SetDotsPerMeterX(dib, CUInt(bitmap.HorizontalResolution / 0.0254))
                SetDotsPerMeterY(dib, CUInt(bitmap.VerticalResolution / 0.0254))
            End If
            Return dib
        End Function
    End Class

End Namespace
