' Keeps one shared SQLite tile database open through module-level connection and command globals,
' and moves map tile images in and out of its tiles table, using FreeImage to encode and decode
' them in memory. sqlstart must run first to open or create the file. Callers then set sqlx, sqly
' and sqlz and call the exists, get or put routines, optionally between sqlbegin and sqlcommit,
' and finish with sqlend, which writes the info zoom range back unless the file was opened
' read-only. Rows are keyed by x, y, a stored z equal to 17 minus the zoom, and s, which every
' write here sets to 0. sqlgettile and sqlputtile pass raw blobs through the sqltemptile file,
' while sqlgetdib and sqlputdib work on in-memory bitmaps.
Imports FreeImageAPI
Imports System.Data.SQLite
Imports System.IO

Module sqlmodule
    'common sqlite module used by mapc2mapc, mapc2kmz, sas.planet.bpg and global mapper script
    'all dependant on FreeImageNet to convert files to and from memory 
    'requires system.data.sqlite.dll in the bin folder

    'globals
    Public sqlconnect As SQLiteConnection
    ''' <summary>
    ''' Shared by every query here; the put routines dispose it and replace it with a fresh command.
    ''' </summary>
    Public sqlcommand As SQLiteCommand
    Public sqlminzoom, sqlmaxzoom As Integer
    ''' <summary>
    ''' Current tile address used by every per-tile routine; sqlz is the zoom, stored in the table
    ''' as 17 - sqlz.
    ''' </summary>
    Public sqlx, sqly, sqlz As Integer
    ''' <summary>
    ''' Temp file that sqlgettile writes a blob to and sqlputtile reads a blob from.
    ''' </summary>
    Public sqltemptile As String
    'these used to modify this module only:
    Friend sqlopen, sqldb As String
    ''' <summary>
    ''' Per-zoom tile bounds filled by sqlscan, indexed 1 to 32 by zoom; slot 0 is not touched by
    ''' the code shown.
    ''' </summary>
    Friend sqsxmin(32), sqsxmax(32), sqsymin(32), sqsymax(32) As Integer
    Friend sqszoom(32) As Boolean
    
    ''' <summary>
    ''' Returns True only when the file did not exist and was created, so the caller can tell a new
    ''' database from an existing one.
    ''' </summary>
    Public Function sqlstart(ByVal sqlpath As String, ByVal read_only As Boolean) As Boolean
        Dim newdb As Boolean
        ' Built before the connection opens, so the temp-file routines have a path even for a new
        ' database.
        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temp" & logno & ".png"
        sqlconnect = New SQLiteConnection 'Open or create
        sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";"
        If read_only = True Then sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";Read Only=True;"
        sqlcommand = sqlconnect.CreateCommand
        If File.Exists(sqlpath) = True Then
            sqlconnect.Open()
            ' 100 and 0 stand for no zoom seen yet and are kept if info has no rows.
            sqlminzoom = 100
            sqlmaxzoom = 0
            Dim rd As SQLiteDataReader = Nothing
            Try
                sqlcommand.CommandText = "SELECT * FROM info;  "
                rd = sqlcommand.ExecuteReader()
                ' If info holds several rows, the last one read wins.
                While rd.Read()
                    sqlminzoom = rd.Item(0)
                    sqlmaxzoom = rd.Item(1)
                End While
                rd.Close()
                ' The zoom range is now held in memory; sqlend(False) replaces info from it, and
                ' a read-only close leaves info as it was.
            Catch
                If rd IsNot Nothing Then rd.Close()
                ' Choosing OK carries on with an empty zoom range, as for a new file; Cancel ends
                ' the program.
                If MsgBox(sqlpath & " invalid, INFO table missing", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then End
            End Try
        Else
            ' A new file gets tiles and android_metadata but no info table; sqlend adds info on a
            ' writable close.
            sqlconnect.Open()
            sqlcommand.CommandText = "CREATE TABLE android_metadata (locale TEXT);"
            sqlcommand.ExecuteNonQuery()

            ' The primary key allows only one blob per x, y, z and s.
            sqlcommand.CommandText = "CREATE TABLE tiles (x int, y int, z int, s int, image blob, PRIMARY KEY (x,y,z,s));"
            sqlcommand.ExecuteNonQuery()

            sqlcommand.CommandText = "INSERT INTO  android_metadata VALUES(""en"");"
            sqlcommand.ExecuteNonQuery()
            sqlminzoom = 100
            sqlmaxzoom = 0
            newdb = True
        End If

        sqlopen = sqlpath
        Return newdb

    End Function
    
    ''' <summary>
    ''' Fills the per-zoom bounds arrays and sets sqminzoom and sqmaxzoom to the lowest and highest
    ''' zoom that have tiles.
    ''' </summary>
    Public Sub sqlscan()
        Dim i, q As Integer
        Dim sxmin, sxmax, symin, symax As Integer
        Dim wh As String
        Dim zok, pout As Boolean
        Dim dr As SQLiteDataReader

        ' 2^30 and -1 mark a zoom with no tiles, since no real bounds are found there.
        For i = 1 To 32
            sqsxmin(i) = 1073741824
            sqsxmax(i) = -1
            sqsymin(i) = 1073741824
            sqsymax(i) = -1
            sqszoom(i) = False
        Next i
        sqminzoom = -1
        For i = 1 To 32

            ' Zoom index i maps to stored z, for example i = 12 gives z = 5; i above 17 gives
            ' negative z.
            q = 17 - i
            wh = " z = " & q
            sqlcommand.CommandText = "SELECT x,y FROM tiles WHERE " & wh
            dr = sqlcommand.ExecuteReader
            sqszoom(i) = dr.HasRows
            If sqszoom(i) = True Then
                If sqminzoom = -1 Then sqminzoom = i
                ' Overwritten at each zoom with tiles, so after the loop it holds the highest such
                ' zoom.
                preftzl = i
                ' Bounds start from whichever row the query returns first, then grow outward one
                ' column or row at a time.
                dr.Read()
                sqsxmin(i) = Val(dr(0))
                sqsymin(i) = Val(dr(1))
                sqsxmax(i) = sqsxmin(i)
                sqsymax(i) = sqsymin(i)
                dr.Close()
                pout = False
                ' Steps left while any tile exists in the next column, whatever its y. With
                ' columns 10, 11, 12 and 14 present and a start at 11, xmin ends at 10 and xmax at
                ' 12, because column 13 is empty.
                Do
                    sxmin = sqsxmin(i) - 1
                    wh = " z = " & q & " AND x =" & sxmin
                    sqlcommand.CommandText = "SELECT x,y FROM tiles WHERE " & wh
                    dr = sqlcommand.ExecuteReader
                    zok = dr.HasRows
                    If zok = True Then sqsxmin(i) = sxmin Else pout = True
                    dr.Close()
                Loop Until pout = True
                pout = False
                Do
                    sxmax = sqsxmax(i) + 1
                    wh = " z = " & q & " AND x =" & sxmax
                    sqlcommand.CommandText = "SELECT x,y FROM tiles WHERE " & wh
                    dr = sqlcommand.ExecuteReader
                    zok = dr.HasRows
                    If zok = True Then sqsxmax(i) = sxmax Else pout = True
                    dr.Close()
                Loop Until pout = True
                pout = False
                Do
                    symin = sqsymin(i) - 1
                    wh = " z = " & q & " AND y =" & symin
                    sqlcommand.CommandText = "SELECT x,y FROM tiles WHERE " & wh
                    dr = sqlcommand.ExecuteReader
                    zok = dr.HasRows
                    If zok = True Then sqsymin(i) = symin Else pout = True
                    dr.Close()
                Loop Until pout = True
                pout = False
                Do
                    symax = sqsymax(i) + 1
                    wh = " z = " & q & " AND y =" & symax
                    sqlcommand.CommandText = "SELECT x,y FROM tiles WHERE " & wh
                    dr = sqlcommand.ExecuteReader
                    zok = dr.HasRows
                    If zok = True Then sqsymax(i) = symax Else pout = True
                    dr.Close()
                Loop Until pout = True
            Else
                ' Closed even when empty, so the next query on the shared command starts with no
                ' reader open.
                dr.Close()
            End If
        Next
        ' If no zoom has tiles, preftzl keeps whatever value it held before the scan.
        sqmaxzoom = preftzl

    End Sub
    ''' <summary>
    ''' Groups many puts into one transaction. BEGIN runs on the connection, so the commands
    ''' recreated by the put routines still run inside it until sqlcommit.
    ''' </summary>
    Public Sub sqlbegin()
        sqlcommand.CommandText = "BEGIN;"
        sqlcommand.ExecuteNonQuery()
    End Sub
    Public Sub sqlcommit()
        sqlcommand.CommandText = "COMMIT;"
        sqlcommand.ExecuteNonQuery()
    End Sub
    Public Sub sqlend(ByVal read_only As Boolean)
        Dim newid As Exception
        If read_only = False Then
            sqlcommand.CommandText = "DROP TABLE IF EXISTS info;" 'for mobac support
            sqlcommand.ExecuteNonQuery()
            ' info is rebuilt from the in-memory range, so any change to sqlminzoom or sqlmaxzoom
            ' made after sqlstart is saved here.
            sqlcommand.CommandText = "CREATE TABLE info(minzoom,maxzoom);"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "INSERT INTO  info  VALUES(" & sqlminzoom & "," & sqlmaxzoom & ");"
            sqlcommand.ExecuteNonQuery()
            ' Fails if IND already exists from an earlier writable close; that error is ignored so
            ' the close goes on.
            sqlcommand.CommandText = "CREATE INDEX IND on tiles (x,y,z,s);"
            Try
                sqlcommand.ExecuteNonQuery()
            Catch newid
            End Try
        End If
        sqlcommand.Dispose()
        sqlconnect.Close()
        ' Clearing the pools and running finalizers lets the pooled connection and unreferenced
        ' readers release the database file.
        SQLiteConnection.ClearPool(sqlconnect)
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        sqlopen = ""
    End Sub
    ''' <summary>
    ''' Matches a row with any s value at the current tile.
    ''' </summary>
    Public Function sqltileexists() As Boolean
        Dim dread As SQLiteDataReader
        Dim wh As String
        ' For example sqlx = 3, sqly = 5, sqlz = 12 queries x = 3, y = 5, z = 5.
        wh = "x = " & sqlx & " AND y = " & sqly & " AND z = " & 17 - sqlz
        sqlcommand.CommandText = "SELECT z FROM tiles WHERE " & wh
        dread = sqlcommand.ExecuteReader
        sqltileexists = dread.HasRows
        dread.Close()
    End Function

    ''' <summary>
    ''' Returns a null bitmap when no row exists; otherwise the caller receives a loaded FreeImage
    ''' bitmap and is responsible for releasing it.
    ''' </summary>
    Public Function sqlgetdib() As FIBITMAP
        Dim rd As SQLiteDataReader
        Dim tempbuffer() As Byte
        Dim tblock As Object
        Dim bitmap0 As FIBITMAP       'mostly this will be in memory but never mind
        Dim wh As String
        wh = "x = " & sqlx & " AND y = " & sqly & " AND z = " & 17 - sqlz
        sqlcommand.CommandText = "SELECT image FROM tiles WHERE " & wh
        rd = sqlcommand.ExecuteReader
        bitmap0.SetNull()
        If rd.HasRows = False Then
            rd.Close()
            Return bitmap0
        End If
        ' If several rows match (different s), the last blob read is used.
        While rd.Read
            tblock = rd(0)
            tempbuffer = tblock
        End While
        rd.Close()
        Dim Memos As FIMEMORY = FreeImage.OpenMemory(0, UBound(tempbuffer) + 1)
        FreeImage.WriteMemory(tempbuffer, UBound(tempbuffer) + 1, 1, Memos)
        ' Writing leaves the memory position at the end, so it must go back to the start before
        ' FreeImage can load.
        If FreeImage.SeekMemory(Memos, 0, SeekOrigin.Begin) = False Then
            lmsgbox("SQL seek failed")
            End
        End If
        ' JPEG data begins with byte 0xFF; any other first byte is loaded as PNG.
        If tempbuffer(0) = 255 Then
            bitmap0 = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_JPEG, Memos, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Else
            bitmap0 = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_PNG, Memos, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        End If
        ' A blob that neither decoder accepts ends the program.
        If bitmap0.IsNull Then
            lmsgbox("SQL FIload failed")
            End
        End If
        FreeImage.CloseMemory(Memos)
        Return bitmap0

    End Function
    ''' <summary>
    ''' Returns False when the tile is absent, leaving the temp file as it was; otherwise overwrites
    ''' the temp file with the stored bytes.
    ''' </summary>
    Public Function sqlgettile() As Boolean
        Dim rd As SQLiteDataReader
        Dim tempbuffer() As Byte
        Dim tblock As Object
        Dim wh As String

        wh = "x = " & sqlx & " AND y = " & sqly & " AND z = " & 17 - sqlz
        sqlcommand.CommandText = "SELECT image FROM tiles WHERE " & wh
        rd = sqlcommand.ExecuteReader
        If rd.HasRows = False Then
            rd.Close()
            Return False
        End If
        While rd.Read
            tblock = rd(0)
            tempbuffer = tblock
        End While
        rd.Close()
        File.WriteAllBytes(sqltemptile, tempbuffer)
        Return True
    End Function
    ''' <summary>
    ''' Writes every row to dpath\zoom\x\y.png, creating folders as needed, and leaves the globals
    ''' on the last row.
    ''' </summary>
    Public Sub sqldump(ByVal dpath As String)
        Dim dr As SQLiteDataReader
        Dim tempbuffer() As Byte
        sqlcommand.CommandText = "SELECT * FROM tiles;  "
        dr = sqlcommand.ExecuteReader
        While dr.Read()
            sqlz = dr.Item(2)
            sqlx = dr.Item(0)
            sqly = Val(dr.Item(1))
            tempbuffer = dr.Item(4)
            ' Converts the stored z back to a zoom, for example z = 5 gives folder 12.
            sqlz = 17 - sqlz
            If Directory.Exists(dpath & "\" & sqlz & "\" & sqlx) = False Then Directory.CreateDirectory(dpath & "\" & sqlz & "\" & sqlx)
            ' Always named .png even when the bytes are JPEG; rows differing only in s overwrite
            ' the same file.
            File.WriteAllBytes(dpath & "\" & sqlz & "\" & sqlx & "\" & sqly & ".png", tempbuffer)

        End While
        dr.Close()
    End Sub

    ''' <summary>
    ''' Points sqlx, sqly and sqlz at the first row the query returns; an empty table leaves them
    ''' unchanged.
    ''' </summary>
    Public Sub sqlfirst()
        Dim dr As SQLiteDataReader
        Dim zlev As Integer
        sqlcommand.CommandText = "SELECT * FROM tiles "
        dr = sqlcommand.ExecuteReader
        If dr.Read Then
            sqlx = dr.Item(0)
            sqly = dr.Item(1)
            zlev = Val(dr.Item(2))
            sqlz = 17 - zlev
        End If
        dr.Close()
    End Sub

    ''' <summary>
    ''' Updates when the tile already exists, else inserts, using the bytes of the temp file.
    ''' </summary>
    Public Sub sqlputtile()
        If sqltileexists() Then
            sqlputtile("R"c)
        Else
            sqlputtile("W"c)
        End If
    End Sub

    ''' <summary>
    ''' "W" inserts; any other character updates the s = 0 row. Insert expects no s = 0 row yet,
    ''' because the primary key rejects a duplicate.
    ''' </summary>
    Public Sub sqlputtile(ByVal wtmode As Char)
        Dim wh As String
        wh = "x = " & sqlx & " AND y = " & sqly & " AND z = " & 17 - sqlz & " AND s = 0"
        ' A fresh command starts with no parameters, so @image is not added a second time to a
        ' command that already has one.
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand
        If wtmode = "W" Then
            sqlcommand.CommandText = "INSERT INTO tiles (x,y,z,s,image) VALUES(" & sqlx & "," & sqly & "," & 17 - sqlz & ",0,@image)"
            sqlcommand.Parameters.Add(ImageToBlob("@image", sqltemptile))
            sqlcommand.ExecuteNonQuery()
        Else
            sqlcommand.CommandText = "UPDATE tiles SET image = @image WHERE " & wh
            sqlcommand.Parameters.Add(ImageToBlob("@image", sqltemptile))

            sqlcommand.ExecuteNonQuery()
        End If

    End Sub

    ''' <summary>
    ''' Same insert-or-update choice as sqlputtile, but encodes the given bitmap instead of reading
    ''' the temp file.
    ''' </summary>
    Public Sub sqlputdib(ByVal dib As FIBITMAP)
        If sqltileexists() Then
            sqlputdib(dib, "R"c)
        Else
            sqlputdib(dib, "W"c)
        End If
    End Sub
    ''' <summary>
    ''' "W" inserts and any other character updates, as in sqlputtile(Char).
    ''' </summary>
    Public Sub sqlputdib(ByVal dib As FIBITMAP, ByVal wtype As Char)
        Dim wh As String
        wh = "x = " & sqlx & " AND y = " & sqly & " AND z = " & 17 - sqlz & " AND s = 0"
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand
        If wtype = "W" Then
            sqlcommand.CommandText = "INSERT INTO tiles (x,y,z,s,image) VALUES(" & sqlx & "," & sqly & "," & 17 - sqlz & ",0,@image)"
            sqlcommand.Parameters.Add(DibToBlob("@image", dib))
            sqlcommand.ExecuteNonQuery()
        Else
            sqlcommand.CommandText = "UPDATE tiles SET image = @image WHERE " & wh
            sqlcommand.Parameters.Add(DibToBlob("@image", dib))
            sqlcommand.ExecuteNonQuery()

        End If

    End Sub
    
    ''' <summary>
    ''' Loads the whole file into a byte array and wraps it in a binary parameter named by id.
    ''' </summary>
    Public Function ImageToBlob(ByVal id As String, ByVal filePath As String) As Object
        'id = variant file name (@image or @Tile), filePath is physical file path
        Dim image As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Dim reader As BinaryReader = New BinaryReader(image)
        Dim bin() As Byte = reader.ReadBytes(image.Length)
        reader.Close()
        image.Close()
        ' The parameter takes the caller's name, which matches its SQL.
        Dim imageParam As New System.Data.SQLite.SQLiteParameter(id, bin)
        imageParam.DbType = DbType.Binary
        imageParam.Value = bin
        Return imageParam
    End Function
    ''' <summary>
    ''' Encodes the bitmap as JPEG or PNG in memory and returns it as a binary parameter. The
    ''' comment tag is set on the caller's bitmap itself, so it is also encoded into the saved
    ''' image.
    ''' </summary>
    Public Function DibToBlob(ByVal id As String, ByVal dib As FIBITMAP) As Object
        'id = variant file name (@image or @Tile)
        Dim Imeta As New FreeImageAPI.Metadata.MDM_COMMENTS(dib)
        Imeta.Comment = "MAPC2MAPC"
        Dim DibMem As FIMEMORY = FreeImage.OpenMemory(0, 0)
        Dim Saver As Boolean
        ' JPEG uses the jq save flags; otherwise PNG with default flags.
        If prefwjpg = True Or mobat = 16 Then
            Saver = FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, dib, DibMem, jq)
        Else
            Saver = FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, dib, DibMem, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        End If
        If Saver = False Then
            lmsgbox("Unable to save to memory")
            End
        End If
        Dim dlen As Integer
        ' After saving, the position is at the end, so it gives the encoded length.
        dlen = FreeImage.TellMemory(DibMem)
        Dim Memarray(0 To dlen - 1) As Byte
        FreeImage.SeekMemory(DibMem, 0, IO.SeekOrigin.Begin)
        FreeImage.ReadMemory(Memarray, dlen, dlen, DibMem)
        FreeImage.CloseMemory(DibMem)
        ' The parameter name is picked from mobat rather than id, and must match the placeholder
        ' in the SQL that uses it.
        Dim imstr As String = "@image"
        If mobat = 14 Then imstr = "@tile_data"
        If mobat = 16 Then imstr = "@Tile"
        If mobat = 17 Then imstr = "@Tile"
        Dim dibParam As New System.Data.SQLite.SQLiteParameter(imstr, Memarray)
        dibParam.DbType = DbType.Binary
        dibParam.Value = Memarray
        Return dibParam
    End Function
    Public Function DibToBlob(ByVal id As String, ByVal dib As FIBITMAP, ByVal comm As Boolean) As Object
        'id = variant file name (@image or @Tile)
        Dim DibMem As FIMEMORY = FreeImage.OpenMemory(0, 0)
        Dim Saver As Boolean

        Saver = FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, dib, DibMem, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        If Saver = False Then
            lmsgbox("Unable to save to memory")
            End
        End If
        Dim dlen As Integer
        dlen = FreeImage.TellMemory(DibMem)
        Dim Memarray(0 To dlen - 1) As Byte
        FreeImage.SeekMemory(DibMem, 0, IO.SeekOrigin.Begin)
        FreeImage.ReadMemory(Memarray, dlen, dlen, DibMem)
        FreeImage.CloseMemory(DibMem)
        Dim imstr As String = "@image"

        Dim dibParam As New System.Data.SQLite.SQLiteParameter(imstr, Memarray)
        dibParam.DbType = DbType.Binary
        dibParam.Value = Memarray
        Return dibParam
    End Function
End Module
