' Stores map tiles in an SQLite file with a single tiles table whose integer key packs zoom,
' column and row, next to a provider name and the image blob. sqostart opens or creates the file.
' The get and put calls read sqlx, sqly and sqlz and either pass raw image bytes through the temp
' file at sqltemptile or decode and encode FreeImage bitmaps. sqoend indexes the key and releases
' the file, and sqofirst reverses the key packing for the first stored row; sqostart must run
' before any tile call and sqoend must run last.
Option Strict Off
Option Explicit On
Module sqomodule
    Dim bminlat, bminlon, bmaxlat, bmaxlon As Single
    Dim bzmin, bzmax As Integer
    Dim blat, blon As Double
    Dim bb() As String


    Public Function sqostart(ByVal sqlpath As String, ByVal read_only As Boolean) As Boolean
        'open sqlite database multitile .sqo and database .sql containing tiles table
        ' tilekeys integer, provider string,tile blob
        ' sets lat lon boundry for MBtiles Meta
        ' read_only may reopen as read write upon resume 
        bminlat = 90 : bmaxlat = -90 : bminlon = 181 : bmaxlon = -181
        bzmin = 30 : bzmax = -1
        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\temp.png"
        sqlconnect = New SQLite.SQLiteConnection
        sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";"
        ' On a read-only connection writes fail, so sqoend must then be called with read_only True
        ' to skip creating the index.
        If read_only Then sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";Read Only=True;"
        sqlcommand = sqlconnect.CreateCommand      'command heap  
        If System.IO.File.Exists(sqlpath) Then
            'File exists
            sqlconnect.Open()
        Else
            'File does not exist
            'need to create tiles table
            sqlconnect.Open()
            sqlcommand.CommandText = "CREATE TABLE tiles (key integer, provider string, tile blob);"
            sqlcommand.ExecuteNonQuery()
            ' Inverted zoom range sentinels, set only when a new file is created.
            sqlminzoom = 100
            sqlmaxzoom = 0
        End If
        sqlopen = sqlpath
    End Function
    Public Sub sqoend(ByVal read_only As Boolean)
        'close sqlite database multitile .sqo and database .sql containing tiles table

        If read_only = False Then
            ' The key index is built at close; if the file already has it, CREATE fails and the
            ' exception is ignored.
            sqlcommand.CommandText = "CREATE INDEX tiles_idx on tiles (key);"
            Try
                sqlcommand.ExecuteNonQuery()
            Catch ex As Exception
                'duplicate index file
            End Try

        End If
        sqlcommand.Dispose()
        sqlconnect.Close()
        ' Clearing the pools and running finalizers releases handles held by System.Data.SQLite,
        ' which can otherwise keep the file open after Close.
        SQLite.SQLiteConnection.ClearPool(sqlconnect)
        SQLite.SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        sqlopen = ""
    End Sub

    Public Function sqotileexists() As Boolean
        'check if sqlite tile exists
        Dim str As String = "key=" & sqlz * (2 ^ (sqlz + sqlz)) + sqlx * 2 ^ sqlz + sqly
        sqlcommand.CommandText = "SELECT * FROM tiles WHERE " & str
        Dim reader3 As SQLite.SQLiteDataReader = sqlcommand.ExecuteReader()
        sqotileexists = reader3.HasRows
        reader3.Close()
    End Function
    Public Function sqogetdib() As FreeImageAPI.FIBITMAP
        'Read Multisrc or Multitile Sqlite database 
        Dim bytes() As Byte
        Dim dib As FreeImageAPI.FIBITMAP
        ' Returns a null bitmap when no row has the key; if several rows do, the last blob read is
        ' used.
        Dim str As String = "key=" & sqlz * (2 ^ (sqlz + sqlz)) + sqlx * 2 ^ sqlz + sqly
        sqlcommand.CommandText = "SELECT tile  FROM tiles WHERE " & str
        Dim reader4 As SQLite.SQLiteDataReader = sqlcommand.ExecuteReader()
        dib.SetNull()
        If reader4.HasRows = False Then
            reader4.Close()
            Return dib
        End If
        While reader4.Read
            bytes = reader4.Item(0)
        End While
        reader4.Close()

        ' Writing the blob into the memory stream leaves the position at the end, so it is rewound
        ' before decoding.
        Dim stream1 = FreeImageAPI.FreeImage.OpenMemory(IntPtr.Zero, (UBound(bytes) + 1))
        FreeImageAPI.FreeImage.WriteMemory(bytes, (UBound(bytes) + 1), 1, stream1)
        ' A seek or decode failure shows a message and End stops the whole program.
        If FreeImageAPI.FreeImage.SeekMemory(stream1, 0, IO.SeekOrigin.Begin) = False Then
            lmsgbox("SQL seek failed")
            End
        End If
        ' JPEG data begins with byte 0xFF (255); anything else is decoded as PNG.
        If bytes(0) = 255 Then
            dib = FreeImageAPI.FreeImage.LoadFromMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_JPEG, stream1, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Else
            dib = FreeImageAPI.FreeImage.LoadFromMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, stream1, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        End If
        If dib.IsNull Then
            lmsgbox("SQL FIload failed")
            End
        End If
        FreeImageAPI.FreeImage.CloseMemory(stream1)
        Return dib
    End Function
    Public Function sqogettile() As Boolean
        'read sqlite current tile into temp file
        Dim bytes() As Byte
        ' Copies the raw blob to sqltemptile without decoding; when the key is absent it returns
        ' False and leaves the temp file untouched.
        Dim str As String = "key=" & sqlz * (2 ^ (sqlz + sqlz)) + sqlx * 2 ^ sqlz + sqly
        sqlcommand.CommandText = "SELECT tile  FROM tiles WHERE " & str
        Dim reader4 As SQLite.SQLiteDataReader = sqlcommand.ExecuteReader()
        If reader4.HasRows = False Then
            reader4.Close()
            Return False
        End If
        While reader4.Read
            bytes = reader4.Item(0)
        End While
        reader4.Close()
        System.IO.File.WriteAllBytes(sqltemptile, bytes)
        Return True
    End Function

    Public Sub sqofirst()
        'get first record in  database 
        sqlcommand.CommandText = "SELECT * FROM tiles;  "
        Dim reader3 As SQLite.SQLiteDataReader = sqlcommand.ExecuteReader()
        ' Only the first row is decoded: for zoom i from 1 to 21, key \ 4^i equals i only at the
        ' tile's own zoom. For example, key 45 gives 11 at i 1 and 2 at i 2, so z is 2, y is 45
        ' mod 4 = 1 and x is (45 \ 4) mod 4 = 3. An empty table, zoom 0 or a zoom above 21 leaves
        ' sqlx, sqly and sqlz unchanged.
        If reader3.Read Then
            For i As Integer = 1 To 21
                Dim L As Long = Val(reader3.Item(0))
                If (L \ (2 ^ (i + i))) = i Then
                    sqly = L Mod (2 ^ i)
                    sqlz = i
                    sqlx = ((L \ (2 ^ i)) Mod (2 ^ i))
                End If
            Next
        End If
        reader3.Close()
    End Sub

    Public Sub sqoputtile()
        ' R updates the existing tile's image and W inserts a new row.
        If sqotileexists() = True Then
            sqoputtile("R")
        Else
            sqoputtile("W")
        End If
    End Sub
    Public Sub sqoputtile(ByVal wtmode As Char)
        'write sqlite current tile
        Dim str As String = "key=" & sqlz * (2 ^ (sqlz + sqlz)) + sqlx * 2 ^ sqlz + sqly
        ' A fresh command starts with no parameters, so the ones added below do not pile up on the
        ' shared command across calls.
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand()
        If wtmode = "W" Then
            sqlcommand.CommandText = "INSERT INTO tiles (key,provider,tile) VALUES(" & (sqlz * (2 ^ (sqlz + sqlz)) + sqlx * (2 ^ sqlz) + sqly) & ",@provider,@tile_data)"
            sqlcommand.Parameters.AddWithValue("@provider", mapprovider)
            ' The image is read from the file at sqltemptile; the provider is stored only on
            ' insert, so an update keeps the stored provider.
            sqlcommand.Parameters.Add(ImageToBlob("@tile_data", sqltemptile))
            sqlcommand.ExecuteNonQuery()
        Else
            sqlcommand.CommandText = "UPDATE tiles SET tile  = @tile  WHERE " & str
            sqlcommand.Parameters.Add(ImageToBlob("@tile", sqltemptile))
            sqlcommand.ExecuteNonQuery()
        End If
    End Sub
    Public Sub sqoputdib(ByVal dib As FreeImageAPI.FIBITMAP)
        If sqotileexists() = True Then
            sqoputdib(dib, "R")
        Else
            sqoputdib(dib, "W")
        End If
    End Sub
    Public Sub sqoputdib(ByVal dib As FreeImageAPI.FIBITMAP, ByVal wtype As Char)
        'write dib to sqlite
        Dim str As String = "key=" & sqlz * (2 ^ (sqlz + sqlz)) + sqlx * 2 ^ sqlz + sqly
        ' Uses the same fresh-command and insert-or-update scheme as sqoputtile, but builds the
        ' blob from the bitmap through DibToBlob.
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand()
        If wtype = "W" Then
            sqlcommand.CommandText = "INSERT INTO tiles (key,provider,tile) VALUES(" & (sqlz * (2 ^ (sqlz + sqlz)) + sqlx * (2 ^ sqlz) + sqly) & ",@provider,@Tile)"
            sqlcommand.Parameters.AddWithValue("@provider", mapprovider)
            sqlcommand.Parameters.Add(DibToBlob("@Tile", dib))
            sqlcommand.ExecuteNonQuery()
        Else
            sqlcommand.CommandText = "UPDATE tiles SET tile  = @Tile  WHERE " & str
            sqlcommand.Parameters.Add(DibToBlob("@Tile", dib))
            sqlcommand.ExecuteNonQuery()
        End If
    End Sub
End Module
