' Reads a calibration text file and turns each point line into a pixel position plus a latitude
' and longitude in degrees, filling pix, piy, lon, lat, plat and plon. It also sets the shared p2p
' grid, zone and datum. Projection and datum lines must come before the point lines, because each
' point is converted using the inproj and indati values already read. The first point also fixes
' the grid that every later point uses. The file is deleted once it has been read.
Imports System
Imports System.IO

Module rmapcalmodule
    Friend Sub rmapcal(ByVal cfile As String)
        Dim I, np, no As Integer
        Dim para(20) As String
        ' Clear shared state left over from an earlier calibration, so that jpts can grow again
        ' from zero through max.
        jpts = 0
        hemis = False
        p2ll.grid = 0
        I = FreeFile()
        FileOpen(I, cfile, OpenMode.Input, OpenAccess.Read)
        Do Until EOF(I)
            text_parse(LineInput(I), True, "=,,,,,,,,,,,", para)
            If LCase(para(1)) = "projection" Then
                inproj = LCase(para(3))
                ' A UTM line marks the southern hemisphere when its fifth field is anything other
                ' than "n".
                If inproj = "utm" Then hemis = (LCase(para(5)) <> "n")
                If inproj = "lambert 93" Then
                    'this is for a -VC file where 
                    'inproj=epsg2154
                    For ig = 1 To grcount
                        If "EPSG2154" = Left(UCase(grids(ig).grname), 8) Then
                            'standard input grid 
                            grno = ig
                            p2p.grid = ig
                            Exit For
                        End If
                    Next
                End If
            End If
            If LCase(para(1)) = "datum" Then
                indatn = LCase(para(2))
                Form1.finddatum(indatn, indati)
                p2p.datum = indati
            End If
            If Len(para(1)) = 2 And Left(LCase(para(1)), 1) = "p" Then
                ' The digit after "p" gives a 1-based index, so "p0" fills slot 1 and "p3" fills
                ' slot 4. Only the last character is read, so jpts ends at the highest index seen.
                np = CInt(Val(Right(para(1), 1)) + 1)
                jpts = max(jpts, np)
                pix(np) = Val(para(2))
                piy(np) = Val(para(3))
                lon(np) = Val(para(5))
                lat(np) = Val(para(6))
                If inproj = "mercator" Then
                    ' Values whose magnitude is above 100 cannot be degrees of latitude, so they are taken as
                    ' spherical Mercator metres on a radius of 6378137. For example, 0 m gives 0
                    ' degrees.
                    If (Math.Abs(lat(np)) > 100) Then
                        plat(np) = lat(np) / 6378137
                        plon(np) = lon(np) / 6378137
                        'start check on co-ordinate sense
                        lat(np) = (2 * Math.Atan(Math.Exp(plat(np))) - kpi / 2) / kdeg2rad
                        lon(np) = plon(np) / kdeg2rad
                        p2p.grid = -8

                    Else
                        plat(np) = lat2merc(lat(np))
                        plon(np) = lon(np) * kdeg2rad
                        p2p.grid = -3
                    End If
                ElseIf inproj = "utm" Then
                    plat(np) = lat(np)
                    ' Southern UTM northings carry the standard false northing of 10,000,000 m,
                    ' which is removed here before conversion.
                    If (hemis) Then plat(np) = plat(np) - 10000000.0#
                    plon(np) = lon(np)
                    no = CInt(Val(para(4)))
                    p2p.grid = -2
                    p2p.zone = CStr(no)
                    utmx2ll(no, plat(np), plon(np), datums(indati).da, datums(indati).df, lat(np), lon(np))
                ElseIf inproj = "lambert 93" Then
                    plat(np) = lat(np)
                    plon(np) = lon(np)
                    g2ll(grids(p2p.grid), "X", plat(np), plon(np), lat(np), lon(np))
                    Form1.finddatum(grids(grno).grdatum.name, p2p.datum)
                Else
                    ' Only the first point chooses the grid. If its values fit a latitude and
                    ' longitude range they are taken as degrees; otherwise the projection name is
                    ' matched to a grid, or the user picks one. For example, a value of 95 fails
                    ' the range test.
                    If np = 1 Then
                        plat(np) = lat(np)
                        plon(np) = lon(np)
                        If Math.Abs(lat(np)) < 90.0# And Math.Abs(lon(np)) <= 180.0# Then
                            p2p.grid = 0
                        Else
                            no = gridmatch(inproj)
                            If no = -1 Then
                                Form55.ShowDialog()
                                If (Not form55ok) Then
                                    ' If the user cancels, the file is closed but not deleted, and
                                    ' the arrays keep any partial results.
                                    FileClose(I)
                                    Exit Sub
                                End If
                                p2p.grid = grno
                                datummatch.add(inproj, grids(grno).grname)
                            Else
                                grno = no
                                p2p.grid = no
                            End If
                            Form1.finddatum(grids(grno).grdatum.name, p2p.datum)
                            g2ll(grids(p2p.grid), "X", plat(np), plon(np), lat(np), lon(np))
                        End If
                        'np=1
                    Else
                        plat(np) = lat(np)
                        plon(np) = lon(np)
                        ' Later points reuse the grid chosen from point 1; with grid 0 they stay
                        ' as given.
                        If p2p.grid <> 0 Then g2ll(grids(p2p.grid), "X", plat(np), plon(np), lat(np), lon(np))
                    End If
                    'np<>1
                End If
                'if "inputprojection"
            End If
            'if 2 characters and point tag
        Loop
        FileClose(I)
        Kill(cfile)
        ' Setting indati here overrides any datum that finddatum took from a grid earlier.
        p2p.datum = indati

    End Sub


End Module
