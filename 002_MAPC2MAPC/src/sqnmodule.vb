' Stores and retrieves map tile images in an SQLite file with a Tiles table that maps X, Y and
' Zoom to an id, and a TilesData table that holds each id's image blob. sqnstart opens or creates
' the file and loads the highest id and the per-zoom tile bounds into module state. The tile calls
' then work on the shared connection and command, taking the tile position from sqlx, sqly and
' sqlz. sqnend writes the bounds back as MapInfo and releases the file, so sqnstart must run
' before any tile call and sqnend must run last.
Option Strict Off
Option Explicit On
Imports System
Imports System.Data.SQLite
Module sqnmodule
    Dim i As Integer
    ''' <summary>
    ''' Highest tile id seen so far; each inserted tile takes the next value, so ids do not collide
    ''' with the Tiles primary key.
    ''' </summary>
    Dim sqnid As Integer
    ''' <summary>
    ''' Scratch id from the latest lookup; the update path in sqnputdib reads it right after setting
    ''' it.
    ''' </summary>
    Dim iidd As Integer
    ''' <summary>
    ''' Per-zoom tile bounds indexed by zoom, filled by the loops for 1 to 30; sqlz must lie within
    ''' 0 to 30 when writing, and 9999999 in minx marks a zoom with no tiles.
    ''' </summary>
    Dim minx(30) As Integer, maxx(30) As Integer, miny(30) As Integer, maxy(30) As Integer
    Public Function sqnstart(ByVal sqlpath As String, ByVal read_only As Boolean) As Boolean
        'open sqlite database multitile .sqn File
        ' read_only may reopen as read write upon resume 
        For i As Integer = 1 To 30
            ' Sentinels: the first real column or row replaces them through min and max, and
            ' sqnend skips any zoom whose minx still holds 9999999.
            minx(i) = 9999999 : miny(i) = 9999999 : maxx(i) = -1 : maxy(i) = -1
        Next
        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\temp" & logno & ".png"
        sqlconnect = New SQLiteConnection
        sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";"
        ' On a read-only connection writes fail, so sqnend must then be called with read_only True
        ' to skip rewriting MapInfo.
        If read_only Then sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";Read Only=True;"
        sqlcommand = sqlconnect.CreateCommand
        If System.IO.File.Exists(sqlpath) Then
            'File exists
            sqlconnect.Open()
            Try
                ' Scanning every id finds the largest, so new inserts continue after it.
                sqlcommand.CommandText = "SELECT id FROM Tiles;  "
                Dim reader1 As SQLiteDataReader = sqlcommand.ExecuteReader()
                While reader1.Read
                    iidd = CInt(reader1.Item(0))
                    sqnid = max(sqnid, iidd)
                End While
                reader1.Close()
                ' MapInfo is read by column position: 1 Zoom, 2 MinX, 3 MaxX, 4 MinY, 5 MaxY, the
                ' order sqnend creates them in.
                sqlcommand.CommandText = "SELECT * FROM MapInfo;  "
                Using reader2 As SQLiteDataReader = sqlcommand.ExecuteReader()
                While reader2.Read
                    sqlz = CInt(reader2.Item(1))
                    minx(sqlz) = CInt(reader2.Item(2))
                    maxx(sqlz) = CInt(reader2.Item(3))
                    miny(sqlz) = CInt(reader2.Item(4))
                    maxy(sqlz) = CInt(reader2.Item(5))
                End While
                End Using
                ' The stored bounds are now held in memory; sqnend replaces MapInfo from them
                ' unless the close is read-only.
            Catch
                ' Reached when Tiles or MapInfo is missing or unreadable; Cancel ends the program,
                ' while OK carries on with the connection open and the bounds as far as they were
                ' read.
                If MsgBox(sqlpath & " invalid, NMAP tables missing", vbOKCancel) = MsgBoxResult.Cancel Then End
            End Try
        Else
            'File does not exist
            'need to create tiles table
            sqlconnect.Open()
            sqnid = 0
            ' A new file gets only Tiles and TilesData; MapInfo is created at close.
            sqlcommand.CommandText = "CREATE TABLE Tiles (id INTEGER NOT NULL PRIMARY KEY, X INTEGER NOT NULL, Y INTEGER NOT NULL, Zoom INTEGER NOT NULL);"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "CREATE TABLE TilesData (id INTEGER NOT NULL PRIMARY KEY, Tile BLOB NULL);"
            sqlcommand.ExecuteNonQuery()
        End If
        sqlopen = sqlpath
    End Function
    Public Sub sqnend(ByVal read_only As Boolean)
        'close sqlite database multitile .sqn File
        If read_only = False Then
            ' Any MapInfo left from an earlier session is replaced by the bounds held in memory.
            sqlcommand.CommandText = "DROP TABLE IF EXISTS MapInfo;"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "CREATE TABLE MapInfo (MapType TEXT, Zoom INTEGER NOT NULL, MinX INTEGER, MaxX INTEGER, MinY INTEGER, MaxY INTEGER);"
            sqlcommand.ExecuteNonQuery()   'write memory
            For i As Integer = 1 To 30
                ' Writes one row per zoom that received tiles; for example, tiles only at zoom 12
                ' with x 100 to 103 and y 200 to 201 give the row MAPC2MAPC, 12, 100, 103, 200,
                ' 201.
                If minx(i) <> 9999999 Then
                    sqlcommand.CommandText = "INSERT INTO  MapInfo  VALUES(""MAPC2MAPC""," & i & "," & minx(i) & "," & maxx(i) & "," & miny(i) & "," & maxy(i) & ");"
                    sqlcommand.ExecuteNonQuery()   'write memory
                End If
            Next
            ' The index is built at close rather than per insert; on a file that already has it,
            ' CREATE fails and the exception is ignored.
            sqlcommand.CommandText = "CREATE INDEX IndexOfTiles ON Tiles (X, Y, Zoom);"
            Try
                sqlcommand.ExecuteNonQuery()
            Catch ex As Exception
                'duplicate index file
            End Try
        End If
        sqlcommand.Dispose()
        sqlconnect.Close()
        ' Clearing the pools and running finalizers releases connections and statements held by
        ' System.Data.SQLite, which can otherwise keep the file open after Close.
        SQLiteConnection.ClearPool(sqlconnect)
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        sqlopen = ""
    End Sub

    Public Function sqntileexists() As Boolean
        'check if sqlite tile exists 

        Dim str As String = "X = " & sqlx & " AND Y = " & sqly & " AND Zoom = " & sqlz
        ' True when any Tiles row matches the current position; TilesData is not checked.
        sqlcommand.CommandText = "SELECT Zoom FROM Tiles WHERE " & str
        Dim reader3 As SQLiteDataReader = sqlcommand.ExecuteReader()
        sqntileexists = reader3.HasRows
        reader3.Close()
    End Function
    Public Function sqngetdib() As FreeImageAPI.FIBITMAP
        'Read Multisrc or Multitile Sqlite database 
        Dim bytes() As Byte
        Dim dib As FreeImageAPI.FIBITMAP
        Dim str As String = "X = " & sqlx & " AND Y = " & sqly & " AND Zoom = " & sqlz
        ' Two-step read: the Tiles row gives the id, then TilesData gives its blob; a null bitmap
        ' is returned when either step finds nothing.
        sqlcommand.CommandText = "SELECT id FROM tiles WHERE " & str
        Dim reader4 As SQLiteDataReader = sqlcommand.ExecuteReader()
        dib.SetNull()
        If reader4.HasRows = False Then
            reader4.Close()
            Return dib
        End If
        ' If several rows match, the last one read wins.
        While reader4.Read
            iidd = CInt(reader4.Item(0))
        End While
        reader4.Close()

        sqlcommand.CommandText = "SELECT Tile FROM TilesData WHERE id =" & iidd
        Dim reader5 As SQLiteDataReader = sqlcommand.ExecuteReader()
        If reader5.HasRows = False Then
            reader5.Close()
            Return dib
        End If
        While reader5.Read
            bytes = reader5.Item(0)
        End While
        reader5.Close()

        ' Writing the blob into the FreeImage memory stream leaves the position at the end, so it
        ' is rewound before decoding.
        Dim stream1 = FreeImageAPI.FreeImage.OpenMemory(IntPtr.Zero, (UBound(bytes) + 1))
        FreeImageAPI.FreeImage.WriteMemory(bytes, (UBound(bytes) + 1), 1, stream1)
        ' A seek or decode failure shows a message and End stops the whole program, so no null
        ' bitmap from a bad blob reaches the caller.
        If FreeImageAPI.FreeImage.SeekMemory(stream1, 0, IO.SeekOrigin.Begin) = False Then
            lmsgbox("SQN seek failed")
            End
        End If
        ' JPEG data begins with byte 0xFF (255); anything else is decoded as PNG.
        If bytes(0) = 255 Then
            dib = FreeImageAPI.FreeImage.LoadFromMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_JPEG, stream1, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Else
            dib = FreeImageAPI.FreeImage.LoadFromMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, stream1, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        End If
        If dib.IsNull Then
            lmsgbox("SQN FIload failed")
            End
        End If
        ' Only the memory stream is freed here; the decoded bitmap is handed to the caller.
        FreeImageAPI.FreeImage.CloseMemory(stream1)
        Return dib
    End Function
    Public Sub sqnputdib(ByVal dib As FreeImageAPI.FIBITMAP)
        'write dib to sqlite 
        If sqntileexists() = True Then
            sqnputdib(dib, "R")
        Else
            sqnputdib(dib, "W")
        End If
    End Sub
    Public Sub sqnputdib(ByVal dib As FreeImageAPI.FIBITMAP, ByVal wtype As Char)
        'write dib to sqlite
        Dim str As String = "x = " & sqlx & " AND y = " & sqly & " AND z = " & (17 - sqlz) & " AND s = 0"
        ' A fresh command starts with no parameters, so the @Tile added below does not pile up on
        ' the shared command across calls.
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand()
        ' The zoom's bounds grow to include the tile: with minx(12) at 9999999 and maxx(12) at -1,
        ' writing x 100 sets both to 100.
        If wtype = "W" Then     'overwrite SqnMulti
            minx(sqlz) = min(minx(sqlz), sqlx)
            miny(sqlz) = min(miny(sqlz), sqly)
            maxx(sqlz) = max(maxx(sqlz), sqlx)
            maxy(sqlz) = max(maxy(sqlz), sqly)
            ' The same new id goes into Tiles and TilesData, linking the position to its image.
            sqnid = sqnid + 1
            sqlcommand.CommandText = "INSERT INTO Tiles (X,Y,Zoom,id) VALUES(" & sqlx & "," & sqly & "," & sqlz & "," & sqnid & ");"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "INSERT INTO TilesData(id,Tile) VALUES(" & sqnid & ",@Tile)"
            sqlcommand.Parameters.Add(DibToBlob("@Tile", dib))
            sqlcommand.ExecuteNonQuery()
        Else
            Dim str1 As String = "X = " & sqlx & " AND Y = " & sqly & " AND Zoom = " & sqlz
            sqlcommand.CommandText = "SELECT id FROM tiles WHERE " & str1
            Dim reader4 As SQLiteDataReader = sqlcommand.ExecuteReader()
            ' The update path never changes the bounds, and with no matching Tiles row it writes
            ' nothing.
            If reader4.HasRows = False Then
                reader4.Close()
                Exit Sub
            End If
            While reader4.Read
                iidd = CInt(reader4.Item(0))
            End While
            reader4.Close()

            sqlcommand.CommandText = "UPDATE TilesData SET Tile = @Tile WHERE id=" & iidd
            sqlcommand.Parameters.Add(DibToBlob("@Tile", dib))
            sqlcommand.ExecuteNonQuery()
        End If
    End Sub

End Module
