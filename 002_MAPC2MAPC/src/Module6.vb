' Converts a JNX tile file into one KMZ per level. The header and level table are read with
' gettlong/gettint/getulong through a shared read offset ii. For each level, every tile's bounding
' box is written as a GroundOverlay into a doc.kml, and its JPEG data is extracted into a files
' folder. The KML and images are then zipped into <name>_l<n>.kmz, and the temporary folder is
' removed once the archive exists. Draw order and transparency come from an ini file read by
' loadini before conversion starts. The input handle fileno2 is held at module level so buildjpg
' can read tile bytes while jnx2kmz runs.
Imports System.IO
Imports Ionic.Zip

Module Module6
    Private gcode As String
    Private tt As String
    Private ii As Integer
    Private i, z As Integer
    Private x, k, j, l As Short
    Private y, r, c As Short
    Private FileNoG, fileno2, FileNo3, FileNoR As Short
    Private bfile, picfile, gfile As String
    Private bbit As String
    Private wide, high As Integer
    Private sigoff As Integer

    ''' <summary>
    ''' Set by loadini (defaults 60 and True); these control the drawOrder and colour written for
    ''' each overlay.
    ''' </summary>
    Private prefgdo As Integer
    Private preftrans As Boolean
    Private pref7z As String

    ''' <summary>
    ''' Per-level paths and the KML file handle, reassigned for each level in jnx2kmz.
    ''' </summary>
    Private mpath, spath, sfile As String
    Private filenos As Integer

    Public Sub jnx2kmz(gfile As String)
        Dim i, z, Lp As Integer
        Dim j As Integer
        Dim ii As Integer
        Dim bimu As String
        Dim logfile As String
        Dim montype, lll01, lll02, lll03, lll04 As Integer

        ' Per-tile arrays allow up to 50000 tiles per level and per-level arrays allow 20 levels;
        ' the header checks below reject larger counts before any array is indexed.
        Dim lnn00(50000, 4) As Double
        Dim iz(20) As Integer
        Dim iiz(20) As Integer
        Dim iiq(20) As Integer
        Dim crnth(200) As Integer
        Dim crstm(200) As Integer
        Dim crswx(200) As Double
        Dim crswy(200) As Double
        Dim nnn(50000) As Integer
        Dim mmm(50000) As Integer
        Dim lll(50000) As Integer
        Dim bbb(50000) As Long
        Dim nn, gltc, glln As Double
        Dim jpath As String

        Form1.ProgressBar1.Minimum = 0
        ' Progress is tracked by tile file offset; halving both the maximum and the value keeps
        ' them within Integer range for inputs up to about 4 GB.
        Form1.ProgressBar1.Maximum = FileLen(gfile) / 2
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = 1

        wide = 0
        high = 0
        loadini()

        'open the jnx file for reading---------------------------------

        fileno2 = FreeFile()
        FileOpen(fileno2, gfile, OpenMode.Binary)

        FileNo3 = FreeFile() 'for the log file
        logfile = Replace(gfile, ".jnx", ".log", 1, -1, CompareMethod.Text)
        FileOpen(FileNo3, logfile, OpenMode.Output)

        bimu = "II"
        ii = 0
        ' Header fields are read in file order and each gettlong call advances ii, so dropping a
        ' read would shift every later field.
        montype = gettlong(fileno2, ii, bimu)
        z = gettlong(fileno2, ii, bimu)
        ' Coordinates are signed 32-bit values scaled so that 2^31−1 maps to 180 degrees; for
        ' example, 1073741824 gives about 90.00000004. These four bounds are read only to move
        ' past them.
        nn = gettlong(fileno2, ii, bimu) * 180.0 / (2 ^ 31 - 1)
        nn = gettlong(fileno2, ii, bimu) * 180.0 / (2 ^ 31 - 1)
        nn = gettlong(fileno2, ii, bimu) * 180.0 / (2 ^ 31 - 1)
        nn = gettlong(fileno2, ii, bimu) * 180.0 / (2 ^ 31 - 1)
        gltc = gettlong(fileno2, ii, bimu) 'this is # levels
        tt = tt & "levels=" & Str(gltc) & vbCrLf
        If gltc < 0 Or gltc > UBound(iz) Then
            Form1.disptt("Invalid level count " & Str(gltc))
            FileClose(fileno2)
            FileClose(FileNo3)
            Form1.ProgressBar1.Visible = 0
            Exit Sub
        End If
        glln = gettlong(fileno2, ii, bimu)
        lll01 = gettlong(fileno2, ii, bimu)
        lll02 = gettlong(fileno2, ii, bimu)
        lll03 = gettlong(fileno2, ii, bimu)
        lll04 = gettlong(fileno2, ii, bimu)
        sigoff = lll04

        ' Version 4 headers carry one extra field, and version 6 headers are 12 bytes longer (−4 +
        ' 16), so ii is adjusted to reach the level table.
        If montype = 4 Then
            glln = gettlong(fileno2, ii, bimu)
            Form1.disptt("draw order=" & Str(glln))
        End If
        If montype = 6 Then ii = ii - 4 + 16

        ' Each level entry gives the tile count, the offset of that level's tile table (iiq) and a
        ' third value. Version 4 entries add another long and a NUL-terminated text, and version 6
        ' entries add 4 bytes.
        For i = 1 To gltc
            iz(i) = gettlong(fileno2, ii, bimu)
            tt = tt & "tiles=" & Str(iz(i)) & vbCrLf
            If iz(i) < 0 Or iz(i) > UBound(nnn) Then
                Form1.disptt("Invalid tile count " & Str(iz(i)))
                FileClose(fileno2)
                FileClose(FileNo3)
                Form1.ProgressBar1.Visible = 0
                Exit Sub
            End If
            iiq(i) = gettlong(fileno2, ii, bimu)
            iiz(i) = gettlong(fileno2, ii, bimu)
            'for jnx version = 6, data is 4 bytes short
            If montype = 4 Then
                glln = gettlong(fileno2, ii, bimu)
                Call ldisptt("Copy=" & getcstr(fileno2, ii))
            End If
            If montype = 6 Then ii += 4

        Next
        ' Each level becomes its own KMZ, built from a fresh <name>_l<level>_tiles folder holding
        ' doc.kml and a files subfolder.
        For i = 1 To gltc
            Form1.disptt("====================================")
            Form1.disptt("level =" & Str(i))

            fstem = Path.GetDirectoryName(gfile)
            fname = Path.GetFileNameWithoutExtension(gfile) & "_l" & i
            mpath = fstem & "\" & fname & "_tiles"
            If Directory.Exists(mpath) Then Directory.Delete(mpath, True)
            Directory.CreateDirectory(mpath)
            spath = fstem & "\" & fname & "_tiles\files"
            If Directory.Exists(spath) Then Directory.Delete(spath, True)
            'clean any images from level spath
            Directory.CreateDirectory(spath)
            If Dir(spath & "\*.*") <> "" Then Kill(spath & "\*.*")

            'writing to doc.kml--------------------------------------------
            sfile = mpath & "\doc.kml"
            filenos = FreeFile()
            FileOpen(filenos, sfile, OpenMode.Output)
            PrintLine(filenos, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            PrintLine(filenos, "<kml xmlns=""http://www.opengis.net/kml/2.2"" xmlns:gx=""http://www.google.com/kml/ext/2.2"" xmlns:kml=""http://www.opengis.net/kml/2.2"" xmlns:atom=""http://www.w3.org/2005/Atom"">")
            PrintLine(filenos, "<Folder>")
            PrintLine(filenos, " <name>" & fname & "</name>")


            ' Reading jumps to this level's tile table, whose offset came from the level table.
            ii = iiq(i)

            For Lp = 1 To iz(i)
                ' The four scaled values are stored in order 1 to 4 and written below as north,
                ' east, south, west.
                For j = 1 To 4
                    glln = gettlong(fileno2, ii, bimu) * 180.0 / (2 ^ 31 - 1)
                    lnn00(Lp, j) = glln
                Next
                nnn(Lp) = gettint(fileno2, ii, bimu)
                mmm(Lp) = gettint(fileno2, ii, bimu)
                lll(Lp) = gettlong(fileno2, ii, bimu)
                ' lll is the tile's byte length and bbb is its unsigned file offset; both are
                ' passed to buildjpg.
                bbb(Lp) = getulong(fileno2, ii, bimu)
                jpath = fstem & "\" & fname & "_tiles\files\" & fname & "_" & Lp & ".jpg"
                PrintLine(filenos, "<GroundOverlay> " & "<name>" & fname & "_" & Lp & "</name>")
                ' KML colours are aabbggrr, so 80ffffff draws the tile at about half opacity and
                ' ffffffff draws it fully opaque.
                If preftrans Then
                    PrintLine(filenos, "<color>80ffffff</color>")
                Else
                    PrintLine(filenos, "<color>ffffffff</color>")
                End If
                PrintLine(filenos, "<drawOrder>" & prefgdo & "</drawOrder>")

                PrintLine(filenos, "<Icon> <href>files/" & fname & "_" & Lp & ".jpg</href>")
                PrintLine(filenos, "</Icon> ")
                PrintLine(filenos, "<LatLonBox> ")
                PrintLine(filenos, "<north>" & lformat(lnn00(Lp, 1), "###0.0000000000") & "</north>")
                PrintLine(filenos, "<south>" & lformat(lnn00(Lp, 3), "###0.0000000000") & "</south>")
                PrintLine(filenos, "<east>" & lformat(lnn00(Lp, 2), "###0.0000000000") & "</east>")
                PrintLine(filenos, "<west>" & lformat(lnn00(Lp, 4), "###0.0000000000") & "</west>")
                PrintLine(filenos, "<rotation>0</rotation>")
                PrintLine(filenos, "</LatLonBox> ")
                PrintLine(filenos, "</GroundOverlay> ")
                Form1.ProgressBar1.Value = bbb(Lp) / 2

                'make them jpegs only
                buildjpg(bbb(Lp), jpath, lll(Lp))
            Next

            tt = tt & "wide= " & wide & " high= " & high & " level " & i & vbCrLf

            PrintLine(filenos, "</Folder>")
            PrintLine(filenos, "</kml>")
            Form1.disptt("Tiles and doc.kml file written")
            FileClose(filenos)

            If File.Exists(fstem & "\" & fname & ".kmz") Then Kill(fstem & "\" & fname & ".kmz")
            Dim zz = New ZipFile(fstem & "\" & fname & ".kmz")
            ' The archive is stored without compression, with doc.kml at the root and the images
            ' under files/, matching the href paths written above.
            zz.CompressionLevel = Ionic.Zlib.CompressionLevel.None
            zz.AddFile(sfile, "")
            zz.AddDirectory(spath, "files")
            zz.Save()
            zz.Dispose()
            'delete the temp files when successfully zipped
            If File.Exists(fstem & "\" & fname & ".kmz") Then
                Form1.disptt("Deleting" & mpath)
                Directory.Delete(mpath, True)
            End If
        Next
        FileClose(fileno2)
        FileClose(FileNo3)
        Form1.disptt("Done JNZ to KMZ")
        Form1.ProgressBar1.Visible = 0

    End Sub

    ''' <summary>
    ''' Reads a NUL-terminated string one byte at a time from 1-based position fpos+1 and leaves
    ''' fpos just past the terminator. x starts as a one-character string because FileGet reads as
    ''' many characters as the string already holds. The NUL is not included, so a leading zero byte
    ''' yields an empty string.
    ''' </summary>
    Private Function getcstr(ByRef fhand As Short, ByRef fpos As Integer) As String
        Dim dum As String = ""
        Dim x As String = "x"
        FileGet(fhand, x, fpos + 1)
        fpos += 1
        Do While x <> Chr(0)
            dum = dum & x
            FileGet(fhand, x, fpos + 1)
            fpos += 1
        Loop
        getcstr = dum
    End Function

    Private Sub buildjpg(joff As Long, jpath As String, jsize As Integer)
        ' Sizes that are negative or larger than the whole input file are rejected before the
        ' buffer is allocated.
        If jsize < 0 Or jsize > LOF(fileno2) Then
            Form1.disptt("Invalid tile size " & jsize)
            Exit Sub
        End If
        ' The buffer holds jsize+2 bytes (indexes 0 to jsize+1).
        Dim bjpg(jsize + 1) As Byte

        ' Reading starts at 1-based position joff−1, which is two bytes before 0-based offset
        ' joff. Those two bytes are replaced with FF D8, the JPEG start-of-image marker, and the
        ' jsize bytes from offset joff follow it.
        FileGet(fileno2, bjpg, joff - 1, False)
        bjpg(0) = &HFF
        bjpg(1) = &HD8
        File.WriteAllBytes(jpath, bjpg)

    End Sub

    Private Function lformat(v As Double, s As String) As String
        ' Format follows the current culture, so a comma decimal separator is replaced to keep KML
        ' numbers dot-separated; for example, 12,5000000000 becomes 12.5000000000.
        lformat = Replace(Format(v, s), ",", ".")
    End Function

    Private Function lstr(v As Double) As String
        lstr = Replace(v.ToString(), ",", ".")
    End Function

    Private Sub loadini()
        Dim parts(10) As String
        ' These defaults apply when the ini file or a key is absent.
        prefgdo = 60
        preftrans = True
        Dim finame As String
        finame = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapc2mapc.ini"
        If File.Exists(finame) Then
            Dim fini As Integer
            fini = FreeFile()
            FileOpen(fini, finame, OpenMode.Input)
            Do Until EOF(fini)
                ' Read in a record from a sequential file
                Dim strRecord As String
                ' Lines are lowercased, so keys and the value true match regardless of case.
                strRecord = LCase(LineInput(fini)) ' Read the record

                ' The template's first character '=' splits key from value: "garmindraworder=50"
                ' yields parts(1) "garmindraworder" and parts(2) "50".
                Call text_parse(strRecord, True, "===" & Space(7), parts)
                If parts(1) = "garmindraworder" Then prefgdo = Val(parts(2))
                ' Any value other than true turns transparency off.
                If parts(1) = "kmztransparency" Then preftrans = parts(2) = "true"


            Loop
            FileClose(fini)
        End If
    End Sub

    'this one find the word at the start of text and 
    'then parses off the rest of text seperated by the template characters
    Private Function text_parse(to_parse As String, inspace As Boolean,
                        ptemplate As String, ByRef parts() As String) As Integer
        ' Each time a character equals the next unused template character, parsing moves to a new
        ' part; otherwise the character is added to the current part, with spaces dropped unless
        ' inspace is True. The return value is the index of the last part begun, so one separator
        ' gives 2.
        Dim c As Integer = 0
        Dim np As Integer = 1
        ' Leading spaces are skipped before the first part.
        While Mid(to_parse, c + 1, 1) = " "
            c = c + 1
        End While
        parts(1) = ""
        While c <> Len(to_parse)
            c = c + 1
            If (Mid(to_parse, c, 1) = Mid(ptemplate, np, 1)) Then
                np = np + 1
                parts(np) = ""
                ' When the matched separator is a space, a run of spaces counts as one separator;
                ' c is stepped back so the loop's increment lands on the first non-space.
                If Mid(to_parse, c, 1) = " " Then
                    While Mid(to_parse, c, 1) = " "
                        c = c + 1
                    End While
                    c = c - 1
                End If
            Else
                If inspace = True Then
                    parts(np) = parts(np) & Mid(to_parse, c, 1)
                Else
                    If Mid(to_parse, c, 1) <> " " Then
                        parts(np) = parts(np) & Mid(to_parse, c, 1)
                    End If
                End If
            End If
        End While
        Return np
    End Function

End Module
