Imports MAPC2MAPC

' The virtual-memory image (VMImage): a map held as a .vif header and a folder of run-length tile
' files, as tif2vif writes them, read back pixel by pixel and as rectangles. Small tiles (16
' pixels) make a 40 x 30 map span three columns and two rows of tiles, the last ones partly
' outside the map.
Public Class VMImageTests

    Private Const W As Integer = 40, H As Integer = 30

    ' Colour of pixel x, y counted from the top: bands of equal colour (runs) and single pixels.
    Private Shared Function Colour(x As Integer, y As Integer) As Drawing.Color
        If y < 8 Then Return Drawing.Color.FromArgb(200, 100, 50)
        Return Drawing.Color.FromArgb(x * 6, y * 8, If((x + y) Mod 2 = 0, 255, 0))
    End Function

    Private Shared Function MakeTif(dir As String) As String
        Dim dib As FIBITMAP = FreeImage.Allocate(W, H, 24)
        For y As Integer = 0 To H - 1
            For x As Integer = 0 To W - 1
                FreeImage.SetPixelColor(dib, CUInt(x), CUInt(H - 1 - y), New RGBQUAD(Colour(x, y)))
            Next
        Next
        Dim tif As String = Path.Combine(dir, "vs.tif")
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_TIFF, dib, tif, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        FreeImage.Unload(dib)
        Return tif
    End Function

    Private Shared Sub SameColour(expected As Drawing.Color, pc As RGBQUAD, where As String)
        Assert.True(pc.rgbRed = expected.R AndAlso pc.rgbGreen = expected.G AndAlso pc.rgbBlue = expected.B,
                    where & ": expected " & expected.ToString() & " got " & pc.rgbRed & "," & pc.rgbGreen & "," & pc.rgbBlue)
    End Sub

    ' With "VS read" a calibrated TIF is loaded as tiles; Image_copy of the whole map and single
    ' pixels give the TIF's own pixels.
    <Fact>
    Public Sub VsReadTifGivesTheTifsPixels()
        Program()
        Dim keep As Integer = VMImage.vmTilesize
        Dim keepread As Boolean = Module1.prefvmread
        Try
            Module1.batchmode = ""
            Module1.prefvmread = True
            VMImage.vmTilesize = 16
            Dim dir As String = NewDir()
            MakeMap(dir, "vs", W, H, 10.0, 20.0, 9.0, 22.0)
            MakeTif(dir)
            Dim mapfile As String = Path.Combine(dir, "vs.map")
            File.WriteAllText(mapfile, File.ReadAllText(mapfile).Replace("vs.png", "vs.tif"))
            Run("loadcal", mapfile)
            Assert.True(Module1.fidib = VMImage.FIDIBVM)
            Assert.Equal(W, Module1.iwide)
            Assert.Equal(H, Module1.ihigh)
            Dim c As FIBITMAP = VMImage.Image_copy(Module1.fidib, 0, 0, W, H)
            Dim pc As RGBQUAD
            For y As Integer = 0 To H - 1
                For x As Integer = 0 To W - 1
                    FreeImage.GetPixelColor(c, CUInt(x), CUInt(H - 1 - y), pc)
                    SameColour(Colour(x, y), pc, "copy " & x & "," & y)
                Next
            Next
            FreeImage.Unload(c)
            Assert.True(VMImage.vmImage_Pixelcolour(33, H - 1 - 21, pc))
            SameColour(Colour(33, 21), pc, "pixel 33,21")
        Finally
            Module1.prefvmread = keepread
            VMImage.vmTilesize = keep
        End Try
    End Sub

    ' A tile file is words of colour (&H00RRGGBB) plus extra repeats in the top byte, filling rows
    ' of the tile from the top; a tile that ends early is filled up with the transparent colour,
    ' and a pixel outside the map is the transparent colour and False.
    <Fact>
    Public Sub TileWordsDecodeRunsAndShortTiles()
        Program()
        Dim keep As Integer = VMImage.vmTilesize
        Dim keeptrans As RGBQUAD = Module1.preftransrgb
        Try
            VMImage.vmTilesize = 16
            Dim dir As String = NewDir()
            VMImage.vmImage_build(MakeTif(dir))
            Assert.Equal(H, VMImage.vmh)
            Assert.Equal(W, VMImage.vmw)
            ' Tile column 1, row 1: pixels 16-31 across, 16-29 down.
            Dim tile As String = Path.Combine(Replace(LCase(VMImage.vfile), ".vif", "vif").Replace("\", "/"), "vif_1_16_16.vif")
            Assert.True(File.Exists(tile))
            Dim words() As Integer = {&H112233 + (17 << 24), &H445566}
            Dim bytes(words.Length * 4 - 1) As Byte
            Buffer.BlockCopy(words, 0, bytes, 0, bytes.Length)
            File.WriteAllBytes(tile, bytes)
            Module1.preftransrgb = New RGBQUAD(Drawing.Color.FromArgb(1, 2, 3))
            Dim pc As RGBQUAD
            Assert.True(VMImage.vmImage_Pixelcolour(16, H - 1 - 16, pc))
            SameColour(Drawing.Color.FromArgb(&H11, &H22, &H33), pc, "run start")
            Assert.True(VMImage.vmImage_Pixelcolour(17, H - 1 - 17, pc))
            SameColour(Drawing.Color.FromArgb(&H11, &H22, &H33), pc, "run end, next row")
            Assert.True(VMImage.vmImage_Pixelcolour(18, H - 1 - 17, pc))
            SameColour(Drawing.Color.FromArgb(&H44, &H55, &H66), pc, "single")
            Assert.True(VMImage.vmImage_Pixelcolour(19, H - 1 - 17, pc))
            SameColour(Drawing.Color.FromArgb(1, 2, 3), pc, "after the tile's end")
            Assert.True(VMImage.vmImage_Pixelcolour(15, H - 1 - 16, pc))
            SameColour(Colour(15, 16), pc, "next tile")
            Assert.False(VMImage.vmImage_Pixelcolour(W, 0, pc))
            SameColour(Drawing.Color.FromArgb(1, 2, 3), pc, "outside")
            ' A rectangle running past the map's corner keeps its size; the part outside is transparent.
            Module1.cropoffx = 0
            Module1.cropoffy = 0
            Dim c As FIBITMAP = VMImage.Image_copy(VMImage.FIDIBVM, W - 2, H - 2, W + 2, H + 2)
            Assert.Equal(4, CInt(FreeImage.GetWidth(c)))
            Assert.Equal(4, CInt(FreeImage.GetHeight(c)))
            FreeImage.GetPixelColor(c, 0, 3, pc)
            SameColour(Colour(W - 2, H - 2), pc, "copy inside")
            FreeImage.GetPixelColor(c, 3, 0, pc)
            SameColour(Drawing.Color.FromArgb(1, 2, 3), pc, "copy outside")
            FreeImage.Unload(c)
        Finally
            VMImage.vmTilesize = keep
            Module1.preftransrgb = keeptrans
        End Try
    End Sub

End Class
