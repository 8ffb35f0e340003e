Option Explicit On

''' <summary>
''' Open Location Code ("plus code") encoding, as the open specification defines it.
''' </summary>
Module olc

  Private Const olc_alphabet As String = "23456789CFGHJMPQRVWX"

  ''' <summary>
  ''' Plus code of lat, lon with codelen digits (2, 4, 6, 8, 10 or more; 10 gives a cell of about
  ''' 14 metres). For example 47.365590, 8.524997 with 10 digits gives 8FVC9G8F+6X.
  ''' </summary>
  Friend Function OLCEncode(ByVal lat As Double, ByVal lon As Double, ByVal codelen As Integer) As String
    ' Pair digits step by 20 in both directions down to 1/8000 degree; grid digits after the
    ' tenth split a cell into 4 columns and 5 rows.
    Const pair_precision As Long = 8000
    Const grid_rows As Long = 5
    Const grid_cols As Long = 4
    Const grid_len As Integer = 5
    Dim latval, lonval As Long
    Dim code As String = ""
    Dim i As Integer
    Dim latprec As Double

    If codelen < 2 Then codelen = 2
    If codelen < 10 And codelen Mod 2 = 1 Then codelen = codelen + 1
    If codelen > 15 Then codelen = 15
    ' Latitude is clipped to -90..90 and longitude wrapped into -180..180.
    If lat < -90 Then lat = -90
    If lat > 90 Then lat = 90
    lon = lon - 360 * Math.Floor((lon + 180) / 360)
    ' The north pole is encoded as the cell just below it.
    If lat = 90 Then
      If codelen <= 10 Then
        latprec = Math.Pow(20, Math.Floor(codelen / -2) + 2)
      Else
        latprec = Math.Pow(20, -3) / Math.Pow(grid_rows, codelen - 10)
      End If
      lat = lat - latprec
    End If

    latval = CLng(Math.Floor(Math.Round((lat + 90) * pair_precision * 3125 * 1000000.0) / 1000000.0))
    lonval = CLng(Math.Floor(Math.Round((lon + 180) * pair_precision * 1024 * 1000000.0) / 1000000.0))

    If codelen > 10 Then
      ' All five grid digits are made; the ones past codelen are cut off at the end.
      For i = 1 To grid_len
        code = Mid(olc_alphabet, CInt((latval Mod grid_rows) * grid_cols + (lonval Mod grid_cols)) + 1, 1) & code
        latval = latval \ grid_rows
        lonval = lonval \ grid_cols
      Next
    Else
      latval = latval \ 3125
      lonval = lonval \ 1024
    End If
    For i = 1 To 5
      code = Mid(olc_alphabet, CInt(lonval Mod 20) + 1, 1) & code
      code = Mid(olc_alphabet, CInt(latval Mod 20) + 1, 1) & code
      latval = latval \ 20
      lonval = lonval \ 20
    Next
    code = Left(code, 8) & "+" & Mid(code, 9)
    If codelen >= 8 Then Return Left(code, codelen + 1)
    ' Short codes are padded with zeros up to the separator.
    Return Left(code, codelen) & New String("0"c, 8 - codelen) & "+"
  End Function

End Module
