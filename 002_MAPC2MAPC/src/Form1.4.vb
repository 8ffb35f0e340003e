' Loads datum definitions, tabular datum codes, tile URLs and grid definitions from text files in
' the application directory into form-level arrays, and resolves datum names to indexes in those
' arrays. finddatum searches the datums loaded by loaddatums, so loaddatums must run before
' loadtdatums and loadgrids, which both call it. matchdatumx records a name pairing chosen in
' frmMatch through datummatch, and finddatum consults datummatch before it searches. getmapcal
' picks the open-dialog filter that matches prefext. A missing datum, tabular datum or grid file
' ends the program, while a missing tile URL file only shows a message.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Math

Partial Friend Class Form1
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads three record kinds, "M E" (three parameters), "M7E" (seven parameters) and "MPE"
    ''' (seven parameters plus pm), and appends each to datums from index 1 with nd as the count.
    ''' </summary>
    Private Sub loaddatums()

        'load standard datums

        Dim fname As String
        Dim fno As Integer
        Dim rbuf As String
        ' Fields are read from r(1) onward, so 21 slots cover the up to 11 fields used here.
        Dim r() As String = New String(20) {}

        fname = My.Application.Info.DirectoryPath & "\datums.txt"
        ' End stops the whole application, because later lookups need the datum table.
        If Not File.Exists(fname) Then
            lmsgbox("Missing datums file")
            End
        End If

        fno = FreeFile()

        ' LockWrite stops other processes from writing the file while it is read.
        FileOpen(fno, fname, OpenMode.Input, , OpenShare.LockWrite)
        ' Resetting nd makes a repeated call overwrite entries from index 1 instead of appending.
        nd = 0
        Do Until EOF(fno)

            rbuf = LineInput(fno)
            ' The line is uppercased, so stored names are uppercase and the prefix tests below
            ' only need uppercase forms.
            rbuf = UCase(rbuf)

            If Mid(rbuf, 1, 3) = "M E" Then
                nd = nd + 1
                ' Grows the array ten slots past the need, so UBound(datums) is usually larger
                ' than nd; nd alone is the count.
                If nd > UBound(datums) Then ReDim Preserve datums(nd + 10)
                ' The name sits in the 20 characters starting at column 5.
                datums(nd).name = Trim(Mid(rbuf, 5, 20))
                ' A name beginning "D_" is parsed as a field from column 5 on, so it may be longer
                ' than 20 characters and becomes r(1); otherwise parsing starts at column 26,
                ' after the fixed name columns.
                If Strings.Left(datums(nd).name, 2) = "D_" Then
                    rbuf = LTrim(Mid(rbuf, 5)) 'remove
                    text_parse(rbuf, False, "              ", r)
                    datums(nd).name = r(1) 'reset
                Else
                    rbuf = Mid(rbuf, 26)
                    text_parse(rbuf, False, "              ", r)
                End If
                datums(nd).da = Val(r(2))
                datums(nd).df = Val(r(3))
                datums(nd).dx = Val(r(4))
                datums(nd).dy = Val(r(5))
                datums(nd).dz = Val(r(6))
                ' A three-parameter datum gets zero scale, rotations and pm, so it carries no
                ' values from any earlier entry in this slot.
                datums(nd).s = 0
                datums(nd).rx = 0
                datums(nd).ry = 0
                datums(nd).rz = 0
                datums(nd).pm = 0
            End If

            If Mid(rbuf, 1, 3) = "M7E" Then
                nd = nd + 1
                If nd > UBound(datums) Then ReDim Preserve datums(nd + 10)
                datums(nd).name = Trim(Mid(rbuf, 5, 20))
                If Strings.Left(datums(nd).name, 2) = "D_" Then
                    rbuf = LTrim(Mid(rbuf, 5)) 'remove
                    text_parse(rbuf, False, "              ", r)
                    datums(nd).name = r(1) 'reset
                Else
                    rbuf = Mid(rbuf, 26)
                    text_parse(rbuf, False, "              ", r)
                End If
                datums(nd).da = Val(r(2))
                datums(nd).df = Val(r(3))
                datums(nd).dx = Val(r(4))
                datums(nd).dy = Val(r(5))
                datums(nd).dz = Val(r(6))
                ' Scale is read in parts per million, so a field of 2.5 is stored as 0.0000025.
                datums(nd).s = Val(r(7)) / 1000000.0#
                ' Each rotation is multiplied by kdeg2rad and divided by 3600, so a field of 3600
                ' is stored as exactly kdeg2rad.
                datums(nd).rx = Val(r(8)) * kdeg2rad / 3600.0
                datums(nd).ry = Val(r(9)) * kdeg2rad / 3600.0
                datums(nd).rz = Val(r(10)) * kdeg2rad / 3600.0
            End If

            If Mid(rbuf, 1, 3) = "MPE" Then
                nd = nd + 1
                If nd > UBound(datums) Then ReDim Preserve datums(nd + 10)
                datums(nd).name = Trim(Mid(rbuf, 5, 20))
                If Strings.Left(datums(nd).name, 2) = "D_" Then
                    rbuf = LTrim(Mid(rbuf, 5)) 'remove
                    text_parse(rbuf, False, "              ", r)
                    datums(nd).name = r(1) 'reset
                Else
                    rbuf = Mid(rbuf, 26)
                    text_parse(rbuf, False, "              ", r)
                End If
                datums(nd).da = Val(r(2))
                datums(nd).df = Val(r(3))
                datums(nd).dx = Val(r(4))
                datums(nd).dy = Val(r(5))
                datums(nd).dz = Val(r(6))
                datums(nd).s = Val(r(7)) / 1000000.0#
                datums(nd).rx = Val(r(8)) * kdeg2rad / 3600.0
                datums(nd).ry = Val(r(9)) * kdeg2rad / 3600.0
                datums(nd).rz = Val(r(10)) * kdeg2rad / 3600.0
                ' Only MPE records supply the eleventh field.
                datums(nd).pm = Val(r(11))
            End If
        Loop

        FileClose(fno)

    End Sub

    ''' <summary>
    ''' Each line is a comma-separated numeric code and datum name; it fills tdno and tdnd in
    ''' parallel, from index 1.
    ''' </summary>
    Private Sub loadtdatums()

        'load tabular datum codes

        Dim fname As String
        Dim fno As Integer
        Dim rbuf As String
        Dim r() As String = New String(20) {}

        fname = My.Application.Info.DirectoryPath & "\tabdatums.txt"
        If Not File.Exists(fname) Then
            lmsgbox("Missing tabdatums file")
            End
        End If

        fno = FreeFile()

        FileOpen(fno, fname, OpenMode.Input, , OpenShare.LockWrite)
        ntd = 0
        Do Until EOF(fno)
            ' The count rises for every line, blank ones included.
            ntd = ntd + 1
            rbuf = LineInput(fno)
            rbuf = UCase(rbuf)

            text_parse(rbuf, True, ",,,", r)
            tdno(ntd) = Val(r(1))
            ' finddatum writes the matched datum index straight into tdnd(ntd) through its ByRef
            ' argument.
            Call finddatum(r(2), tdnd(ntd))
            ' Any unmatched name ends the program, so every loaded code maps to a nonzero datum
            ' index.
            If tdnd(ntd) = 0 Then
                lmsgbox("Unable to match tabdatum " & r(2))
                End
            End If

        Loop

        FileClose(fno)

    End Sub
    Private Sub loadurls()

        'load tile urls

        Dim fname As String
        Dim fno As Integer
        Dim rbuf As String
        Dim r() As String = New String(20) {}

        fname = My.Application.Info.DirectoryPath & "\tileurls.txt"
        ' Entries from the file are appended after the first myturls slots of turl.
        nturl = myturls
        ' Unlike the other loaders, a missing file is not fatal here; nturl stays at myturls.
        If Not File.Exists(fname) Then
            lmsgbox("Missing tileurls file")
            Exit Sub
        End If

        fno = FreeFile()

        FileOpen(fno, fname, OpenMode.Input, , OpenShare.LockWrite)
        Do Until EOF(fno)
            rbuf = LineInput(fno)
            ' Lines starting with ";" are comments and are skipped; blank lines are still counted.
            If Strings.Left(rbuf, 1) = ";" Then Continue Do
            nturl = nturl + 1
            If nturl > UBound(turl) Then ReDim Preserve turl(nturl + 10)
            turl(nturl) = Trim(rbuf)
        Loop

        FileClose(fno)

    End Sub
    Private Sub loadgrids()

        'load grids

        Dim fname As String
        Dim fno As Integer
        Dim rbuf As String
        Dim r() As String = New String(20) {}
        Dim t As Integer

        fname = My.Application.Info.DirectoryPath & "\m2grids.txt"
        If Not File.Exists(fname) Then
            lmsgbox("Missing grids file")
            End
        End If

        fno = FreeFile()

        FileOpen(fno, fname, OpenMode.Input, , OpenShare.LockWrite)
        grcount = 0
        Do Until EOF(fno)
            rbuf = LineInput(fno)
            If Strings.Left(rbuf, 1) = ";" Then Continue Do
            ' Comma-separated fields: name, datum name, then numeric fields 3 to 14.
            text_parse(rbuf, True, ",,,,,,,,,,,,,,,,,", r)
            grcount = grcount + 1
            If grcount > UBound(grids) Then ReDim Preserve grids(grcount + 20)
            grids(grcount).grname = UCase(r(1))
            Call finddatum(UCase(r(2)), t)
            ' An unmatched datum only warns, and loading continues with t = 0.
            If t = 0 Then
                lmsgbox("Unable to find datum for grid " & grids(grcount).grname)
            End If
            grids(grcount).grdatum = datums(t)
            grids(grcount).grt = Val(r(3))
            grids(grcount).grmade = False
            grids(grcount).grtolat = Val(r(4))
            grids(grcount).grtolon = Val(r(5))
            grids(grcount).grfe = Val(r(6))
            grids(grcount).grfn = Val(r(7))
            grids(grcount).grsf = Val(r(8))
            grids(grcount).grsz = Val(r(9))
            grids(grcount).grse = Val(r(10))
            grids(grcount).grsn = Val(r(11))
            grids(grcount).grlat1 = Val(r(12))
            grids(grcount).grlat2 = Val(r(13))
            grids(grcount).grunit = Val(r(14))
            ' A blank or zero unit field gives Val of 0, so the unit defaults to 1.
            If grids(grcount).grunit = 0.0 Then grids(grcount).grunit = 1.0
            ' Only false easting and northing are scaled by the unit, e.g. grfe 500000 with unit
            ' 0.3048 becomes 152400.
            grids(grcount).grfe = grids(grcount).grfe * grids(grcount).grunit
            grids(grcount).grfn = grids(grcount).grfn * grids(grcount).grunit
        Loop

        FileClose(fno)
        ' grcountm keeps the number of grids loaded from the file.
        grcountm = grcount

    End Sub
    Friend Sub finddatum(ByRef fd As String, ByRef fid As Integer)

        Dim i As Short

        ' fd is passed ByRef, so the name searched, stored in mddatum and passed to matchdatums is
        ' whatever datummatch.match leaves in it.
        Call datummatch.match(fd)

        ' matchdatumx later pairs mddatum with the datum the user picks.
        mddatum = fd

        fid = 0
        Dim fds As String = UCase(fd)
        ' Linear search over loaded entries only; the first equal name wins, and a result of 0
        ' means no match.
        For i = 1 To nd
            If fds = datums(i).name Then
                fid = i
                Exit For
            End If
        Next i
        If fid = 0 Then 'no exact match
            ' Fallback runs only when no name matched exactly.
            Call matchdatums(fd, fid)
        End If


    End Sub

    Private Sub matchdatumx()

        'match new datum

        frmMatch.ShowDialog()

        ' An mdi of 0 means no datum was chosen, so nothing is recorded.
        If mdi = 0 Then Exit Sub

        ' Stores the pairing so datummatch.match can act on this name in later finddatum calls.
        datummatch.add(mddatum, datums(mdi).name)
        prefchange = True

    End Sub
    Private Function getmapcal(ByVal gctitle As String) As String

        'returns chosen cal file name

        Dim t As String
        Dim fnameret As String 'name of cal file
        Dim tf As String

        ' tf is the single-extension pattern passed to getfile, e.g. "*.gux".
        tf = "*." & prefext
        ' FilterIndex is 1-based, so 0 marks an extension with no filter; later tests override
        ' earlier ones.
        dlgFileOpen.FilterIndex = 0
        If prefext = "map" Then dlgFileOpen.FilterIndex = 1
        If prefext = "gux" Then dlgFileOpen.FilterIndex = 2
        If prefext = "jpr" Then dlgFileOpen.FilterIndex = 3
        If prefext = "gmi" Then dlgFileOpen.FilterIndex = 4
        If prefext = "mcd" Then dlgFileOpen.FilterIndex = 5
        ' Any three-letter extension ending in "w", such as "tfw", selects the world-file filter
        ' with an empty tf.
        If Len(prefext) = 3 Then
            If Strings.Right(prefext, 1) = "w" Then
                dlgFileOpen.FilterIndex = 6
                tf = ""
            End If
        End If
        ' Option Compare Text makes these comparisons ignore case, so "MAP" also selects filter 1.
        If prefext = "cal" Then dlgFileOpen.FilterIndex = 7
        If prefext = "imp" Then dlgFileOpen.FilterIndex = 8
        ' Both "kml" and "kmz" begin with "km" and select filter 9.
        If Strings.Left(prefext, 2) = "km" Then
            dlgFileOpen.FilterIndex = 9
            tf = ""
        End If
        If prefext = "p2g" Then dlgFileOpen.FilterIndex = 10
        If prefext = "sid" Then dlgFileOpen.FilterIndex = 11
        If prefext = "jp2" Then dlgFileOpen.FilterIndex = 11
        If prefext = "txt" Then dlgFileOpen.FilterIndex = 12
        If prefext = "tif" Or prefext = "tiff" Then dlgFileOpen.FilterIndex = 13
        If prefext = "okm" Then dlgFileOpen.FilterIndex = 14
        If prefext = "tab" Then dlgFileOpen.FilterIndex = 15
        If prefext = "kap" Then dlgFileOpen.FilterIndex = 16
        If prefext = "wci" Then dlgFileOpen.FilterIndex = 17
        If prefext = "pdf" Then dlgFileOpen.FilterIndex = 18
        If prefext = "wcd" Then dlgFileOpen.FilterIndex = 19
        If prefext = "gcp" Then dlgFileOpen.FilterIndex = 20
        If prefext = "rmap" Or prefext = "rtmap" Then dlgFileOpen.FilterIndex = 21
        If prefext = "rmp" Then dlgFileOpen.FilterIndex = 22
        If prefext = "kal" Then dlgFileOpen.FilterIndex = 23
        If prefext = "zip" Then dlgFileOpen.FilterIndex = 24
        If prefext = "tar" Then dlgFileOpen.FilterIndex = 25
        If prefext = "gmap" Then dlgFileOpen.FilterIndex = 26
        If prefext = "fx4" Then dlgFileOpen.FilterIndex = 27
        If prefext = "sqlitedb" Then dlgFileOpen.FilterIndex = 28
        If prefext = "mbtiles" Then dlgFileOpen.FilterIndex = 28
        If prefext = "m" Then dlgFileOpen.FilterIndex = 29


        ' An unrecognised extension falls back to the first filter.
        If dlgFileOpen.FilterIndex = 0 Then
            dlgFileOpen.FilterIndex = 1
            tf = "*.map"
        End If

        'start with correct extension
        t = "Ozi Map files (*.map)|*.map"
        t = t & "|GPSU GUX files (*.gux)|*.gux"
        t = t & "|MM JPR files (*.jpr)|*.jpr"
        t = t & "|GMI calibration files(*.gmi)|*.gmi"
        t = t & "|MCD Calibrations (*.mcd)|*.mcd"
        t = t & "|World files (*.tfw,*.pgw,*.pngw,*.jgw)|*.tfw;*.pgw;*.pngw;*.jgw"
        t = t & "|Cal files (*.cal)|*.cal"
        t = t & "|CompeGPS files (*.imp)|*.imp"
        t = t & "|Google Earth Overlay kml/kmz|*.kml;*.kmz"
        t = t & "|Own calibration file(*.p2g)|*.p2g"
        t = t & "|MrSID files (*.sid,*.jp2)|*.sid;*.jp2"
        t = t & "|Text files|*.txt"
        t = t & "|GeoTiff files|*.tif;*.tiff"
        t = t & "|OKMap files|*.okm"
        t = t & "|Mapinfo files(*.tab)|*.tab"
        t = t & "|BSB Charts(*.kap)|*.kap"
        t = t & "|Seaclear Charts(*.wci)|*.wci"
        t = t & "|GeoPDF files(*.pdf)|*.pdf"
        t = t & "|WCD files|*.wcd"
        t = t & "|Quovadis GCP files|*.gcp"
        t = t & "|CompeGPS files(*.rmap,*.rtmap)|*.rmap;*.rtmap"
        t = t & "|Magellan files|*.rmp"
        t = t & "|Glopus Files|*.kal"
        t = t & "|Kystinfo Zip files|*.zip"
        t = t & "|Trekbuddy TAR set|*.tar"
        t = t & "|GMAP files|*.gmap"
        t = t & "|Fugawi JPG files|*.fx4"
        t = t & "|sqlite tiles|*.sqlitedb;*.mbtiles"
        t = t & "|Matlab M files|*.m"

        ' InStr returns a nonzero position on a match, which counts as True, so the thirtieth
        ' filter is added only then; case is ignored.
        If InStr(regname, "EXAMPLEUSER", CompareMethod.Text) Then
            t = t & "|QuickChart files|*.qct"
        End If

        ' map_dir is passed to getfile along with the title, pattern and filter list, and
        ' getfile's result is returned unchanged.
        fnameret = getfile(gctitle, tf, t, map_dir)

        Return fnameret

    End Function
End Class
