''' <summary>
''' Packs a folder tree of PNG tiles, laid out as zoom\x\y.png, into a single .gemf file. For each
''' zoom folder the code collects the tile bounds, marks the tiles that exist in a grid, and then
''' splits the grid into rectangles. Once every zoom is done, it writes a header, one record per
''' rectangle, a 12-byte index entry per tile and then the raw PNG bytes. The position counters dd,
''' ts and ddd are 1-based, so every Seek subtracts one. bigend prepares each 32-bit value so that
''' it lands big-endian in the file.
''' </summary>
Module MxGEMF

    ''' <summary>
    ''' One rectangle of tiles at zoom tz, with inclusive x and y bounds; the bounds are
    ''' grid-relative while carving and are shifted to real tile numbers once the rectangle is
    ''' cleared.
    ''' </summary>
    Public Structure trect
        Public tz As Integer
        Public txmin As Integer
        Public txmax As Integer
        Public tymin As Integer
        Public tymax As Integer
    End Structure

    Public Sub buildmxgemf(ByVal startdir As String, ByVal mpath As String)
        Dim csx0 As Integer
        Dim csx1 As Integer
        Dim csy0 As Integer
        Dim csy1 As Integer
        Dim xstr As String
        Dim ystr As String
        Dim ch(,) As Byte
        Dim x As Integer
        Dim y As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim xstart As Integer
        Dim z As Integer
        Dim foundone As Boolean
        Dim smx As String
        ' mrects is used from index 1 (slot 0 stays unused) and grows by 20 whenever nr passes its
        ' upper bound.
        Dim mrects(20) As trect
        Dim nr As Integer
        Dim tc As Integer
        Dim ts As Integer
        Dim bb As UInt32
        Dim dd As UInt32
        Dim ddd As Integer
        Dim ddt() As Byte
        Dim gfs As System.IO.FileStream
        Dim fbin As System.IO.BinaryWriter
        Dim i As Integer
        Dim ggdirs() As String
        Dim ggdir As String
        Dim fff() As String
        Dim ff As String
        Dim dnam As String

        nr = 0
        tc = 0
        ' Only zoom folders 1 through 22 are looked at; any missing ones are skipped.
        For z = 1 To 22
            dnam = startdir & "\" & z
            If System.IO.Directory.Exists(dnam) Then
                ' The minimum starts huge and the maximum starts at 0, so the first tile found
                ' sets both.
                csx0 = 1073741824
                csx1 = 0
                csy0 = 1073741824
                csy1 = 0
                ggdirs = System.IO.Directory.GetDirectories(dnam)
                For Each ggdir In ggdirs
                    ' Mid drops the parent path and its backslash, leaving the x folder name,
                    ' which Val reads as a number.
                    xstr = Mid(ggdir, Len(dnam) + 2)
                    csx0 = Math.Min(csx0, Val(xstr))
                    csx1 = Math.Max(csx1, Val(xstr))
                    fff = System.IO.Directory.GetFiles(ggdir)
                    For Each ff In fff
                        ystr = Mid(ff, Len(ggdir) + 2)
                        ' Cuts the four-character extension, e.g. "17.png" becomes "17".
                        ystr = Left(ystr, Len(ystr) - 4)
                        csy0 = Math.Min(csy0, Val(ystr))
                        csy1 = Math.Max(csy1, Val(ystr))
                    Next
                Next
                ' The grid index is (x - csx0, y - csy0); with x 3..5 and y 10..11, tile 5/11 maps
                ' to ch(2,1).
                ReDim ch(csx1 - csx0, csy1 - csy0)
                For x = 0 To UBound(ch, 1)
                    For y = 0 To UBound(ch, 2)
                        ch(x, y) = 0
                    Next
                Next
                ' A second scan is needed because the grid size is only known once the first scan
                ' has found the bounds.
                ggdirs = System.IO.Directory.GetDirectories(dnam)
                For Each ggdir In ggdirs
                    xstr = Mid(ggdir, Len(dnam) + 2)
                    fff = System.IO.Directory.GetFiles(ggdir)
                    For Each ff In fff
                        ystr = Mid(ff, Len(ggdir) + 2)
                        ystr = Left(ystr, Len(ystr) - 4)
                        ch(xstr - csx0, ystr - csy0) = 1
                        tc += 1
                    Next
                Next
                xstart = 0
' Each pass resumes at column xstart, since every column to its left is already cleared.
Loop11:
                foundone = False
                For x = xstart To UBound(ch, 1)
                    For y = 0 To UBound(ch, 2)
                        If ch(x, y) = 1 Then
                            xstart = x
                            foundone = True
                            nr = nr + 1
                            If nr > UBound(mrects) Then
                                ReDim Preserve mrects(UBound(mrects) + 20)
                            End If
                            mrects(nr).tz = z
                            mrects(nr).txmin = x
                            mrects(nr).tymin = y
                            ' Extends downward from y while tiles exist, so tymax is at least y.
                            For yy = y To UBound(ch, 2)
                                If ch(x, yy) <> 1 Then
                                    Exit For
                                Else
                                    mrects(nr).tymax = yy
                                End If
                            Next
                            ' Assumes the rectangle reaches the last column, then stops at the
                            ' first column with a gap in the y range; e.g. with tiles
                            ' (0,0),(0,1),(1,0),(1,1),(2,0) the first rectangle is x 0..1, y 0..1
                            ' and the next is just (2,0).
                            mrects(nr).txmax = csx1 - csx0
                            For xx = x To UBound(ch, 1)
                                For yy = mrects(nr).tymin To mrects(nr).tymax
                                    If ch(xx, yy) = 0 Then
                                        mrects(nr).txmax = xx - 1
                                        ' Setting xx past the grid ends the outer loop right after
                                        ' the inner Exit For.
                                        xx = 100000
                                        Exit For
                                    End If
                                Next
                            Next
                            ' Clearing the covered cells puts each tile in exactly one rectangle
                            ' and lets the scan run out.
                            For xx = mrects(nr).txmin To mrects(nr).txmax
                                For yy = mrects(nr).tymin To mrects(nr).tymax
                                    ch(xx, yy) = 0
                                Next
                            Next
                            mrects(nr).txmin += csx0
                            mrects(nr).txmax += csx0
                            mrects(nr).tymin += csy0
                            mrects(nr).tymax += csy0
                        End If
                        ' Restarts the scan after each rectangle is taken.
                        If foundone Then GoTo Loop11
                    Next
                Next

            End If
        Next
        ' Returns before any existing output file is deleted.
        If tc = 0 Then
            lmsgbox("No tiles fond in " & startdir)
            Exit Sub
        End If
        If System.IO.File.Exists(mpath) Then Kill(mpath)
        smx = UCase(System.IO.Path.GetFileNameWithoutExtension(mpath))
        ' The output keeps the folder but gets the upper-cased base name and a .gemf extension;
        ' the same name goes into the header.
        mpath = System.IO.Path.GetDirectoryName(mpath) & "\" & smx & ".gemf"
        gfs = New System.IO.FileStream(mpath, IO.FileMode.Create, System.IO.FileAccess.Write)
        fbin = New System.IO.BinaryWriter(gfs)
        ' Finally closes the writer even if a tile read throws; the exception still propagates.
        Try
        bb = 4
        dd = 1
        fbin.Write(bigend(bb))
        dd += 4

        ' write maxres
        bb = 256
        fbin.Write(bigend(bb))
        dd += 4
        bb = 1
        fbin.Write(bigend(bb))
        dd += 4
        bb = 0
        fbin.Write(bigend(bb))
        dd += 4
        bb = Len(smx)
        fbin.Write(bigend(bb))
        dd += 4
        fbin.Write(smx.ToCharArray)
        dd += bb
        ' write nr
        bb = nr
        fbin.Write(bigend(bb))
        dd += 4
        ' ts is where the per-tile index starts and ddd is where the image data starts; e.g. for
        ' name "AB", nr 2 and tc 5, dd is 27, ts is 91 and ddd is 151.
        ts = dd + nr * 32
        ddd = ts + tc * 12
        Form1.ProgressBar1.Minimum = 0
        Form1.ProgressBar1.Maximum = nr
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = True
        For i = 1 To nr
            Form1.ProgressBar1.Value = i
            Application.DoEvents()

            ' Each 32-byte range record holds zoom, x min/max, y min/max, source 0 and a 64-bit
            ' offset (high word 0) to its first index entry.
            bb = mrects(i).tz
            fbin.Seek(dd - 1, IO.SeekOrigin.Begin)
            fbin.Write(bigend(bb))
            dd = dd + 4
            bb = mrects(i).txmin
            fbin.Write(bigend(bb))
            dd = dd + 4
            bb = mrects(i).txmax
            fbin.Write(bigend(bb))
            dd = dd + 4
            bb = mrects(i).tymin
            fbin.Write(bigend(bb))
            dd = dd + 4
            bb = mrects(i).tymax
            fbin.Write(bigend(bb))
            dd = dd + 4
            bb = 0
            fbin.Write(bigend(bb))
            dd = dd + 4
            bb = 0
            fbin.Write(bigend(bb))
            dd = dd + 4
            bb = ts - 1
            fbin.Write(bigend(bb))
            dd = dd + 4

            ' tiles
            For xx = mrects(i).txmin To mrects(i).txmax
                For yy = mrects(i).tymin To mrects(i).tymax
                    ' Tiles are read x-outer, y-inner, and this order must match the range bounds
                    ' that readers use to locate entries.
                    ddt = System.IO.File.ReadAllBytes(startdir & "\" & mrects(i).tz & "\" & xx & "\" & yy & ".png")
                    fbin.Seek(ddd - 1, IO.SeekOrigin.Begin)
                    fbin.Write(ddt)
                    bb = 0
                    ' The index entry is a 64-bit data offset (high word 0, low word ddd-1)
                    ' followed by the 32-bit byte length.
                    fbin.Seek(ts - 1, IO.SeekOrigin.Begin)
                    fbin.Write(bigend(bb))
                    ts += 4
                    bb = ddd - 1
                    fbin.Write(bigend(bb))
                    ts += 4
                    bb = UBound(ddt, 1) + 1
                    fbin.Write(bigend(bb))
                    ts += 4
                    ' ddd moves past this tile's bytes, so the next tile follows directly.
                    ddd += UBound(ddt, 1) + 1
                Next
            Next
        Next
        Finally
            fbin.Close()
        End Try
        ' Shrinks the arrays to release the grid and rectangle memory.
        ReDim ch(1, 1)
        ReDim mrects(1)
        Form1.ProgressBar1.Visible = False
        Form1.write_zdat(mpath)

    End Sub
    ''' <summary>
    ''' Reverses the byte order so the little-endian BinaryWriter emits big-endian; e.g.
    ''' &amp;H01020304 returns &amp;H04030201.
    ''' </summary>
    Private Function bigend(ByVal a As UInt32) As UInt32
        Dim a0 As UInt32

        a0 = a
        Dim b0 As UInt32 = a0 Mod 256
        a0 \= 256
        Dim c0 As UInt32 = b0 * 256 + a0 Mod 256
        a0 \= 256
        Dim d0 As UInt32 = c0 * 256 + a0 Mod 256
        a0 \= 256
        Dim e0 As UInt32 = d0 * 256 + a0 Mod 256
        Return e0
    End Function

End Module
