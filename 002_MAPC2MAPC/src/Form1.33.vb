' Turns the loaded, georeferenced map into tiled output and works out tile ranges for output at
' several zoom levels. build_levels converts a latitude/longitude box into Mercator tile ranges
' and a transform for each zoom. tile_selection then walks those levels, carrying per-tile
' bitmasks in dotiles from each level down to its four children, and hands each level to the Form9
' dialog through shared fields. write_opendata_atlas warps the map into cells of a fixed size in
' degrees, patches marked pixels through mergemm, and writes PNG, world and bounds files.
' putTtiles cuts the image into fixed-size PNG tiles with a .map and a .set list. Much of the
' state passes through form fields such as p2pw, widew, highw, iwide, ihigh, mobat and batchmode.
Option Compare Text
Imports Microsoft.VisualBasic
Imports System.IO
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports FreeImageAPI
Imports System.Runtime.InteropServices

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes a 12-byte record of three 32-bit values (0, then gjoffi - 1, then 0), each passed
    ''' through bigend, at the position held in gjoffr, which the Seek treats as one-based. gjoffr
    ''' ends 12 bytes further on, so the next record follows directly. u32 is a shared field and is
    ''' overwritten here.
    ''' </summary>
    Private Sub gemf_no_tile()
        u32 = 0
        gemfBW.Seek(gjoffr - 1, SeekOrigin.Begin)
        gemfBW.Write(bigend(u32))
        gjoffr += 4
        u32 = gjoffi - 1
        gemfBW.Write(bigend(u32))
        gjoffr += 4
        u32 = 0
        gemfBW.Write(bigend(u32))
        gjoffr += 4
    End Sub

    ''' <summary>
    ''' For each zoom z from minz to maxz, sets atilex/atiley to the tile holding the north-west
    ''' corner (maxlat, minlon) and btilex/btiley to the tile holding the south-east corner (minlat,
    ''' maxlon). It also sets mb(z) to a WGS 84 transform in radians for 256-pixel tiles. The arrays
    ''' must reach index maxz. Intermediate values pass through the shared fields w1 to w4 and d1.
    ''' </summary>
    Private Sub build_levels(ByVal minz As Integer, ByVal maxz As Integer, ByVal maxlat As Double, ByVal minlat As Double, ByVal maxlon As Double, ByVal minlon As Double,
                 ByRef atilex() As Integer, ByRef atiley() As Integer, ByRef btilex() As Integer, ByRef btiley() As Integer, ByRef mb() As geofunctions.world)
        Dim angle1 As Double
        Dim angle2 As Double
        Dim z As Integer
        For z = minz To maxz ' build the atilay and btilexy grid
            angle1 = lat2sph(maxlat)
            angle2 = minlon * kdeg2rad
            mb(z).grid = -8
            finddatum("WGS 84", mb(z).datum)
            If batchmode = "" Then ldisptt("zoom " & z)
            ' With n = 2^z tiles across, tile x = n * (pi + lon) / (2 * pi) and tile y = n * (pi -
            ' mercator y) / (2 * pi). For example, z = 2 and lon = 0 give d1 = 4 * pi / (2 * pi) =
            ' 2.
            w1 = 2 ^ z
            w2 = kpi - angle1
            w3 = kpi + angle2
            w4 = w1 * w2 / (2 * kpi)
            d1 = w1 * w3 / (2 * kpi)
            If batchmode = "" Then ldisptt(w4 & " nte " & d1)
            If batchmode = "" Then ldisptt(w4 * 256 & " ntte " & d1 * 256)
            ' The +0.01 nudge makes a corner lying just below a tile boundary count as the next
            ' tile: d1 = 2.995 gives 3 rather than 2.
            atilex(z) = Int(d1 + 0.01)
            atiley(z) = Int(w4 + 0.01)
            If batchmode = "" Then ldisptt(atilex(z) & " atilexy " & atiley(z))
            ' The origin is the west and north edge of the corner tile in radians, inverting the
            ' formula above: atilex = 2 at z = 2 gives x0 = 2 / (4 / (2 * pi)) - pi = 0.
            mb(z).x0 = atilex(z) / (w1 / (2 * kpi)) - kpi
            mb(z).y0 = kpi - atiley(z) / (w1 / (2 * kpi))
            ' With mobat 13 the origin is the exact corner position instead of the tile edge.
            If mobat = 13 Then
                mb(z).x0 = d1 / (w1 / (2 * kpi)) - kpi
                mb(z).y0 = angle1
            End If
            If batchmode = "" Then ldisptt(mb(z).x0 & " mb " & mb(z).y0)
            ' Radians per pixel at this zoom are the full 2 * pi spread over n * 256 pixels. tf4
            ' is the negative of this because pixel rows increase southwards.
            mb(z).tf1 = 2 * kpi / (w1 * 256)
            If batchmode = "" Then ldisptt(mb(z).tf1 & " tf1")
            mb(z).tf2 = 0
            mb(z).tf3 = 0
            mb(z).tf4 = -mb(z).tf1 ' latitude..
            ' Mercator y of minlat, ln((1 + sin) / (1 - sin)) / 2, is computed inline here, while
            ' the north edge went through lat2sph.
            angle2 = (Math.Log((1 + Math.Sin(minlat * kdeg2rad)) / (1 - Math.Sin(minlat * kdeg2rad)))) / 2
            angle1 = maxlon * kdeg2rad
            If batchmode = "" Then ldisptt(angle2 & " yx " & angle1)
            w1 = 2 ^ z
            w2 = kpi - angle2
            w3 = kpi + angle1
            w4 = w1 * w2 / (2 * kpi)
            d1 = w1 * w3 / (2 * kpi)
            If batchmode = "" Then ldisptt(w4 & " nte " & d1)
            If batchmode = "" Then ldisptt((w4 * 256) & " ntte " & (d1 * 256))
            ' The -0.01 nudge keeps a south-east corner lying exactly on a boundary from adding an
            ' extra tile: d1 = 3.0 gives Int(2.99) = 2.
            btilex(z) = Int(d1 - 0.01)
            btiley(z) = Int(w4 - 0.01)
            ' With mobat 130 the ranges become relative, so each level starts at tile 0,0 and
            ' btile holds the last offset.
            If mobat = 130 Then
                btilex(z) -= atilex(z)
                btiley(z) -= atiley(z)
                atilex(z) = 0
                atiley(z) = 0
            End If
            If batchmode = "" Then ldisptt(btilex(z) & " btilexy " & btiley(z))
        Next z
    End Sub

    ''' <summary>
    ''' Steps through the zoom levels and shows Form9 once per level, with that level's size and
    ''' transform in shared fields. It stops at the first level where form9OK comes back False.
    ''' dotiles holds one bitmask per tile, numbered from 1 column by column, with bit 2^z standing
    ''' for level z. Before a level's dialog, each tile of the level above whose bit is clear flips
    ''' the bit of its four children. gridset has 32 entries, so maxz can be at most 31.
    ''' </summary>
    Private Sub tile_selection(ByVal minz As Integer, ByVal maxz As Integer, ByRef atilex() As Integer, ByRef atiley() As Integer, ByRef btilex() As Integer, ByRef btiley() As Integer, ByVal mb() As geofunctions.world)
        Dim gridset(31) As Integer
        Dim z As Integer
        Dim width As Integer
        Dim height As Integer
        Dim savewide As Integer
        Dim savehigh As Integer
        Dim possiblemax As Integer
        For z = minz To maxz
            gridset(z) = 2 ^ z
            If z > minz Then
                ' possiblemax was set at the end of the previous pass to the tile count of the
                ' level above.
                Dim searchlimit As Integer = possiblemax
                For tilenum As Integer = 1 To searchlimit
                    If (dotiles(tilenum) And gridset(z - 1)) <> gridset(z - 1) Then
                        Dim doteleft As Integer
                        Dim dotdown As Integer
                        Dim dotx As Integer
                        Dim doty As Integer
                        Dim possibles As Integer
                        possibles = 0
                        ' Tiles are numbered column by column. With 3 rows, tilenum 5 is column
                        ' offset Int(4 / 3) = 1 and row offset 4 Mod 3 = 1. Doubling the absolute
                        ' column and row gives the north-west child at the next zoom.
                        doteleft = atilex(z - 1) + Int((tilenum - 1) / (btiley(z - 1) - atiley(z - 1) + 1))
                        dotdown = atiley(z - 1) + (tilenum - 1) Mod (btiley(z - 1) - atiley(z - 1) + 1)
                        doteleft = doteleft * 2
                        dotdown = dotdown * 2
                        ' possibles retraces the same column-major numbering at this level, so
                        ' dotiles(possibles) is the entry for tile (dotx, doty), and Xor flips
                        ' this level's bit for the four matching children.
                        For dotx = atilex(z) To btilex(z)
                            For doty = atiley(z) To btiley(z)
                                possibles += 1
                                If (dotx = doteleft Or dotx = doteleft + 1) And (doty = dotdown Or doty = dotdown + 1) Then
                                    dotiles(possibles) = dotiles(possibles) Xor gridset(z)
                                End If
                            Next doty
                        Next dotx
                    End If
                Next tilenum
            End If
            width = (btilex(z) - atilex(z) + 1) * 256
            height = (btiley(z) - atiley(z) + 1) * 256
            ' Form9 takes its input from shared fields: the level transform, the pixel size (tile
            ' count times 256) and the 256 by 256 tile size. iwide and ihigh are replaced only for
            ' the duration of the dialog and restored after it.
            p2pw = mb(z) : widew = width : highw = height
            p2p9 = p2pw
            form9OK = False
            iihigh = ihigh : savewide = iwide
            iwide = width
            savehigh = ihigh
            ihigh = height
            gth = 256
            gtw = 256
            form9mode = 2
            ' zzor passes the current level's bit to the dialog.
            zzor = gridset(z)
            ' When form9nomore is set, the dialog is skipped and the level counts as accepted.
            If Not form9nomore Then
                Form9.ShowDialog()
            Else
                form9OK = True
            End If
            iwide = savewide
            ihigh = savehigh
            If Not form9OK Then Exit For
            ' This count is kept for the next level's scan of parent tiles.
            possiblemax = (btilex(z) - atilex(z) + 1) * (btiley(z) - atiley(z) + 1)
            ldisptt("donet " & possiblemax)
        Next z
    End Sub

    ''' <summary>
    ''' Cuts the loaded map into cells of a fixed size in degrees, warping one column of cells at a
    ''' time into a linear latitude/longitude image. Each cell is saved as a 64-colour PNG under
    ''' gridstem\column\row, together with a .tfw world file and a .txt of its edge coordinates.
    ''' </summary>
    Sub write_opendata_atlas()
        Dim addd As Integer
        Dim btiley As Integer
        Dim btilex As Integer
        Dim atiley As Integer
        Dim atilex As Integer
        Dim z As Integer
        Dim mapy As Integer
        Dim addy As Integer
        Dim firstx As Integer
        Dim lastx As Integer
        Dim stripcount As Integer
        Dim gridstem As String
        Dim gridstarty As Integer
        Dim gridstartx As Integer
        Dim gridbit As FIBITMAP
        Dim gridbits(2) As RGBQUAD
        Dim gdib As FIBITMAP
        Dim stempath As String
        Dim gridbyte(5000) As Byte
        Dim fwpath As String
        Dim ff As Integer
        Dim csgap As Short
        Dim mdib As FIBITMAP
        Dim wide As Integer
        Dim high As Integer
        Dim gridinset As Double
        Dim trimb As Integer
        Dim tilewidth As Integer
        Dim tileheight As Integer
        Dim minlat As Double
        Dim maxlat As Double
        Dim minlon As Double
        Dim maxlon As Double
        Dim cornerlat As Double
        Dim cornerlon As Double
        Dim ylat As Double
        Dim xlon As Double
        Dim ft As RGBQUAD
        If fidib.IsNull Then
            MsgBox("No map loaded")
            Return
        End If
        ' The box is the minimum and maximum over all four image corners, because the top-left
        ' corner need not be the extreme in every direction.
        xy2ll(0, 0, maxlat, minlon, p2p)
        minlat = maxlat : maxlon = minlon
        xy2ll(iwide - 1, ihigh - 1, cornerlat, cornerlon, p2p)
        minlat = min(cornerlat, minlat) : maxlat = max(cornerlat, maxlat)
        minlon = min(cornerlon, minlon) : maxlon = max(cornerlon, maxlon)
        xy2ll(0, ihigh - 1, cornerlat, cornerlon, p2p)
        minlat = min(cornerlat, minlat) : maxlat = max(cornerlat, maxlat)
        minlon = min(cornerlon, minlon) : maxlon = max(cornerlon, maxlon)
        xy2ll(iwide - 1, 0, cornerlat, cornerlon, p2p)
        minlat = min(cornerlat, minlat) : maxlat = max(cornerlat, maxlat)
        minlon = min(cornerlon, minlon) : maxlon = max(cornerlon, maxlon)
        ma = p2p
        mb.grid = 0
        finddatum("WGS 84", mb.datum)
        ' tileheight sets the pixel count across each cell and tilewidth the pixel count down it,
        ' as used in wide, high and the Copy below.
        tilewidth = 4500
        tileheight = 2800
        minz = 15
        maxz = 15
        gridinset = 0.1
        ' batchmode is set to -op just above, so this block always runs, and zoom and cell size
        ' depend only on the length of fname. A length of 2 gives zoom 12, 4 gives zoom 15, and 6
        ' gives zoom 16 with 0.04-degree cells. Any other length keeps zoom 15 and 0.1 degrees.
        batchmode = "-op"
        If batchmode = "-op" Then
            mobat = 3
            gridstem = "M:\OpenTiles\"
            mobts = 0
            If Len(fname) = 4 Then
                minz = 15 : maxz = 15 : gridinset = 0.1
            End If
            If Len(fname) = 2 Then
                minz = 12 : maxz = 12
            End If
            If Len(fname) = 6 Then
                minz = 16 : gridinset = 0.04 : maxz = 16
            End If
        End If

        ' z appears only in status text; the grid and transform depend on gridinset alone.
        For z = minz To maxz
            disptt("Atlas at Zoom level : " & z)
            ldisptt(maxlat & " m " & minlon)
            ylat = maxlat : xlon = minlon
            ldisptt(ylat & " yx " & xlon)
            ' Cell indices count gridinset steps east from 180 W and south from 90 N. minlon =
            ' -1.25 with 0.1-degree cells gives Int(178.75 / 0.1) = 1787, and then x0 = 1787 * 0.1
            ' - 180 = -1.3, the west edge of that cell.
            atilex = Int((180 + minlon) / gridinset)
            atiley = Int((90 - maxlat) / gridinset)
            ldisptt(atilex & " atilexy " & atiley)
            mb.x0 = (atilex) * gridinset - 180
            mb.y0 = 90 - (atiley) * gridinset
            ldisptt(mb.x0 & " mb " & mb.y0)
            ' Degrees per pixel are one cell width spread over tileheight pixels across, and over
            ' tilewidth pixels down, negative because rows run south.
            mb.tf1 = gridinset / tileheight
            ldisptt(mb.tf1 & " tf1")
            mb.tf2 = 0
            mb.tf3 = 0
            mb.tf4 = -gridinset / tilewidth
            ldisptt(mb.tf4 & " tf4")
            ylat = minlat : xlon = maxlon
            ldisptt(ylat & " yx " & xlon)
            btilex = Int((180 + maxlon) / gridinset)
            btiley = Int((90 - minlat) / gridinset)
            ldisptt(btilex & " btilexy " & btiley)
            firstx = atilex
            lastx = btilex
            ' With addy = 1 each strip is a single column of cells, and btilex is then forced
            ' equal to atilex. Each warp therefore yields an image tileheight pixels wide and rows
            ' * tilewidth pixels high.
            stripcount = btilex - atilex + 1
            addy = 1
            For mapy = 1 To stripcount
                ' This is the strip's pixel offset from the west edge, and multiplying it by tf1
                ' moves the warp origin one cell width per strip. For example, strip 3 shifts x0
                ' by 5600 * (0.1 / 2800) = 0.2 degrees.
                addd = tileheight * (mapy - 1) * addy
                atilex = (mapy - 1) * addy + firstx
                btilex = min((mapy * addy) + firstx, lastx)
                btilex = atilex
                ldisptt(atilex & " aztilexy " & atiley)
                ldisptt(btilex & " bzilexy " & btiley)
                wide = (btilex - atilex + 1) * tileheight
                high = (btiley - atiley + 1) * tilewidth
                disptt("New image is " & wide & " wide by " & high & " high")
                disptt("New image is " & btilex - atilex + 1 & " tiles wide by " & btiley - atiley + 1 & " high")
                disptt("Tile coordinates of top left + " & atilex & " xy " & atiley)
                ' The preferred transparent colour, with its reserved byte cleared, becomes the
                ' single reserved palette entry for quantisation.
                ft = preftransrgb
                ft.rgbReserved = 0
                gridbits(0) = ft

                p2pw = mb
                widew = wide
                highw = high
                ldisptt("Warping")
                p2pw.x0 = mb.x0 + addd * mb.tf1
                disptt("p2pw.x0=" & p2pw.x0)
                ' warp_piece reads the target transform and size from p2pw, widew and highw and
                ' from these box fields, so all of them must be set before the call.
                minlata = minlat
                maxlata = maxlat
                minlona = minlon
                maxlona = maxlon
                mdib = warp_piece(0, wide, 0, high, 2, 24, preftransrgb, False)


                stempath = gridstem
                If IO.Directory.Exists(stempath) = False Then
                    IO.Directory.CreateDirectory(stempath)
                End If
                For gridstartx = atilex To btilex
                    stempath = gridstem & "\" & gridstartx
                    If IO.Directory.Exists(stempath) = False Then
                        IO.Directory.CreateDirectory(stempath)
                    End If
                    For gridstarty = atiley To btiley

                        ' Copy takes left, top, right and bottom, and within a one-column strip
                        ' the x offset is always 0.
                        gdib = FreeImage.Copy(mdib, (gridstartx - atilex) * tileheight, (gridstarty - atiley) * tilewidth, (gridstartx - atilex) * tileheight + tileheight, (gridstarty - atiley) * tilewidth + tilewidth)
                        If gdib.IsNull Then
                            lmsgbox("Unable to tile map")
                            ' A failed copy abandons the remaining strips of this zoom pass.
                            GoTo Exitl
                        End If
                        ' This path is the PNG the cell is about to be saved to, so marked pixels
                        ' are filled from the copy an earlier run wrote there before it is
                        ' overwritten.
                        mergemm(gdib, stempath & "\" & gridstarty & ".png")
                        ' Reduces the cell to 64 colours with gridbits(0) reserved, and a failure
                        ' ends the whole program.
                        gridbit = FreeImage.ColorQuantizeEx(gdib, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 1, gridbits)
                        If gridbit.IsNull Then
                            lmsgbox("unable to quantise opendata " & FreeImage.GetColorsUsed(gdib))
                            End
                        End If
                        freeimage_unload(gdib)
                        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, gridbit, stempath & "\" & gridstarty & ".png", FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                        freeimage_unload(gridbit)
                        ' Writes a six-line world file: the x pixel size, two zero rotation terms,
                        ' the negative y pixel size, then the cell's north-west corner in degrees.
                        fwpath = stempath & "\" & gridstarty & ".tfw"
                        ff = FreeFile()
                        FileOpen(ff, fwpath, OpenMode.Output)
                        PrintLine(ff, lformat(mb.tf1, "###0.0000000000"))
                        PrintLine(ff, lformat(mb.tf2, "###0.0000000000"))
                        PrintLine(ff, lformat(mb.tf3, "###0.0000000000"))
                        PrintLine(ff, lformat(mb.tf4, "###0.0000000000"))
                        PrintLine(ff, lformat(gridstartx * gridinset - 180, "###0.0000000"))
                        PrintLine(ff, lformat(90 - gridstarty * gridinset, "###0.0000000"))
                        FileClose(ff)
                        ' X1/Y1 is the south-west corner and X2/Y2 the north-east corner. For
                        ' column 1787 and row 384 with 0.1-degree cells, these are -1.3, 51.5 and
                        ' -1.2, 51.6.
                        fwpath = stempath & "\" & gridstarty & ".txt"
                        ff = FreeFile()
                        FileOpen(ff, fwpath, OpenMode.Output)
                        PrintLine(ff, "X1=" & lformat(gridstartx * gridinset - 180, "###0.0000000"))
                        PrintLine(ff, "Y1=" & lformat(90 - (gridstarty + 1) * gridinset, "###0.0000000"))
                        PrintLine(ff, "X2=" & lformat((gridstartx + 1) * gridinset - 180, "###0.0000000"))
                        PrintLine(ff, "Y2=" & lformat(90 - gridstarty * gridinset, "###0.0000000"))
                        FileClose(ff)
                    Next gridstarty
                Next gridstartx
                csgap = trimb
                freeimage_unload(mdib)
            Next mapy
Exitl:
            ' Exitl is also the target of the failed-copy jump, which bypasses the unload inside
            ' the strip loop.
            If Not mdib.IsNull Then freeimage_unload(mdib)
        Next z
        disptt("Done Opendata Atlas")
        state = 2
    End Sub

    ''' <summary>
    ''' Replaces pixels of mdib that match the ee colour or pure green (0, 255, 0) with the pixel at
    ''' the same position in a source image. The source comes from the database module that mobat
    ''' selects or, failing that, from the file at mpath. FIBITMAP is a handle, so the changes land
    ''' in the caller's bitmap. If no pixel matches, or no source image can be had, mdib is left
    ''' unchanged.
    ''' </summary>
    Private Sub mergemm(ByVal mdib As FIBITMAP, ByVal mpath As String)
        Dim newMAP As FIBITMAP
        Dim x As Integer
        Dim y As Integer
        Dim ft As RGBQUAD
        Dim removegrid As Boolean
        removegrid = False
        Dim width = FreeImage.GetWidth(mdib)
        Dim height = FreeImage.GetHeight(mdib)
        ' This first pass only decides whether any pixel is marked, so that a source image is
        ' loaded only when needed.
        For x = 0 To width - 1
            For y = 0 To height - 1
                FreeImage.GetPixelColor(mdib, x, y, ft)
                If (ft.rgbRed = ee.rgbRed And ft.rgbBlue = ee.rgbBlue And ft.rgbGreen = ee.rgbGreen) Or (ft.rgbRed = 0 And ft.rgbBlue = 0 And ft.rgbGreen = 255) Then
                    removegrid = True
                End If
            Next y
        Next x
        If removegrid Then
            If mobat = sqlrmaps Then
                newMAP = sqlmodule.sqlgetdib()
                If newMAP.IsNull Then Exit Sub
            ElseIf mobat = sqlbmaps Then
                newMAP = sqbmodule.sqbgetdib()
                If newMAP.IsNull Then Exit Sub
            ElseIf mobat = sqlmbtiles Then
                newMAP = sqtmodule.sqtgetdib
                If newMAP.IsNull Then Exit Sub
            ElseIf mobat = sqlnavitiles Then
                newMAP = sqnmodule.sqngetdib
                If newMAP.IsNull Then Exit Sub
            ElseIf mobat = sqlosmand Then
                newMAP = sqomodule.sqogetdib
                If newMAP.IsNull Then Exit Sub
            Else
                If Not IO.File.Exists(mpath) Then Exit Sub
                newMAP = FreeImage.Load(FreeImage.GetFileType(mpath, 0), mpath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                If newMAP.IsNull Then disptt("invalid file " & mpath) : Exit Sub
            End If
            ' A palette image is converted to 24 bits so that reading its pixels gives RGB values,
            ' and the original is released and replaced by the copy.
            If FreeImage.GetColorsUsed(newMAP) Then
                Dim idib = FreeImage.ConvertTo24Bits(newMAP)
                freeimage_unload(newMAP)
                newMAP = idib
            End If
            For x = 0 To width - 1
                For y = 0 To height - 1
                    FreeImage.GetPixelColor(mdib, x, y, ft)
                    If (ft.rgbRed = ee.rgbRed And ft.rgbBlue = ee.rgbBlue And ft.rgbGreen = ee.rgbGreen) Or (ft.rgbRed = 0 And ft.rgbBlue = 0 And ft.rgbGreen = 255) Then
                        ' GetPixelColor fails outside the bounds of a smaller source image, and
                        ' those marked pixels then stay as they are.
                        If FreeImage.GetPixelColor(newMAP, x, y, ft) Then FreeImage.SetPixelColor(mdib, x, y, ft)
                    End If
                Next y
            Next x
            freeimage_unload(newMAP)
        End If
    End Sub

    ''' <summary>
    ''' Splits the loaded image into preftw by prefth PNG tiles under fname_tiles\set. It writes a
    ''' .map file through putmap or putmapOS, and a .set file naming each tile column by column. If
    ''' no output name is known yet, the user chooses one, and that sets fname and fstem for later
    ''' calls.
    ''' </summary>
    Private Sub putTtiles() ' continued tile write
        Dim tilex As Integer
        Dim tiley As Integer
        Dim tilexpos As Integer
        Dim tileypos As Integer
        Dim pz As Integer
        Dim pq As Integer
        Dim gentile As FIBITMAP
        Dim tilepath As String
        Dim resok As Boolean
        Dim stempath As String
        Dim setpath As String
        Dim path As String
        Dim ff As Integer
        If fidib.IsNull Then
            MsgBox("No map loaded")
            Return
        End If
        If fstem = "" Or fname = "" Then
            path = putfile("Save mobile atlas", "*.map",
                                     "MAP files (*.map)|*.map")
            If path = "" Then Exit Sub
            fname = System.IO.Path.GetFileNameWithoutExtension(path)
            fstem = System.IO.Path.GetDirectoryName(path)
        End If

        ' The counts round up so the whole image is covered. iwide = 1000 with preftw = 256 gives
        ' Int(1255 / 256) = 4 columns, the last one 232 pixels wide.
        tilex = Int((iwide + preftw - 1) / preftw) ' number of padded tiles
        tiley = Int((ihigh + prefth - 1) / prefth)
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = tilex
        ProgressBar1.Value = 0
        disptt("Tiles " & tilex & " by " & tiley)
        stempath = fstem & "\" & fname & "_tiles"
        If IO.Directory.Exists(stempath) = False Then
            IO.Directory.CreateDirectory(stempath)
        End If
        ' When ingb accepts the first corner's position, the user may choose the OS form of the
        ' .map file.
        If ingb(lat(1), lon(1)) Then
            If MsgBox("Write OS format .map file?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                putmapOS(stempath)
            Else : putmap(stempath)
            End If
        Else
            putmap(stempath)
        End If

        setpath = fstem & "\" & fname & "_tiles\set"
        If IO.Directory.Exists(setpath) = False Then
            IO.Directory.CreateDirectory(setpath)
        End If
        tilepath = (stempath & "\" & fname & ".set")
        disptt("Writing tiles to " & setpath)
        ff = FreeFile()
        FileOpen(ff, tilepath, OpenMode.Output)
        For pz = 0 To tilex - 1
            ' Progress advances once per column, and DoEvents lets the window repaint during the
            ' long loop.
            ProgressBar1.Value = pz
            Application.DoEvents()
            For pq = 0 To tiley - 1
                tilexpos = pz * preftw
                tileypos = pq * prefth
                ' Right and bottom are clamped to the image size, so tiles in the last row and
                ' column cover only what remains.
                gentile = VMImage.Image_copy(fidib, tilexpos, tileypos, min(tilexpos + preftw, iwide), min(tileypos + prefth, ihigh))
                If gentile.IsNull Then
                    lmsgbox("Unable to tile Trekbuddy map")
                    FileClose(ff)
                    ProgressBar1.Visible = False
                    Exit Sub
                End If
                tilepath = setpath & "\" & fname & "_" & tilexpos & "_" & tileypos & ".png"
                resok = FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, gentile, tilepath, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                PrintLine(ff, fname & "_" & tilexpos & "_" & tileypos & ".png")
                If Not resok Then
                    lmsgbox("unable to save " & tilepath)
                    freeimage_unload(gentile)
                    FileClose(ff)
                    ProgressBar1.Visible = False
                    Exit Sub
                End If
                freeimage_unload(gentile)
            Next pq
        Next pz

        ProgressBar1.Visible = False
        disptt("Tiles and .map file written")
        state = 2
        FileClose(ff)
        cpath = fstem & "\" & fname & "_tiles\" & "  folder"
    End Sub


End Class
