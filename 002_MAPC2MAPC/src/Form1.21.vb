' Reads map calibration files and fills the form's shared arrays: pix/piy hold image positions,
' lat/lon hold geographic positions, and plat/plon hold the same points in the map's own plane.
' jpts holds the point count, and p2p holds the datum and grid. getcal scans a file for a marker
' line and passes the file to one of three format readers. getokm makes several passes over one
' XML file; each pass sets xfield, resets xpos to 1 and calls getxml, then reads the matches from
' xvalue in xfield order. getimp reads key=value lines in a single pass. Option Compare Text makes
' the string equality tests here case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Friend Class Form1
	Inherits System.Windows.Forms.Form

    Private Sub getokm(ByVal gfile As String)

        '---------------------------------------------------------------------------------
        'Function to read in 1.x .okm file and extract calibration data
        '--------------------------------------------------------------------------------
        Dim fparams(20) As String
        Dim i As Integer
        Dim object1 As String
        Dim eof1 As Boolean
        Dim filenum As Integer
        Dim clat, clon, cscale, radlat As Double

        xok = True
        object1 = "" : eof1 = False
        ' The file is reopened for each getxml pass so that every search starts from the top;
        ' FreeFile supplies an unused channel number each time.
        filenum = FreeFile()
        FileOpen(filenum, gfile, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

        ' The map element gives the image name in xvalue(1) and the datum name in xvalue(5).
        xfield(1) = "filename" : xfield(2) = "width" : xfield(3) = "height" : xfield(4) = "projectionPredef" : xfield(5) = "datum"
        xpos = 1
        getxml(object1, "map", "map", "map", 5, 0, eof1, filenum)
        FileClose(filenum)

        ' An empty image name leaves jpts at 0, so callers see no calibration points.
        If xvalue(1) = "" Then
            lmsgbox("Vector map cannot be processed")
            jpts = 0
            Exit Sub
        End If

        ' For example, "Map.ECW" gives ".ECW", and LCase turns that into ".ecw".
        If LCase(Strings.Right(xvalue(1), 4)) = ".ecw" Then
            MsgBox("ECW image cannot be loaded here")
            jpts = 0
            Exit Sub
        End If

        ' "WGS84" is rewritten as "WGS 84", the same spelling getimp uses, before the name is
        ' looked up.
        indatn = xvalue(5)
        If indatn = "WGS84" Then indatn = "WGS 84"
        ipath = fstem & "\" & xvalue(1)

        ' A datum name shorter than 2 characters, such as an empty one, triggers a second pass
        ' over the datum element. The name read there is then replaced by a gdal_datum.txt line
        ' whose first four characters equal the idDatum value; the name is taken from character 6
        ' onward.
        If Len(indatn) < 2 Then
            object1 = "" : eof1 = False
            filenum = FreeFile()
            FileOpen(filenum, gfile, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
            xfield(1) = "idDatum" : xfield(2) = "name"
            xpos = 1
            getxml(object1, "datum", "datum", "datum", 2, 0, eof1, filenum)
            FileClose(filenum)
            indatn = xvalue(2)

            Dim gdata() As String = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\gdal_datum.txt")
            For i = 0 To UBound(gdata)
                If Strings.Left(gdata(i), 4) = xvalue(1) Then
                    indatn = Mid(gdata(i), 6)
                    Exit For

                End If
            Next
        End If
        ' finddatum turns the name into the index indati, which later selects an entry of datums.
        finddatum(indatn, indati)

        'read proj
        object1 = "" : eof1 = False
        ' The projection pass collects the fields in xfield order: xvalue(1) is the projection
        ' name and xvalue(9) is the EPSG id.
        xfield(1) = "name" : xfield(2) = "falseEasting" : xfield(3) = "falseNorthing" : xfield(4) = "centerLon" _
        : xfield(5) = "centerLat" : xfield(6) = "scaleY" : xfield(7) = "firstStdLat" : xfield(8) = "secondStdLat" : xfield(9) = "idProjection"
        filenum = FreeFile()
        FileOpen(filenum, gfile, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

        xpos = 1
        getxml(object1, "proj", "projection", "proj", 9, 0, eof1, filenum)
        FileClose(filenum)

        grno = 0
        ' The trailing space in "EPSG" & id & " " stops a partial match. For example, id 2193 does
        ' not match a grid named "EPSG21931 ". If the loop runs past grcount, grno becomes 0.
        If xvalue(9) <> "" Then
            Dim gr As Integer = grcount
            grno = 1
            Do While grno <= gr
                If InStr(grids(grno).grname, "EPSG" & xvalue(9) & " ", CompareMethod.Text) Then Exit Do
                grno = grno + 1
            Loop
            If grno > gr Then grno = 0

        End If

        ' grno is 0 when the file gave no idProjection or it matched no loaded grid, so a grid is
        ' built from the projection fields alone.
        If grno = 0 Then
            'new grid only if ok map has data loaded
            grno = grcount + 1
            ' End stops the whole application, not just this routine.
            If grno > UBound(grids) Then
                lmsgbox("Too many grids for OK")
                End
            End If
            ' 99 marks an unrecognised projection name. Codes of 0 or less are projected by the
            ' formulas in the point loop below, and positive codes go through ll2g.
            grids(grno).grt = 99
            If xvalue(1) = "Transverse Mercator" Then grids(grno).grt = 1
            If xvalue(1) = "Albers Conical Equal Area" Then grids(grno).grt = 3
            If xvalue(1) = "Lambert Conformal Conic" Then grids(grno).grt = 2
            If xvalue(1) = "Lambert Conformal Conic 2SP" Then grids(grno).grt = 2
            If xvalue(1) = "Longitude/Latitude" Then grids(grno).grt = 0
            If xvalue(1) = "Equidistant Cylindrical (Spherical)" Then grids(grno).grt = 0
            If xvalue(1) = "Mercator" Then grids(grno).grt = -3
            If xvalue(1) = "Mercator (Spherical)" Then grids(grno).grt = -8
            If grids(grno).grt = 99 Then
                lmsgbox(xvalue(1) & " projection not recognised")
                End
            End If

            grids(grno).grmade = True
            grids(grno).grdatum = datums(indati)
            ' centerLat and centerLon become the grid origin, scaleY becomes its scale factor, and
            ' falseEasting and falseNorthing become its offsets.
            grids(grno).grtolat = Val(xvalue(5))
            grids(grno).grtolon = Val(xvalue(4))
            grids(grno).grsf = Val(xvalue(6))
            grids(grno).grfe = Val(xvalue(2))
            grids(grno).grfn = Val(xvalue(3))


        End If
        p2p.datum = indati
        ' For codes of 0 or less, p2p.grid stores the code itself; otherwise it stores the grid's
        ' index. For example, a Mercator file gives -3, while a Transverse Mercator grid in slot 5
        ' gives 5.
        If grids(grno).grt <= 0 Then p2p.grid = grids(grno).grt Else p2p.grid = grno

        object1 = "" : eof1 = False
        filenum = FreeFile()
        FileOpen(filenum, gfile, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

        jpts = 0
        xfield(1) = "x" : xfield(2) = "y" : xfield(3) = "lon" : xfield(4) = "lat"
        xpos = 1
        ' Each getxml call goes on to the next grefpnt in the open file. Because the test runs
        ' while jpts is still 10, up to 11 points can be read.
        Do While eof1 = False And jpts <= 10
            getxml(object1, "grefpnt", "grefpnt", "grefpnt", 4, 0, eof1, filenum)
            ' End of file on the first search means the file has no reference points at all.
            If eof1 = True And jpts = 0 Then
                lmsgbox("No grefpnt in KML")
                FileClose(filenum)
                Exit Sub
            End If
            If eof1 = False Then
                jpts = jpts + 1
                ' The point arrays start at index 1, so the upper bound limits how many points
                ' fit.
                If jpts > UBound(pix) Then
                    lmsgbox("Too many points OKMap")
                    End
                End If
                pix(jpts) = Val(xvalue(1))
                piy(jpts) = Val(xvalue(2))
                ' lat comes from xvalue(4) and lon from xvalue(3), following the xfield order x,
                ' y, lon, lat.
                lat(jpts) = Val(xvalue(4))
                lon(jpts) = Val(xvalue(3))
            End If
        Loop

        FileClose(filenum)

        xok = False

        For i = 1 To jpts
            ' Spherical Mercator on a sphere of radius 1 uses y = ln((1+sin φ)/(1−sin φ))/2. For
            ' example, latitude 30 gives sin 0.5, so y = ln 3 / 2 ≈ 0.549; latitude 0 gives 0.
            If grids(grno).grt = -8 Then
                plon(i) = lon(i) * kdeg2rad
                radlat = lat(i) * kdeg2rad
                clat = Math.Sin(radlat)
                plat(i) = Math.Log((1 + clat) / (1 - clat)) / 2 'Radius of sphere 1 for merc
            ElseIf grids(grno).grt = -3 Then
                plon(i) = lon(i) * kdeg2rad
                plat(i) = lat2merc(lat(i))
            ElseIf grids(grno).grt = 0 Then
                plat(i) = lat(i)
                plon(i) = lon(i)
            Else

                ll2g(grids(grno), lat(i), lon(i), plat(i), plon(i), False)
            End If
            ldisptt(plat(i) & " okm g " & plon(i))
        Next

    End Sub

    Private Sub getimp(ByVal gfile As String)
        '--------------------------------------------------------------------------------
        'Routine to give details of imp file for coord2coord
        '-------------------------------------------------------------------------------
        Dim ftext As String
        Dim fok As Boolean
        Dim fnum As Integer
        Dim fparams(20) As String
        Dim fw, fcoord, fz As Integer
        Dim ffe, ffn As Double


        ' fname is used both in this message and to build the image path at the end.
        disptt("Map name is " & fname)
        indatn = "WGS 84"
        w1 = 0
        fw = 0
        ' fcoord −1 means no Projection or Coordinates line has been seen yet; point lines met in
        ' that state reach the error message.
        fcoord = -1

        fnum = FreeFile()
        FileOpen(fnum, gfile, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

        ftext = ""
        fok = False
        ' getline returns the next line and sets fok at end of file, which ends the loop.
        Do Until fok
            Dim fline As String = getline(ftext, fnum, fok)
            fw = fw + 1
            ' text_parse splits the line on "=" and then on commas, so fparams(1) is the key and
            ' the values follow from fparams(2).
            text_parse(fline, False, "=,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,", fparams)
            If fparams(1) = "Datum" Then
                indatn = fparams(2)
                If indatn = "WGS84" Then indatn = "WGS 84"
                finddatum(indatn, indati)
            End If
            If fparams(1) = "Projection" Then
                inproj = LCase(fparams(3))
                If inproj = "utm" Then fcoord = 0
                If inproj = "transversal mercator" Then fcoord = 1
                If inproj = "automatic" Then fcoord = 1
                If inproj = "mercator" Then fcoord = 2
            End If
            If fparams(1) = "Coordinates" Then
                If Val(fparams(2)) = 0 Then fcoord = 0
                If Val(fparams(2)) = 1 Then fcoord = 1
            End If
            If fparams(1) = "BitmapWidth" Then inw = Val(fparams(2))
            If fparams(1) = "BitmapHeight" Then inh = Val(fparams(2))
            ' The key must be exactly two characters, so only P0 to P9 count. jpts is one more
            ' than the digit: P0 becomes point 1, and jpts ends set by the last point line read.
            If Strings.Left(fparams(1), 1) = "P" And Len(fparams(1)) = 2 Then
                'it is a point
                jpts = Val(Mid(fparams(1), 2)) + 1
                If fcoord = 0 Then
                    fz = Val(fparams(4))
                    ffe = Val(fparams(5))
                    ffn = Val(fparams(6))
                    ' For UTM, fparams(4) is the zone and fparams(5) and fparams(6) are easting
                    ' and northing. These are inverted with the datum's axis and flattening, while
                    ' plat/plon keep the metres under grid −2.
                    utmx2ll(fz, ffn, ffe, datums(indati).da, datums(indati).df, lat(jpts), lon(jpts))
                    p2p.grid = -2
                    plat(jpts) = ffn
                    plon(jpts) = ffe
                    p2p.datum = indati

                    p2p.zone = fz
                    pix(jpts) = Val(fparams(2))
                    piy(jpts) = (inh) - Val(fparams(3))
                    piy(jpts) = Val(fparams(3))
                ElseIf fcoord = 1 Then
                    ' For coordinate mode 1, only degrees and image positions are stored;
                    ' plat/plon and p2p are left unchanged.
                    lon(jpts) = Val(fparams(5))
                    lat(jpts) = Val(fparams(6))
                    pix(jpts) = Val(fparams(2))
                    piy(jpts) = (inh) - Val(fparams(3))
                    piy(jpts) = Val(fparams(3))
                ElseIf fcoord = 2 Then
                    lon(jpts) = Val(fparams(5))
                    lat(jpts) = Val(fparams(6))
                    If Math.Abs(lat(jpts)) > 100 Then
                        ' Values beyond 100 either way cannot be degrees, so they are taken as metres on a
                        ' sphere of radius 6378137 and scaled to radius 1 before inverting;
                        ' northing 0 gives latitude 0.
                        plat(jpts) = lat(jpts) / 6378137
                        plon(jpts) = lon(jpts) / 6378137
                        ' This is the inverse of the formula used in getokm: lat = 2·atan(e^y) −
                        ' π/2. Similarly, an easting of 6378137 m gives 1 radian, about 57.3° of
                        ' longitude.
                        lat(jpts) = (2 * Math.Atan(Math.Exp(plat(jpts))) - kpi / 2) / kdeg2rad
                        lon(jpts) = plon(jpts) / kdeg2rad
                        p2p.grid = -8
                    Else
                        ' Degree values are projected forward with lat2merc, and the grid code is
                        ' set to −3.
                        plat(jpts) = lat2merc(lat(jpts))
                        plon(jpts) = lon(jpts) * kdeg2rad
                        p2p.grid = -3
                    End If
                    pix(jpts) = Val(fparams(2))
                    piy(jpts) = (inh) - Val(fparams(3))
                    piy(jpts) = Val(fparams(3))

                Else
                    ' The message is shown once for each point line read while the mode is
                    ' unknown.
                    lmsgbox("Unknown IMP Projection/Coordinates")
                End If
            End If

        Loop

        FileClose(fnum)

        ' The image is taken to be a PNG named after the map, inside fstem.
        ipath = fstem & "\" & fname & ".png"

        disptt("Map has " & jpts & " calibration points")

    End Sub

    Private Sub getcal(ByVal gfile As String)
        '---------------------------------------------------------------------------------------------
        'Routine to get calibration data from .okm, .okmap and .importedMap
        'find which version of the file
        '---------------------------------------------------------------------------------------------
        Dim cftext As String
        Dim fnum As Integer
        Dim eof1 As Boolean
        Dim fparams(20) As String

        ' If no marker line is found, calform stays 0 and none of the three readers is called.
        calform = 0    'set format 0, unknown
        fnum = FreeFile()    'find free io channel
        FileOpen(fnum, gfile, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
        cftext = "" : eof1 = False
        ' The whole file is scanned, and a later marker line overrides an earlier one; for
        ' example, a line starting "c1_x" sets format 1.
        Do Until eof1    'loop thru file
            Dim cfline As String = getline(cftext, fnum, eof1)
            If Strings.Left(cfline, 4) = "c1_x" Then calform = 1
            If Strings.Left(cfline, 6) = "$GPML," Then calform = 2
            If Strings.Left(cfline, 7) = "$GPMTL," Then calform = 3
        Loop
        FileClose(fnum)
        disptt("Calform = " & calform)

        ' Each reader reopens gfile itself, since the scan above has already closed it.
        If calform = 1 Then getcal_1(gfile)
        If calform = 2 Then getcal_2(gfile)
        If calform = 3 Then getcal_3(gfile)
    End Sub

End Class
