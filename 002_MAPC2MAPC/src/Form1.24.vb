' Part of the main form: a recursive determinant helper, a local scale estimate from UTM, a report
' of control-point fit errors, and a writer for OziExplorer .map calibration files. The last three
' share form state: the control points in pix/piy with lat/lon (or plat/plon), the count jpts, and
' the current projection p2p with its lat/lon counterpart p2ll. putmap can swap p2p for p2ll while
' it writes and puts it back before returning. Option Compare Text makes string tests such as
' inext <> "p2g" ignore case.
Option Compare Text

Imports System.IO
Imports BitMiracle.LibTiff.Classic
Imports MAPC2MAPC.Module1
Imports MAPC2MAPC.geofunctions
Imports System.Data.SQLite
Imports System.Math
Imports System.Runtime.InteropServices
Imports Ionic.Zip
Imports System.Security.Cryptography

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Determinant by cofactor expansion, one row per recursion depth. Each call raises ld, expands
    ''' along row ld and restores ld on exit. pj(ld, 1..n) lists the columns still in use at that
    ''' depth. Callers pass ld one below the first row and fill pj for that row, so rows ld..ld+n-1
    ''' of a are read. For a 3x3 with ld=0 and pj(1,·)={1,2,3}, row 1 is expanded with signs +,-,+
    ''' against 2x2 minors taken from rows 2 and 3.
    ''' </summary>
    Private Function deter2(ByRef a(,) As Double, ByVal n As Integer, ByRef ld As Integer, ByRef pj(,) As Integer) As Double
        ld += 1
        If n = 1 Then
            deter2 = a(ld, pj(ld, 1))
            ld -= 1
            Exit Function
        End If
        If n = 2 Then
            deter2 = a(ld, pj(ld, 1)) * a(ld + 1, pj(ld, 2)) - a(ld, pj(ld, 2)) * a(ld + 1, pj(ld, 1))
            ld -= 1
            Exit Function
        End If
        ' sn starts at -1, so the first term of each expansion is positive.
        Dim d As Double = 0
        Dim sn As Single = -1
        For j = 1 To n
            Dim n2 = 0
            ' Copy every column except j into the next depth's list, giving the minor for this
            ' cofactor.
            For i = 1 To n
                If (i <> j) Then
                    n2 = n2 + 1
                    pj(ld + 1, n2) = pj(ld, i)
                End If
            Next i
            sn = sn * -1
            d = d + sn * a(ld, pj(ld, j)) * deter2(a, n - 1, ld, pj)
        Next j
        deter2 = d
        ld -= 1
    End Function

    ''' <summary>
    ''' Estimates ByRef mpdn and mpde by central differences through ll2utm, each over 0.01 degrees.
    ''' The point is first moved onto the central meridian of its 6-degree zone.
    ''' </summary>
    Public Sub aspect(ByVal ulat As Double, ByVal ulon As Double, ByRef mpde As Double, ByRef mpdn As Double)
        Dim apx As Double
        Dim apy As Double
        Dim apxe As Double
        Dim apye As Double

        ldisptt("ulon = " & ulon & " aspect " & ulat)

        ' Out-of-range input returns 1 for both outputs, so callers always get nonzero values.
        If (Math.Abs(ulat) > 180) Or (Math.Abs(ulon) > 180) Then
            lmsgbox("Invalid latitude or longitude : wrong grid or datum?")
            mpde = 1
            mpdn = 1
            Exit Sub
        End If

        Dim zone As Short
        Dim ux, uy As Double

        ' Example: ulon=2 gives Int(188/6)=31, so ulon becomes (31-30)*6-3 = 3, the zone's central
        ' meridian.
        zone = Int((ulon + 186.0) / 6.0)
        ulon = (zone - 30) * 6 - 3

        ' ulat is stepped +0.005 and then -0.01, so mpdn is the change in ux across 0.01 degrees
        ' of latitude. The later +0.005 returns ulat to its input value before the longitude step.
        ulat += 0.005
        ll2utm(ulat, ulon, zone, ux, uy)
        apy = ux
        ulat -= 0.01
        ll2utm(ulat, ulon, zone, ux, uy)
        apx = ux

        mpdn = (apy - apx) / 0.01
        ulat += 0.005
        ' The same stencil in longitude, taking the change in uy. ulon is ByVal, so these changes
        ' stay local.
        ulon += 0.005
        ll2utm(ulat, ulon, zone, ux, uy)
        apye = uy
        ulon -= 0.01
        ll2utm(ulat, ulon, zone, ux, uy)
        apxe = uy
        mpde = (apye - apxe) / 0.01

        ldisptt(mpdn & " mpd " & mpde)
    End Sub


    ''' <summary>
    ''' Returns the mean pixel distance between each control point's recorded pixel and the position
    ''' g2xy projects from its plat/plon. The worst point is also reported with a hint on which way
    ''' to move it. When inext is p2g or tfw this check is skipped and 0 is returned.
    ''' </summary>
    Private Function averr() As Single
        Dim ssx As Single
        Dim s, mx, sxp, x0, y0, errx, erry, ss As Double

        If (inext <> "p2g") And (inext <> "tfw") Then
            s = 0
            ' mx starts at 1, so only a point more than one pixel off can be named as the worst.
            mx = 1
            sxp = 0
            For i = 1 To jpts
                g2xy(plat(i), plon(i), x0, y0, p2p)
                ss = Sqrt((pix(i) - x0) ^ 2 + (piy(i) - y0) ^ 2)
                If ss > mx Then mx = ss : sxp = i : errx = pix(i) - x0 : erry = piy(i) - y0
                s = s + ss
            Next
            Dim ave = s / jpts
            ssx = ave
            disptt("Average projection inaccuracy in original grid=" & Format(ave, "####.0000"))
            If (sxp > 0) Then
                disptt("Largest inaccuracy at point " & sxp & " at " & pix(sxp) & " " & piy(sxp) & " " & Format(errx, "####0.0") & " " & lformat(erry, "####0.0"))
                Dim msgtext As String = "Consistency will be improved by moving this point"
                ' errx is recorded minus computed, so a positive value means the recorded pixel
                ' lies to the right and should move left. The y hints follow the same rule.
                If errx > 1 Then msgtext &= " left " & Int(Math.Abs(errx))
                If errx < -1 Then msgtext &= " right " & Int(Math.Abs(errx))
                If (erry > 1) Then msgtext &= " up " & Int(Math.Abs(erry))
                If (erry < -1) Then msgtext &= " down " & Int(Math.Abs(erry))
                disptt(msgtext)
            End If
        End If

        If p2p.grid <> 0 Then
            s = 0
            mx = 1
            sxp = 0
            For i = 1 To jpts
                ll2xy(lat(i), lon(i), x0, y0, p2ll)
                ss = Sqrt((pix(i) - x0) ^ 2 + (piy(i) - y0) ^ 2)
                If ss > mx Then mx = ss : sxp = i
                s = s + ss
            Next
            Dim ave = s / jpts
        End If
        Return ssx
    End Function

    ''' <summary>
    ''' Writes an OziExplorer 2.2 .map file. With mmpath empty the file goes to fstem: fname.map if
    ''' the map changed or the input is not a .map. For a .map input it writes fnamewgs84.map using
    ''' p2ll, or nothing when WGS 84 output is not wanted or the datum is already WGS 84. A
    ''' non-empty mmpath always writes fname.map there.
    ''' </summary>
    Friend Sub putmap(ByVal mmpath As String)
        Dim fn2, s, ss As String
        Dim fne As Integer
        Dim h, j As Integer
        Dim a As Double
        Dim plas(104) As Double
        Dim plos(104) As Double
        Dim pt2 As world
        ' Saved so that p2p can be restored after the possible switch to p2ll, on both the cancel
        ' path and the normal end.
        pt2 = p2p
        If mmpath = "" Then
            If mapchanged Then
                fn2 = fstem & "\" & fname & ".map"
            Else
                If (inext = "map") And (prefwgs84 = False Or indatn = "WGS 84") Then Exit Sub
                If inext = "map" Then
                    fn2 = fstem & "\" & fname & "wgs84.map"
                    p2p = p2ll
                Else
                    fn2 = fstem & "\" & fname & ".map"
                End If
            End If
            If File.Exists(fn2) And prefwarnor Then
                If MsgBox("OK to overwrite " & fn2, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                    p2p = pt2
                    Exit Sub
                End If
            End If
        Else
            fn2 = mmpath & "\" & fname & ".map"
        End If

        make3134()

        ' Indices 101..104 are copied too, because the moving-map corner lines below read them.
        ' The datum shift runs only for the grid codes whose datum line names the map datum rather
        ' than WGS 84.
        For j = 1 To 104
            plas(j) = lat(j)
            plos(j) = unaleut(lon(j))
            If (p2p.grid = -2 Or p2p.grid > 0 Or p2p.grid = -1) And prefwgs84 = False Then wgs2x(datums(p2p.datum), plas(j), plos(j), 0)
        Next

        fne = FreeFile()
        FileOpen(fne, fn2, OpenMode.Output)

        PrintLine(fne, "OziExplorer Map Data File Version 2.2")
        PrintLine(fne, Replace(fname, "_ozf", "") & "." & fext)
        PrintLine(fne, fstem & "\" & Replace(fname, "_ozf", "") & "." & fext)
        PrintLine(fne, "1 ,Map Code,")
        ' This datum line must match the conversion applied to plas/plos above.
        If (p2p.grid = -2 Or p2p.grid > 0) And prefwgs84 = False Then
            PrintLine(fne, my2ozi(datums(p2p.datum).name) & ",WGS 84,   0.0000,   0.0000,WGS 84")
        ElseIf p2p.grid = -1 And prefwgs84 = False Then
            PrintLine(fne, "Ord Srvy Grt Britn,WGS 84,   0.0000,   0.0000,WGS 84")
        Else
            PrintLine(fne, "WGS 84,WGS 84,   0.0000,   0.0000,WGS 84")
        End If
        PrintLine(fne, "Reserved 1")
        PrintLine(fne, "Reserved 2")
        PrintLine(fne, "Magnetic Variation, , , E")

        ' The projection name comes from the grid code. Positive codes look it up by
        ' grids(...).grt, and a grt outside 1..7 writes no projection line.
        If p2p.grid = -3 Then
            PrintLine(fne, "Map Projection,Mercator, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
        ElseIf (p2p.grid = -8) Then 'bn
            PrintLine(fne, "Map Projection,Mercator, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
        ElseIf (p2p.grid = 0) Then 'll
            PrintLine(fne, "Map Projection,Latitude/Longitude, Polycal, No, AutoCalOnly, No, BSBUseWPX, No") 'lat/lon
        ElseIf p2p.grid = -6 Then
            PrintLine(fne, "Map Projection,Latitude/Longitude, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
        ElseIf p2p.grid = -1 Then
            PrintLine(fne, "Map Projection,(BNG) British National Grid, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
        ElseIf p2p.grid = -2 Then
            PrintLine(fne, "Map Projection,(UTM) Universal Transverse Mercator, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
        ElseIf p2p.grid = -5 Then
            PrintLine(fne, "Map Projection,(SUI) Swiss Grid, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
        ElseIf p2p.grid > 0 Then
            If grids(p2p.grid).grt = 1 Then
                PrintLine(fne, "Map Projection,Transverse Mercator, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
            ElseIf grids(p2p.grid).grt = 2 Then
                PrintLine(fne, "Map Projection,Lambert Conformal Conic, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
            ElseIf grids(p2p.grid).grt = 3 Then
                PrintLine(fne, "Map Projection,Albers Equal Area, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")
            ElseIf (grids(p2p.grid).grt = 4) Then
                PrintLine(fne, "Map Projection,Polyconic (American),PolyCal,No,AutoCalOnly,Yes,BSBUseWPX,Yes")
            ElseIf (grids(p2p.grid).grt = 5) Then
                PrintLine(fne, "Map Projection,Stereographic,PolyCal,No,AutoCalOnly,Yes,BSBUseWPX,Yes")
            ElseIf (grids(p2p.grid).grt = 6) Then
                PrintLine(fne, "Map Projection,Oblique Mercator,PolyCal,No,AutoCalOnly,Yes,BSBUseWPX,Yes")
            ElseIf (grids(p2p.grid).grt = 7) Then
                PrintLine(fne, "Map Projection,Bonne,PolyCal,No,AutoCalOnly,Yes,BSBUseWPX,Yes")
            End If
        End If
        ' At most 30 calibration points are written as degrees and decimal minutes. Example:
        ' plas=-33.5 gives "33", S, minutes 30.000000. A value of exactly 0 gets S for latitude
        ' and E for longitude.
        For h = 1 To min(jpts, 30)
            s = "Pointii,xy,  aaa,  bbb,in, deg,  ccc ,eee,NN,  ddd, fff,WW, grid,   ,           ,           ,N"
            ss = Format(h, "00")
            s = Replace(s, "ii", ss)
            ss = CStr(pix(h))
            s = Replace(s, "aaa", ss)
            ss = CStr(piy(h))
            s = Replace(s, "bbb", ss)
            s = Replace(s, "ccc", Format(Int(Math.Abs(plas(h))), "##0"))
            If plas(h) > 0 Then
                s = Replace(s, "NN", "N")
            Else
                s = Replace(s, "NN", "S")
            End If
            a = Math.Abs(plas(h)) - Int(Math.Abs(plas(h)))
            a = a * 60
            s = Replace(s, "eee", lformat(a, "00.000000"))
            s = Replace(s, "ddd", Format(Int(Math.Abs(plos(h))), "##0"))
            If (plos(h) < 0) Then
                s = Replace(s, "WW", "W")
            Else
                s = Replace(s, "WW", "E")
            End If
            a = Math.Abs(plos(h)) - Int(Math.Abs(plos(h)))
            a = a * 60
            s = Replace(s, "fff", lformat(a, "00.000000"))
            PrintLine(fne, s)
        Next

        ' Pads the point list to the 30 rows the format expects. When jpts is 30 or more, this
        ' loop writes nothing.
        For h = jpts + 1 To 30
            s = "Pointii,xy,  ,  ,in, deg,   , ,N, ,  ,W, grid,   ,           ,           ,N"
            ss = Format(h, "00")
            s = Replace(s, "ii", ss)
            PrintLine(fne, s)
        Next

        ' Only positive grid codes carry projection parameters from grids. Every other code writes
        ' empty fields.
        If p2p.grid > 0 Then
            PrintLine(fne, "Projection Setup," & lstr(grids(p2p.grid).grtolat) & "," & lstr(grids(p2p.grid).grtolon) & "," & lstr(grids(p2p.grid).grsf) & "," & lstr(grids(p2p.grid).grfe) & "," & lstr(grids(p2p.grid).grfn) & "," & lstr(grids(p2p.grid).grlat1) & "," & lstr(grids(p2p.grid).grlat2) & ",,,")
        Else
            PrintLine(fne, "Projection Setup,,,,,,,,,,")
        End If
        PrintLine(fne, "Map Feature = MF ; Map Comment = MC     These follow if they exist")
        PrintLine(fne, "Track File = TF      These follow if they exist")
        PrintLine(fne, "Moving Map Parameters = MM?    These follow if they exist")
        PrintLine(fne, "MM0 , Yes")
        PrintLine(fne, "MMPNUM,4")
        ' The four moving-map border points come from pix/piy and plas/plos entries 101..104.
        ' Their longitude is written before latitude.
        For h = 1 To 4
            s = "MMPXY,ii,xx,yy"
            s = Replace(s, "ii", Format(h, "0"))
            s = Replace(s, "xx", Format(pix(100 + h), "000000"))
            s = Replace(s, "yy", Format(piy(100 + h), "000000"))
            PrintLine(fne, s)
        Next
        For h = 1 To 4
            s = "MMPLL,ii,xx,yy"
            s = Replace(s, "ii", Format(h, "0"))
            s = Replace(s, "xx", lformat(plos(100 + h), "###0.000000"))
            s = Replace(s, "yy", lformat(plas(100 + h), "###0.000000"))
            PrintLine(fne, s)
        Next
        s = "MM1B,mmmm"
        s = Replace(s, "mmmm", lformat(d3, "000.000000"))
        PrintLine(fne, s)
        PrintLine(fne, "MOP,Map Open Position,0,0")
        s = "IWH,Map Image Width/Height,wwww,hhhh"
        s = Replace(s, "wwww", Format(iwide, "00000"))
        s = Replace(s, "hhhh", Format(ihigh, "00000"))
        PrintLine(fne, s)
        FileClose(fne)
        p2p = pt2

    End Sub
End Class
