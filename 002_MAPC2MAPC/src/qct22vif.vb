' Converts a QCT chart file into a VIF image: a small header file plus a directory of per-tile
' files holding run-length encoded 32-bit pixels. qct2vif prepares the output file and directory
' and calls vmImage_fromqct. That routine reads the chart's tile offset table and decodes each 64
' by 64 chart tile, using one of three encodings, into a raster strip 64 rows high. It then hands
' each strip to dumpraster, which appends it to the open column files. Module-level state (raster,
' the tile file arrays, ntilex, vmtileseek) is shared between these calls, so dumpraster works
' only after vmImage_fromqct has sized and opened it.
Option Explicit On

Imports System.IO
Imports MAPC2MAPC.sysfunctions
Imports System.IO.Compression
Imports System.Drawing.Imaging
Imports Ionic.Zip
Imports FreeImageAPI
Imports System.Runtime.InteropServices
Imports System.Math

Module qct22vif

    Public rr As Random

    Public c1, c2, c3 As Long

    ''' <summary>
    ''' Output buffer of 512 packed run entries, always written whole (2048 bytes) by dumpraster.
    ''' </summary>
    Public obuff(511) As Integer
    Private t32 As Long = 2 ^ 32

    ''' <summary>
    ''' Per output column, the next 1-based write position in its tile file, which is one more than
    ''' the bytes written to it so far in the current strip.
    ''' </summary>
    Dim vmtileseek() As Integer
    Dim vmtilefile() As Integer
    Dim vmtilefileopen() As Boolean

    Public filenov As Integer

    Public filenow As Integer

    ''' <summary>
    ''' Directory holding the tile files, derived from the output file name.
    ''' </summary>
    Dim vpath As String

    ''' <summary>
    ''' Index of the last output tile column, one less than the column count.
    ''' </summary>
    Public ntilex As Integer
    Public ntiley As Integer
    ''' <summary>
    ''' Number of output tile rows.
    ''' </summary>
    Public ntiley1 As Integer
    Public last_tile As Integer
    Public last_index As Integer

    Public vmh As Integer

    Public vmw As Integer

    Public vmx, vmy As Integer

    ''' <summary>
    ''' One strip of 64 image rows of iwide pixels each, filled by the decoder and read by
    ''' dumpraster.
    ''' </summary>
    Dim raster() As UInteger

    Dim tx, ty As Integer

    Dim notilestore As Integer

    Dim l As Integer
    Dim b As Boolean

    Function qct2vif(ByVal ifile As String, ByVal vfile As String, ByVal vmtilesize As Integer, ByVal regok As Boolean) As Boolean
        filenov = FreeFile()

        ldisptt("vfile=" & vfile)
        If File.Exists(vfile) Then Kill(vfile)

        If Not File.Exists(ifile) Then
            lmsgbox("Missing input file : " & ifile)
            Return False
        End If

        ' Lowercases the name and drops the dot, so "C:\Maps\a.vif" gives the directory
        ' "c:\maps\avif"; any existing directory is removed with its contents.
        vpath = Replace(LCase(vfile), ".vif", "vif")
        If Directory.Exists(vpath) Then Directory.Delete(vpath, True)
        Directory.CreateDirectory(vpath)

        FileOpen(filenov, vfile, OpenMode.Binary, OpenAccess.ReadWrite)

        ' On any exception the output file is closed before the exception propagates.
        Try
            b = vmImage_fromqct(filenov, ifile)
        Catch
            FileClose(filenov)
            Throw
        End Try

        FileClose(filenov)
        ' Shrinks the shared arrays once the conversion is done.
        ReDim raster(1)

        ReDim vmtileseek(1), vmtilefile(1), vmtilefileopen(1)
        qct2vif = b
    End Function

    ''' <summary>
    ''' Writes the header to filenov and decodes the chart strip by strip; returns False for a tile
    ''' store too large to allocate or for bad tile data, and rethrows other errors after closing
    ''' files.
    ''' </summary>
    Function vmImage_fromqct(ByVal filenov As Integer, ByVal gfile As String) As Boolean
        Dim c As Integer
        Dim r, col, tilex, tiley, pp As Integer
        Dim qwide, qhigh, prows As Integer
        Dim garray As Integer
        Dim f As Long
        Dim cr(63) As Byte
        ' cr reverses the 6 bits of a row number (1 gives 32, 2 gives 16, 3 gives 48), so decoded
        ' row ch is stored at raster row cr(ch).
        For c = 0 To 63
            cr(c) = 0
            If (c And 1) <> 0 Then cr(c) = cr(c) + 32
            If (c And 2) <> 0 Then cr(c) = cr(c) + 16
            If (c And 4) <> 0 Then cr(c) = cr(c) + 8
            If (c And 8) <> 0 Then cr(c) = cr(c) + 4
            If (c And 16) <> 0 Then cr(c) = cr(c) + 2
            If (c And 32) <> 0 Then cr(c) = cr(c) + 1
        Next c
        Dim ch As Integer
        Dim pcs As Integer
        Dim gfile_no As Integer
        Dim startptrs() As UInteger
        Dim flen As Long
        Dim array() As Byte
        Dim ic, ix, nbig, nsmall, bbyte, bitpos, bit, qq, rmult, cnt As Integer
        Dim bb As Integer
        Dim rint As UInteger
        Dim p(255) As RGBQUAD

        ' p is the palette; decoded tile bytes index into it.
        p = pal
        ' Chart tiles across and down, 64 pixels each.
        qwide = iwide / 64
        qhigh = ihigh / 64

        vmh = ihigh
        vmw = iwide

        ' f starts at 17, one past the 16-byte header (an 8-byte Long plus two ints), and gathers
        ' the bytes written to the tile files; the total overwrites this placeholder at the end.
        f = 17

        FilePut(filenov, f)
        FilePut(filenov, vmh)
        FilePut(filenov, vmw)

        ldisptt("height " & ihigh)
        ldisptt("wide " & iwide)

        ntiley = 0
        ' ntilex is the last column index: 2000 pixels with a tile size of 512 gives 2511 \ 512 -
        ' 1 = 3, columns 0 to 3.
        ntilex = (iwide + vmTilesize - 1) \ vmTilesize - 1
        ldisptt("ntilex=" & ntilex + 1)

        ntiley = (ihigh + vmTilesize - 1) \ vmTilesize - 1
        ldisptt("ntiley=" & ntiley + 1)

        ntiley1 = ntiley + 1

        notilestore = ntilex

        ' A failed allocation is reported, and the conversion returns False.
        Try

            ReDim vmtileseek(ntilex), vmtilefile(ntilex), vmtilefileopen(ntilex)

            For c = 1 To ntilex
                vmtilefileopen(c) = False
            Next c

        Catch ex As Exception
            MsgBox("Unable to create tilestore - image too large")
            Return False
        End Try

        last_tile = -1

        ty = 0

        gfile_no = FreeFile()
        FileOpen(gfile_no, gfile, OpenMode.Binary, OpenAccess.Read)
        Try

        garray = &H4580 'address of first offset
        flen = FileLen(gfile)
        ' One extra slot holds the file length as a sentinel, so each tile's size is startptrs(pp
        ' + 1) - startptrs(pp).
        ReDim startptrs(qwide * qhigh)

        For c = 1 To qwide * qhigh
            startptrs(c - 1) = gettlong(gfile_no, garray, "II")
        Next c
        startptrs(qwide * qhigh) = FileLen(gfile)

        Form1.ProgressBar1.Minimum = 0
        Form1.ProgressBar1.Maximum = ihigh
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = True


        ' raster holds one row of chart tiles across the full width.
        ReDim raster(64 * iwide - 1)

        ' The chart is processed in strips of 1024 rows (16 chart tile rows); prows is how many
        ' tile rows this strip holds, fewer in the last strip.
        For pcs = 1 To (ihigh + 1023) \ 1024

            Form1.ProgressBar1.Value = min((pcs - 1) * 1024, ihigh)
            Application.DoEvents()
            prows = min(1024, ihigh - (pcs - 1) * 1024) / 64

            ' Each strip gets a new file per output column, named from the strip number and the
            ' column index each times vmTilesize, with the write position reset to 1.
            For c = 0 To ntilex
                vmtileseek(c) = 1
                If vmtilefileopen(c) Then
                    FileClose(vmtilefile(c))
                    vmtilefileopen(c) = False
                End If
                vmtilefile(c) = FreeFile()
                FileOpen(vmtilefile(c), vpath & "\" & "vif_1_" & (pcs - 1) * vmTilesize & "_" & c * vmTilesize & ".vif", OpenMode.Binary, OpenAccess.Write)
                vmtilefileopen(c) = True
            Next c


            Try
            For tiley = 1 To prows
                For tilex = 1 To qwide
                    ' Row-major chart tile index: strip 2, first tile row and first column with
                    ' qwide 10 gives 160.
                    pp = ((pcs - 1) * 16 + tiley - 1) * qwide + tilex - 1

                    ' Buffer size: empty for a start past the file end, at most 4096 bytes when
                    ' the next start is lower, up to the file end when the next start is past it,
                    ' otherwise the exact span.
                    If startptrs(pp) >= flen Then
                        ReDim array(-1)
                    ElseIf startptrs(pp) > startptrs(pp + 1) Then
                        ReDim array(min(4095, flen - startptrs(pp) - 1))
                    ElseIf startptrs(pp + 1) > flen Then
                        ReDim array(flen - startptrs(pp) - 1)
                    Else
                        ReDim array(startptrs(pp + 1) - startptrs(pp) - 1)
                    End If

                    If array.Length > 0 Then FileGet(gfile_no, array, startptrs(pp) + 1)

                    ' First byte 0 or 255 means a code tree starting at array(1), followed by a
                    ' bit stream. An empty buffer fails here with IndexOutOfRangeException, which
                    ' is reported below as invalid tile data.
                    If array(0) = 0 Or array(0) = 255 Then
                        nbig = 0
                        nsmall = 0

                        'find end marker
                        ic = 0
                        ' The tree ends when leaves (bytes below 128) outnumber branches; a 128
                        ' branch carries two more bytes, so ic stops on the table's last byte.
                        While nsmall <= nbig
                            ic = ic + 1
                            If array(ic) < 128 Then
                                nsmall = nsmall + 1
                            ElseIf array(ic) = 128 Then
                                nbig = nbig + 1
                                ic = ic + 2
                            Else
                                nbig = nbig + 1
                            End If
                        End While

                        ' A tree that is a single leaf means the whole tile has the colour at
                        ' array(1).
                        If ic = 1 Then
                            For ch = 0 To 63
                                For col = 0 To 63
                                    raster(cr(ch) * iwide + (tilex - 1) * 64 + col) = p(array(1))
                                Next col
                            Next ch
                        Else
                            ' bbyte = 8 forces a fetch on the first bit, taking array(ic + 1), the
                            ' first byte after the tree; bits are consumed low bit first.
                            bbyte = 8
                            bitpos = ic
                            For ch = 0 To 63
                                For col = 0 To 63
                                    ix = 1
                                    ' Walks from the root to a leaf. On bit 1, a byte above 128
                                    ' jumps ahead by 257 minus its value (254 jumps 3), and 128
                                    ' jumps by its little-endian 16-bit operand as computed. On
                                    ' bit 0 the walk steps past the node (1 or 3 bytes).
                                    While array(ix) >= 128
                                        If bbyte >= 8 Then
                                            bitpos = bitpos + 1
                                            bbyte = 0
                                            bb = array(bitpos)
                                        End If
                                        bbyte = bbyte + 1
                                        bit = bb And 1
                                        bb = bb >> 1
                                        If array(ix) > 128 Then
                                            If bit = 1 Then
                                                ix = ix + (257 - array(ix))
                                            Else
                                                ix = ix + 1
                                            End If
                                        ElseIf array(ix) = 128 Then
                                            If bit = 1 Then
                                                ix = ix + 65537 - (256 * array(ix + 2) + array(ix + 1)) + 2
                                            Else
                                                ix = ix + 3
                                            End If
                                        End If
                                    End While
                                    raster(cr(ch) * iwide + (tilex - 1) * 64 + col) = p(array(ix))
                                Next col
                            Next ch
                        End If


                    Else

                        ' Run-length form: array(0) is the count n of palette entries listed in
                        ' array(1..n); r becomes the bits needed for an index, 1 for n up to 2 and
                        ' up to 7 for n above 64.
                        If array(0) < 128 Then
                            r = 1
                            If array(0) > 2 Then r = 2
                            If array(0) > 4 Then r = 3
                            If array(0) > 8 Then r = 4
                            If array(0) > 16 Then r = 5
                            If array(0) > 32 Then r = 6
                            If array(0) > 64 Then r = 7
                            ic = array(0)
                            ch = 0
                            col = 0
                            ' Each byte after the list splits into an index (the low r bits) and a
                            ' run count (the rest): n = 5 gives a divisor of 8, so byte 26 paints
                            ' 3 pixels with the colour of array(3).
                            r = 2 ^ r
                            Do
                                ic = ic + 1
                                bit = array(ic) Mod r
                                qq = array(ic) \ r
                                While qq
                                    qq = qq - 1
                                    raster(cr(ch) * iwide + (tilex - 1) * 64 + col) = p(array(bit + 1))
                                    col = col + 1
                                    ' Pixels fill the tile row by row; after 64 rows the loop
                                    ' stops, even partway through a run.
                                    If col = 64 Then
                                        col = 0
                                        ch = ch + 1
                                        If ch = 64 Then Exit While
                                    End If
                                End While
                            Loop While ch <> 64

                        Else
                            ' Packed form: 256 - array(0) entries follow, with r bits per index
                            ' chosen by the same thresholds.
                            r = 1
                            If 256 - array(0) > 2 Then r = 2
                            If 256 - array(0) > 4 Then r = 3
                            If 256 - array(0) > 8 Then r = 4
                            If 256 - array(0) > 16 Then r = 5
                            If 256 - array(0) > 32 Then r = 6
                            If 256 - array(0) > 64 Then r = 7
                            rmult = 2 ^ r
                            ic = 256 - array(0)
                            ch = 0
                            col = 0
                            Do
                                ic = ic + 1
                                ' Each word is four bytes little endian and yields 32 \ r indices,
                                ' low bits first; 5 entries give r = 3, so 10 pixels per word with
                                ' 2 bits unused.
                                rint = CUInt(array(ic + 3))
                                For cnt = 2 To 0 Step -1
                                    rint = rint * 256 + CUInt(array(ic + cnt))
                                Next cnt
                                ic = ic + 3
                                qq = 32 \ r

                                While qq
                                    qq = qq - 1
                                    bit = rint Mod rmult
                                    raster(cr(ch) * iwide + (tilex - 1) * 64 + col) = p(array(bit + 1))
                                    rint = rint >> r
                                    col = col + 1
                                    If col = 64 Then
                                        col = 0
                                        ch = ch + 1
                                        If ch = 64 Then Exit While
                                    End If
                                End While
                            Loop While ch <> 64

                        End If
                    End If

                Next tilex

                ' Once a tile row is decoded, all 64 raster rows are encoded into the column
                ' files, starting at raster column 0.
                dumpraster(0, 64)

            Next tiley
            Catch ex As IndexOutOfRangeException
                ' Malformed data shows up as an index outside the buffer or raster; all files are
                ' closed and False is returned instead of an exception.
                close_qct_files(gfile_no)
                Form1.ProgressBar1.Visible = False
                lmsgbox("Invalid tile data in : " & gfile)
                Return False
            End Try


            For c = 0 To ntilex

                ' vmtileseek - 1 is the number of bytes this column's file received in this strip;
                ' f sums these over all files.
                f = f + vmtileseek(c) - 1
                If vmtilefileopen(c) Then
                    FileClose(vmtilefile(c))
                    vmtilefileopen(c) = False
                End If
            Next c

        Next pcs
        FileClose(gfile_no)

        ldisptt(CStr(ntilex * ntiley1 + ty) & "$" & CStr(f))

        ' Overwrites the placeholder Long at the start of the header with the final f.
        FilePut(filenov, f, 1)

        Form1.ProgressBar1.Visible = False

        Return True
        Catch
            ' Any other error closes the files and propagates to qct2vif.
            close_qct_files(gfile_no)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Closes the tile files still open and the chart file, so a failed conversion leaves no
    ''' handles open.
    ''' </summary>
    Private Sub close_qct_files(ByVal gfile_no As Integer)
        For c As Integer = 0 To ntilex
            If vmtilefileopen(c) Then
                FileClose(vmtilefile(c))
                vmtilefileopen(c) = False
            End If
        Next c
        FileClose(gfile_no)
    End Sub

    ''' <summary>
    ''' Encodes the 64 raster rows into each output column file as runs of 32-bit entries, with the
    ''' colour in the low 24 bits and the run length minus one in the top byte.
    ''' </summary>
    Sub dumpraster(ByVal offbase As Integer, ByVal nolines As Integer)
        Dim tilex, rows, rowcnt, start, col, ray, outl, outcol, prevcol, inray As Integer

        For tilex = 0 To ntilex

            ' outl = 512 marks the buffer as full and already written, so the first pixel starts a
            ' fresh buffer without writing; prevcol = -1 means no run is open yet.
            outl = 512
            outcol = 0
            rows = 0

            prevcol = -1
            filenow = vmtilefile(tilex)
            ' Resumes where this column's previous tile row ended.
            Seek(filenow, vmtileseek(tilex))
            ray = vmTilesize - 1
            For rowcnt = 1 To 64
                ' Runs carry over from the end of one row into the next within the same column.
                start = offbase + (rowcnt - 1) * iwide
                For col = 0 To ray
                    ' Positions past the end of raster read as colour 0.
                    If start + col > UBound(raster) Then
                        inray = 0
                    Else
                        inray = raster(start + col) And &HFFFFFF
                    End If
                    ' A new entry starts on a colour change, or when a run reaches 125 pixels
                    ' (stored count 124).
                    If inray <> prevcol Or rows > 123 Then
                        If outl = 512 Then
                            If prevcol <> -1 Then
                                FilePut(filenow, obuff)
                            End If
                            outcol = outcol + 1
                            outl = 0
                        End If
                        If prevcol <> -1 Then
                            obuff(outl) = (prevcol And &HFFFFFF) + (rows << 24)
                            outl = outl + 1
                        End If
                        prevcol = inray
                        rows = 0
                    Else
                        rows = rows + 1
                    End If
                Next col
            Next rowcnt

            If outl = 512 Then
                FilePut(filenow, obuff)
                outcol = outcol + 1
                outl = 0
            End If
            ' Appends the last open run.
            obuff(outl) = (prevcol And &HFFFFFF) + (rows << 24)
            outl = outl + 1
            ' The buffer is always written whole, and the saved position is then pulled back by
            ' the unused entries. With 10 entries used it moves back 2008 bytes, so the next call
            ' overwrites the unused tail.
            FilePut(filenow, obuff)
            vmtileseek(tilex) = Seek(filenow) + (outl - 512) * 4

            ' The next column starts vmTilesize pixels further along raster.
            offbase = offbase + vmTilesize

        Next tilex
    End Sub


End Module
