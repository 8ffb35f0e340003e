' Converts a tiled map cache, described by a conf.xml file, into mobile atlas tiles. esri2mobat
' reads eight XML fields into xvalue and builds a datum slot and a grid from the WKT projection.
' It then walks each level folder, reading tiles either from bundle/bundlx pairs or from row
' folders of image files. For every tile it fills the shared p2p transform, d3, fidib, iwide and
' ihigh before calling write_mobile_atlas, optionally after trim_blank crops transparent margins.
' Option Compare Text makes comparisons such as Replace(bfile, ".bundle", ".bundlx")
' case-insensitive.
Option Compare Text

Imports System.IO

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Works only through shared state: it sets grids(grno), datums(indati), p2p, d3, fidib and the
    ''' v* globals, and relies on write_mobile_atlas to consume them for each tile.
    ''' </summary>
    Private Sub esri2mobat()
        Dim fno As String
        Dim filenn As Integer
        Dim indat As Integer
        Dim kk As Integer
        Dim tlat, tlon, primelon As Double
        Dim lzm As Integer
        Dim i, j As Integer
        Dim ln As Integer
        Dim line As String
        Dim buildstr As String
        ' text_parse fills dstr with comma-separated fields. Index 1 holds the name, 2 the first
        ' value and 3 the second value, such as the inverse flattening of a spheroid.
        Dim dstr(20) As String
        Dim loopxml As Boolean
        Dim tilepath As String
        Dim lungeo As String
        Dim dirname As String
        Dim esri As Boolean = False
        Dim folders As String
        Dim xref, yref As Integer
        Dim x_long, y_long As Long
        Dim xrefs() As String
        Dim res_array() As String
        Dim xmin, ymin, ttitle As Double
        Dim ncolt, nrowt As Integer
        ' Holds the 128 x 128 table of per-tile positions read from a bundlx file, one entry per
        ' tile slot of the matching bundle.
        Dim index(127, 127) As UInteger
        ' If the user cancels, the empty name makes the method return before any shared state is
        ' touched.
        fno = getfile("Open ESRI Tile Cache", "", "Esri Cache|conf.xml", map_dir)
        If fno = "" Then Exit Sub
        filenn = FreeFile()
        FileOpen(filenn, fno, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
        line = ""
        xpos = 1
        Cursor.Current = Cursors.WaitCursor
        loopxml = False
        ' getxml fills xvalue(1..8) from these tag names in this order, and every later xvalue
        ' index depends on it. The 8 passed to getxml is this count.
        xfield(1) = "WKT"
        xfield(2) = "X"
        xfield(3) = "Y"
        xfield(4) = "LevelID"
        xfield(5) = "Resolution"
        xfield(6) = "TileCols"
        xfield(7) = "TileRows"
        xfield(8) = "StorageFormat"
        getxml(line, "CacheInfo", "xxyzz", "xxyzz", 8, 0, loopxml, filenn)
        For kk = 1 To 8
            ldisptt(xvalue(kk))
        Next
        FileClose(filenn)
        ' A StorageFormat containing "compact" selects the bundle reader. Anything else, including
        ' an empty value, selects the folder-per-tile reader.
        esri = 0 <> (InStr(LCase(xvalue(8)), "compact"))
        prjdata = Replace(xvalue(1), "&quot;", Chr(34))
        ' LevelID and Resolution are caret-separated lists. res_array is later indexed by the
        ' level number parsed from a folder name, so res_array(n) must be the resolution of level
        ' n.
        xrefs = Split(xvalue(4), "^")
        res_array = Split(xvalue(5), "^")
        ' Val yields 0 for missing or non-numeric text, so an absent origin or tile size silently
        ' becomes 0.
        xmin = Val(xvalue(2))
        ymin = Val(xvalue(3))
        ncolt = Val(xvalue(6))
        nrowt = Val(xvalue(7))
        ' Uses a new datum slot just past the nd existing ones. Its shifts are zeroed so that they
        ' stay zero unless a matching named datum is found.
        indati = nd + 1
        datums(indati).da = 0
        datums(indati).df = 0
        datums(indati).dx = 0
        datums(indati).dy = 0
        datums(indati).dz = 0
        grno = grcount + 1
        grno = 1
        ' -99 is a sentinel that proj2grt must overwrite. If it survives, the projection is
        ' unknown and End terminates the whole program, not just this method.
        grids(grno).grt = -99
        grids(grno).grmade = True
        grids(grno).grtolat = 0
        grids(grno).grtolon = 0
        grids(grno).grsf = 1
        grids(grno).grfe = 0
        grids(grno).grfn = 0
        grids(grno).grsz = 0
        grids(grno).grse = 7
        grids(grno).grsn = 7
        grids(grno).grlat1 = 0
        grids(grno).grlat2 = 0
        buildstr = gutprj("PROJECTION", prjdata)
        If buildstr = "" Then grids(grno).grt = 0
        proj2grt(buildstr)
        If grids(grno).grt = -99 Then
            lmsgbox("Unknown projection " & buildstr)
            End
        End If
        ldisptt(buildstr)
        buildstr = gutprj("PRIMEM", prjdata)
        If Not buildstr = "" Then
            text_parse(buildstr, True, ",,", dstr)
            primelon = Val(dstr(2))
        End If
        ' The loop ends only when gutprj returns an empty string, so successive calls must yield
        ' successive PARAMETER entries.
        Do
            buildstr = gutprj("PARAMETER", prjdata)
            If buildstr = "" Then Exit Do
            ldisptt(buildstr)
            text_parse(buildstr, True, ",,", dstr)

            ' Warns when Val gives 0 but the text does not start with "0". "abc" warns and "0.0"
            ' does not, but either way 0 is still passed to projparam2grid.
            If Val(dstr(2)) = 0 And Not Strings.Left(Trim(dstr(2)), 1) = "0" Then
                lmsgbox("Possible error in projection data : " & dstr(1) & "=" & dstr(2))
            End If
            projparam2grid(dstr(1), Val(dstr(2)))
        Loop Until buildstr = ""
        buildstr = gutprj("SPHEROID", prjdata)
        If Not buildstr = "" Then
            text_parse(buildstr, True, ",,,", dstr)
            datums(indati).name = dstr(1)
            ' Both da and df are stored as differences from fixed constants. A semi-major axis of
            ' 6378388 gives da = -251. An inverse flattening of 297 gives df = 0.003352811 -
            ' 0.0033670 ≈ -0.0000142, and an inverse flattening of 0 gives df = 0.003352811.
            datums(indati).da = 6378137 - Val(dstr(2))
            ldisptt("da " & datums(indati).da)
            If Val(dstr(3)) = 0 Then datums(indati).df = 0.003352811 Else datums(indati).df = 0.003352811 - 1 / Val(dstr(3))
            ldisptt("df " & datums(indati).df)
            buildstr = gutprj("DATUM", prjdata)
            ' Shifts are copied from the datum found by name only if its da lies within 1 of the
            ' spheroid just read. A name that matches a different ellipsoid therefore keeps zero
            ' shifts.
            finddatum(buildstr, indat)
            If Math.Abs(datums(indat).da - datums(indati).da) < 1 Then
                datums(indati).dx = datums(indat).dx
                datums(indati).dy = datums(indat).dy
                datums(indati).dz = datums(indat).dz
            End If
        End If
        ' Skips UNIT entries named degree or grad and takes the first other unit's factor as
        ' grunit. If none exists, the GoTo bypasses the assignment and grunit keeps whatever value
        ' it already had.
        Do
            buildstr = gutprj("UNIT", prjdata)
            If buildstr = "" Then GoTo 4640
            text_parse(buildstr, True, ",,,", dstr)
        Loop Until LCase(dstr(1)) <> "degree" And LCase(dstr(1)) <> "grad"
        ldisptt("unit " & dstr(2))
        grids(grno).grunit = Val(dstr(2))
4640:
        ' The prime meridian longitude from PRIMEM is added to the origin longitude. The false
        ' easting and northing are then scaled by grunit into the same units as p2p.x0 and p2p.y0.
        grids(grno).grtolon = grids(grno).grtolon + primelon
        grids(grno).grdatum = datums(indati)
        grids(grno).grfe = grids(grno).grfe * grids(grno).grunit
        grids(grno).grfn = grids(grno).grfn * grids(grno).grunit

        lzm = 0
        FolderBrowserDialog1.Description = "Set folder for saving maps"
        FolderBrowserDialog1.SelectedPath = Path.GetDirectoryName(fno)
        ' Cancelling here leaves grids(grno) and datums(indati) already filled but writes no
        ' tiles.
        If FolderBrowserDialog1.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If
        mapath = FolderBrowserDialog1.SelectedPath & "\"
        vlat = 0
        vlon = 0
        ' vlat, vlon and vn are reset because the folder-tile branch keeps a running mean of tile
        ' corner positions in them.
        vpath = mapath & "\{z}\{x}\{y}.png"
        vzoom = -1
        vn = 0
        batchmode = "jm"
        doing_esri = True
        ' Level folders are taken from an _alllayers subfolder when it exists, otherwise from the
        ' folder holding conf.xml.
        If Directory.Exists(Path.GetDirectoryName(fno) & "\_alllayers") Then
            folders = Path.GetDirectoryName(fno) & "\_alllayers"
        Else
            folders = Path.GetDirectoryName(fno)
        End If
        For Each folder As String In Directory.GetDirectories(folders)
            dirname = folder
            dirs = dirname.Split("\"c, "/"c)
            ' The level number is read from the folder name after its first character: "L05" gives
            ' Mid = "05", so lzm = 5 and ttitle = res_array(5).
            lzm = Val(Mid(dirs(UBound(dirs)), 2))
            ttitle = Val(res_array(lzm))
            disptt("level " & lzm)

            If esri Then
                For Each bfile As String In Directory.GetFiles(dirname)
                    If LCase(Path.GetExtension(bfile)) = ".bundle" Then
                        lungeo = Path.GetFileNameWithoutExtension(bfile)
                        ' Bundle names carry hex row and column after one leading character each.
                        ' For "R0080C0100" (length 10), the width is (10-2)/2 = 4, so yref = hex
                        ' "0080" = 128 and xref = hex from position 7, "0100" = 256.
                        yref = hex2dec(Mid(Path.GetFileName(bfile), 2, (Len(lungeo) - 2) / 2))
                        xref = hex2dec(Mid(Path.GetFileName(bfile), Len(lungeo) / 2 + 2, (Len(lungeo) - 2) / 2))

                        fno = Replace(bfile, ".bundle", ".bundlx")
                        If Not File.Exists(fno) Then
                            lmsgbox("No bundlx for bundle")
                            End
                        End If
                        filenn = FreeFile()
                        FileOpen(filenn, fno, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
                        ' The read position passed to gettlong starts at 16 and advances by one
                        ' for each of the 16384 entries.
                        indat = 16
                        For j = 0 To 127
                            For i = 0 To 127
                                index(i, j) = gettlong(filenn, indat, "II")
                                indat = indat + 1
                            Next
                        Next
                        FileClose(filenn)
                        filenn = FreeFile()
                        FileOpen(filenn, bfile, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
                        For j = 0 To 127
                            For i = 0 To 127
                                indat = index(j, i)
                                ' The table entry points at a length value, and a length of 0
                                ' marks an empty slot that is skipped. The tile bytes follow at
                                ' indat + 1.
                                ln = gettlong(filenn, indat, "II")
                                If ln <> 0 Then
                                    Dim bytes(ln - 1) As Byte
                                    FileGet(filenn, bytes, indat + 1)
                                    ' The raw bytes are copied into a FreeImage memory stream,
                                    ' which must be rewound before decoding. A failed seek ends
                                    ' the program.
                                    Dim Stream As FreeImageAPI.FIMEMORY = FreeImageAPI.FreeImage.OpenMemory(Nothing, UBound(bytes) + 1)
                                    FreeImageAPI.FreeImage.WriteMemory(bytes, UBound(bytes) + 1, 1, Stream)
                                    If Not FreeImageAPI.FreeImage.SeekMemory(Stream, 0, System.IO.SeekOrigin.Begin) Then
                                        lmsgbox("Esri tile read failed")
                                        End
                                    End If
                                    ' A first byte of 137 is decoded as PNG, and any other value
                                    ' as JPEG.
                                    If bytes(0) = 137 Then
                                        fidib = FreeImageAPI.FreeImage.LoadFromMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, Stream, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                                    Else
                                        fidib = FreeImageAPI.FreeImage.LoadFromMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_JPEG, Stream, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                                    End If
                                    FreeImageAPI.FreeImage.CloseMemory(Stream)
                                    ' A tile that fails to decode is reported and skipped. Nothing
                                    ' was loaded, so there is nothing to unload.
                                    If fidib.IsNull Then
                                        lmsgbox("unable to load ESRI tile " & i & " " & j)
                                        Continue For
                                    End If
                                    ' Tiles are taken as 256 x 256 unless trim_blank later crops
                                    ' them and overwrites these sizes.
                                    ihigh = 256
                                    iwide = 256

                                    ' Non-positive grid codes are stored directly in p2p.grid,
                                    ' while positive ones are replaced by the grid slot number.
                                    If grids(grno).grt <= 0 Then
                                        p2p.grid = grids(grno).grt
                                    Else
                                        p2p.grid = grno
                                    End If
                                    p2p.datum = indati
                                    ' The tile origin equals the cache origin plus whole tiles
                                    ' times the resolution. With xmin 0, xref 128, i 2, ncolt 256
                                    ' and ttitle 2, x0 = 130 * 256 * 2 = 66560. y0 decreases with
                                    ' rows.
                                    p2p.x0 = xmin + (xref + i) * ncolt * ttitle
                                    p2p.y0 = ymin - (yref + j) * nrowt * ttitle
                                    ' Conversion to 32 bits gives every pixel an alpha byte, which
                                    ' trim_blank reads as rgbReserved.
                                    Dim fidib2 As FreeImageAPI.FIBITMAP = FreeImageAPI.FreeImage.ConvertTo32Bits(fidib)
                                    FreeImageAPI.FreeImage.Unload(fidib)
                                    fidib = fidib2
                                    If fidib.IsNull Then
                                        lmsgbox("unable to convert ESRI tile " & i & " " & j)
                                        Continue For
                                    End If
                                    ' Builds an unrotated affine transform with pixel width tf1
                                    ' and a negative pixel height tf4 because rows run downward.
                                    ' Both are scaled by grunit and by 1.005.
                                    p2p.tf1 = ttitle
                                    p2p.tf2 = 0
                                    p2p.tf3 = 0
                                    p2p.tf4 = -ttitle
                                    p2p.tf1 = p2p.tf1 * grids(grno).grunit * 1.005
                                    p2p.tf4 = p2p.tf4 * grids(grno).grunit * 1.005

                                    p2p.x0 = p2p.x0 * grids(grno).grunit
                                    p2p.y0 = p2p.y0 * grids(grno).grunit
                                    ' For grid codes -8 and -3, the origin and all four transform
                                    ' terms are divided by 6378137.
                                    If (p2p.grid = -8) Or (p2p.grid = -3) Then
                                        p2p.x0 = p2p.x0 / 6378137
                                        p2p.y0 = p2p.y0 / 6378137
                                        p2p.tf1 = p2p.tf1 / 6378137
                                        p2p.tf2 = p2p.tf2 / 6378137
                                        p2p.tf3 = p2p.tf3 / 6378137
                                        p2p.tf4 = p2p.tf4 / 6378137
                                    End If
                                    ' Converts pixel (0, 0), the tile's top-left corner, into tlat
                                    ' and tlon.
                                    xy2ll(0, 0, tlat, tlon, p2p)
                                    ' When prefesritrans is set, every tile is written unchanged.
                                    ' Otherwise trim_blank returns False for a tile with no fully
                                    ' opaque pixel, and that tile is skipped.
                                    If prefesritrans = True Then
                                        ' d3 is the resolution in grid units, multiplied by 110000
                                        ' for grid 0. The -3/-8 branch assigns the same value as
                                        ' the default.
                                        d3 = ttitle * grids(grno).grunit
                                        If p2p.grid = 0 Then
                                            d3 = ttitle * grids(grno).grunit * 110000
                                        End If
                                        If p2p.grid = -3 Or p2p.grid = -8 Then
                                            d3 = ttitle * grids(grno).grunit
                                        End If
                                        write_mobile_atlas()
                                    Else
                                        If trim_blank() Then
                                            d3 = ttitle * grids(grno).grunit
                                            If p2p.grid = 0 Then
                                                d3 = ttitle * grids(grno).grunit * 110000
                                            End If
                                            If p2p.grid = -3 Or p2p.grid = -8 Then
                                                d3 = ttitle * grids(grno).grunit
                                            End If
                                            write_mobile_atlas()
                                        End If
                                    End If
                                    ' The tile image is released after each tile, whether it was
                                    ' written or skipped.
                                    freeimage_unload(fidib)

                                End If
                            Next
                        Next
                        FileClose(filenn)
                    End If
                Next
            Else
                ' Folder tiles: each subfolder of a level is a row holding one file per column,
                ' and both names carry a hex number after their first character.
                Dim tiles As String() = Directory.GetDirectories(dirname)
                ProgressBar1.Minimum = 0
                ' max keeps the Maximum at 0 for an empty level, where UBound is -1.
                ProgressBar1.Maximum = max(0, UBound(tiles))
                ProgressBar1.Visible = True

                For i = 0 To UBound(tiles)
                    ProgressBar1.Value = i
                    ' Lets the progress bar repaint and keeps the window responsive during long
                    ' runs.
                    Application.DoEvents()
                    tilepath = tiles(i)
                    dirs = tilepath.Split("\"c, "/"c)
                    ' The row folder "R0000000a" gives x_long = 10. The row number feeds y0 and
                    ' the column number y_long feeds x0.
                    x_long = hex2dec(Mid(dirs(UBound(dirs)), 2))
                    For Each tfile As String In Directory.GetFiles(tilepath)
                        dirs = Split(Path.GetFileNameWithoutExtension(tfile), "\")
                        y_long = hex2dec(Mid(dirs(UBound(dirs)), 2))
                        If grids(grno).grt <= 0 Then
                            p2p.grid = grids(grno).grt
                        Else
                            p2p.grid = grno
                        End If
                        p2p.datum = indati
                        p2p.x0 = xmin + (y_long) * ncolt * ttitle
                        p2p.y0 = ymin - (x_long) * nrowt * ttitle

                        p2p.tf1 = ttitle
                        p2p.tf2 = 0
                        p2p.tf3 = 0
                        p2p.tf4 = -ttitle
                        p2p.tf1 = p2p.tf1 * grids(grno).grunit * 1.005
                        p2p.tf4 = p2p.tf4 * grids(grno).grunit * 1.005

                        p2p.x0 = p2p.x0 * grids(grno).grunit
                        p2p.y0 = p2p.y0 * grids(grno).grunit
                        If (p2p.grid = -8) Or (p2p.grid = -3) Then
                            p2p.x0 = p2p.x0 / 6378137
                            p2p.y0 = p2p.y0 / 6378137
                            p2p.tf1 = p2p.tf1 / 6378137
                            p2p.tf2 = p2p.tf2 / 6378137
                            p2p.tf3 = p2p.tf3 / 6378137
                            p2p.tf4 = p2p.tf4 / 6378137
                        End If
                        xy2ll(0, 0, tlat, tlon, p2p)
                        ' Running mean of tile corners: with vn = 2, vlat = 10 and tlat = 13, the
                        ' result is (20 + 13) / 3 = 11.
                        vlat = vlat * vn + tlat
                        vlon = vlon * vn + tlon
                        vn = vn + 1
                        vlat = vlat / vn
                        vlon = vlon / vn
                        getidata(tfile, iwide, ihigh)

                        If prefesritrans = True Then
                            d3 = ttitle * grids(grno).grunit
                            If p2p.grid = 0 Then
                                d3 = ttitle * grids(grno).grunit * 110000
                            End If
                            If p2p.grid = -3 Or p2p.grid = -8 Then
                                d3 = ttitle * grids(grno).grunit
                            End If
                            write_mobile_atlas()
                        Else

                            If trim_blank() Then
                                d3 = ttitle * grids(grno).grunit
                                If p2p.grid = 0 Then
                                    d3 = ttitle * grids(grno).grunit * 110000
                                End If
                                If p2p.grid = -3 Or p2p.grid = -8 Then
                                    d3 = ttitle * grids(grno).grunit
                                End If
                                write_mobile_atlas()
                            End If
                        End If
                        freeimage_unload(fidib)
                    Next
                Next
                ProgressBar1.Visible = False
                lzm = lzm + 1
            End If
        Next
        ' doing_esri stays True only while tiles are being written. Every exit before the tile
        ' loop returns before it is set.
        doing_esri = False
        disptt("Done ESRI Cache to Mobile Atlas")
        Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Finds the first and last columns and rows holding a pixel with alpha 255. It returns False
    ''' when there is none. Otherwise it crops fidib to those bounds, shifts p2p's origin and sets
    ''' iwide and ihigh.
    ''' </summary>
    Private Function trim_blank() As Boolean
        Dim ileft = -1
        Dim itop = -1
        Dim i As Integer
        Dim k As Integer
        Dim iright = -1
        Dim ibottom = -1
        Dim col As FreeImageAPI.RGBQUAD

        For i = 0 To 255
            For k = 0 To 255
                pixel_colour(fidib, i, k, col)
                If col.rgbReserved = 255 Then
                    ileft = i
                    ' Setting i past its bound together with Exit For leaves both loops. The outer
                    ' Next then finds i beyond 255.
                    i = 256
                    Exit For
                End If
            Next
        Next
        If ileft = -1 Then Return False
        For i = 0 To 255
            For k = 0 To 255
                ' The row read is 255 - i, so itop counts from the opposite end to pixel_colour's
                ' row argument.
                pixel_colour(fidib, k, 255 - i, col)
                If col.rgbReserved = 255 Then
                    itop = i
                    i = 256
                    Exit For
                End If
            Next
        Next
        For i = 255 To 0 Step -1
            For k = 0 To 255
                pixel_colour(fidib, i, k, col)
                If col.rgbReserved = 255 Then
                    iright = i
                    i = -1
                    Exit For
                End If
            Next
        Next
        For i = 255 To 0 Step -1
            For k = 0 To 255
                pixel_colour(fidib, k, 255 - i, col)
                If col.rgbReserved = 255 Then
                    ibottom = i
                    i = -1
                    Exit For
                End If
            Next
        Next
        ' A tile already opaque on all four edges needs no crop.
        If ileft = 0 And iright = 255 And itop = 0 And ibottom = 255 Then Return True
        Dim fidibt As FreeImageAPI.FIBITMAP
        fidibt = FreeImageAPI.FreeImage.Copy(fidib, ileft, itop, iright + 1, ibottom + 1)
        If fidibt.IsNull Then
            lmsgbox("unable to trim ESRI tile ")
        End If
        freeimage_unload(fidib)
        pixdib.SetNull()
        fidib = fidibt
        ' The origin moves by the cropped margin: ileft = 10 with tf1 = 2.01 adds 20.1 to x0, and
        ' itop * tf4 moves y0 down.
        p2p.x0 = p2p.x0 + ileft * p2p.tf1
        p2p.y0 = p2p.y0 + itop * p2p.tf4
        ' For example, ileft 10 and iright 199 give iwide = 190.
        iwide = iright - ileft + 1
        ihigh = ibottom - itop + 1
        Return True
    End Function
    ''' <summary>
    ''' Returns True when no gdal_translate path is set, after copying the help link to the
    ''' clipboard and showing it. The message adds a wizard-mode hint when expert is False.
    ''' </summary>
    Private Function no_gdal() As Boolean
        Dim gdal As String = "http://www.maphelp.example/mapping/help/gdal.html"
        Dim msg1 As String
        If expert = True Then
            msg1 = " "
        Else
            msg1 = " exit wizard mode and "
        End If
        If prefgdal = "" Then
            Clipboard.Clear()
            Clipboard.SetText(gdal)
            lmsgbox("gdal_translate.exe is needed to process these files" & vbCrLf &
            msg1 & "go to " & gdal & " for details" & vbCrLf & ".... the URL is now on the clipboard")
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns True when no converter path is set and prompts the user to locate the executable. It
    ''' still returns True on that call even if a path is chosen, so only later calls see False.
    ''' </summary>
    Friend Function no_7ways() As Boolean
        Dim sevenways As String = "http://navikey.ru/files/7w/7WaysConvC.zip"
        If pref7wr = "" Then
            Clipboard.Clear()
            Clipboard.SetText(sevenways)
            lmsgbox("7WaysConvC.exe is needed to process these files" & vbCrLf & sevenways & vbCrLf & "Download and unzip the file; copy 7WaysConvC.exe to your hard disk" & vbCrLf & "Then click OK and open it" & vbCrLf & ".... the URL is now on the clipboard")
            pref7wr = getfile("Locate Navikey 7 Ways Convertor", "7WaysConvC.exe", "Exe files (*.exe)|*.exe", prog_dir)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Passes an empty string to orux2mobat.
    ''' </summary>
    Private Sub ConvertORUXDBToMobileAtlasToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ConvertORUXDBToMobileAtlasToolStripMenuItem.Click
        orux2mobat("")
    End Sub

End Class
