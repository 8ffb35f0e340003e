' Tints the loaded map image by a value sampled from a gridded table, using a colour ramp built
' here. colourmap reads the whole grid from a binary file and forces the image to 24 bits. For
' each pixel it converts the position to a grid point through the shared calibration p2p,
' interpolates the grid value and scales the pixel by the ramp colour for that value. buildcolours
' fills crgb before any lookup.
Imports FreeImageAPI
Module module4
    Private crgb(2000) As RGBTRIPLE
    Friend lg2x, lg2y As Double, lg2g As String = "zz"
    Friend Sub colourmap()
        Dim i, j, ii, jj, ii1, jj1 As Int32
        Dim lat, lon, x, y As Double
        Dim datn As String
        Dim ixpc, iypc, fx, fy As Single
        Dim v1, v2 As Single
        ' Indexed as (x, y) in grid cells and filled from the file in one FileGet, so the file
        ' must match this shape.
        Dim mmap(14000, 20000) As Int16 'x,y
        Dim v3 As Int16
        Dim addr As IntPtr
        Dim rgbs(Module1.iwide - 1) As RGBTRIPLE
        Form1.disptt("Colouring map")
        Call buildcolours()
        i = FreeFile()
        FileOpen(i, "E:\t50matrix", OpenMode.Binary, OpenAccess.Read)
        FileGet(i, mmap)
        FileClose(i)

        datn = "SV"

        If FreeImage.GetColorsUsed(fidib) <> 0 OrElse FreeImage.GetBPP(fidib) <> 24 Then
            Dim dib As FIBITMAP = FreeImage.ConvertTo24Bits(fidib)
            Call freeimage_unload(fidib)
            fidib = dib
        End If

        Form1.ProgressBar1.Minimum = 0
        Form1.ProgressBar1.Maximum = Module1.ihigh
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = True
        For j = 0 To Module1.ihigh - 1
            Form1.ProgressBar1.Value = j
            ' FreeImage stores rows bottom-up, so image row j is scan line ihigh-1-j. Each row is
            ' copied out, tinted and copied back.
            addr = FreeImage.GetScanLine(Module1.fidib, Module1.ihigh - 1 - j)
            FreeImage.CopyMemory(rgbs, addr, Module1.iwide * 3)
            For i = 0 To Module1.iwide - 1
                xy2ll(i, j, lat, lon, p2p)
                ll2os(lat, lon, datn, y, x)
                Dim maptempx, maptempy As Double, xtemp As String = datn
                grid2m(xtemp, maptempx, maptempy)
                ' Subtracting 25 and dividing by 50 turns metres into a cell index plus a
                ' fraction. For example, an adjusted x of 1300 gives 25.5, which blends cells 25
                ' and 26 equally.
                x = x + maptempx - 25 : y = y + maptempy - 25
                ixpc = x / 50 : iypc = y / 50

                jj = CInt(Int(iypc)) : jj1 = jj + 1
                ii = CInt(Int(ixpc)) : ii1 = ii + 1
                fy = iypc - jj
                ' A bilinear blend: first along y in two neighbouring columns, then along x
                ' between the two results.
                v1 = mmap(ii, jj) * (1 - fy) + mmap(ii, jj1) * fy
                v2 = mmap(ii1, jj) * (1 - fy) + mmap(ii1, jj1) * fy
                fx = ixpc - ii
                v3 = v1 * (1 - fx) + v2 * fx
                ' Divided by 10 to index crgb, one ramp entry per 10 units; negative values clamp
                ' to 0.
                v3 = CShort(v3 / 10)
                If v3 < 0 Then v3 = 0
                ' Each channel is multiplied by the ramp channel over 255, so a ramp channel of
                ' 255 leaves it unchanged and lower values darken it.
                rgbs(i).rgbtRed = CByte(CInt(rgbs(i).rgbtRed) * crgb(v3).rgbtRed / 255)
                rgbs(i).rgbtGreen = CByte(CInt(rgbs(i).rgbtGreen) * crgb(v3).rgbtGreen / 255)
                rgbs(i).rgbtBlue = CByte(CInt(rgbs(i).rgbtBlue) * crgb(v3).rgbtBlue / 255)
            Next
            FreeImage.CopyMemory(addr, rgbs, Module1.iwide * 3)
        Next
        mapchanged = True
        If Not vcdib.IsNull Then Call freeimage_unload(vcdib)
        Form1.ProgressBar1.Visible = False
    End Sub
    ''' <summary>
    ''' Fills crgb(0..1999) from the breakpoints in itints and the packed colours in jtints. Band i
    ''' uses jtints(i+1) and blends into its neighbours across each breakpoint. For band 100..199,
    ''' entries 100 and 101 are 2/4 and 3/4 jtints(2) mixed with jtints(1). Entries 102..198 are
    ''' pure jtints(2), and entry 199 is 3/4 jtints(2) with 1/4 jtints(3).
    ''' </summary>
    Sub buildcolours()
        Dim ntints As Integer, itints() As Integer, jtints() As Integer
        ntints = 2
        itints = {0, 100, 200, 300, 400, 600, 900, 2000}
        jtints = {16777215, 16777215, 16776948, 16776682, 16510927, 16179124, 15847837, 15516821, &HFFFF00, &HFFFF00}
        Dim r As Integer, fr As Single, maxfac As Integer, endr, startr, r2 As RGBTRIPLE
        maxfac = 2 * ntints
        For i = 0 To UBound(itints) - 1
            For r = itints(i) To itints(i + 1) - 1
                If r < itints(i) + ntints Then
                    fr = (r - itints(i) + ntints)
                    startr = CUInt(jtints(i + 1)) : endr = CUInt(jtints(i))
                    r2.rgbtRed = CByte((startr.rgbtRed * fr + endr.rgbtRed * (maxfac - fr)) / maxfac)
                    r2.rgbtGreen = CByte((startr.rgbtGreen * fr + endr.rgbtGreen * (maxfac - fr)) / maxfac)
                    r2.rgbtBlue = CByte((startr.rgbtBlue * fr + endr.rgbtBlue * (maxfac - fr)) / maxfac)
                ElseIf r >= itints(i) + ntints AndAlso r <= itints(i + 1) - ntints Then
                    r2 = CUInt(jtints(i + 1))
                ElseIf r > itints(i + 1) - ntints Then
                    fr = itints(i + 1) + ntints - r
                    startr = CUInt(jtints(i + 1)) : endr = CUInt(jtints(i + 2))
                    r2.rgbtRed = CByte((startr.rgbtRed * fr + endr.rgbtRed * (maxfac - fr)) / maxfac)
                    r2.rgbtGreen = CByte((startr.rgbtGreen * fr + endr.rgbtGreen * (maxfac - fr)) / maxfac)
                    r2.rgbtBlue = CByte((startr.rgbtBlue * fr + endr.rgbtBlue * (maxfac - fr)) / maxfac)
                End If
                crgb(r) = r2
            Next
        Next
    End Sub
End Module
