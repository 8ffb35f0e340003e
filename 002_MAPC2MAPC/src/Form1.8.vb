' Loads a map's calibration from one of two sources: a .gux text file, whose lines give the
' projection, datum, image name and numbered calibration points, or a comma-separated
' ground-control-point file with an optional .prj projection file beside it. Both routines fill
' the shared point arrays pix, piy, lat, lon, plat and plon, and set the datum index indati, grid
' index grno, image path ipath and the p2p conversion record. plat/plon keep each point's grid or
' projected coordinates, and lat/lon receive geographic degrees from the conversion routines. For
' a .prj file, getgcp builds a new grid slot and datum slot past the loaded tables and then
' converts every point through them.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Math
Imports FIP = FreeImageAPI.FreeImage
Imports FIT = FreeImageAPI.FREE_IMAGE_TYPE
Imports Microsoft.Win32
Imports System.IO
Imports Ionic.Zip
Imports System.Data.SQLite

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
    '.    deal with  .gux calibration files
    Private Sub getgux(ByVal gfile As String)
        Dim ss, line1 As String
        Dim gok As Boolean
        Dim igux As Integer
        Dim gfields(20) As String
        Dim jgux As Integer
        Dim projl As String = ""
        Dim gz As String
        Dim jz As Integer
        Dim fstp, flonp, deg, min As Double
        Dim cmmt As String

        cmmt = "Map name is " & fname
        disptt(cmmt)
        w1 = 0
        jgux = 0
        igux = FreeFile()   ' given file number not already in use
        FileOpen(igux, gfile, OpenMode.Input)
        line1 = ""
        gok = False
        ' Reads until getline sets gok. The order of lines matters: the U line must come before
        ' the calibration points because projl picks the branch, and the M E datum line must come
        ' before UTM or generic-grid points that use indati.
        Do Until gok
            ss = getline(line1, igux, gok)
            jgux = jgux + 1
            If Microsoft.VisualBasic.Left(ss, 1) = "U" Then
                text_parse(ss, True, " ", gfields)
                projl = gfields(2)
                cmmt = projl
                disptt(cmmt)
                grno = 0
                ' Matching ignores case. grno stays 0 when no name matches, and if several match,
                ' the last one wins.
                For n As Integer = 1 To grcount
                    If UCase(Trim(projl)) = UCase(grids(n).grname) Then grno = n
                Next
            ElseIf Microsoft.VisualBasic.Left(ss, 3) = "M E" Then
                ' The datum name comes from the fixed column window of characters 5 to 24.
                indatn = Trim(UCase(Mid(ss, 5, 20)))
                finddatum(indatn, indati)
            ElseIf Microsoft.VisualBasic.Left(ss, 7) = "S Image" Then
                text_parse(ss, False, " =.    ", gfields)
                ' The dot is one of the separators, so fields 3 and 4 are the image base name and
                ' its extension.
                fname = gfields(3)
                fext = gfields(4)
                ipath = fstem & "\" & fname & "." & fext
                inp = fname & "." & fext
            ElseIf Microsoft.VisualBasic.Left(ss, 7) = "S CalPo" And projl = "LAT LON DEG" Then
                text_parse(ss, False, " = =    ", gfields)
                ' The slot comes from the last character of the second field alone, e.g. a field
                ' ending in 3 fills slot 3.
                jpts = Val(Microsoft.VisualBasic.Right(gfields(2), 1))
                lat(jpts) = Val(Mid(gfields(3), 2))
                ' The first character is the hemisphere letter, which Mid drops; S or W negates
                ' the value, e.g. S33.5 gives -33.5.
                If Microsoft.VisualBasic.Left(gfields(3), 1) = "S" Then lat(jpts) = -lat(jpts)
                lon(jpts) = Val(Mid(gfields(4), 2))
                If Microsoft.VisualBasic.Left(gfields(4), 1) = "W" Then lon(jpts) = -lon(jpts)
                pix(jpts) = Val(gfields(6))
                piy(jpts) = Val(gfields(7))
            ElseIf Microsoft.VisualBasic.Left(ss, 7) = "S CalPo" And projl = "LAT LON DM" Then
                text_parse(ss, False, " =°'°'=    ", gfields)
                jpts = Val(Microsoft.VisualBasic.Right(gfields(2), 1))
                ' Degrees plus decimal minutes, e.g. N51 with 30.6 gives 51 + 30.6/60 = 51.51.
                lat(jpts) = Val(Mid(gfields(3), 2)) + Val(gfields(4)) / 60
                If Microsoft.VisualBasic.Left(gfields(3), 1) = "S" Then lat(jpts) = -lat(jpts)
                lon(jpts) = Val(Mid(gfields(5), 2)) + Val(gfields(6)) / 60
                If Microsoft.VisualBasic.Left(gfields(5), 1) = "W" Then lon(jpts) = -lon(jpts)
                pix(jpts) = Val(gfields(9))
                piy(jpts) = Val(gfields(10))
            ElseIf Microsoft.VisualBasic.Left(ss, 7) = "S CalPo" And projl = "LAT LON DMS" Then
                text_parse(ss, False, " =°'""°'""=    ", gfields)
                jpts = Val(Microsoft.VisualBasic.Right(gfields(2), 1))
                ' Degrees, minutes and seconds, e.g. 10, 20, 30 gives 10 + 0.3333 + 0.0083 =
                ' 10.3417.
                lat(jpts) = Val(Mid(gfields(3), 2)) + Val(gfields(4)) / 60 + Val(gfields(5)) / 3600
                If Microsoft.VisualBasic.Left(gfields(3), 1) = "S" Then lat(jpts) = -lat(jpts)
                lon(jpts) = Val(Mid(gfields(6), 2)) + Val(gfields(7)) / 60 + Val(gfields(8)) / 3600
                If Microsoft.VisualBasic.Left(gfields(6), 1) = "W" Then lon(jpts) = -lon(jpts)
                pix(jpts) = Val(gfields(11))
                piy(jpts) = Val(gfields(12))
            ElseIf Microsoft.VisualBasic.Left(ss, 7) = "S CalPo" And Microsoft.VisualBasic.Left(projl, 3) = "UTM" Then
                text_parse(ss, False, " =  =    ", gfields)
                jpts = Val(Microsoft.VisualBasic.Right(gfields(2), 1))
                ' The zone field holds the zone number in its first two characters and the
                ' latitude band letter last, e.g. 33M.
                jz = Val(Microsoft.VisualBasic.Left(gfields(3), 2))
                flonp = Val(gfields(4))
                fstp = Val(gfields(5))
                ' Option Compare Text makes this letter test ignore case. Bands before N are
                ' southern, so the 10,000,000 m false northing is removed, e.g. 9,500,000 becomes
                ' -500,000.
                If Microsoft.VisualBasic.Right(gfields(3), 1) < "N" Then fstp = fstp - 10000000
                pix(jpts) = gfields(7)
                piy(jpts) = gfields(8)
                ldisptt(CStr(fstp) & " " & CStr(flonp))
                ' Converts using the datum found from the earlier M E line.
                utmx2ll(jz, fstp, flonp, datums(indati).da, datums(indati).df, lat(jpts), lon(jpts))
                p2p.grid = -2
                plat(jpts) = fstp
                plon(jpts) = flonp
                p2p.datum = indati
                p2p.zone = Val(jz)
            ElseIf Microsoft.VisualBasic.Left(ss, 7) = "S CalPo" And projl = "BRITISH GRID" Then
                text_parse(ss, False, " =  =    ", gfields)
                jpts = Val(Microsoft.VisualBasic.Right(gfields(2), 1))
                gz = gfields(3)
                flonp = Val(gfields(4))
                fstp = Val(gfields(5))
                pix(jpts) = gfields(7)
                piy(jpts) = gfields(8)
                ldisptt(CStr(fstp) & " " & CStr(flonp))
                os2ll(gz, fstp, flonp, lat(jpts), lon(jpts))
                ' grid2m supplies offsets for the grid letters, which are added to the easting and
                ' northing so plat/plon hold full grid coordinates.
                grid2m(gz, deg, min)
                plat(jpts) = min + fstp
                plon(jpts) = deg + flonp
                p2p.grid = -1
                cmmt = "Ord Srvy Grt Britn"
                ' The conversion datum comes from the grid's own name, while indatn is then set to
                ' WGS 84.
                finddatum(cmmt, p2p.datum)
                indatn = "WGS 84"
                inproj = "British Grid"
            ElseIf Microsoft.VisualBasic.Left(ss, 7) = "S CalPo" And projl = "SWISS GRID" Then
                text_parse(ss, False, " = =    ", gfields)
                jpts = Val(Microsoft.VisualBasic.Right(gfields(2), 1))
                flonp = Val(gfields(3))
                fstp = Val(gfields(4))
                pix(jpts) = Val(gfields(6))
                piy(jpts) = Val(gfields(7))
                ldisptt(CStr(fstp) & " " & CStr(flonp))
                sw2ll(fstp, flonp, lat(jpts), lon(jpts))
                plat(jpts) = fstp
                plon(jpts) = flonp
                p2p.grid = -5
                cmmt = "CH-1903"
                finddatum(cmmt, p2p.datum)
                indatn = "WGS 84"
                ldisptt(CStr(lat(jpts)))
                ldisptt(CStr(lon(jpts)))
                inproj = "(SUI) Swiss Grid"
            ElseIf Microsoft.VisualBasic.Left(ss, 7) = "S CalPo" And grno <> 0 Then
                ' A grsz of 0 means the grid uses no zone, so the line has one field fewer and the
                ' zone stays empty; otherwise the zone is field 3 and the later fields shift by
                ' one.
                If grids(grno).grsz = 0 Then
                    text_parse(ss, False, " = =    ", gfields)
                    jpts = Val(Microsoft.VisualBasic.Right(gfields(2), 1))
                    gz = ""
                    flonp = Val(gfields(3))
                    fstp = Val(gfields(4))
                    pix(jpts) = gfields(6)
                    piy(jpts) = gfields(7)
                    ' Copies the file's datum into the grid record before g2ll so the conversion
                    ' uses it.
                    grids(grno).grdatum = datums(indati)
                    g2ll(grids(grno), gz, fstp, flonp, lat(jpts), lon(jpts))
                    p2p.grid = grno
                    plat(jpts) = fstp
                    plon(jpts) = flonp
                    p2p.datum = indati
                    p2p.zone = gz
                Else
                    text_parse(ss, False, " =  =    ", gfields)
                    jpts = Val(Microsoft.VisualBasic.Right(gfields(2), 1))
                    gz = gfields(3)
                    flonp = Val(gfields(4))
                    fstp = Val(gfields(5))
                    pix(jpts) = Val(gfields(7))
                    piy(jpts) = Val(gfields(8))
                    grids(grno).grdatum = datums(indati)
                    g2ll(grids(grno), gz, fstp, flonp, lat(jpts), lon(jpts))
                    p2p.grid = grno
                    plat(jpts) = fstp
                    plon(jpts) = flonp
                    p2p.datum = indati
                    p2p.zone = gz
                End If
                If grids(grno).grt > 0 Then
                    inproj = oziname(grids(grno).grt)
                End If
            ElseIf Microsoft.VisualBasic.Left(ss, 11) = "S CalPoint1" Then
                MsgBox("Unknown Grid " & projl)
            End If
        Loop
        FileClose(igux)
        ' jpts is the slot of the last point line read, which equals the point count only when the
        ' highest-numbered point comes last.
        cmmt = "Map has " & CStr(jpts) & " calibration points"
        disptt(cmmt)
    End Sub

    ''' <summary>
    ''' Reads pixel and coordinate pairs into the shared point arrays, counting them with jpts; a
    ''' matching .prj file turns the coordinates into projected values that are converted to
    ''' latitude and longitude.
    ''' </summary>
    Private Sub getgcp(ByVal gfile As String)

        Dim ss As String
        Dim kg As Integer
        Dim jgcp As Integer
        Dim gfields(20) As String
        Dim kz As Integer
        Dim projl, gproj5 As String
        Dim flonp As Double

        kg = FreeFile()
        FileOpen(kg, gfile, OpenMode.Input)
        jpts = 0
        ' this will read the gcp pairs of 4 or 6 fields
        ' separated by commas, no spaces
        indatn = "WGS 84"
        ' WGS 84 and reset p2ll/p2p are the defaults, which a .prj file can replace.
        finddatum(indatn, indati)
        p2ll.Initialize()    ' set up parameters
        p2p.Initialize()
        ' x, y, morey, NULL x, y, sss
        Do Until EOF(kg)
            ss = LineInput(kg)
            ' first line strip off mapx
            If jpts = 0 Then ss = Mid(ss, 4)
            jgcp = text_parse(ss, False, ",,,,,,,,", gfields)
            jpts = jpts + 1
            ' Seven fields is the long form, with x, y at 1 and 3 and lon, lat at 5 and 6; any
            ' other count reads the first four fields in the order x, y, lon, lat.
            If jgcp = 7 Then ' includes row column and lon lat
                pix(jpts) = Val(gfields(1))     ' pixelx
                piy(jpts) = Val(gfields(3))     ' pixely
                ' coordx = longitude, coordy = latitude in this program
                lon(jpts) = Val(gfields(5))     ' lon
                lat(jpts) = Val(gfields(6))     ' lat

            Else
                pix(jpts) = Val(gfields(1))     ' pixelx
                piy(jpts) = Val(gfields(2))     ' pixely
                lon(jpts) = Val(gfields(3))     ' lon
                lat(jpts) = Val(gfields(4))     ' lat
            End If
            ' Without a .prj file these copies are already degrees; with one, they are treated as
            ' projected values and converted at the end.
            plat(jpts) = lat(jpts)
            plon(jpts) = lon(jpts)
        Loop
        FileClose(kg)  ' any projection etc in prj file

        If System.IO.File.Exists(fstem & "\" & fname & ".prj") Then
            kz = FreeFile()   ' given file number not already in use
            FileOpen(kz, fstem & "\" & fname & ".prj", OpenMode.Input)
            prjdata = LineInput(kz)
            FileClose(kz)
            ldisptt(prjdata)
            ' A fresh datum slot past the existing ones, seeded from WGS 84 so any fields the .prj
            ' does not set keep those values.
            indati = nd + 1      ' next datum 
            datums(indati) = datums(wgs84)  'previously saved from input from wgs84
            ' now get projection info
            grno = grcount + 1
            ' End stops the whole program, not just this load, when the grid table is full.
            If grno > UBound(grids) Then lmsgbox("Too many grids for setup") : End
            ' -99 is a marker: if proj2grt leaves it in place, the projection was not recognised
            ' and the program ends.
            grids(grno).grt = -99
            grids(grno).grmade = True
            grids(grno).grtolat = 0
            grids(grno).grtolon = 0
            grids(grno).grsf = 1
            grids(grno).grfe = 0
            grids(grno).grfn = 0
            grids(grno).grsz = 0
            grids(grno).grse = 7    ' 7 decimal places for degrees ie about 1 cm
            grids(grno).grsn = 7
            grids(grno).grlat1 = 0
            grids(grno).grlat2 = 0
            projl = gutprj("PROJECTION", prjdata)      ' get projection Mercator_2SP
            ' An empty projection name gives grid type 0 before proj2grt runs.
            If projl = "" Then grids(grno).grt = 0 'default will be mercator
            proj2grt(projl)  ' sets up grids etc
            If grids(grno).grt = -99 Then lmsgbox("Unknown projection " & projl) : End
            ldisptt(projl)
            gproj5 = gutprj("PRIMEM", prjdata)      ' now do any prime meridian
            If gproj5 <> "" Then
                text_parse(gproj5, True, ",,", gfields)
                ' The prime meridian longitude is the second field; it is later added to the
                ' grid's origin longitude.
                flonp = Val(gfields(2))
            Else
                flonp = 0
            End If
            ldisptt(gproj5)

            ' Relies on each gutprj call returning the next PARAMETER entry and an empty string
            ' once none remain.
            Do        ' now get all the projparameters
                gproj5 = gutprj("PARAMETER", prjdata)
                If gproj5 = "" Then Exit Do
                ldisptt(gproj5)
                text_parse(gproj5, True, ",,", gfields)
                ' Val gives 0 for non-numeric text, so a zero whose text does not begin with 0 is
                ' flagged. The value is still passed on.
                If Val(gfields(2)) = 0 And Microsoft.VisualBasic.Left(Trim(gfields(2)), 1) <> "0" Then
                    lmsgbox("Possible error in projection data : " & gfields(1) & "=" & gfields(2))
                End If
                projparam2grid(gfields(1), Val(gfields(2)))
            Loop While gproj5 <> ""
            gproj5 = gutprj("SPHEROID", prjdata)       ' do any spheroid
            If gproj5 <> "" Then
                text_parse(gproj5, True, ",,,", gfields)
                datums(indati).name = gfields(1)
                ' Stored as differences from WGS 84 (a 6378137, f 0.003352811), e.g. a 6378206.4
                ' and inverse flattening 294.9786982 give da -69.4 and df about -0.0000373.
                datums(indati).da = 6378137 - Val(gfields(2))
                ldisptt("da " & CStr(datums(indati).da))
                ' An inverse flattening of 0 marks a sphere, whose flattening is 0.
                If Val(gfields(3)) = 0 Then datums(indati).df = 0.003352811 Else datums(indati).df = 0.003352811 - (1 / Val(gfields(3)))
                ldisptt("df " & CStr(datums(indati).df))
            End If
            grids(grno).grtolon = grids(grno).grtolon + flonp
            ' Skips angular units and stops at the first other UNIT, taken as the linear factor.
            ' If there is no such entry, it jumps to xg2 and no scaling is applied.
            Do
                gproj5 = gutprj("UNIT", prjdata)        '  presume if grads deg used that all done
                If gproj5 = "" Then GoTo xg2
                text_parse(gproj5, True, ",,,", gfields)
            Loop While LCase(gfields(1)) = "degree" Or LCase(gfields(1)) = "grad"
            ldisptt("unit " & gfields(2))
            grids(grno).grunit = Val(gfields(2))   '. IF not degree then have ft or m etc
            ' Scales the transform terms and false origins by the unit factor, so a factor of
            ' 0.3048 turns foot values into metres.
            p2ll.tf1 = p2ll.tf1 * Val(gfields(2))
            p2ll.tf2 = p2ll.tf2 * Val(gfields(2))
            p2ll.tf3 = p2ll.tf3 * Val(gfields(2))
            p2ll.tf4 = p2ll.tf4 * Val(gfields(2))
            p2ll.x0 = p2ll.x0 * Val(gfields(2))
            p2ll.y0 = p2ll.y0 * Val(gfields(2))
            ' presumably units would not be for lat and lons
            grids(grno).grfe = grids(grno).grfe * grids(grno).grunit
            grids(grno).grfn = grids(grno).grfn * grids(grno).grunit

' A named datum, if found, replaces indati and so overrides the slot built from the spheroid.
xg2:        gproj5 = gutprj("DATUM", prjdata)     ' DATUM "D_North_American_1983",SPHEROID 
            If gproj5 <> "" Then finddatum(gproj5, indati)
            p2p = p2ll
            grids(grno).grdatum = datums(indati)
            ' A non-positive grid type is used directly as the grid code; a positive one means the
            ' new grid grno.
            If grids(grno).grt <= 0 Then p2p.grid = (grids(grno).grt) Else p2p.grid = grno
            ' 5. meters, -4 feet, -3 mercator, -2 utm, -1 = och, 0 = lat lon,  usgs > 0
            If p2p.grid = -3 Then ' code for mercator in meters
                p2p.x0 = p2p.x0 / (6378137)   ' normalise average
                p2p.y0 = p2p.y0 / (6378137)
                p2p.tf1 = p2p.tf1 / (6378137)
                p2p.tf2 = p2p.tf2 / (6378137)
                p2p.tf3 = p2p.tf3 / (6378137)
                p2p.tf4 = p2p.tf4 / (6378137)
                inproj = "mercator"
            End If
            p2p.datum = indati     ' use the stored data
            indatn = datums(indati).name
            ldisptt(CStr(indati) & " " & indatn)
            p2p.tf1 = 1             ' linear tranform
            p2p.tf4 = -1
            ' Converts each point's projected plat/plon into lat/lon through the new grid, with a
            ' blank zone.
            For jgcp = 1 To jpts
                g2ll(grids(grno), " ", plat(jgcp), plon(jgcp), lat(jgcp), lon(jgcp))
            Next
        End If
        ' ipath always names a .png beside the data for the image size, while inp keeps the
        ' earlier extension fext.
        ipath = fstem & "\" & fname & ".png"  ' used for size and optional display
        inp = fname & "." & fext

    End Sub


End Class
