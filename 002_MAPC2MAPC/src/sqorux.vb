' Stores and reads map tiles in a SQLite database whose tiles table is keyed by x, y and z, with
' every tile call addressed by the shared sqlx, sqly and sqlz values rather than by parameters.
' sqxstart must run first: it opens or creates the file, sets the shared sqlconnect and
' sqlcommand, and loads the zoom range. sqxend then writes the info table back and releases the
' connection, and it should get the same read_only flag that sqxstart got. Tiles move either as
' FreeImage bitmaps (sqxgetdib, sqxputdib) or through the temporary file sqltemptile (sqxgettile,
' sqxputtile).
Option Strict Off
Option Explicit On

Module sqorux


    Function sqxstart(ByVal sqlpath As String, ByVal read_only As Boolean) As Boolean

        ' Putting logno in the temporary file name gives each value of logno its own file, so runs
        ' with different values do not overwrite each other's tile.
        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\temp" + CStr(logno) + ".jpg"

        ' use temporary file (to avoid SQL junk)

        sqlconnect = New SQLite.SQLiteConnection
        sqlconnect.ConnectionString = "Data Source=" + sqlpath + ";"

        If read_only Then
            ' Read-only mode replaces the whole connection string instead of adding to it, so both
            ' forms share the same Data Source.
            sqlconnect.ConnectionString = "Data Source=" + sqlpath + ";Read Only=True;"
        End If

        sqlcommand = sqlconnect.CreateCommand()

        ' On an existing file the zoom range is read from info, then info is dropped so sqxend can
        ' write it again with the updated range. If info is missing, the zoom range starts empty
        ' as for a new file.
        If IO.File.Exists(sqlpath) Then
            sqlconnect.Open()
            ' The 100/0 pair is an empty range, with min above max, which any real zoom level will
            ' narrow. It is also what remains when info cannot be read.
            sqlminzoom = 100
            sqlmaxzoom = 0
            Dim reader As SQLite.SQLiteDataReader = Nothing
            Try
                sqlcommand.CommandText = "SELECT * FROM info  "
                reader = sqlcommand.ExecuteReader
                While reader.Read()
                    sqlminzoom = reader.Item(0)
                    sqlmaxzoom = reader.Item(1)
                End While
                reader.Close()

                sqlcommand.CommandText = "DROP TABLE info;"

                If Not read_only Then
                    sqlcommand.ExecuteNonQuery()
                End If

            Catch
                If reader IsNot Nothing Then reader.Close()
            End Try

        Else

            sqlconnect.Open()

            ' A new file gets the tiles table with a primary key on (x,y,z), so each coordinate
            ' holds at most one row.
            sqlcommand.CommandText = "CREATE TABLE android_metadata (locale TEXT);"
            sqlcommand.ExecuteNonQuery()

            sqlcommand.CommandText = "CREATE TABLE tiles (x int, y int, z int, image blob, PRIMARY KEY (x,y,z));"
            sqlcommand.ExecuteNonQuery()

            sqlcommand.CommandText = "INSERT INTO  android_metadata VALUES(" + Chr(34) + "en" + Chr(34) + ");"
            sqlcommand.ExecuteNonQuery()

            sqlminzoom = 100
            sqlmaxzoom = 0

        End If

    End Function

    Sub sqxend(ByVal read_only As Boolean)

        If Not read_only Then
            ' info was dropped in sqxstart, so it is created again here and filled with the
            ' current zoom range.
            sqlcommand.CommandText = "CREATE TABLE info(minzoom,maxzoom);"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "INSERT INTO  info  VALUES(" + CStr(sqlminzoom) + "," + CStr(sqlmaxzoom) + ")"
            sqlcommand.ExecuteNonQuery()
            sqlcommand.CommandText = "CREATE INDEX IND on tiles (x,y,z);"
            ' CREATE INDEX fails if IND already exists, as it does on a file that was opened
            ' again, so that error is ignored.
            Try
                sqlcommand.ExecuteNonQuery()
            Catch ex As Exception

            End Try
        End If

        sqlcommand.Dispose()
        sqlconnect.Close()
        ' Clearing the pools and forcing finalizers lets the pooled connection close its handle on
        ' the database file.
        SQLite.SQLiteConnection.ClearPool(sqlconnect)
        SQLite.SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

    Function sqxtileexists() As Boolean
        Dim osql As String

        osql = "x = " & sqlx & " AND y = " & sqly & " AND z = " & sqlz
        ' HasRows is enough for this check, because the primary key allows at most one matching
        ' row.
        sqlcommand.CommandText = "SELECT z FROM tiles WHERE " & osql  ' x,y,z,image
        Dim reader As SQLite.SQLiteDataReader
        Dim found As Boolean
        reader = sqlcommand.ExecuteReader
        found = reader.HasRows
        reader.Close()
        Return found
    End Function

    Function sqxgetdib() As FreeImageAPI.FIBITMAP
        Dim osql As String
        Dim m As Byte()
        Dim dib As FreeImageAPI.FIBITMAP
        Dim stream As FreeImageAPI.FIMEMORY
        Dim reader As SQLite.SQLiteDataReader

        osql = "x = " & sqlx & " AND y = " & sqly & " AND z = " & sqlz & " "
        sqlcommand.CommandText = "SELECT image FROM tiles WHERE " + osql  ' x,y,z,image

        reader = sqlcommand.ExecuteReader

        ' An absent tile returns a null bitmap, so callers test IsNull. A bitmap that is returned
        ' belongs to the caller, who must unload it.
        dib.SetNull()
        If Not reader.HasRows Then
            reader.Close()
            Return dib
        End If

        While reader.Read()
            m = reader.Item(0)
        End While

        reader.Close()

        ' The memory stream is sized to the blob. After the write the position is at its end, so
        ' the seek to 0 is needed before loading.
        stream = FreeImageAPI.FreeImage.OpenMemory(0, UBound(m) + 1)

        ' decode metadata (first byte)
        ' 255 = rgb (JPEG), other = PNG

        Dim p As Integer
        p = FreeImageAPI.FreeImage.WriteMemory(m, UBound(m) + 1, 1, stream)

        If Not FreeImageAPI.FreeImage.SeekMemory(stream, 0, IO.SeekOrigin.Begin) Then
            lmsgbox("SQL seek failed")
            End
        End If

        ' JPEG data begins with a 0xFF byte, so the first byte of the blob chooses the decoder,
        ' and anything else is treated as PNG.
        If m(0) = 255 Then
            dib = FreeImageAPI.FreeImage.LoadFromMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_JPEG, stream, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Else
            dib = FreeImageAPI.FreeImage.LoadFromMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, stream, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        End If

        If dib.IsNull Then
            lmsgbox("SQL FIload failed")
            End
        End If

        FreeImageAPI.FreeImage.CloseMemory(stream)

        Return dib

    End Function


    ' Read a MAP tile from SQLite database
    '

    Function sqxgettile() As Boolean

        Dim osql As String
        Dim m As Byte()
        Dim fo, fi As Integer
        Dim dibf, dibt As FreeImageAPI.FIBITMAP
        Dim reader As SQLite.SQLiteDataReader


        osql = "x = " & sqlx & " AND y = " & sqly & " AND z = " & sqlz

        ' With 512-pixel source tiles, one stored tile covers a 2x2 block of 256-pixel tiles at
        ' the same z. Integer division finds that stored tile: for example, sqlx=5 and sqly=2 read
        ' the row x=2, y=2.
        If oorxt = 512 Then
            osql = "x = " & (sqlx \ 2) & " AND y = " & (sqly \ 2) & " AND z = " & sqlz
        End If

        sqlcommand.CommandText = "SELECT image FROM tiles WHERE " + osql  ' x,y,z,image

        reader = sqlcommand.ExecuteReader
        If Not reader.HasRows Then
            reader.Close()
            Return False
        End If

        While reader.Read()
            m = reader.Item(0)
        End While
        reader.Close()

        ' write as is to temporary file

        IO.File.WriteAllBytes(sqltemptile, m)

        ' is it 512x512 ? Select 1/4
        If oorxt = 512 Then
            dibf = FreeImageAPI.FreeImage.Load(FreeImageAPI.FreeImage.GetFileType(sqltemptile, 0), sqltemptile, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            fo = 0
            fi = 0
            ' Odd coordinates take the right or lower half. In the example above, x=5 gives fo=256
            ' and y=2 gives fi=0, so the copy is the top-right quarter (256,0)-(512,256), which is
            ' saved back over the temporary file as PNG.
            If sqlx Mod 2 = 1 Then
                fo = 256
            End If
            If sqly Mod 2 = 1 Then
                fi = 256
            End If
            dibt = FreeImageAPI.FreeImage.Copy(dibf, fo, fi, fo + 256, fi + 256)
            FreeImageAPI.FreeImage.Save(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, dibt, sqltemptile, FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.DEFAULT)

            FreeImageAPI.FreeImage.Unload(dibf)
            FreeImageAPI.FreeImage.Unload(dibt)
        End If

        Return True

    End Function

    Sub sqxputdib(ByVal dib As FreeImageAPI.FIBITMAP)
        Dim osql As String
        Dim oex As Boolean

        osql = "x = " & sqlx & " AND y = " & sqly & " AND z = " & sqlz & " "

        ldisptt(osql)
        ' The existence check runs on the old command before it is replaced. This decides between
        ' INSERT and UPDATE, because the primary key would reject a second INSERT.
        oex = sqxtileexists()

        sqlcommand.Dispose()
        ' A new command starts with an empty Parameters collection, so @image is never added a
        ' second time to a command used before.
        sqlcommand = sqlconnect.CreateCommand()
        If Not oex Then
            sqlcommand.CommandText = _
                "INSERT INTO tiles (x,y,z,image) VALUES(" & CStr(sqlx) & "," & CStr(sqly) & "," & CStr(sqlz) & ",@image" & ")" ' x,y,z,image
            sqlcommand.Parameters.Add(sqlmodule.DibToBlob("@image", dib))
        Else
            sqlcommand.CommandText = _
                        "UPDATE tiles SET image = @image WHERE " & osql ' x,y,z,image
            sqlcommand.Parameters.Add(sqlmodule.DibToBlob("@image", dib))
        End If
        sqlcommand.ExecuteNonQuery()

    End Sub

    Sub sqxputtile()
        Dim osql As String
        Dim oex As Boolean
        osql = "x = " & sqlx & " AND y = " & sqly & " AND z = " & sqlz

        ldisptt(osql)
        ' This follows the same steps as sqxputdib, but the blob is built from the bytes of
        ' sqltemptile, such as a file filled by sqxgettile.
        oex = sqxtileexists()


        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand()
        If Not oex Then
            sqlcommand.CommandText = _
                "INSERT INTO tiles (x,y,z,image) VALUES(" & CStr(sqlx) & "," & CStr(sqly) & "," & CStr(sqlz) & ",@image" & ")" ' x,y,z,image
            sqlcommand.Parameters.Add(sqlmodule.ImageToBlob("@image", sqltemptile))
        Else
            sqlcommand.CommandText = _
                        "UPDATE tiles SET image = @image WHERE " & osql ' x,y,z,image
            sqlcommand.Parameters.Add(sqlmodule.ImageToBlob("@image", sqltemptile))
        End If
        sqlcommand.ExecuteNonQuery()

    End Sub

    Function ImageToBlobx(ByVal id As String, ByVal filePath As String) As System.Object

        Dim fs As New IO.FileStream(filePath, _
          IO.FileMode.Open, IO.FileAccess.Read)
        Dim br As New IO.BinaryReader(fs)
        ' The whole file is read into memory and passed as a binary parameter named @image,
        ' whatever value id holds.
        Dim imgBytes() As Byte = br.ReadBytes(fs.Length)
        br.Close()
        fs.Close()
        Return (New SQLite.SQLiteParameter("@image", CType(imgBytes, System.Object)) _
        With {.DbType = DbType.Binary, _
              .Value = imgBytes})
    End Function

End Module
