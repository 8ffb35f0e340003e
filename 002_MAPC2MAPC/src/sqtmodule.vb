' Stores map tiles in an SQLite file, with a catalogue table myMAPS listing one tile table per
' finished run. sqtstart must run first: it opens or creates the database at preft2p and cleans up
' the map name. It reads myMAPS to pick the next id and table suffix, and for writing creates a
' fresh tile table. The tile functions take their key from the shared sqlx, sqly and sqlz. They
' read a tile into a FreeImage bitmap or the temp file, or write one by insert or update. sqtend
' must run last: it indexes the table, adds the catalogue row using the id, name and table kept in
' module fields, and closes the connection.
Option Explicit On
Imports System.IO
Imports FreeImageAPI
Imports System.Drawing.Imaging
Module sqtmodule
    Public sqtcommand As SQLite.SQLiteCommand

    ''' <summary>
    ''' sqtmapname is the cleaned-up map name and sqttable the tile table in use, both set by
    ''' sqtstart and read by every later call.
    ''' </summary>
    Dim sqtpath, sqtmapname, sqttable As String
    ''' <summary>
    ''' sqtid becomes the highest catalogue id seen, and sqtmid the highest numeric table suffix
    ''' already used for this map name.
    ''' </summary>
    Dim sqtid, sqtmid As Integer
    Dim i As Integer

    Public Function sqtstart(ByVal sqtname As String, ByVal read_only As Boolean) As Boolean
        sqtpath = preft2p
        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temp.png"
        ' These removals and the regex leave only word characters, so the name can be placed
        ' unquoted in SQL. For example "25k-Alps (v2)" becomes "25kAlpsv2".
        sqtname = Replace(sqtname, "-", "")
        sqtname = Replace(sqtname, " ", "")
        sqtname = Replace(sqtname, "(", "")
        sqtname = Replace(sqtname, ")", "")
        sqtname = Replace(sqtname, "=", "")
        sqtname = Replace(sqtname, ",", "")
        sqtname = Replace(sqtname, "+", "")
        sqtname = Replace(sqtname, "*", "")
        sqtname = Replace(sqtname, "!", "")
        sqtname = System.Text.RegularExpressions.Regex.Replace(sqtname, "\W", "")
        ' A name starting with a digit gets the prefix "MAP_", so "25kAlpsv2" becomes
        ' "MAP_25kAlpsv2" and is still a usable table name.
        If Left(sqtname, 1) >= "0" And Left(sqtname, 1) <= "9" Then sqtname = "MAP_" & sqtname

        ' Existence is recorded before Open, because opening a writable connection creates the
        ' file.
        Dim v = File.Exists(sqtpath)
        ' Read-only mode cannot create anything, so a missing file ends the program.
        If read_only And (v = False) Then
            lmsgbox("File does not exist " & sqtpath)
            End
        End If

        sqlconnect = New SQLite.SQLiteConnection
        sqlconnect.ConnectionString = "Data Source=" & sqtpath & ";"
        If read_only Then
            sqlconnect.ConnectionString = "Data Source=" & sqtpath & ";Read Only=True;"
        End If
        sqlcommand = sqlconnect.CreateCommand

        sqlconnect.Open()
        Dim dr As SQLite.SQLiteDataReader = Nothing

        sqtid = 0
        sqtmid = 0
        sqtmapname = sqtname
        If v Then
            Try
                sqlcommand.CommandText = "SELECT id,mapname,maptable  " &
            "FROM myMAPS;  "
                dr = sqlcommand.ExecuteReader

                ' Each catalogue row raises sqtid if its id is larger. Rows with the same map name
                ' also give their suffix: table "Alps3" minus "Alps" leaves "3", so sqtmid becomes
                ' at least 3.
                While dr.Read
                    i = Val(dr(0))
                    sqtid = max(sqtid, i)
                    Dim a As String = CStr(dr(1))
                    Dim m As String = CStr(dr(2))
                    If a = sqtmapname Then
                        sqtmid = max(sqtmid, CInt(Val(Replace(m, a, ""))))
                    End If
                End While

                dr.Close()
            Catch e As Exception
                If dr IsNot Nothing Then dr.Close()
                If MsgBox(sqtpath & " invalid, myMAPS table missing", vbOKCancel) = vbCancel Then End
                If read_only = False Then
                    sqlcommand.CommandText = "CREATE TABLE IF NOT EXISTS myMAPS (id integer, mapname text, maptable text,zoomlevels text, info text); "
                    sqlcommand.ExecuteNonQuery()
                End If
            End Try
        Else
            ' New file: the catalogue is created empty, and sqttable is reassigned below.
            sqttable = sqtmapname & "1"
            sqlcommand.CommandText = "CREATE TABLE myMAPS (id integer, mapname text, maptable text,zoomlevels text, info text); "
            sqlcommand.ExecuteNonQuery()
            sqttable = sqtname & sqtmid
        End If

        ' Each run gets a new id. A writing run gets a new table; with suffix 3, for example, this gives table
        ' "Alps4", so earlier tables are never overwritten. A read-only run opens "Alps3".
        sqtid = sqtid + 1
        If read_only Then sqttable = sqtmapname & sqtmid Else sqttable = sqtmapname & (sqtmid + 1)
        If read_only = False Then
            ' A table with the chosen name that already exists has no catalogue entry for this
            ' map, so it is treated as left over from a run that never reached sqtend.
            sqlcommand.CommandText = "SELECT tbl_name  " &
                "FROM sqlite_master WHERE type=""table"" AND tbl_name= @tblname;  "
            sqlcommand.Parameters.AddWithValue("@tblname", sqttable)
            dr = sqlcommand.ExecuteReader
            ' Clearing the parameters keeps @tblname from being sent with later commands that
            ' reuse sqlcommand.
            sqlcommand.Parameters.Clear()
            If dr.Read Then
                lmsgbox("dropping incomplete table " & sqttable)
                dr.Close()
                sqlcommand.CommandText = "DROP TABLE " & sqttable & ";"
                sqlcommand.ExecuteNonQuery()
            Else
                dr.Close()
            End If

            sqlcommand.CommandText = "CREATE TABLE " & sqttable & " (z integer, x integer, y integer, image blob,lon1 real,lat1 real,lon2 real,lat2 real);"
            sqlcommand.ExecuteNonQuery()
            ' These start values form an empty range, so sqtend lists no zoom levels unless other
            ' code changes them.
            sqlminzoom = 100
            sqlmaxzoom = 0
        End If
        ' sqlopen holds the open path until sqtend clears it.
        sqlopen = sqtpath
    End Function
    Public Function sqtend(ByVal read_only As Boolean) As String
        If read_only = False Then
            ' Any error from the CREATE INDEX is swallowed, so the catalogue row is still written.
            sqlcommand.CommandText = "CREATE INDEX " & sqttable & "_ind on " & sqttable & " (x,y,z);"
            Try
                sqlcommand.ExecuteNonQuery()
            Catch ex As Exception

            End Try
            ' enter in index
            Dim zoomlevels As String = ""
            ' With zoom 10 to 12 the loop builds ",10,11,12", and Mid drops the leading comma to
            ' give "10,11,12". An empty range gives "".
            For zl As Integer = sqlminzoom To sqlmaxzoom
                zoomlevels = zoomlevels & "," & zl
            Next
            zoomlevels = Mid(zoomlevels, 2)
            sqlcommand.CommandText = "INSERT INTO myMAPS (id , mapname , maptable ,zoomlevels  , info ) " &
            "values (" & sqtid & ",@mapname,@maptable,@zoomlevels,@info);"
            sqlcommand.Parameters.AddWithValue("@mapname", sqtmapname)
            sqlcommand.Parameters.AddWithValue("@maptable", sqttable)
            sqlcommand.Parameters.AddWithValue("@zoomlevels", zoomlevels)
            sqlcommand.Parameters.AddWithValue("@info", CStr(Now))
            sqlcommand.ExecuteNonQuery()
        End If
        ' now close     sqlcommand
        sqlcommand.Dispose()
        sqlconnect.Close()
        SQLite.SQLiteConnection.ClearPool(sqlconnect)
        SQLite.SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        sqlopen = ""
        ' The table name is returned so the caller knows where this run's tiles went.
        Return sqttable
    End Function
    Public Function sqttileexists() As Boolean
        ' The tile key comes from the shared sqlx, sqly and sqlz, which the caller must set first.
        Dim w = "x=" & sqlx & " AND y = " & sqly & " AND z = " & sqlz

        sqlcommand.CommandText = "SELECT * FROM " & sqttable & " WHERE " & w
        Dim dr = sqlcommand.ExecuteReader
        Dim temp As Boolean = dr.HasRows

        dr.Close()
        sqttileexists = temp

    End Function

    ''' <summary>
    ''' Returns a null bitmap when the tile is absent. If several rows match, the last one read is
    ''' used.
    ''' </summary>
    Public Function sqtgetdib() As FIBITMAP
        Dim w = "x=" & sqlx & " AND y = " & sqly & " AND z = " & sqlz

        sqlcommand.CommandText = "SELECT image FROM " & sqttable & " WHERE " & w
        Dim dr = sqlcommand.ExecuteReader
        Dim data() As Byte
        sqtgetdib.SetNull()
        If dr.HasRows = False Then
            dr.Close()
            sqtgetdib = sqtgetdib
            Exit Function
        Else
            Do While dr.Read
                data = dr(0)
            Loop
        End If

        dr.Close()

        ' The blob is copied into a FreeImage memory stream and rewound, because loading reads
        ' from the current position.
        Dim mstream = FreeImage.OpenMemory(0, UBound(data) + 1)
        Dim res = FreeImage.WriteMemory(data, UBound(data) + 1, 1, mstream)
        If Not FreeImage.SeekMemory(mstream, 0, SeekOrigin.Begin) Then
            lmsgbox("SQL seek failed")
            End
        End If
        Dim temp9 As FIBITMAP
        ' A first byte of 255 marks JPEG data; anything else is decoded as PNG. Either decode
        ' failure ends the program.
        If data(0) = 255 Then
            temp9 = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_JPEG, mstream, 0)
        Else
            temp9 = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_PNG, mstream, 0)
        End If
        If temp9.IsNull Then
            lmsgbox("SQL FIload failed")
            End
        End If
        FreeImage.CloseMemory(mstream)
        Return temp9
    End Function
    ''' <summary>
    ''' Writes the tile bytes to sqltemptile and returns True, or returns False without touching the
    ''' file when the tile is absent.
    ''' </summary>
    Public Function sqtgettile() As Boolean
        Dim w = "x=" & sqlx & " AND y = " & sqly & " AND z = " & sqlz

        sqlcommand.CommandText = "SELECT image FROM " & sqttable & " WHERE " & w
        Dim dr = sqlcommand.ExecuteReader
        Dim data() As Byte
        If dr.HasRows = False Then
            dr.Close()
            Return False
        Else
            Do While dr.Read
                data = dr(0)
            Loop
        End If

        dr.Close()
        File.WriteAllBytes(sqltemptile, data)

        Return True
    End Function
    ''' <summary>
    ''' The first row's columns come in the schema order z, x, y.
    ''' </summary>
    Public Sub sqtfirst()
        ' get first tile
        sqlcommand.CommandText = "SELECT * FROM " & sqttable & ";  "
        Dim dr = sqlcommand.ExecuteReader
        If dr.Read Then
            sqlz = CInt(dr(0))
            sqlx = CInt(dr(1))
            sqly = CInt(Val(dr(2)))
            ' Flips y between top-origin and bottom-origin row numbering. For example, at z=3 a
            ' stored y of 2 becomes 8-1-2=5.
            sqly = CInt(2 ^ sqlz - 1 - sqly)
        End If
        dr.Close()
    End Sub
    ''' <summary>
    ''' Updates the image when the tile exists ("R") and inserts a new row otherwise ("W").
    ''' </summary>
    Public Sub sqtputtile()
        If sqttileexists() Then
            sqtputtile("R")
        Else
            sqtputtile("W")
        End If
    End Sub
    Public Sub sqtputtile(ByVal wtmode As Char)
        ' assumes sqlx ,sqly,sqlz ,sqltemptile set

        Dim w = "x=" & sqlx & " AND y = " & sqly & " AND z = " & sqlz

        ' A new command is created so that parameters added by earlier calls are not carried into
        ' this statement.
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand
        If CStr(wtmode) = "W" Then
            'WRITE
            Dim lon1, lon2, lat1, lat2 As Double
            ' The points (x, y+1) and (x+1, y) give two opposite corners of the tile, stored with
            ' the new row.
            xyz2ll(sqlx, sqly + 1, sqlz, lon1, lat1)
            xyz2ll(sqlx + 1, sqly, sqlz, lon2, lat2)
            sqlcommand.CommandText = "INSERT INTO " & sqttable & " (z,x,y,image,lon1,lat1,lon2,lat2) " &
                "VALUES(" & sqlz & "," & sqlx & "," & sqly & "," &
                "@image," & lstr(lat1) & "," & lstr(lon1) & "," &
                lstr(lat2) & "," & lstr(lon2) & ");"
            sqlcommand.Parameters.Add(ImageToBlob("@image", sqltemptile))
            sqlcommand.ExecuteNonQuery()
        Else
            'UPDATE
            sqlcommand.CommandText = "UPDATE " & sqttable & " SET image = @image WHERE " & w
            sqlcommand.Parameters.Add(ImageToBlob("@image", sqltemptile))
            sqlcommand.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Same existence check as sqtputtile, but the image comes from a bitmap instead of the temp
    ''' file.
    ''' </summary>
    Public Sub sqtputdib(ByVal dib As FIBITMAP)
        If sqttileexists() Then
            sqtputdib(dib, "R")
        Else
            sqtputdib(dib, "W")
        End If
    End Sub
    Public Sub sqtputdib(ByVal dib As FIBITMAP, ByVal wtype As Char)
        ' assumes sqlx ,sqly,sqlz set

        Dim w = "x=" & sqlx & " AND y = " & sqly & " AND z = " & sqlz

        ' The command is recreated for the same reason as in sqtputtile.
        sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand
        If CStr(wtype) = "W" Then
            'WRITE
            Dim lon1, lon2, lat1, lat2 As Double
            xyz2ll(sqlx, sqly + 1, sqlz, lon1, lat1)
            xyz2ll(sqlx + 1, sqly, sqlz, lon2, lat2)
            sqlcommand.CommandText = "INSERT INTO " & sqttable & " (z,x,y,image,lon1,lat1,lon2,lat2) " &
                "VALUES(" & sqlz & "," & sqlx & "," & sqly & "," &
                "@image," & lstr(lat1) & "," & lstr(lon1) & "," &
                lstr(lat2) & "," & lstr(lon2) & ");"
            sqlcommand.Parameters.Add(DibToBlob("@image", dib))
            sqlcommand.ExecuteNonQuery()
        Else
            'UPDATE
            sqlcommand.CommandText = "UPDATE " & sqttable & " SET image = @image WHERE " & w
            sqlcommand.Parameters.Add(DibToBlob("@image", dib))
            sqlcommand.ExecuteNonQuery()
        End If
    End Sub
End Module
