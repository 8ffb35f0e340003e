' Reads a plain-text map calibration file line by line, collecting the image file name, the
' calibration points (map coordinates plus pixel positions) and one coordinate-system line. The
' projection code on that line decides how lat/lon are filled: they are copied directly, or
' inverted through a grid built in the next free grids slot. State is shared through module arrays
' and flags (plon, plat, pix, piy, lat, lon, jpts, anquet_corners, indatn, grids, p2p). The
' coordsys line must come after the point lines, because it only converts the jpts points read so
' far. Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports MAPC2MAPC.Module1
Imports System.IO
Imports System.Data.OleDb
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits Form

    Private Sub gettab(ByVal gfile As String)
        Dim inx As Integer, tline As String, res As Boolean, jstring As String
        Dim dum(20) As String, ipath2 As String
        Dim t As Integer, tt As Double
        disptt("Map name is " & (fname))
        indatn = "WGS 84"
        w1 = 0.0#
        jpts = 0
        tt = 0.0
        ' Assumed true until a point label or the final point count disproves it.
        anquet_corners = True

        inx = FreeFile()
        FileOpen(inx, gfile, OpenMode.Input)
        tline = ""
        res = False
        Do While res = False
            ' The loop runs until getline sets res; lowercasing makes every prefix test below
            ' case-insensitive.
            jstring = LCase(Trim(getline(tline, inx, res)))
            If Microsoft.VisualBasic.Left(jstring, 4) = "file" Then
                jstring = Replace(jstring, "file ", "")
                ' Only the quote characters are removed, so any folder part of the name is kept.
                ipath2 = Replace(jstring, """", "")
                disptt("filename =" & fname)
            End If
            If Microsoft.VisualBasic.Left(jstring, 4) = "type" Then
                jstring = Trim(Replace(jstring, "type ", ""))
                If LCase(Replace(jstring, """", "")) <> "raster" Then
                    ' End stops the whole application, not just this routine.
                    lmsgbox("Only Raster types supported")
                    End
                End If

            End If
            '  data in (2,3)(200,-500)(10,75)

            If Microsoft.VisualBasic.Left(jstring, 1) = "(" Then
                ' Point lines supply longitude, latitude and pixel x, y from dum positions 2, 3, 5
                ' and 6.
                text_parse(jstring, False, "(,)(,)", dum)
                jpts = jpts + 1
                plon(jpts) = Val(dum(2))
                plat(jpts) = Val(dum(3))
                pix(jpts) = Val(dum(5))
                piy(jpts) = Val(dum(6))
                ' Points one to four must carry the labels tl, tr, br, bl in that order, or the
                ' corner flag is cleared.
                If jpts = 1 Then
                    If InStr(jstring, """tl""", CompareMethod.Text) = 0 Then
                        anquet_corners = False
                    End If
                End If

                If jpts = 2 Then
                    If InStr(jstring, """tr""", CompareMethod.Text) = 0 Then
                        anquet_corners = False
                    End If
                End If
                If jpts = 3 Then
                    If InStr(jstring, """br""", CompareMethod.Text) = 0 Then
                        anquet_corners = False
                    End If
                End If
                If jpts = 4 Then
                    If InStr(jstring, """bl""", CompareMethod.Text) = 0 Then
                        anquet_corners = False
                    End If
                End If
            End If
    
            'coordsys 8 , 83 , 1 , 0 , 118.766666666667 , 30.6333333333333 , 39500	'file example - grid if Lambcc 
            'ie Type inverse
            'Coordsys USTM 9 12N 

            If Microsoft.VisualBasic.Left(jstring, 8) = "coordsys" Then
                indatn = "wgs 84"
                ' dum(4) holds the projection code and dum(5) the datum number used for the
                ' lookups below.
                text_parse(jstring, False, "   ,,,,,,,,,,,", dum)
                If Val(dum(4)) = 1 Then 'simple datum
                    For t = 1 To jpts
                        lat(t) = plat(t)
                        lon(t) = plon(t)
                    Next t
                    ' If several table entries match, the last one wins.
                    For t = 1 To ntd
                        If Val(dum(5)) = tdno(t) Then
                            'datum found
                            indatn = datums(tdnd(t)).name
                            disptt("Tab datum matched to " & indatn)
                        End If
                    Next t
                ElseIf Val(dum(4)) = 8 Then '  grid result 
                    ' coordsys 8 , 39 , 1 , 0 , 2.337229 , 0.0000000 , -3.5823043 ,  2.337207 , 0.0000000 ,  5.6542597 ,  0.000000000 ,  5.6849640 ,   -217.000,    -86.000, 1e+038
                    ' get grid for inverse 
                    ' probably should have tol lat and lon the same
                    'acounts for most
                    ' UTM does not use tolat so no adjust and tolon same also so does not matter
                    For t = 1 To ntd
                        If Val(dum(5)) = tdno(t) Then
                            'datum found
                            indatn = datums(tdnd(t)).name
                            grids(grcount + 1).grdatum = datums(tdnd(t))
                            disptt("Tab datum matched to " & indatn)
                        End If
                    Next t

                    ' The new grid takes the slot after grcount without incrementing grcount, so
                    ' each call reuses that same slot.
                    grno = grcount + 1
                    grids(grno).grt = 1
                    grids(grno).grmade = True
                    ' Origin latitude comes from dum(8) and origin longitude from dum(7), reversed
                    ' from their order on the line.
                    grids(grno).grtolat = Val(dum(8))
                    grids(grno).grtolon = Val(dum(7))
                    grids(grno).grsf = Val(dum(9))
                    grids(grno).grfe = Val(dum(10))
                    grids(grno).grfn = Val(dum(11))
                    ' p2p matches datum to grid
                    finddatum(indatn, p2p.datum)
                    p2p.grid = grno
                    For t = 1 To jpts
                        p2p.zone = CStr(0)
                        ' Each point's grid easting and northing in plon and plat is inverted to
                        ' geographic lat and lon using zone "0".
                        g2ll(grids(grno), CStr(0), plat(t), plon(t), lat(t), lon(t))
                    Next t
                    ' The matched datum stays in grids(grno).grdatum and p2p.datum; only the name
                    ' variable is reset here.
                    indatn = "WGS 84"

                ElseIf Val(dum(4)) = 3 Or Val(dum(4)) = 2003 Then '  lambcc case
                    ' This is a text comparison, so a value such as "1002.0" does not match.
                    If dum(5) = "1002" Then
                        tt = 2.337229 'add to tol lon to emulate mid meridian
                    End If
                    For t = 1 To ntd
                        If Val(dum(5)) = tdno(t) Then
                            'datum found
                            indatn = datums(tdnd(t)).name
                            grids(grcount + 1).grdatum = datums(tdnd(t))
                            disptt("Tab datum matched to " & indatn)
                        End If
                    Next t
                    grno = grcount + 1
                    grids(grno).grt = 2
                    grids(grno).grmade = True
                    grids(grno).grtolat = Val(dum(8))
                    grids(grno).grtolon = Val(dum(7))
                    grids(grno).grlat1 = Val(dum(9))
                    grids(grno).grlat2 = Val(dum(10))
                    grids(grno).grfe = Val(dum(11))
                    grids(grno).grfn = Val(dum(12))
                    ' tt is 0 unless datum 1002 was seen, e.g. an origin longitude of 0 becomes
                    ' 2.337229.
                    grids(grno).grtolon = grids(grno).grtolon + tt
                    finddatum(indatn, p2p.datum)
                    p2p.grid = grno
                    For t = 1 To jpts
                        p2p.zone = CStr(0)
                        g2ll(grids(grno), CStr(0), plat(t), plon(t), lat(t), lon(t))
                    Next t
                    indatn = "WGS 84"
                Else
                    ' Any projection code other than 1, 8, 3 or 2003 ends the program.
                    lmsgbox("Unsupported tab projection")
                    End
                End If

            End If
       

        Loop
        FileClose(inx)

        ' A file with three or five points therefore never counts as having corners.
        If jpts <> 4 Then anquet_corners = False

        If indatn = "WGS84" Then indatn = "WGS 84"
        ' The resolved datum goes into indati for later use.
        finddatum(indatn, indati)
        ' The image is expected beside the calibration file; with no file line, only fstem and a
        ' backslash remain.
        ipath = fstem & "\" & ipath2
        disptt("Map has " & jpts & " calibration points")
    End Sub

End Class
