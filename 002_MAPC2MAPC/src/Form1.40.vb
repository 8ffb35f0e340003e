' Writes the current map image as one or more JNX raster files. It first decides whether tiles can
' be cut straight from the bitmap or must be resampled through the rubber-sheet warp. File names
' and metadata come from dialogs or preferences. It then writes a header, a level table, a
' level-info block, per-level tile tables and JPEG tile data, patching table offsets once they are
' known. One level is written, or two when a thumbnail is wanted, and a checksum of tile corners,
' gathered in a side .crc file, goes into the header. Option Compare Text makes the string tests
' below case-insensitive.
Option Compare Text

#Region "Imports"

Imports System
Imports System.IO
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports BitMiracle.LibTiff.Classic
Imports FreeImageAPI

Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Threading.Thread

#End Region

Partial Friend Class Form1
	Inherits System.Windows.Forms.Form

#Region "    Maverick jnx creation code. from.vbs to .net Jan 2012"
    ' converted from vbasic for MAPC2MAPC Feb. 2012
    ' mod Mar 2013 to implement rubber sheet methods
    ' Mod Sep 2013 add crop frame selection
    Private Sub putjnx()

        Dim fs As String, i As Integer, jfn As Integer, j, k As Integer
        Dim scale As Double, m1 As Double, sc_y As Double, m2 As Double
        Dim westw As Double, norw As Double, soutw As Double, eastw As Double
        Dim xw As Single, yw As Single, saveX As Integer, saveY As Integer
        Dim saveY0 As Integer
        Dim cfn As Integer
        Dim cf As Integer = 1

        ' garmin(i) keeps the file position of level i's tile-table offset field, so that field
        ' can be patched once the table's real location is known.
        Dim garmin(10) As Long, gpos As Long, lastpos As Long, pos As Long, tlon As Double
        Dim a As Integer, b As Integer, c As Integer, jnxptr As Integer
        Dim tlat, tlon2, tlat2 As Double, cs As String, Trash As String, gput As String
        Dim u, v As Integer, bg As Byte, PixNum, gptr As Integer
        Dim py(2), npix(2) As Integer
        Dim mem As FIMEMORY, sizebits As Integer, d0, d1 As Double, hx, ix, jsize As Integer

        Dim fnamee As String
        Dim crcfile As String
        Dim newfi, fitile, saveMap As FIBITMAP

        ' gww(1) holds the thumbnail's mapping parameters and gww(2) the main map's; index 0 is
        ' not used.
        Dim gww As world() = New world(2) {}

        Dim i0, j0, jlast As Integer

        ' With no map name or folder yet, the save dialog supplies both, and cancelling abandons
        ' the export.
        If fstem = "" Or fname = "" Then
            Trash = putfile("Save JNX file", "*.jnx", "JNX files (*.jnx)|*.jnx")
            If Trash = "" Then
                Exit Sub
            End If
            fname = System.IO.Path.GetFileNameWithoutExtension(Trash)
            fstem = System.IO.Path.GetDirectoryName(Trash)
        End If

        Dim rubber As Boolean = False

        If p2p.rubber = True Then rubber = True    ' rubber sheet mapping

        ldisptt("jnx FIDIBVM=" + (fidib = VMImage.FIDIBVM).ToString)

        ldisptt(p2p.grid)
        set_minmax(m1, scale, sc_y, m2) ' get limits of output map

        ' Warping is forced for any grid other than 0, -3 and -8, for a zero scale term, for a
        ' rotation or shear term above one millionth of the scale, for split output and for
        ' cropping; only the remaining north-up maps are copied directly.
        If p2p.grid <> 0 And p2p.grid <> -3 And p2p.grid <> -8 Then rubber = True
        If p2p.tf1 = 0 Or p2p.tf4 = 0 Then
            rubber = True
        Else
            If Abs(p2p.tf2 / p2p.tf4) > 0.000001 Then rubber = True
            If Abs(p2p.tf3 / p2p.tf1) > 0.000001 Then rubber = True
        End If

        If jnxh > 1 Or jnxw > 1 Then rubber = True
        If jnxcrop Then rubber = True

        ' The warp path maps from the current parameters (ma) onto a plain WGS 84 lat/long grid
        ' (mb), and warp_calc must run before any warp_piece call; the direct path reuses p2p and
        ' the image size unchanged.
        If rubber Then
            ma = p2p
            mb.grid = 0
            Dim ms As String = "WGS 84"
            finddatum(ms, mb.datum)
            warp_calc()
        Else
            p2pw = p2p
            highw = ihigh : widew = iwide
        End If

        ' k is set to 1 by any character outside A-Z, 0-9 and underscore; in batch mode the
        ' warning is skipped and export continues.
        k = 0
        For i = 1 To Len(fname)
            If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_", Mid(UCase(fname), i, 1)) = 0 Then k = 1
        Next i
        If k = 1 And batchmode = "" Then
            k = MsgBox("File name contains invalid characters - OK to proceed or cancel", MsgBoxStyle.OkCancel)
            If k = 2 Then Exit Sub

        End If

        zzor = 1


        ' Every tile flag is set here, so the dotiles test in the tile loop skips no main-map
        ' tile.
        For i = 1 To UBound(dotiles)
            dotiles(i) = 1
        Next

        ' Cropping asks for the north-west and south-east corners and converts both to WGS 84. The
        ' north-west corner becomes the output origin, and the south-east corner's pixel position
        ' becomes the output width and height.
        If jnxcrop Then ' crop map - set boundaries and map size

            caltype = 1
            j45 = jpts + 1
            ReDim form45title(1)
            form45title(0) = "North west corner"
            form45title(1) = "South east corner"
            Form5.ShowDialog()
            If Not form45OK Then Exit Sub
            x2wgs(datums(p2p.datum), lat(jpts + 1), lon(jpts + 1), 0)
            x2wgs(datums(p2p.datum), lat(jpts + 2), lon(jpts + 2), 0)

            If p2pw.grid = 0 Then
                p2pw.x0 = lon(jpts + 1)
                p2pw.y0 = lat(jpts + 1)
            ElseIf p2pw.grid = -3 Then
                p2pw.x0 = lon(jpts + 1) * kdeg2rad
                p2pw.y0 = lat2merc(lat(jpts + 1))
            End If

            ll2xy(lat(jpts + 2), lon(jpts + 2), xw, yw, p2pw)

            widew = xw
            highw = yw
            disptt("Cropped Map will be " + CStr(widew) + " pixels wide by " + CStr(highw) + " high.")

        End If

        If prefjnxout Then
            fs = putfile("JNX output file", fname + ".jnx", "JNX Files|*.jnx")
            If fs = "" Then Exit Sub
        Else
            fs = fstem + "\" + fname + ".jnx" ' same as map file
        End If

        crcfile = fs ' leave this as output stem

        ' Overwriting an existing file is confirmed only when the preference asks for it.
        If File.Exists(fs) And prefwarnor Then
            k = MsgBox("OK to overwrite " + fs, MsgBoxStyle.OkCancel)
            If k = 2 Then Exit Sub
        End If

        fnamee = fs


        ' With jnxw by jnxh pieces, each file gets a _u_v suffix and covers an equal share of the
        ' set_minmax limits, interpolated linearly; with jnxw = 2, u = 1 covers the first half of
        ' the longitude span from sc_y to m2.
        For u = 1 To jnxw
            For v = 1 To jnxh
                If jnxw > 1 Or jnxh > 1 Then
                    fs = Replace(fnamee, ".jnx", "_" + CStr(u) + "_" + CStr(v) + ".jnx")

                    lon(jpts + 1) = (u - 1) * (m2 - sc_y) / jnxw + sc_y
                    lon(jpts + 2) = (u) * (m2 - sc_y) / jnxw + sc_y
                    lat(jpts + 1) = (v - 1) * (m1 - scale) / jnxh + scale
                    lat(jpts + 2) = (v) * (m1 - scale) / jnxh + scale
                    ldisptt(lat(jpts + 1) & " j1 " & lon(jpts + 1))
                    ldisptt(lat(jpts + 2) & " j2 " & lon(jpts + 2))

                    If p2pw.grid = 0 Then
                        p2pw.x0 = lon(jpts + 1)
                        p2pw.y0 = lat(jpts + 1)
                    ElseIf p2pw.grid = -3 Then
                        p2pw.x0 = lon(jpts + 1) * kdeg2rad
                        p2pw.y0 = lat2merc(lat(jpts + 1))
                    End If

                    ' Pixel size is measured on the first piece only; later pieces span the same
                    ' lat/long extent and reuse it.
                    If u = 1 And v = 1 Then
                        ll2xy(lat(jpts + 2), lon(jpts + 2), xw, yw, p2pw)

                        widew = xw
                        highw = yw
                        ldisptt(CStr(xw) + " jxy " + CStr(yw))
                    End If
                End If ' multiple jnx output
                gtw = preftw ' width of gridded tiles in pixels
                gth = prefth ' height of gridded tiles

                ' nt9 is columns times rows, each Int((size + tile - 2) / tile); for example 1000
                ' pixels with 256-pixel tiles gives Int(1254 / 256) = 4 columns.
                nt9 = Int((widew + gtw - 2) / gtw) * Int((highw + gth - 2) / gth)

                ' The single-tile dialog sees the output size through iwide and ihigh, which are
                ' put back afterwards; iihigh keeps the original height.
                If prefagm Then 'allmaps 1999 compatibility - one tile
                    i0 = iwide
                    iwide = widew
                    j0 = ihigh
                    ihigh = highw
                    iihigh = j0
                    p2p9 = p2pw ' save in case rubber used
                    form9mode = 1 ' one jnx option
                    Form9.ShowDialog()
                    iwide = i0
                    ihigh = j0

                    If Not form9OK Then Exit Sub

                End If

                If prefjnxask And batchmode = "" Then
                    form11mode = 2
                    Form11.ShowDialog()
                    If Not form11OK Then Exit Sub
                Else
                    jnxpid = prefjnxpid
                    jnxgtitle = prefjnxgtitle
                    jnxmapname = prefjnxmapname
                    jnxcopy = prefjnxcopy
                End If

                ' The thumbnail is an eighth-size 24-bit copy of the source image; it is freed
                ' after its level is written.
                If prefjnxthumb Then ' thumbnail required
                    newfi = rescale24(fidib, CInt(iwide * 0.125), CInt(ihigh * 0.125), True)
                    If newfi.IsNull Then
                        lmsgbox("No room for thumbnail")
                        Exit Sub
                    End If
                End If

                ' The thumbnail level shares the main map's origin, but tf1 and tf4 are eight
                ' times larger, so each thumbnail pixel spans eight main-map pixels.
                gww(1) = p2pw ' set main and thumbnail parameters
                gww(2) = p2pw
                gww(1).tf1 = p2pw.tf1 * 8
                gww(1).tf4 = p2pw.tf4 * 8

                Dim fiSave As FREE_IMAGE_SAVE_FLAGS
                fiSave = setjq()


                ' j is the first level written: 1 includes the thumbnail and 2 writes only the
                ' main map, while jlast stays 2.
                If prefjnxthumb Then j = 1 Else j = 2 ' one or two gridded maps
                If File.Exists(fs) Then Kill(fs)
                jlast = 2
                jfn = FreeFile()
                FileOpen(jfn, fs, OpenMode.Binary, OpenAccess.Write)
                ' The .crc side file gathers the first corner pair of every tile; it is
                ' checksummed and deleted before the JNX file closes.
                crcfile = Replace(fs, ".jnx", ".crc")
                If File.Exists(crcfile) Then Kill(crcfile)
                cfn = FreeFile()
                FileOpen(cfn, crcfile, OpenMode.Binary)
                cf = 1
                pos = 1
                Seek(jfn, pos)

                Dim gMap As FIBITMAP

                Dim gpmap, gcmap As Integer

                ' Header fields follow in sequence from position 1: level, a zero, two bounding
                ' corners, level count, a zero, product id and reserved zeros.
                writeint(jfn, prefjnxlevel) ' too fine will produce errors in Mapsource
                writeint(jfn, 0) ' must be 0

                ' Corners are taken at pixels (widew, 0) and (0, highw) and stored as degrees /
                ' 180 * &H7FFFFFFF; for example, 45 degrees gives 536870911.75, which CInt rounds
                ' to 536870912.
                xy2ll(widew, 0, westw, norw, p2pw)
                tlat = westw / 180 * &H7FFFFFFF
                writeint(jfn, CInt(tlat))
                tlat = norw / 180 * &H7FFFFFFF
                writeint(jfn, CInt(tlat))

                xy2ll(0, highw, eastw, soutw, p2pw)
                tlat = eastw / 180 * &H7FFFFFFF
                writeint(jfn, CInt(tlat))
                tlat = soutw / 180 * &H7FFFFFFF
                writeint(jfn, CInt(tlat))

                If prefjnxthumb Then
                    a = 2
                Else
                    a = 1
                End If
                FilePut(jfn, a)

                writeint(jfn, 0)
                writeint(jfn, jnxpid)

                Dim p As Short
                p = CShort(jnxpid)
                p = 0


                For i = 1 To 3
                    writeint(jfn, 0)  '4 x 0
                Next i
                ' Level 4 output adds one header word from prefgdo and, in each level entry, an
                ' extra zero and a "CPY" tag.
                If prefjnxlevel = 4 Then
                    writeint(jfn, prefgdo)
                End If

                pos = Seek(jfn)
                gpos = 0
                For i = j To jlast
                    ldisptt(gww(i).y0 & " y0 " & p2p.y0)
                    ldisptt(gww(i).tf4 & " tf4 " & p2p.tf4)
                    ' gpmap is only a provisional tile-table offset; the real one is written at
                    ' garmin(i) just before that level's tiles.
                    gpmap = pos + jlast * 12 - 1

                    ' widew and highw are divided by 8 only while the thumbnail's tile counts are
                    ' taken, and they are restored at the end of this pass.
                    If i = 1 Then ' thumbnail
                        saveX = widew
                        widew = widew / 8
                        saveY = highw
                        highw = highw / 8

                        npix(i) = Int((widew + gtw - 2) / gtw)
                        py(i) = Int((highw + gth - 2) / gth)

                        gcmap = set_scaleW(d3 * 8)

                        PixNum = npix(i) * py(i)

                        form17mess = "1/8 thumbnail map"
                    Else ' main map
                        npix(i) = Int((widew + gtw - 2) / gtw)
                        py(i) = Int((highw + gth - 2) / gth)

                        gcmap = set_scaleW(d3)
                        PixNum = nt9
                        form17mess = "Main map"
                    End If

                    ' The scale dialog appears only for the first output file; later pieces keep
                    ' the computed gcmap.
                    If batchmode = "" And prefjnxsask And v = 1 And u = 1 Then
                        form17scale = gcmap
                        Form17.ShowDialog()
                        If form17OK Then gcmap = form17scale

                    End If


                    ' gpos reserves 28 bytes of tile table for each tile at this level.
                    gpos = gpos + PixNum * 28

                    writeint(jfn, PixNum, pos)
                    garmin(i) = pos
                    writeint(jfn, gpmap, pos)
                    writeint(jfn, gcmap, pos)
                    If prefjnxlevel = 4 Then
                        writeint(jfn, 0, pos)
                        FilePut(jfn, "CPY" + Chr(0), pos)
                        pos = pos + 4
                    End If
                    If i = 1 Then
                        widew = saveX
                        highw = saveY
                    End If

                Next i
                ' k marks the start of the level-info block, which is later zero-padded to 1024
                ' bytes past k.
                k = CInt(pos)
                writeint(jfn, CInt(9), pos)
                ' Each string is null-terminated and pos is moved on by its length: a random GUID,
                ' the title, an empty line, the short p (0 by now), then the map name with {fname}
                ' replaced.
                gput = random_guid() + Chr(0)
                FilePut(jfn, gput, pos)
                pos = pos + Len(gput)
                gput = jnxgtitle + Chr(0)
                FilePut(jfn, gput, pos)
                pos = pos + Len(gput)
                gput = "" + Chr(0) ' no copyright lines
                FilePut(jfn, gput, pos)
                pos = pos + Len(gput)
                FilePut(jfn, CShort(p), pos)
                pos = pos + 2

                gput = Replace(jnxmapname, "{fname}", fname) + Chr(0)
                FilePut(jfn, gput, pos)
                pos = pos + Len(gput)

                If prefjnxthumb Then
                    a = 2
                Else
                    a = 1
                End If

                writeint(jfn, a, pos)


                For i = j To jlast ' comment block
                    gput = "source level " + CStr(i) + " name" + Chr(0)

                    FilePut(jfn, gput, pos)
                    pos = pos + Len(gput)

                    gput = "source level " + CStr(i) + " name" + Chr(0)

                    FilePut(jfn, gput, pos)
                    pos = pos + Len(gput)
                    gput = jnxcopy + Chr(0)
                    FilePut(jfn, gput, pos)
                    pos = pos + Len(gput)
                    If i = 1 Then d0 = d3 * 8 Else d0 = d3

                    ' d1 is the ground size of a pixel at web zoom zl,
                    ' 12756274*pi*cos(mid)/(256*2^zl), and d0 is the level's pixel size (d3, or
                    ' 8*d3 for the thumbnail). The highest zl with d1/d0 between 0.7071 and 1.4285
                    ' wins; if none fits, a keeps its previous value. With d0 = 10 and cos 1, zl
                    ' 14 gives 9.55, so a = 14.
                    For zl = 0 To 21
                        d1 = 12756274 * kpi * Cos((westw + eastw) / 2 * kdeg2rad) / (256 * 2 ^ zl)
                        If d1 / d0 < 1.4285 And d1 / d0 > 0.7071 Then
                            a = zl
                        End If

                    Next zl

                    writeint(jfn, a, pos)
                Next i

                ' Zero padding runs from pos up to k + 1024.
                Do While pos < k + 1024
                    bg = 0
                    FilePut(jfn, bg, pos)
                    pos = pos + 1
                Loop

                ' Tile tables start at pos; gpos becomes the end of the tables plus 770 bytes, and
                ' everything up to it is zero-filled. Image data starts at gpos + 1.
                gpos = gpos + pos + 770
                For jnxptr = pos To gpos
                    bg = 0
                    FilePut(jfn, bg, jnxptr)
                Next jnxptr

                For i = j To jlast
                    ' VB file positions are 1-based, so pos - 1 is the 0-based offset of this
                    ' level's tile table, patched into the level entry.
                    gptr = pos - 1
                    FilePut(jfn, gptr, garmin(i))
                    sizebits = 0
                    ' For the thumbnail, output size, ihigh and all four ma transform terms are
                    ' scaled by 8 so the warp samples the eighth-size image; each is undone after
                    ' the level.
                    If i = 1 Then
                        saveX = widew
                        widew = widew / 8
                        saveY = highw
                        highw = highw / 8

                        gMap = newfi

                        saveY0 = ihigh

                        ihigh = ihigh / 8
                        ma.tf1 = ma.tf1 * 8
                        ma.tf2 = ma.tf2 * 8
                        ma.tf3 = ma.tf3 * 8
                        ma.tf4 = ma.tf4 * 8
                    Else
                        gMap = fidib
                    End If

                    ProgressBar1.Minimum = 1
                    ProgressBar1.Maximum = npix(i)
                    ProgressBar1.Visible = True

                    For i0 = 1 To npix(i)
                        ProgressBar1.Value = i0
                        Application.DoEvents()
                        For j0 = 1 To py(i)
                            sizebits = sizebits + 1
                            ' sizebits numbers tiles column by column; thumbnail tiles are never
                            ' skipped.
                            If dotiles(sizebits) = 1 Or i = 1 Then

                                ' Each entry holds the tile's top-right corner and then its
                                ' bottom-left corner, both in scaled integer degrees; only the
                                ' first pair also goes into the .crc file.
                                ix = min(i0 * gtw, widew)
                                hx = (j0 - 1) * gth
                                xy2ll(ix, hx, tlon, tlat, gww(i))

                                hx = min(j0 * gth, highw)
                                xy2ll((i0 - 1) * gtw, hx, tlon2, tlat2, gww(i))
                                tlon = tlon / 180 * &H7FFFFFFF
                                a = CInt(tlon)


                                writeint(jfn, a, pos)
                                writeint(cfn, a, cf)

                                tlat = tlat / 180 * &H7FFFFFFF
                                a = CInt(tlat)
                                writeint(jfn, a, pos)
                                writeint(cfn, a, cf)

                                tlon2 = tlon2 / 180 * &H7FFFFFFF
                                a = CInt(tlon2)
                                writeint(jfn, a, pos)

                                tlat2 = tlat2 / 180 * &H7FFFFFFF
                                a = CInt(tlat2)

                                writeint(jfn, a, pos)

                                ' Edge tiles are clipped: with widew 1000 and gtw 256, the fourth
                                ' column has b = min(256, 1000 - 768) = 232.
                                b = min(gtw, widew - (i0 - 1) * gtw)
                                c = min(gth, highw - (j0 - 1) * gth)

                                FilePut(jfn, b, pos)
                                pos = pos + 2
                                FilePut(jfn, c, pos)
                                pos = pos + 2

                                ' fidib points at this level's source bitmap during extraction and
                                ' is set back straight after.
                                saveMap = fidib
                                fidib = gMap

                                ' The warp path resamples the inclusive pixel range using the
                                ' gww(i) parameters; the direct path copies the same rectangle out
                                ' of gMap.
                                If rubber Then

                                    p2pw = gww(i)

                                    fitile = warp_piece((i0 - 1) * gtw, min(widew, i0 * gtw) - 1, (j0 - 1) * gth, min(highw, j0 * gth) - 1, i, 32, 202UI, False)

                                    ' A null tile shows its indices, and End then stops the whole
                                    ' program.
                                    If fitile.IsNull Then
                                        lmsgbox("j0null " + CStr(i0) + " " + CStr(j0) + " " + CStr(iwide) + " " + CStr(ihigh))
                                        End
                                    End If

                                Else
                                    fitile = Image_copy(gMap, (i0 - 1) * gtw, (j0 - 1) * gth, min(widew, i0 * gtw), min(highw, j0 * gth))
                                    If fitile.IsNull Then
                                        lmsgbox("j1null " + CStr(i) + " " + CStr((i0 - 1) * gtw) + " " + CStr((j0 - 1) * gth) + " " + CStr(min(widew - 1, i0 * gtw)) + " " + CStr(min(highw - 1, j0 * gth)))
                                        End
                                    End If
                                End If


                                If prefsharp Then unsharp(fitile, 0.6, False) ' optional sharpen (blur) by 0.6

                                fidib = saveMap

                                ' Tiles with alpha are converted to 24 bits before JPEG encoding.
                                If FreeImage.GetBPP(fitile) = 32 Then ' discard alpha layer
                                    Dim fi24 As FIBITMAP

                                    fi24 = FreeImage.ConvertTo24Bits(fitile)
                                    freeimage_unload(fitile)
                                    fitile = fi24
                                End If
                                If fitile.IsNull Then
                                    lmsgbox("j2null " + CStr(i0) + " " + CStr(j0) + " " + CStr(iwide) + " " + CStr(ihigh))
                                    End
                                End If

                                ' The tile is JPEG-encoded in memory with the setjq flags. The
                                ' first two bytes, the JPEG start-of-image marker, are skipped, so
                                ' jsize is the stream length minus 2 and only the rest is stored.
                                mem = FreeImageAPI.FreeImage.OpenMemory()
                                If Not FreeImageAPI.FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, fitile, mem, fiSave) Then
                                    lmsgbox("Unable to save to memory")
                                    End
                                End If

                                jsize = FreeImageAPI.FreeImage.TellMemory(mem) - 2

                                freeimage_unload(fitile)

                                Dim p3() As Byte
                                ReDim p3(jsize - 1)
                                FreeImageAPI.FreeImage.SeekMemory(mem, 2, SeekOrigin.Begin)
                                FreeImageAPI.FreeImage.ReadMemory(p3, CUInt(jsize), CUInt(jsize), mem)
                                FreeImageAPI.FreeImage.CloseMemory(mem)

                                ' Data goes to 1-based position gpos + 1, and the entry records
                                ' jsize and gpos as its 0-based offset; gpos then moves past the
                                ' data.
                                FilePut(jfn, p3, gpos + 1)


                                writeint(jfn, jsize, pos)

                                lastpos = gpos

                                gpos = gpos + jsize
                                FilePut(jfn, lastpos, pos)
                                pos = pos + 4
                            End If
                        Next j0
                    Next i0
                    ProgressBar1.Visible = False
                    ' The thumbnail's scaled size, ihigh and transform terms are restored, and its
                    ' bitmap is released.
                    If i = 1 Then
                        widew = saveX
                        highw = saveY
                        ihigh = saveY0
                        freeimage_unload(newfi)
                        ma.tf1 = ma.tf1 / 8
                        ma.tf2 = ma.tf2 / 8
                        ma.tf3 = ma.tf3 / 8
                        ma.tf4 = ma.tf4 / 8
                    End If
                Next i
                ' A fixed trailer string follows the last tile's data.
                Trash = "BirdsEye"
                FilePut(jfn, Trash, gpos + 1)
                gpos = gpos + Len(Trash)


                ' docrc's result over the closed side file is written at 1-based header position
                ' 37, and the side file is then deleted.
                FileClose(cfn)
                cs = docrc(crcfile)

                FilePut(jfn, cs, 37)
                Kill(crcfile)


                FileClose(jfn)

            Next v
        Next u
        cs = "Done jnx"
        disptt(cs)

    End Sub


#End Region

End Class
