' Stores overlay images in an SQLite table named overlays, with one row per integer key taken from
' sqlx. sqvstart opens the file, creating the table when the file is new, and sqvend closes it. In
' between, sqvgetdib reads an overlay as a PNG bitmap and sqvputdib inserts one. It uses the same
' global connection and command as sqtmodule, so opening one database here replaces whatever
' connection was held there.
Option Explicit On
Imports System.IO
Imports FreeImageAPI
Module sqvmodule
    Public Function sqvstart(ByVal sqlpath As String, ByVal read_only As Boolean) As Boolean
        sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temp" & logno & ".png"
        sqlconnect = New SQLite.SQLiteConnection
        sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";"
        If read_only Then
            sqlconnect.ConnectionString = "Data Source=" & sqlpath & ";Read Only=True;"
        End If
        sqlcommand = sqlconnect.CreateCommand
        ' Open creates a missing file, so the table is only created when the file did not exist
        ' before.
        If System.IO.File.Exists(sqlpath) Then
            sqlconnect.Open()
        Else
            sqlconnect.Open()
            sqlcommand.CommandText = "CREATE TABLE overlays (x int,  image blob, PRIMARY KEY (x));"
            sqlcommand.ExecuteNonQuery()
        End If
        sqlopen = sqlpath
    End Function
    Public Sub sqvend(ByVal read_only As Boolean)
        sqlcommand.Dispose()
        sqlconnect.Close()
        SQLite.SQLiteConnection.ClearPool(sqlconnect)
        SQLite.SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        sqlopen = ""
    End Sub

    Public Function sqvgetdib() As FIBITMAP
        Dim w = "x = " & sqlx

        sqlcommand.CommandText = "SELECT image FROM overlays WHERE " & w
        Dim dr = sqlcommand.ExecuteReader
        Dim data() As Byte
        sqvgetdib.SetNull()
        ' Returns a null bitmap when no overlay has this key.
        If dr.HasRows = False Then
            dr.Close()
            sqvgetdib = sqvgetdib
            Exit Function
        Else
            Do While dr.Read
                data = dr(0)
            Loop
        End If

        dr.Close()

        Dim mstream = FreeImage.OpenMemory(0, UBound(data) + 1)
        Dim res = FreeImage.WriteMemory(data, UBound(data) + 1, 1, mstream)
        If Not FreeImage.SeekMemory(mstream, 0, SeekOrigin.Begin) Then
            lmsgbox("SQL seek failed")
            End
        End If
        ' Overlays are always decoded as PNG, and the program ends if decoding fails.
        sqvgetdib = FreeImage.LoadFromMemory(FREE_IMAGE_FORMAT.FIF_PNG, mstream, 0)
        If sqvgetdib.IsNull Then
            lmsgbox("SQL FIload failed")
            End
        End If
        FreeImage.CloseMemory(mstream)
    End Function
    Public Sub sqvputdib(ByVal dib As FIBITMAP)
        ' assumes sqlx set

        If sqlcommand IsNot Nothing Then sqlcommand.Dispose()
        sqlcommand = sqlconnect.CreateCommand
        ' Because x is the primary key, inserting a key that already exists raises an error
        ' instead of replacing the image.
        sqlcommand.CommandText = "INSERT INTO overlays (x,image) " &
            "VALUES(" & sqlx & "," & "@image" & ")"
        sqlcommand.Parameters.Add(DibToBlob("@image", dib, False))
        sqlcommand.ExecuteNonQuery()
    End Sub

End Module
