' Keeps a single shared SQLite tile database open and moves tiles in and out of it, as PNG or JPEG
' blobs, FreeImage bitmaps, or files on disk. sqbstart must run first: it opens an existing file
' and reads its zoom and bounds metadata, or creates the tables and default metadata in a new
' file. It also sets the shared connection, command and temp-file path that every other routine
' uses. Each tile routine reads its address from the module-wide sqlx, sqly and sqlz. Inserts made
' through sqbputdib widen a running zoom range and lat/lon box, which sqbend writes back to the
' metadata before closing and releasing the file.
Imports System.ComponentModel
Imports FreeImageAPI
Imports System.Data.SQLite
Imports System.IO


Module sqbmodule

    ''' <summary>
    ''' Running bounding box in degrees, widened only by sqbputdib inserts. sqbstart sets each one
    ''' to the opposite extreme (minimum 90/181, maximum -90/-181), so the first insert overwrites
    ''' both ends.
    ''' </summary>
    Dim bminlat, bminlon, bmaxlat, bmaxlon As Single
    ''' <summary>
    ''' Running zoom range for the metadata. It starts at 30 and -1, so the first inserted zoom
    ''' becomes both the minimum and the maximum.
    ''' </summary>
    Dim bzmin, bzmax As Integer
    ''' <summary>
    ''' Output slots that xyz2ll fills with a tile corner's latitude and longitude.
    ''' </summary>
    Dim blat, blon As Double
    ''' <summary>
    ''' Fields of the metadata "bounds" value, split on commas as minlon,minlat,maxlon,maxlat.
    ''' </summary>
    Dim bb As String()

    ''' <summary>
    ''' Opens sqlpath, adding Read Only=True to the connection string when asked. On an existing
    ''' file, metadata rows replace the reset defaults; on a new file, the schema and placeholder
    ''' metadata are created. sqlopen records the path in both cases.
    ''' </summary>
    Function sqbstart(ByVal sqlpath As String, ByVal read_only As Boolean) As Boolean

        bminlat = 90
        bmaxlat = -90
        bminlon = 181
        bmaxlon = -181
        bzmin = 30
        bzmax = -1

        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\temp.png"
        sqlconnect = New SQLiteConnection
        sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";"

        If read_only Then
            sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";Read Only=True;"
        End If

        sqlcommand = sqlconnect.CreateCommand()

        If File.Exists(sqlpath) Then
            sqlconnect.Open()

            Dim sqlreader As SQLiteDataReader = Nothing
            Try
                ' A missing or unreadable metadata table throws and is handled by the Catch below.
                sqlcommand.CommandText = "SELECT * FROM metadata;  "

                sqlreader = sqlcommand.ExecuteReader()
                While sqlreader.Read()
                    ' Metadata rows are matched by name in column 0, so any order works and
                    ' unknown names are ignored; a repeated name leaves its last value.
                    If sqlreader.Item(0) = "minzoom" Then
                        bzmin = Val(sqlreader.Item(1))
                    End If
                    If sqlreader.Item(0) = "maxzoom" Then
                        bzmax = Val(sqlreader.Item(1))
                    End If
                    If sqlreader.Item(0) = "bounds" Then
                        bb = Split(CStr(sqlreader.Item(1)), ",")
                        bminlon = Val(bb(0))
                        bminlat = Val(bb(1))
                        bmaxlon = Val(bb(2))
                        bmaxlat = Val(bb(3))
                    End If
                End While
                sqlreader.Close()
            Catch
                If sqlreader IsNot Nothing Then sqlreader.Close()
                ' Choosing Cancel ends the whole program; OK continues with the connection still
                ' open and the defaults unchanged.
                If MsgBox(sqlpath & " invalid, metadata table missing",
                      MsgBoxStyle.OkCancel) = vbCancel Then End
            End Try
        Else
            sqlconnect.Open()

            sqlcommand.CommandText = "CREATE TABLE metadata (name text, value text);"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText =
                "CREATE TABLE tiles (zoom_level integer, tile_column integer, tile_row integer, tile_data blob);"
            sqlcommand.ExecuteNonQuery()

            ' The name and description go in as parameters, and the parameter list is cleared
            ' after each one so it does not carry into the next statement.
            sqlcommand.CommandText = "INSERT INTO metadata VALUES(""name"",@fname);"
            sqlcommand.Parameters.AddWithValue("@fname", fname)
            sqlcommand.ExecuteNonQuery()
            sqlcommand.Parameters.Clear()
            sqlcommand.CommandText = "INSERT INTO metadata VALUES(""bounds"",""-180.0,-85,180,85"");"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "INSERT INTO metadata VALUES(""type"",""baselayer"");"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "INSERT INTO metadata VALUES(""version"",""1"");"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText =
                "INSERT INTO metadata VALUES(""description"",@description);"
            sqlcommand.Parameters.AddWithValue("@description", fname & " created " & Now)
            sqlcommand.ExecuteNonQuery()
            sqlcommand.Parameters.Clear()
            sqlcommand.CommandText = "INSERT INTO metadata VALUES(""format"",""png"");"
            sqlcommand.ExecuteNonQuery()

            ' Placeholder zooms only; sqbend overwrites minzoom, maxzoom and bounds with the
            ' values gathered by sqbputdib.
            sqlcommand.CommandText = "INSERT INTO metadata VALUES(""minzoom"",""30"");"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "INSERT INTO metadata VALUES(""maxzoom"",""0"");"
            sqlcommand.ExecuteNonQuery()

            sqlminzoom = 100
            sqlmaxzoom = 0
        End If
        sqlopen = sqlpath
    End Function

    ''' <summary>
    ''' Finds, for each zoom 1 to 32, whether any tile exists and walks a column/row extent out from
    ''' the first tile returned. It fills the sqs* arrays and sets sqminzoom and sqmaxzoom to the
    ''' lowest and highest zooms that have tiles.
    ''' </summary>
    Sub sqbscan()
        Dim a As Integer
        For a = 1 To 32
            ' Per-zoom extents are reset to empty (min above max) so unused zooms are
            ' recognisable.
            sqsxmin(a) = 1073741824
            sqsxmax(a) = -1
            sqsymin(a) = 1073741824
            sqsymax(a) = -1
            sqszoom(a) = False
        Next a
        ' Stays -1 when no zoom from 1 to 32 has any tile.
        sqminzoom = -1
        For a = 1 To 32
            Dim search As Boolean
            Dim xf As Integer
            Dim qstring As String = " zoom_level = " & CStr(a)
            sqlcommand.CommandText = "SELECT tile_column,tile_row FROM tiles WHERE " & qstring
            Dim sqlreader As SQLiteDataReader = sqlcommand.ExecuteReader()
            sqszoom(a) = sqlreader.HasRows
            If sqszoom(a) Then
                ' After the loop this holds the highest zoom that had tiles and becomes sqmaxzoom.
                preftzl = a
                If sqminzoom = -1 Then sqminzoom = a

                ' Seeds the extent from whichever tile SQLite returns first at this zoom.
                sqlreader.Read()
                sqsxmin(a) = Val(sqlreader.Item(0))
                sqsymin(a) = Val(sqlreader.Item(1))
                sqsxmax(a) = sqsxmin(a)
                sqsymax(a) = sqsymin(a)
                sqlreader.Close()

                search = False
                ' Steps sqsxmin left one column at a time while any tile exists in that column. It
                ' stops at the first empty column, so a gap ends the search. For example, a seed
                ' at column 5 with columns 3 and 4 present but 2 absent gives 3.
                Do
                    xf = sqsxmin(a) - 1
                    qstring = " zoom_level = " & CStr(a) & " AND tile_column =" & CStr(xf)
                    sqlcommand.CommandText = "SELECT tile_column,tile_row FROM tiles WHERE " & qstring
                    sqlreader = sqlcommand.ExecuteReader()
                    If sqlreader.HasRows() Then
                        sqsxmin(a) = xf
                    Else
                        search = True
                    End If
                    sqlreader.Close()
                Loop Until search

                search = False
                Do
                    xf = sqsxmax(a) + 1
                    qstring = " zoom_level = " & CStr(a) & " AND tile_column =" & CStr(xf)
                    sqlcommand.CommandText = "SELECT tile_column,tile_row FROM tiles WHERE " & qstring
                    sqlreader = sqlcommand.ExecuteReader()
                    If sqlreader.HasRows() Then
                        sqsxmax(a) = xf
                    Else
                        search = True
                    End If
                    sqlreader.Close()
                Loop Until search

                search = False
                ' Moves sqsymin up one row at a time while any tile at this zoom has that row.
                Do
                    xf = sqsymin(a) + 1
                    qstring = " zoom_level = " & CStr(a) & " AND tile_row =" & CStr(xf)
                    sqlcommand.CommandText = "SELECT tile_column,tile_row FROM tiles WHERE " & qstring
                    sqlreader = sqlcommand.ExecuteReader()
                    If sqlreader.HasRows() Then
                        sqsymin(a) = xf
                    Else
                        search = True
                    End If
                    sqlreader.Close()
                Loop Until search

                search = False
                ' Moves sqsymax down one row at a time while any tile at this zoom has that row.
                Do
                    xf = sqsymax(a) - 1
                    qstring = " zoom_level = " & CStr(a) & " AND tile_row =" & CStr(xf)
                    sqlcommand.CommandText = "SELECT tile_column,tile_row FROM tiles WHERE " & qstring
                    sqlreader = sqlcommand.ExecuteReader()
                    If sqlreader.HasRows() Then
                        sqsymax(a) = xf
                    Else
                        search = True
                    End If
                    sqlreader.Close()
                Loop Until search

                ldisptt(CStr(a) & " " & CStr(sqsxmin(a)) & " " & CStr(sqsxmax(a)) & " " & CStr(sqsymin(a)) & " " & CStr(sqsymax(a)))
            Else
                sqlreader.Close()
            End If
        Next a
        sqmaxzoom = preftzl
    End Sub

    ''' <summary>
    ''' Unless read-only, indexes the tiles table and writes the gathered zoom range and bounds into
    ''' metadata. It then closes and releases the connection; sqlopen is cleared afterwards.
    ''' </summary>
    Sub sqbend(ByVal read_only As Boolean)
        If Not read_only Then
            sqlcommand.CommandText = "CREATE INDEX tiles_idx on tiles (zoom_level, tile_column, tile_row);"
            ' CREATE INDEX without IF NOT EXISTS fails when the index is already there, and that
            ' error is swallowed.
            Try
                sqlcommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            sqlcommand.CommandText = "UPDATE metadata SET value = """ & CStr(CInt(bzmin)) & """ WHERE name = ""minzoom"""
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "UPDATE metadata SET value = """ & CStr(CInt(bzmax)) & """ WHERE name = ""maxzoom"""
            sqlcommand.ExecuteNonQuery()

            ' Bounds are written in the same minlon,minlat,maxlon,maxlat order that sqbstart
            ' parses.
            Dim tstr = lstr(bminlon) & "," & lstr(bminlat) & "," & lstr(bmaxlon) & "," & lstr(bmaxlat)
            sqlcommand.CommandText = "UPDATE metadata SET value = """ & tstr & """ WHERE name = ""bounds"""
            sqlcommand.ExecuteNonQuery()
        End If

        sqlcommand.Dispose()
        sqlconnect.Close()
        ' Pools are cleared and pending finalizers are run so that no pooled or unfinalized
        ' connection keeps the database file open after this returns.
        SQLiteConnection.ClearPool(sqlconnect)
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        sqlopen = ""
    End Sub
    ''' <summary>
    ''' Checks for a tile at the current sqlx/sqly/sqlz, with the row in the form stored in the
    ''' table.
    ''' </summary>
    Function sqbtileexists() As Boolean
        Dim qstring As String = "tile_column=" & CStr(sqlx) & " AND tile_row = " & CStr(sqly) & " AND zoom_level = " & CStr(sqlz)
        sqlcommand.CommandText = "SELECT * FROM tiles WHERE " & qstring
        Dim sqlreader As SQLiteDataReader = sqlcommand.ExecuteReader()
        sqbtileexists = sqlreader.HasRows
        sqlreader.Close()
    End Function
    ''' <summary>
    ''' Loads the tile at sqlx/sqly/sqlz into a FreeImage bitmap. It returns a null bitmap when the
    ''' row is missing or the blob does not start like a JPEG or PNG.
    ''' </summary>
    Function sqbgetdib() As FIBITMAP
        Dim tileblob() As Byte
        Dim mybm As New FIBITMAP

        Dim qstring As String = "tile_column=" & CStr(sqlx) & " AND tile_row = " & CStr(sqly) & " AND zoom_level = " & CStr(sqlz)
        sqlcommand.CommandText = "SELECT tile_data FROM tiles WHERE " & qstring
        Dim sqlreader As SQLiteDataReader = sqlcommand.ExecuteReader()
        mybm.SetNull()

        If Not sqlreader.HasRows Then
            sqlreader.Close()
            Return mybm
        End If

        ' If several rows match, the last blob read is the one used.
        While sqlreader.Read()
            tileblob = CType(sqlreader.Item(0), Byte())
        End While
        sqlreader.Close()

        ' The first byte picks the decoder: 255 starts a JPEG and 137 starts a PNG.
        If Not (tileblob(0) = 255 Or tileblob(0) = 137) Then
            Return mybm
        End If

        ' The blob is copied into a FreeImage memory stream, which must be rewound before decoding
        ' because writing leaves the position at the end.
        Dim tmem As FIMEMORY = FreeImage.OpenMemory(CType(0, IntPtr),
            CType(UBound(tileblob) + 1, UInteger))
        Dim er As Integer = FreeImage.WriteMemory(tileblob, CType(UBound(tileblob) + 1, UInteger),
            CType(1, UInteger), tmem)
        ' A failed seek or decode shows a message and ends the program rather than returning.
        If Not FreeImage.SeekMemory(tmem, 0, SeekOrigin.Begin) Then
            lmsgbox("SQL seek failed")
            End
        End If

        If tileblob(0) = 255 Then
            mybm = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_JPEG, tmem, 0)
        Else
            mybm = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_PNG, tmem, 0)
        End If

        If mybm.IsNull Then
            lmsgbox("SQL FIload failed")
            End
        End If
        ' The decoded bitmap does not depend on the memory stream, so the stream can be freed
        ' before returning.
        FreeImage.CloseMemory(tmem)
        Return mybm
    End Function
    ''' <summary>
    ''' Copies the raw blob of the current tile into sqltemptile. It returns False when there is no
    ''' row or the header is neither JPEG nor PNG, and in that case the temp file is left as it was.
    ''' </summary>
    Function sqbgettile() As Boolean
        Dim qstring As String = "tile_column=" & CStr(sqlx) & " AND tile_row=" & CStr(sqly) & " AND zoom_level=" & CStr(sqlz)
        sqlcommand.CommandText = "SELECT tile_data FROM tiles WHERE " & qstring
        Dim sqlreader As SQLiteDataReader = sqlcommand.ExecuteReader()

        If Not sqlreader.HasRows Then
            sqlreader.Close()
            Return False
        End If

        Dim tileblob() As Byte
        While sqlreader.Read()
            tileblob = CType(sqlreader.Item(0), Byte())
        End While
        sqlreader.Close()

        If Not (tileblob(0) = 255 Or tileblob(0) = 137) Then
            Return False
        End If

        File.WriteAllBytes(sqltemptile, tileblob)
        Return True
    End Function
    ''' <summary>
    ''' Exports every tile to dpath\zoom\column\row.png, creating the folders as needed. The loop
    ''' leaves sqlx/sqly/sqlz set to the last tile read.
    ''' </summary>
    Sub sqbdump(ByVal dpath As String)
        sqlcommand.CommandText = "SELECT zoom_level,tile_column,tile_row,tile_data FROM tiles;  "
        Dim sqlreader As SQLiteDataReader = sqlcommand.ExecuteReader()
        While sqlreader.Read()
            sqlz = sqlreader.Item(0)
            sqlx = sqlreader.Item(1)
            sqly = Val(sqlreader.Item(2))
            Dim bs() As Byte = CType(sqlreader.Item(3), Byte())
            ' Flips the stored row to the opposite vertical numbering: row' = 2^z - 1 - row. For
            ' example, at z=3 a stored row 2 is written as 8-1-2 = 5.
            sqly = CInt(2 ^ sqlz - 1 - sqly)
            If Not Directory.Exists(dpath & "\" & CStr(sqlz) & "\" & CStr(sqlx)) Then _
                Directory.CreateDirectory(dpath & "\" & CStr(sqlz) & "\" & CStr(sqlx))
            File.WriteAllBytes(dpath & "\" & CStr(sqlz) & "\" & CStr(sqlx) & "\" & CStr(sqly) & ".png", bs)
        End While
        sqlreader.Close()
    End Sub

    ''' <summary>
    ''' Same export as sqbdump but flat, with names like ^z^x^y.png directly in bpath and the same
    ''' row flip.
    ''' </summary>
    Sub sqbbdump(ByVal bpath As String)
        sqlcommand.CommandText = "SELECT zoom_level,tile_column,tile_row,tile_data FROM tiles;  "
        Dim sqlreader As SQLiteDataReader = sqlcommand.ExecuteReader()
        While sqlreader.Read()
            sqlz = sqlreader.Item(0)
            sqlx = sqlreader.Item(1)
            sqly = Val(sqlreader.Item(2))
            Dim bs() As Byte = CType(sqlreader.Item(3), Byte())
            sqly = CInt(2 ^ sqlz - 1 - sqly)
            File.WriteAllBytes(bpath & "\^" & CStr(sqlz) & "^" & CStr(sqlx) & "^" & CStr(sqly) & ".png", bs)
        End While
        sqlreader.Close()
    End Sub


    ''' <summary>
    ''' Sets sqlx/sqly/sqlz to the first tile SQLite returns, with the row flipped as in sqbdump. If
    ''' the table is empty, they are left unchanged.
    ''' </summary>
    Sub sqbfirst()
        sqlcommand.CommandText = "SELECT zoom_level,tile_column,tile_row FROM tiles;  "
        Dim sqlreader As SQLiteDataReader = sqlcommand.ExecuteReader()
        If sqlreader.Read Then
            sqlz = sqlreader.Item(0)
            sqlx = sqlreader.Item(1)
            sqly = Val(sqlreader.Item(2))
            sqly = CInt(2 ^ sqlz - 1 - sqly)
        End If
        sqlreader.Close()
    End Sub

    ''' <summary>
    ''' Inserts or replaces the current tile from the file at sqltemptile, depending on whether the
    ''' tile already exists. Unlike sqbputdib, this path does not widen the zoom range or bounds.
    ''' </summary>
    Sub sqbputtile()
        If sqbtileexists() Then
            sqbputtile("R")
        Else
            sqbputtile("W")
        End If
    End Sub
    ''' <summary>
    ''' "W" inserts a new row; any other mode updates the tile_data of the matching row.
    ''' </summary>
    Sub sqbputtile(ByVal wtmode As Char)
        Dim qstring As String = "tile_column=" & CStr(sqlx) & " AND tile_row = " & CStr(sqly) & " AND zoom_level = " &
            CStr(sqlz)

        ' The shared command is replaced with a fresh one so no earlier text or parameters remain.
        ' Every later routine uses this new command.
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand

        If CStr(wtmode) = "W" Then
            sqlcommand.CommandText = "INSERT INTO tiles (zoom_level,tile_column,tile_row,tile_data) VALUES(" &
                CStr(sqlz) & "," & CStr(sqlx) & "," & CStr(sqly) & ",@tile_data)"
            sqlcommand.Parameters.Add(ImageToBlob("@tile_data", sqltemptile))
            sqlcommand.ExecuteNonQuery()
        Else
            sqlcommand.CommandText = "UPDATE tiles SET tile_data = @tile_data WHERE " & qstring
            sqlcommand.Parameters.Add(ImageToBlob("@tile_data", sqltemptile))
            sqlcommand.ExecuteNonQuery()
        End If
    End Sub
    Sub sqbputdib(ByVal dib As FIBITMAP)
        If sqbtileexists() Then
            sqbputdib(dib, "R")
        Else
            sqbputdib(dib, "W")
        End If
    End Sub
    ''' <summary>
    ''' Writes a FreeImage bitmap as the blob for the current tile. It inserts on "W" and otherwise
    ''' updates. Only inserts extend bzmin/bzmax and the lat/lon box.
    ''' </summary>
    Sub sqbputdib(ByVal dib As FIBITMAP, ByVal wtype As Char)
        Dim qstring As String = "tile_column=" & CStr(sqlx) & " AND tile_row = " & CStr(sqly) & " AND zoom_level = " &
            CStr(sqlz)
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand
        If CStr(wtype) = "W" Then
            sqlcommand.CommandText = "INSERT INTO tiles (zoom_level,tile_column,tile_row,tile_data) VALUES(" &
               CStr(sqlz) & "," & CStr(sqlx) & "," & CStr(sqly) & ",@tile_data)"
            sqlcommand.Parameters.Add(DibToBlob("@tile_data", dib))
            sqlcommand.ExecuteNonQuery()

            If sqlz < bzmin Then bzmin = sqlz
            If sqlz > bzmax Then bzmax = sqlz

            ' Converts the stored row back with 2^z - 1 - sqly and asks xyz2ll for one corner,
            ' which can lower the minimum longitude and raise the maximum latitude. For example,
            ' at z=1 a stored row 1 gives row 0, so the call is xyz2ll(0, 0, 1).
            xyz2ll(sqlx, 2 ^ sqlz - 1 - sqly, sqlz, blat, blon)
            If blon < bminlon Then bminlon = CSng(blon)
            If blat > bmaxlat Then bmaxlat = CSng(blat)

            ' The diagonally opposite corner, one column and one row further on, can raise the
            ' maximum longitude and lower the minimum latitude.
            xyz2ll(sqlx + 1, 2 ^ sqlz - 1 - sqly + 1, sqlz, blat, blon)
            If blon > bmaxlon Then bmaxlon = CSng(blon)
            If blat < bminlat Then bminlat = CSng(blat)
        Else
            sqlcommand.CommandText = "UPDATE tiles SET tile_data = @tile_data WHERE " & qstring
            sqlcommand.Parameters.Add(DibToBlob("@tile_data", dib))
            sqlcommand.ExecuteNonQuery()
        End If
    End Sub
End Module
