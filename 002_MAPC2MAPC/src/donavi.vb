' Unpacks an SQLite tile store into PNG files laid out by zoom, column and row, then stitches each
' zoom level's tiles into one or more large, georeferenced PNG maps. do_navipack streams the rows,
' writes each tile to disk and records its packed column and row in tstore. Whenever the zoom
' changes, and once at the end, endz consumes tstore for the finished zoom. endz repeatedly cuts
' out a bounded, connected group of tiles, saves and calibrates it as a map, and drops those tiles
' from tstore; when none remain it deletes that zoom's tile folder.
Imports System.Runtime.InteropServices

Module donavi
    ''' <summary>
    ''' Holds the packed tile positions for the current zoom as column times 1048576 plus row, in
    ''' slots 1 to nts; slot 0 is unused.
    ''' </summary>
    Dim tstore(20000) As Long
    Dim nts As Integer
    Dim spath As String
    Dim zpath As String
    Dim xpath As String
    Dim ffname As String
    ''' <summary>
    ''' The zoom level whose tiles fill tstore; -1 means none yet.
    ''' </summary>
    Dim lastz As Integer = -1

    Friend Sub do_navipack()
        Dim ofd As OpenFileDialog = New OpenFileDialog
        ofd.Filter = "SQLite 3 (*.navipack)|*.navipack|All Files|*.*"
        If ofd.ShowDialog() = DialogResult.OK Then
            spath = System.IO.Path.GetDirectoryName(ofd.FileName)
            ffname = System.IO.Path.GetFileNameWithoutExtension(ofd.FileName)
            ' Reset so that a second run does not close out the zoom left over from the previous
            ' file.
            lastz = -1
            Dim sqlconnection As New System.Data.SQLite.SQLiteConnection
            Dim sqlcommand As System.Data.SQLite.SQLiteCommand
            Dim sqlreader As System.Data.SQLite.SQLiteDataReader
            sqlconnection.ConnectionString = "Data Source=" & ofd.FileName & ";"
            sqlconnection.Open()
            Try
            sqlcommand = sqlconnection.CreateCommand
            sqlcommand.CommandText = "SELECT * FROM tiles ORDER BY 2"
            sqlreader = sqlcommand.ExecuteReader()

            Dim image() As Byte, csvx As String, csvy As String, z As String
            While sqlreader.Read()
                Dim tilecode As Long = sqlreader(1)
                image = sqlreader(2)
                ' The tile code packs three 20-bit fields: column lowest, row next and zoom above
                ' them. For example, 3*2^40 + 5*2^20 + 7 gives column 7, row 5 and zoom 3.
                csvx = tilecode Mod 1048576
                Dim y As Long = (tilecode - csvx) \ 1048576
                csvy = y Mod 1048576
                z = (y - csvy) \ 1048576
                ' A change of z turns the tiles gathered so far into maps. ORDER BY 2 sorts on the
                ' tile code, whose highest field is z, so rows of one zoom arrive together.
                If z <> lastz Then
                    If lastz <> -1 Then endz()
                    lastz = CInt(z)
                    nts = 0
                End If
                nts += 1
                ' When the array is full it grows to twice the count, so one zoom can hold any
                ' number of tiles.
                If nts > UBound(tstore) Then ReDim Preserve tstore(nts * 2)
                tstore(nts) = CDbl(csvx) * 1048576 + CDbl(csvy)
                ' zpath is set only after the zoom check above, so endz still sees the previous
                ' zoom's folder when it runs.
                zpath = spath & "\" & z
                If Not System.IO.Directory.Exists(zpath) Then System.IO.Directory.CreateDirectory(zpath)
                xpath = zpath & "\" & csvx
                If Not System.IO.Directory.Exists(xpath) Then
                    Application.DoEvents()
                    System.IO.Directory.CreateDirectory(xpath)
                End If
                System.IO.File.WriteAllBytes(xpath & "\" & csvy & ".png", image)
                Form1.Label2.Text = xpath & "\" & csvy & ".png"
                Form1.Refresh()
            End While
            ' The last zoom level has no following change of z to trigger it. An empty table has none.
            If lastz <> -1 Then endz()
            Form1.Refresh()
            Finally
                If sqlreader IsNot Nothing Then sqlreader.Close()
                If sqlcommand IsNot Nothing Then sqlcommand.Dispose()
                sqlconnection.Close()
            End Try
            Form1.Label2.Text = ""
            Form1.disptt("Done charts to maps")
        End If

    End Sub

    ''' <summary>
    ''' Builds maps from the tiles in tstore(1..nts) of zoom lastz, one map per pass of the outer
    ''' loop, until every tile has been placed.
    ''' </summary>
    Private Sub endz()
        Dim first As Boolean = False

        Dim xa, ya, nx, ny, x, y, tx, ty, xmin, xmax, ymin, ymax As Integer, maxx_quotient As Integer
        Dim ymodulo, nxtiles, nytiles As Int32
        Dim znum As Integer = 0
        nxtiles = 500 : nytiles = 500
        Do
            znum += 1
            ' Bounding box of the tiles still left. xmin starts at 1048576, which is above any
            ' 20-bit column.
            xmin = &H100000 : ymin = &H100000
            xmax = -1 : ymax = -1
            For i = 1 To nts
                xa = tstore(i) \ &H100000 ' whole number division
                ya = tstore(i) Mod &H100000
                If xa < xmin Then xmin = xa
                If ya < ymin Then ymin = ya
                If xa > xmax Then xmax = xa
                If ya > ymax Then ymax = ya
            Next i
            ' This runs only on the first pass, while both limits are still 500: the longer axis
            ' is capped at 64 tiles and the other stays at 500.
            If (nxtiles + nytiles = 1000) Then
                If xmax - xmin > ymax - ymin Then
                    nxtiles = 64
                Else
                    nytiles = 64
                End If
            End If
            If nxtiles = 64 Then
                ' A capped axis wider than 64 tiles is split into equal parts. The number of parts
                ' is the span divided by 64, rounded up, and the width is the span divided by
                ' that, rounded up. For a span of 100, (99+64)\64 gives 2 parts and 99\2+1 gives
                ' 50 tiles each. Later passes keep the reduced width.
                If xmax - xmin + 1 > nxtiles Then
                    ymodulo = xmax - xmin + nxtiles
                    maxx_quotient = ymodulo \ nxtiles
                    nxtiles = (xmax - xmin) \ maxx_quotient + 1
                End If
            End If
            ' The window is clipped only on the high side, so each pass starts at the lowest
            ' remaining column and row.
            If (xmax - xmin + 1) > nxtiles Then xmax = xmin - 1 + nxtiles
            If nytiles = 64 Then
                If (ymax - ymin + 1) > nytiles Then
                    ymodulo = ymax - ymin + nytiles
                    maxx_quotient = ymodulo \ nytiles
                    nytiles = (ymax - ymin) \ maxx_quotient + 1
                End If
            End If
            If (ymax - ymin + 1) > nytiles Then ymax = ymin - 1 + nytiles
            ' A border of one empty cell on every side lets the fill test the neighbours of edge
            ' cells without going out of range. Array index x stands for column xmin+x-1.
            Dim imap(xmax - xmin + 2, ymax - ymin + 2) As Byte
            For x = 0 To UBound(imap, 1)
                For y = 0 To UBound(imap, 2)
                    imap(x, y) = 0
                Next
            Next

            ReDim imap(xmax - xmin + 2, ymax - ymin + 2)
            For i = 1 To nts
                x = tstore(i) \ &H100000
                y = tstore(i) Mod &H100000
                If ((x - xmin + 1) < UBound(imap, 1)) AndAlso ((y - ymin + 1) < UBound(imap, 2)) Then imap(x - xmin + 1, y - ymin + 1) = 1
            Next
            ' Seeds the fill with the first stored tile inside the window, marked 2, and starts
            ' the region bounds tx..nx and ty..ny at that tile.
            For i = 1 To nts
                xa = tstore(i) \ &H100000 : ya = tstore(i) Mod &H100000
                If xa >= xmin And xa <= xmax And ya >= ymin And ya <= ymax Then
                    imap(xa - xmin + 1, ya - ymin + 1) = 2
                    tx = xa : nx = xa : ty = ya : ny = ya
                    Exit For
                End If
            Next
            Dim calcend As Boolean
            ' Spreads the mark through 4-connected present tiles, one sweep at a time, until a
            ' sweep changes nothing. The bounds follow each tile reached: the cell at x+1 is
            ' column xmin+x and the cell at x-1 is column xmin+x-2.
            Do
                calcend = True
                For x = 1 To UBound(imap, 1) - 1
                    For y = 1 To UBound(imap, 2) - 1
                        If imap(x, y) = 2 Then
                            If imap(x + 1, y) = 1 Then
                                imap(x + 1, y) = 2
                                If xmin + x > nx Then nx = xmin + x
                                calcend = False
                            End If
                            If imap(x - 1, y) = 1 Then
                                imap(x - 1, y) = 2
                                If xmin + x - 2 < tx Then tx = xmin + x - 2
                                calcend = False
                            End If
                            If imap(x, y + 1) = 1 Then
                                imap(x, y + 1) = 2
                                If ymin + y > ny Then ny = ymin + y
                                calcend = False
                            End If
                            If imap(x, y - 1) = 1 Then
                                imap(x, y - 1) = 2
                                If ymin + y - 2 < ty Then ty = ymin + y - 2
                                calcend = False
                            End If

                        End If
                    Next
                Next
            Loop Until calcend
            Dim dib As FreeImageAPI.FIBITMAP
            ' The canvas has 256 pixels per tile over the connected region's box, at 24 bits per
            ' pixel.
            dib = FreeImageAPI.FreeImage.Allocate((nx - tx + 1) * 256, (ny - ty + 1) * 256, 24)
            Call Module1.freeimage_clear(dib)
            Dim dib256 As FreeImageAPI.FIBITMAP
            For i = 1 To nts
                xa = CInt(tstore(i) \ &H100000)
                ya = CInt(tstore(i) Mod &H100000)
                ' Every stored tile inside the box is pasted, whether connected or not, at 256
                ' times its offset from the top-left tile. Setting its entry to zero marks it as
                ' used.
                If xa >= tx And xa <= nx And ya >= ty And ya <= ny Then
                    dib256 = FreeImageAPI.FreeImage.Load(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, zpath & "\" & xa & "\" & ya & ".png", FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                    If dib256.IsNull Then MsgBox("dobnull")
                    If Not FreeImageAPI.FreeImage.Paste(dib, dib256, (xa - tx) * 256, (ya - ty) * 256, 256) Then
                        MsgBox("unable to paste")
                    End If
                    FreeImageAPI.FreeImage.Unload(dib256)
                    tstore(i) = 0
                End If
            Next
            ' The file is named after the source file, the zoom and the pass number, for example
            ' name_12_2.png for the second map of zoom 12.
            If Not FreeImageAPI.FreeImage.Save(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, dib, spath & "\" & ffname & "_" & lastz & "_" & znum & ".png", FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.DEFAULT) Then
                MsgBox("unable to save")
            End If
            FreeImageAPI.FreeImage.Unload(dib)

            Module1.iwide = (nx - tx + 1) * 256
            Module1.ihigh = (ny - ty + 1) * 256
            Module1.jpts = 4
            Module1.indatn = "WGS 84"
            Module1.inproj = "mercator"
            Call Form1.finddatum(indatn, indati)
            p2p.grid = -8
            p2p.datum = indati
            ' Corners come from tile edges: the far edge of the last tile is the near edge of tile
            ' nx+1 or ny+1. The four points run top-left, bottom-left, bottom-right and top-right,
            ' matched to the image's pixel corners.
            xyz2ll(tx, ty, lastz, lat(1), lon(1))
            pix(1) = 0
            piy(1) = 0
            xyz2ll(tx, ny + 1, lastz, lat(2), lon(2))
            pix(2) = 0
            piy(2) = ihigh
            xyz2ll(nx + 1, ny + 1, lastz, lat(3), lon(3))
            pix(3) = iwide
            piy(3) = ihigh
            xyz2ll(nx + 1, ty, lastz, lat(4), lon(4))
            pix(4) = iwide
            piy(4) = 0
            ' The .map corners come from spherical Mercator radians, 256 pixels to a tile.
            p2p.x0 = lon(1) * kdeg2rad : p2p.y0 = lat2sph(lat(1)) : p2p.tf1 = 2 * kpi / 256 / 2 ^ lastz : p2p.tf4 = -p2p.tf1
            Module1.fname = ffname & "_" & lastz & "_" & znum
            Module1.fstem = spath
            Module1.fext = "png"
            Call Form1.make3134()
            Call Form1.putmap(donavi.spath)
            ' Moves the tiles not yet placed to the front of tstore. The pass loop ends when none
            ' are left.
            Dim nts2 As Integer = 0
            For i = 1 To nts
                If tstore(i) <> 0 Then nts2 += 1 : tstore(nts2) = tstore(i)
            Next
            If nts2 = 0 Then first = True
            nts = nts2
        Loop Until first
        ' Removes the zoom's folder and every tile PNG in it. The stitched maps were saved in
        ' spath, outside this folder.
        System.IO.Directory.Delete(zpath, True)
    End Sub
End Module
