' Converts an OruxMaps XML map description into OZI calibration data and OZF2 images, one per zoom
' layer. orux2mobat reads the file with the FileOpen/LineInput API and pulls each MapCalibration
' block through getxml. It fills shared form state (image size, corner lat/lon, pixel positions
' and projected points), which calccal and putozf2 then use. Tile images come from
' OruxMapsImages.db, opened with sqxstart and closed with sqxend around each level. The loop ends
' when getxml sets ifini, or after one level when regok is false.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Math
Imports System.Xml
Imports BitMiracle.LibTiff.Classic
Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
    Private Sub orux2mobat(Optional gfile As String = "")


        Dim mobset(20) As String
        Dim resolution As Integer
        ' An empty gfile opens a file prompt; if that also returns empty, the routine exits
        ' without opening anything.
        If gfile = "" Then
            gfile = getfile("OpenORUX.DB XML", "", "ORUX.DB|*.xml", map_dir)
        End If
        If gfile = "" Then Exit Sub
        fext = Mid(Path.GetExtension(gfile), 2)
        fstem = Path.GetDirectoryName(gfile)
        Dim fline As String
        Dim infile As Integer
        infile = FreeFile()

        FileOpen(infile, gfile, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)


        ' The first four lines are shown to the user and skipped, so block parsing starts after
        ' them.
        For index As Integer = 1 To 4

            fline = LineInput(infile)
            disptt(fline)
        Next

        Dim outline As String
        Dim inline As String = ""
        xpos = 1
        Cursor.Current = Cursors.WaitCursor
        Dim ifini As Boolean = False

        ' These names go with the xvalue slots read below: tile attributes come from xvalue(1),
        ' image size from xvalue(2) and corner points from xvalue(4).
        xfield(1) = "MapChunks"
        xfield(2) = "MapDimensions"
        xfield(3) = "MapBounds"
        xfield(4) = "CalibrationPoint"
        Dim layerlevel As Integer
        Dim map_width As Integer
        Dim nextxpos As Integer
        Dim nextypos As Integer
        Dim xscale As Integer
        Dim pts() As String

        Dim inutm As Integer
        Dim nsast, esast, eastr, northr As Double
        Dim isize As Integer
        Dim isize2 As Integer
        Dim zline As String
        Do Until ifini

            zline = getxml(inline, "MapCalibration", "xxyzz", "xxyzz", 4, 0, ifini, infile)
            If ifini Then
                outline = "Done ORUX.DB to OZI"
                disptt(outline)
                FileClose(infile)
                Exit Sub
            End If
            For index As Integer = 1 To 4
            Next
            layerlevel = Val(gutxml("layerLevel", zline))
            map_width = gutxml("img_width", xvalue(1))
            Dim map_height As Integer = gutxml("img_height", xvalue(1))
            ' Non-square tiles stop the conversion, and the file is closed before the exit.
            If map_width <> map_height Then MsgBox("square tiles only at present" & xvalue(1)) : FileClose(infile) : Exit Sub
            oorxt = map_width
            orxt = 256
            ihigh = Val(gutxml("height", xvalue(2)))
            ' nextypos keeps the true pixel height for the bottom corners, while ihigh is rounded
            ' up to whole tiles: a height of 1000 with 256-pixel tiles gives (1000+255)\256 = 4,
            ' so ihigh = 1024.
            nextypos = ihigh
            ihigh = ((ihigh + map_height - 1) \ map_height) * map_height
            iwide = Val(gutxml("width", xvalue(2)))
            nextxpos = iwide
            iwide = ((iwide + map_width - 1) \ map_width) * map_width
            pts = Split(xvalue(4), "^")
            ' Exactly four points separated by "^" are required, because a UBound of 3 means four
            ' entries.
            If UBound(pts) <> 3 Then MsgBox("Invalid calibration points " & xvalue(4)) : FileClose(infile) : Exit Sub

            indatn = gutxml("datum", xvalue(1))

            finddatum(indatn, indati) ' datum now in indati
            'support only 4 pts
            jpts = 4

            ' read calibration lat lons
            For index As Integer = 0 To 3
                ' Corners fill slots 1 to 4 clockwise from top left. Option Compare Text makes the
                ' label tests case-insensitive, and a missing label leaves that slot as it was
                ' before.
                If gutxml("corner", pts(index)) = "TL" Then
                    lat(1) = Val(gutxml("lat", pts(index)))
                    lon(1) = Val(gutxml("lon", pts(index)))
                    pix(1) = 0
                    piy(1) = 0
                End If
                If gutxml("corner", pts(index)) = "TR" Then
                    lat(2) = Val(gutxml("lat", pts(index)))
                    lon(2) = Val(gutxml("lon", pts(index)))
                    pix(2) = nextxpos
                    piy(2) = 0
                End If
                If gutxml("corner", pts(index)) = "BR" Then
                    lat(3) = Val(gutxml("lat", pts(index)))
                    lon(3) = Val(gutxml("lon", pts(index)))
                    pix(3) = nextxpos
                    piy(3) = nextypos
                End If
                If gutxml("corner", pts(index)) = "BL" Then
                    lat(4) = Val(gutxml("lat", pts(index)))
                    lon(4) = Val(gutxml("lon", pts(index)))
                    pix(4) = 0
                    piy(4) = nextypos
                End If


            Next


            p2p.Initialize()
            p2ll.Initialize()
            p2ll.grid = 0

            inproj = LCase(gutxml("projection", xvalue(1)))
            outline = "proj " & inproj
            disptt(outline)

            ' get map points in output projection
            For index As Integer = 1 To jpts
                ' Only the first five characters of the projection choose the grid; a projection
                ' matching none of them leaves plat and plon unchanged.
                If Strings.Left(inproj, 5) = "(utm)" Then

                    ' The zone is reset to 999 only before the first point, and later points pass
                    ' whatever value the previous call left in inutm.
                    If index = 1 Then inutm = 999
                    ll2utmx(lat(index), lon(index), datums(indati).da, datums(indati).df, inutm, plat(index), plon(index))
                    p2p.zone = inutm
                    p2p.grid = -2
                    p2p.datum = indati

                End If
                If Strings.Left(inproj, 5) = "merca" Then
                    p2p.grid = 0
                End If
                If Strings.Left(inproj, 5) = "(sui)" Then
                    ll2sw(lat(index), lon(index), plat(index), plon(index))
                    p2p.grid = -5
                    p2p.datum = wgs84
                End If
                If Strings.Left(inproj, 5) = "(bng)" Then
                    ' The point is converted with osd before the grid calculation and back
                    ' afterwards, so lat and lon end with their starting values. plat and plon get
                    ' northing and easting as the grid-reference metres plus the square offsets.
                    x2wgs(osd, lat(index), lon(index), 0)
                    Dim gr As String
                    ll2os(lat(index), lon(index), gr, nsast, esast)
                    grid2m(gr, eastr, northr)
                    plat(index) = northr + nsast
                    plon(index) = eastr + esast
                    wgs2x(osd, lat(index), lon(index), 0)
                    p2p.grid = -1
                    p2p.datum = indati
                End If


            Next


            ' Each level gets its own output name, so stem "map" at level 12 gives map_12.
            fname = Path.GetFileNameWithoutExtension(gfile) & "_" & layerlevel
            calccal(False)



            outline = "Creating OZF2 for zoom " & layerlevel
            disptt(outline)

            ' The tile database must sit in the same folder as the XML file.
            sqxstart(fstem & "\OruxMapsImages.db", True)

            putozf2(1, layerlevel)
            sqxend(True)

            ' Setting ifini ends the loop after this first level.
            If Not regok Then
                MsgBox("Unregistered versions convert first level only")
                ifini = True
            End If
        Loop


        outline = "Done ORUX.DB to OZI"
        disptt(outline)
        FileClose(infile)
    End Sub
End Class
