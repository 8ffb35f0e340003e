' Writes a warped copy of the loaded image as a tiled, multi-level CompeGPS raster image (RMAP)
' file. write_RMAP first sets up a warp to a WGS 84 target through Form1. It then writes a binary
' header, a table of level offsets and, for each level, a table of tile offsets followed by 256 by
' 256 JPEG tiles from Form1.warp_piece, halving the size at each level. Offsets are reserved
' before the data they point to and patched in once that data is written. A trailing text block
' carries the map header, four corner calibration points and the source image outline in output
' pixels.
Option Explicit On
Imports System.IO
Imports FreeImageAPI

Module RMAP
    'some routines to write out RMAP files

    Dim filenor As Integer

    Sub write_RMAP(ByVal rfile As String)
        Dim filenotiles, lsize, nwtiles, nhtiles, tilecx, tilecy, c, levcnt As Integer
        Dim wide, high As Integer
        Dim array() As Byte

        ' With prefwarnor set, an existing file is removed only after the user confirms; Cancel
        ' returns before anything is written.
        If File.Exists(rfile) And prefwarnor Then
            If MsgBox("OK to overwrite " & rfile, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
            Kill(rfile)
        End If
        ' Without the prompt, an existing file is removed silently.
        If File.Exists(rfile) Then Kill(rfile)

        ' ma gets the source settings and mb a grid -3, WGS 84 target before warp_calc runs; p2pw,
        ' widew and highw are read only after that call.
        ma = p2p

        mb.grid = -3
        Form1.finddatum("WGS 84", mb.datum)

        Form1.warp_calc()

        ' mb keeps the full-resolution p2pw, because tf1 and tf4 of p2pw are doubled at every
        ' level below and restored from mb before calibration.
        mb = p2pw

        ' Full-size dimensions are kept because widew and highw shrink at every level.
        wide = widew
        high = highw

        ' jq is passed as the JPEG save flags for every tile.
        jq = Form1.setjq()

        filenotiles = 1

        ' One level per halving while the longer side is at least 256: a longer side of 1000 gives
        ' levels of 1000, 500 and 250, three in all.
        lsize = max(widew, highw)
        Do While lsize >= 256
            filenotiles = filenotiles + 1
            lsize = lsize / 2
        Loop

        ldisptt(filenotiles & " " & max(widew, highw))

        Dim im As FIBITMAP
        filenor = FreeFile()
        ldisptt(rfile)
        FileOpen(filenor, rfile, OpenMode.Binary, OpenAccess.ReadWrite)

        FilePut(filenor, "CompeGPSRasterImage", , False)

        ' Fixed header integers, then the size with the height stored negated, 24 bits per pixel,
        ' and the 256 by 256 tile size.
        writeint(filenor, 10)
        writeint(filenor, 7)
        writeint(filenor, 0)

        writeint(filenor, widew)
        writeint(filenor, -highw)
        writeint(filenor, 24)
        writeint(filenor, 1)

        writeint(filenor, 256)
        writeint(filenor, 256)

        Dim gp, pl, poff, tpl As Long

        ' pl is the 1-based position of an 8-byte slot, followed by a zero int, that is patched at
        ' the end with the offset of the trailing block.
        pl = Seek(filenor)

        gp = 0
        FilePut(filenor, gp)
        writeint(filenor, 0)

        writeint(filenor, filenotiles)
        ' poff is the position of the level offset table; one 8-byte Long is reserved per level.
        poff = Seek(filenor)
        For c = 1 To filenotiles
            gp = 0
            FilePut(filenor, gp)
        Next c

        For levcnt = 1 To filenotiles
            Form1.Label2.Text = "RMAP level " & levcnt

            ' Seek is 1-based, so Seek - 1 is the zero-based offset stored; writing at poff moves
            ' the file pointer, hence the Seek back to where the level begins.
            gp = (Seek(filenor) - 1)
            FilePut(filenor, gp, poff)
            poff = poff + 8
            Seek(filenor, gp + 1)


            writeint(filenor, widew)
            writeint(filenor, -highw)

            ' Tile counts round up: a level 1000 pixels wide needs (1000 + 255) \ 256 = 4 columns,
            ' the last reaching past the image.
            nwtiles = (widew + 255) \ 256
            writeint(filenor, nwtiles)

            nhtiles = (highw + 255) \ 256
            writeint(filenor, nhtiles)
            Form1.ProgressBar1.Minimum = 0
            Form1.ProgressBar1.Maximum = nhtiles
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Visible = True

            ' Skips 8 bytes per tile for the tile offset table, which is filled entry by entry as
            ' each tile is written.
            tpl = (Seek(filenor))
            Seek(filenor, tpl + 8 * nwtiles * nhtiles)
            For tilecy = 1 To nhtiles
                Form1.ProgressBar1.Value = tilecy

                For tilecx = 1 To nwtiles

                    gp = Seek(filenor) - 1

                    FilePut(filenor, gp, tpl)
                    tpl = tpl + 8
                    Seek(filenor, gp + 1)

                    ' Each tile is the 256-pixel square of the warped image at this level, in
                    ' row-major order to match the offset table.
                    im = Form1.warp_piece((tilecx - 1) * 256, (tilecx - 1) * 256 + 255, (tilecy - 1) * 256, (tilecy - 1) * 256 + 255, 16, 24, 255, False)

                    ' Each tile record is the int 7, the JPEG length, then the JPEG bytes.
                    writeint(filenor, 7)
                    Dim mem As FIMEMORY
                    mem = FreeImage.OpenMemory
                    ' A failed encode shows a message and ends the whole program.
                    If FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, im, mem, jq) = False Then
                        lmsgbox("Unable to save to memory")
                        End
                    End If

                    Dim mempos As Integer
                    ' After saving, the memory stream position equals the encoded JPEG size.
                    mempos = FreeImage.TellMemory(mem)

                    freeimage_unload(im)

                    ' The buffer is sized exactly to the JPEG, so FilePut writes no extra bytes.
                    ReDim array(mempos - 1)

                    FreeImage.SeekMemory(mem, 0, SeekOrigin.Begin)

                    FreeImage.ReadMemory(array, mempos, mempos, mem)

                    FreeImage.CloseMemory(mem)

                    FilePut(filenor, mempos)
                    FilePut(filenor, array)

                Next tilecx

            Next tilecy

            ' Each level size comes from the full size, not the previous level: 1000 becomes 500,
            ' then 250. The Integer assignment rounds halves to even.
            widew = wide / 2 ^ levcnt
            highw = high / 2 ^ levcnt

            p2pw.tf1 = p2pw.tf1 * 2
            p2pw.tf4 = p2pw.tf4 * 2
            Form1.ProgressBar1.Visible = False

        Next levcnt

        ' The trailing block starts here; its offset goes into the slot at pl.
        gp = (Seek(filenor) - 1)
        FilePut(filenor, gp, pl)
        Seek(filenor, gp + 1)
        ' The int 1 precedes the text length and the text.
        writeint(filenor, 1)

        Dim tstr As String

        tstr = ""

        tstr = tstr & "CompeGPS MAP File" & vbCrLf
        tstr = tstr & "<Header>" & vbCrLf
        tstr = tstr & "Version=2" & vbCrLf
        tstr = tstr & "VerCompeGPS=MOBAC" & vbCrLf
        tstr = tstr & "Projection=2,Mercator," & vbCrLf
        tstr = tstr & "Coordinates=1" & vbCrLf
        tstr = tstr & "Datum=WGS 84" & vbCrLf
        tstr = tstr & "</Header>" & vbCrLf
        tstr = tstr & "<Map>" & vbCrLf
        tstr = tstr & "Bitmap=" & Path.GetFileName(rfile) & vbCrLf
        tstr = tstr & "BitsPerPixel=0" & vbCrLf
        tstr = tstr & "BitmapWidth=" & wide & vbCrLf
        tstr = tstr & "BitmapHeight= " & high & vbCrLf
        tstr = tstr & "Type=10" & vbCrLf
        tstr = tstr & "</Map>" & vbCrLf
        tstr = tstr & "<Calibration>" & vbCrLf
        Dim lat, lon As Double

        ' Restores the full-resolution transform saved in mb, so the calibration uses full-size
        ' pixel coordinates.
        p2pw = mb

        ' Corners of the full-size output, clockwise from top left, each written as lon,lat.
        xy2ll(0, 0, lat, lon, p2pw)
        tstr = tstr & "P0=0,0,A," & lstr(lon) & "," & lstr(lat) & vbCrLf
        xy2ll((wide - 1), 0, lat, lon, p2pw)
        tstr = tstr & "P1=" & wide - 1 & ",0,A," & lstr(lon) & "," & lstr(lat) & vbCrLf
        xy2ll(wide - 1, high - 1, lat, lon, p2pw)
        tstr = tstr & "P2=" & wide - 1 & "," & high - 1 & ",A," & lstr(lon) & "," & lstr(lat) & vbCrLf
        xy2ll(0, (high - 1), lat, lon, p2pw)
        tstr = tstr & "P3=0," & high - 1 & ",A," & lstr(lon) & "," & lstr(lat) & vbCrLf

        tstr = tstr & "</Calibration>" & vbCrLf

        tstr = tstr & "<MainPolygonBitmap>" & vbCrLf
        ' Source image corners (iwide by ihigh in p2p) are taken through lat/lon into output
        ' pixels and rounded by CInt.
        xy2ll(0, 0, lat, lon, p2p)
        Dim bx, by As Single

        ll2xy(lat, lon, bx, by, p2pw)
        tstr = tstr & "M0=" & CInt(bx) & "," & CInt(by) & vbCrLf
        xy2ll(iwide, 0, lat, lon, p2p)

        ll2xy(lat, lon, bx, by, p2pw)
        tstr = tstr & "M1=" & CInt(bx) & "," & CInt(by) & vbCrLf
        xy2ll(iwide, ihigh, lat, lon, p2p)

        ll2xy(lat, lon, bx, by, p2pw)
        tstr = tstr & "M2=" & CInt(bx) & "," & CInt(by) & vbCrLf
        xy2ll(0, ihigh, lat, lon, p2p)

        ll2xy(lat, lon, bx, by, p2pw)
        tstr = tstr & "M3=" & CInt(bx) & "," & CInt(by) & vbCrLf
        tstr = tstr & "</MainPolygonBitmap>" & vbCrLf
        ' Length prefix, then the text written without a string length descriptor.
        writeint(filenor, Len(tstr))
        FilePut(filenor, tstr, , False)

        FileClose(filenor)

        Form1.cpath = rfile
        ' Shrinks the tile buffer once the file is closed.
        ReDim array(1)

        Form1.Label2.Text = ""
        Form1.disptt("Done RMAP")
    End Sub


End Module
