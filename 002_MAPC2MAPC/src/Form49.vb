' Converts line drawings read from Lineplan text, DXF or KML/KMZ files from a chosen coordinate
' system into WGS84 latitude/longitude, and writes them as a chart. The chart is either
' tab-separated text, or a binary file of six-byte reals with a .cfg file beside it. The user
' first picks a source file with Button3, which sets state to 1 and shows a preview. Then the user
' chooses the system, datum and line style, and starts the run with Button2. Each parser leaves
' one coordinate pair in v1/v2 and sets newt when a segment begins, then calls convert, which
' reads s1, g1 and the list selections, transforms the point and appends it to the output.
Imports System.IO
Imports Ionic.Zip
Public Class Form49
    Dim i, j As Integer
    ''' <summary>
    ''' Set to 1 once a source file has been chosen; Button2 refuses to run while it is 0, and
    ''' Button1 resets it.
    ''' </summary>
    Dim state As Byte = 0
    Dim dfile, cfile, dxcode, dxval As String
    Dim filenod, filenoc, fi As Integer
    ''' <summary>
    ''' s1 is the ListBox1 index stored by sel1 and picks the branch in convert; segcount counts
    ''' segments started while unregistered.
    ''' </summary>
    Dim d1, s1, zone, segcount As Integer
    Dim g1, g2 As grid
    Dim w1, w2 As world
    ''' <summary>
    ''' latoff is the ListBox3 index times 200, added to every binary latitude so the line style
    ''' travels in the value; index 3 adds 600.
    ''' </summary>
    Dim n1, e1, lat1, lat2, lon1, lon2, latoff As Double
    Dim q1 As String
    ''' <summary>
    ''' True when the next point starts a new segment; convert writes a separator before that point
    ''' and then clears it.
    ''' </summary>
    Dim newt As Boolean
    ''' <summary>
    ''' Set when a converted point is out of range; convert then returns at once until Button2
    ''' resets it for the next run.
    ''' </summary>
    Dim cstop As Boolean
    ''' <summary>
    ''' The two source values handed to convert: easting/northing for grids, latitude/longitude when
    ''' s1 is 0.
    ''' </summary>
    Dim v1, v2 As Double
    Dim np As Integer
    ''' <summary>
    ''' Bounding box, running sums and point count of binary-format points, used for the .cfg file
    ''' written after the chart.
    ''' </summary>
    Dim minlat, maxlat, minlon, maxlon, avlat, avlon As Double


    ''' <summary>
    ''' Fills ListBox1 with four fixed systems followed by grids(1..grcount), so index 4 is
    ''' grids(1); setting SelectedIndex raises SelectedIndexChanged and so calls sel1(0).
    ''' </summary>
    Private Sub Form49_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        While ListBox1.Items.Count <> 0

            ListBox1.Items.RemoveAt(0)

        End While
        While ListBox2.Items.Count <> 0

            ListBox2.Items.RemoveAt(0)

        End While
        While ListBox3.Items.Count <> 0

            ListBox3.Items.RemoveAt(0)

        End While
        If (ListBox1.Items.Count = 0) Then
            ListBox1.Items.Add("Latitude/longitude")
            ListBox1.Items.Add("UTM")
            ListBox1.Items.Add("OS Great Britain")
            ListBox1.Items.Add("Swiss Grid")
            For i = 1 To grcount
                ListBox1.Items.Add(grids(i).grname)
            Next
            ListBox1.SelectedIndex = 0
        End If
        ' The position in this list, not its text, is the line style: Button2 multiplies the
        ' selected index by 200.
        If ListBox3.Items.Count = 0 Then
            ListBox3.Items.Add("Solid Foreground colour (coastline) ")
            ListBox3.Items.Add("Dashed Light Green (drying)")
            ListBox3.Items.Add("Dashed Blue (Channels, sectors, leading lines) ")
            ListBox3.Items.Add("Dashed Light Blue (depth contour) ")
            ListBox3.Items.Add("Solid Light Green")
            ListBox3.Items.Add("Solid Blue")
            ListBox3.Items.Add("Solid Light Blue")
            ListBox3.Items.Add("Dashed Red (Exclusion zones)  ")
            ListBox3.Items.Add("Solid Red (Pilotage and routes)")
            ListBox3.SelectedIndex = 0
        End If
        Label1.Text = ""
        CheckBox1.Checked = hemis
        Button2.Enabled = False
    End Sub
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        sel1(ListBox1.SelectedIndex)
    End Sub
    ''' <summary>
    ''' Stores the chosen system in s1 and shows only the inputs it needs: TextBox3, which convert
    ''' reads for UTM and OS, and the datum list for latitude/longitude and UTM.
    ''' </summary>
    Private Sub sel1(sel As Integer)
        s1 = sel
        Label21.Visible = sel >= 4
        CheckBox1.Visible = (sel = 1)
        TextBox3.Visible = (sel = 1 Or sel = 2)
        Label16.Visible = True
        Label2.Visible = (sel = 1 Or sel = 2)

        If sel = 0 Then
            TextBox3.Visible = False
            builddatums()
            ListBox2.Visible = True
            w1.grid = 0
        End If

        If sel = 1 Then
            builddatums()
            ListBox2.Visible = True
            w1.grid = -2
        End If

        If sel = 2 Then
            ListBox2.Visible = False
            Label16.Text = "Ord Srvy Grt Britn"
            w1.grid = -1
        End If

        If sel = 3 Then
            ListBox2.Visible = False
            Label16.Text = "CH-1903"
            w1.grid = -5
        End If

        ' User grids start at list index 4, so index 5 selects grids(2); g1 keeps that grid for
        ' convert's last branch, and grunit 1 shows as metres, any other value as feet.
        If sel >= 4 Then
            ListBox2.Visible = False
            Label16.Text = grids(sel - 3).grdatum.name
            w1.grid = -(sel - 3)
            g1 = grids(-w1.grid)
            If g1.grunit = 1 Then
                Label21.Text = "Metres"
            Else
                Label21.Text = "Feet"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills the datum list only once; list index k-1 holds datums(k), hence wgs84 - 1 here and
    ''' SelectedIndex + 1 in convert.
    ''' </summary>
    Private Sub builddatums()
        'creates datums list in listbox2
        Label16.Visible = False
        If ListBox2.Items.Count = 0 Then
            For i = 1 To nd
                ListBox2.Items.Add(datums(i).name)
            Next
            ListBox2.SelectedIndex = wgs84 - 1
        End If
    End Sub
    ''' <summary>
    ''' Turns v1/v2 into output latitude/longitude lat2/lon2 by the method for s1, checks the range,
    ''' and then appends the point to filenoc in format fi. Once segcount reaches 10, later calls
    ''' write nothing.
    ''' </summary>
    Private Sub convert()
        If cstop Then Exit Sub
        If segcount < 10 Then
            If s1 = 2 Then   'ord srvy nat grd
                e1 = v1
                n1 = v2
                q1 = TextBox3.Text
                os2ll(q1, n1, e1, lat1, lon1)
                wgs2x(osd, lat1, lon1, 0)
                lat2 = lat1
                lon2 = lon1
                x2wgs(osd, lat2, lon2, 0)  'always output in WGS84
            ElseIf s1 = 1 Then 'UTM
                d1 = ListBox2.SelectedIndex + 1
                e1 = v1
                n1 = v2
                ' Southern hemisphere UTM northings carry a 10,000,000 m false northing; removing
                ' it turns 6,200,000 into -3,800,000.
                If CheckBox1.Checked Then 'SH
                    n1 -= 10000000
                End If
                utmx2ll(Val(TextBox3.Text), n1, e1, datums(d1).da, datums(d1).df, lat1, lon1)
                lat2 = lat1
                lon2 = lon1
                x2wgs(datums(d1), lat2, lon2, 0)  'always output in WGS84
            ElseIf s1 = 0 Then 'Latitude/longitude
                d1 = ListBox2.SelectedIndex + 1
                lat1 = v1
                lon1 = v2
                lat2 = lat1
                lon2 = lon1
                x2wgs(datums(d1), lat2, lon2, 0)  'always output in WGS84
            ElseIf s1 = 3 Then 'swiss grid
                e1 = v1
                n1 = v2
                sw2ll(n1, e1, lat1, lon1)
                ' The CH-1903 datum index found by name lands in j and is used for both datum
                ' calls below.
                Form1.finddatum("CH-1903", j) 'CH-1903 datum
                wgs2x(datums(j), lat1, lon1, 0)
                lat2 = lat1
                lon2 = lon1
                x2wgs(datums(j), lat2, lon2, 0)  'always output in WGS84

            Else
                ' Any other s1 is a user grid, converted with the g1 chosen in sel1.
                e1 = v1
                n1 = v2
                g2ll(g1, "", n1, e1, lat1, lon1)
                lat2 = lat1
                lon2 = lon1
                x2wgs(g1.grdatum, lat2, lon2, 0)
            End If

            ' A point out of range stops all output for the rest of this run: cstop makes every
            ' later call return at once, while the parsers keep reading the file.
            If lat2 < -90 Or lat2 > 90 Or lon2 < -180 Or lon2 > 180 Then
                MsgBox("Invalid Coordinates" & vbCrLf & "Output terminated")
                cstop = True
                Exit Sub
            End If

            ' At a segment start, unregistered runs count segments; text output writes a "#b -"
            ' line and binary output writes a pair of -1 reals as the separator.
            If newt = True Then
                If regok = False Then segcount += 1
                If segcount = 10 Then MsgBox("Limit of 10 line segemnts until registered")
                If fi = 1 Then 'cht
                    PrintLine(filenoc, "#b" & " " & "-")
                Else 'cfg
                    float6(-1, filenoc)
                    float6(-1, filenoc)
                End If
            End If
            newt = False

            ' Filter index 1 (*.dat) writes one text line per point: longitude, a tab, then
            ' latitude.
            If fi = 1 Then
                'format cyclone
                PrintLine(filenoc, Trim(lstr(lon2)) & vbTab & Trim(lstr(lat2)))
            Else
                'format paks
                minlat = Math.Min(minlat, lat2)
                minlon = Math.Min(minlon, lon2)
                maxlat = Math.Max(maxlat, lat2)
                maxlon = Math.Max(maxlon, lon2)
                avlat += lat2
                avlon += lon2
                np += 1
                ' Binary points are latitude plus the style offset, then negated longitude, so 50,
                ' -1 with style 2 is written as 450 and 1.
                float6(lat2 + latoff, filenoc)
                float6(-lon2, filenoc)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Cancel: clears state so no conversion can start, and closes the form.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        state = 0
        Me.Close()
    End Sub
    ''' <summary>
    ''' A KMZ is unpacked first so that dfile names the extracted doc.kml; up to the first 15 lines
    ''' are shown as a preview before conversion is enabled.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        dfile = Form1.getfile("Open source file", "", "Lineplan files|*.txt|Autocad files|*.dxf|KML/KMZ files|*.kml;*.kmz", "")
        If dfile <> "" Then
            If Path.GetExtension(LCase(dfile)) = ".kmz" Then dfile = kmz2kml(dfile)
            state = 1
            filenod = FreeFile()
            FileOpen(filenod, dfile, OpenMode.Input)
            Dim z As String
            TextBox1.Text = ""
            For i = 1 To 15
                If EOF(filenod) Then Exit For
                z = LineInput(filenod)
                TextBox1.Text = TextBox1.Text & z & vbCrLf
            Next
            FileClose(filenod)
            Label1.Text = ""
            Button2.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Opens the output chart and picks a parser by the source file's extension; the parser feeds
    ''' convert point by point. For binary output it then closes the chart and writes the .cfg file.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim a As String
        Dim v() As String
        Dim z As Integer
        Dim dxvr As String
        ' This local string array hides the class field w1 within this method and receives the
        ' comma fields of each KML tuple.
        Dim w1(40) As String
        Dim plin As Boolean
        Dim portend As Boolean


        Label1.Text = ""
        If state <> 1 Then MsgBox("No file opened") : Exit Sub
        latoff = ListBox3.SelectedIndex * 200

        ' The box starts inverted so the first point sets every bound.
        minlat = 90 : maxlat = -90 : minlon = 180 : maxlon = -180
        avlat = 0 : avlon = 0 : np = 0

        cfile = Form1.putfile("Open output chart", "", "Chart files|*.dat|Chart files|*.cht")

        If cfile <> "" Then
            ' Filter index 1 is *.dat text and 2 is *.cht binary; the style offset can only travel
            ' in binary latitudes, so text output with any style but the first is refused.
            fi = Form1.DlgFileSave.FilterIndex
            If fi = 1 And latoff <> 0 Then MsgBox("Linestyle only for .CHT") : Exit Sub
            filenoc = FreeFile()
            If fi = 1 Then
                FileOpen(filenoc, cfile, OpenMode.Output)
            Else
                ' Binary mode does not truncate an existing file, so the old one is deleted first;
                ' the new file then begins with ten -1 reals.
                If File.Exists(cfile) Then Kill(cfile)
                FileOpen(filenoc, cfile, OpenMode.Binary, OpenAccess.Write)
                For z = 1 To 10
                    float6(-1, filenoc)
                Next
            End If

            filenod = FreeFile()
            FileOpen(filenod, dfile, OpenMode.Input)
            Try
            ' Reset for each run so a previous run's limit or stop does not carry over; newt makes
            ' the first point open a segment.
            segcount = 0
            cstop = False
            newt = True

            If Path.GetExtension(LCase(dfile)) = ".txt" Then
                'lineplanner file
                Do While Not EOF(filenod)
                    a = LineInput(filenod)
                    ' Each PTS line is one point: the text from character 5 is split on single
                    ' spaces and the first two pieces are read with Val, which takes each piece's
                    ' leading number. Any other line closes the segment, so consecutive PTS lines
                    ' form one line.
                    If Strings.Left(a, 3) = "PTS" Then
                        'format is PTS(first)(blank)(two letters)x x
                        '1234567890
                        'eg PTS LL "57 50 1.500" "8 31 18.000"
                        'but a careless person might put PTS LL"57 50 1.500" "8 31 18.000"
                        v = Split(Mid(a, 5), " ")
                        v1 = Val(v(0))
                        v2 = Val(v(1))
                        Call convert()
                    Else
                        newt = True
                    End If
                Loop
            ElseIf Path.GetExtension(LCase(dfile)) = ".dxf" Then
                'autocad file
                Call getcodes(filenod)
                ' DXF is read as pairs of group code and value; the outer loop moves to each
                ' SECTION, the inner loop walks its pairs until ENDSEC, and reading stops at the
                ' EOF value.
                Do
                    If dxcode = "0" And dxval = "SECTION" Then
                        Call getcodes(filenod)
                        'dxval = "HEADER" or "ENTITIES"
                        dxvr = dxval
                        Call getcodes(filenod)
                        'here, code is not 0
                        Do
                            If dxcode = "0" Then
                                Select Case dxval
                                    ' A POLYLINE's own 10/20 pair comes before its first VERTEX
                                    ' and plin skips it; after that, each X (10) followed by Y
                                    ' (20) makes one point until SEQEND.
                                    Case "POLYLINE"
                                        newt = True
                                        plin = False
                                        Call getcodes(filenod)
                                        Do
                                            If dxval = "VERTEX" Then plin = True
                                            If dxcode = "10" Then v1 = Val(dxval)
                                            If dxcode = "20" Then
                                                v2 = Val(dxval)
                                                If plin Then Call convert()
                                            End If
                                            Call getcodes(filenod)
                                        Loop Until dxval = "SEQEND"
                                    ' Vertices are consecutive 10/20 pairs up to the next code 0;
                                    ' Continue Do goes straight to the ENDSEC test, so that code 0
                                    ' pair is handled as the next entity rather than skipped by
                                    ' the read below.
                                    Case "LWPOLYLINE"
                                        newt = True
                                        Call getcodes(filenod)
                                        Do
                                            If dxcode = "10" Then v1 = Val(dxval)
                                            If dxcode = "20" Then v2 = Val(dxval) : Call convert()
                                            Call getcodes(filenod)
                                        Loop Until dxcode = "0"
                                        Continue Do
                                    ' Each LINE becomes its own two-point segment: the start point
                                    ' 10/20 opens it and the end point 11/21 continues it; Z codes
                                    ' are ignored.
                                    Case "LINE"
                                        Call getcodes(filenod)
                                        Do
                                            If dxcode = "10" Then v1 = Val(dxval)
                                            If dxcode = "20" Then v2 = Val(dxval) : newt = True : Call convert()
                                            If dxcode = "11" Then v1 = Val(dxval)
                                            If dxcode = "21" Then v2 = Val(dxval) : Call convert()
                                            Call getcodes(filenod)
                                        Loop Until dxcode = "0"
                                        Continue Do
                                End Select

                            End If
                            Call getcodes(filenod)
                        Loop Until dxval = "ENDSEC"
                    End If
                    Call getcodes(filenod)
                Loop Until dxval = "EOF"
            ElseIf Path.GetExtension(LCase(dfile)) = ".kml" Then
                'KML/KMZ file
                Dim ds As String = ""
                ' Changing ListBox1 raises its event, so sel1 sets s1 to 0 before any point is
                ' converted.
                If (s1 <> 0) Then MsgBox("KML/KMZ always uses Latitude/Longitude WGS 84") : ListBox1.SelectedIndex = 0
                ListBox2.SelectedIndex = wgs84 - 1
                ' s needs to be 0 (latitude/longitude/text)
                'set from listbox1 when it is not
                'datum set in listbox2 to wgs84
                portend = False
                xfield(1) = "coordinates"
                xfield(2) = "when"
                xtestword(1) = "Folder"
                xtestword(2) = "MultiGeometry"
                xtestword(3) = "Polygon"
                xpos = 1
                Do While portend = False
                    getxml(ds, "Placemark", "Placemark", "Placemark", 2, 3, portend, filenod)
                    newt = xbool(1) ' multigeometry?
                    ' Each block returned by getxml starts a new segment; the xbool(1) value just
                    ' stored is overwritten.
                    newt = True
                    ' Line breaks become spaces so the coordinates form a space-separated list of
                    ' tuples taken off one at a time; a remainder of five characters or fewer is
                    ' not read.
                    xvalue(1) = Replace(xvalue(1), vbLf, " ")
                    xvalue(1) = Replace(xvalue(1), vbCr, " ")
                    xvalue(1) = LTrim(xvalue(1))
                    Do While Len(xvalue(1)) > 5
                        z = InStr(xvalue(1), " ")
                        If z = 0 Then
                            a = xvalue(1)
                            xvalue(1) = ""
                        Else
                            a = Strings.Left(xvalue(1), z - 1)
                            xvalue(1) = LTrim(Mid(xvalue(1), z + 1))
                        End If
                        Call text_parse(a, False, ",,,,,,,,,,,,,,,,,,,,,,,,,", w1)
                        ' KML tuples are longitude,latitude[,altitude], so the second field goes
                        ' to v1 as latitude, matching the s1 = 0 branch of convert.
                        v1 = Val(w1(2))
                        v2 = Val(w1(1))
                        Call convert()
                    Loop
                Loop
            End If
            FileClose(filenod)
            ' Binary output ends with twelve -1 reals; the .cfg then gets the mean latitude and
            ' negated mean longitude, which are NaN if np is 0.
            If fi = 2 Then
                For z = 1 To 12
                    float6(-1, filenoc)
                Next
                FileClose(filenoc)

                avlat /= np : avlon /= np

                ' The .cfg path is the chart path with ".cht" replaced, matched without regard to
                ' case.
                cfile = Replace(cfile, ".cht", ".cfg", 1, -1, CompareMethod.Text)
                filenoc = FreeFile()
                FileOpen(filenoc, cfile, OpenMode.Output)
                PrintLine(filenoc, avlat)
                PrintLine(filenoc, -avlon)
                ' Derived from the longitude span: a span of 0.5 degrees gives CInt(10) = 10. A span
                ' too small for an Integer (all points on one longitude) gives 0, as one over 10
                ' degrees does.
                PrintLine(filenoc, If(5 / (maxlon - minlon) <= Integer.MaxValue, CInt(5 / (maxlon - minlon)), 0))
                'line style
                PrintLine(filenoc, "0")

                'point style (dolphin)
                PrintLine(filenoc, "0")
                PrintLine(filenoc, "0")
            End If
            FileClose(filenoc)
            Label1.Text = "Done"

            ' The hemisphere choice is kept only after a run completes.
            hemis = CheckBox1.Checked
            Finally
                ' Both file numbers are closed here as well, so an exception inside a parser still
                ' releases them.
                FileClose(filenod)
                FileClose(filenoc)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads one DXF group, a code line and then a value line, both trimmed; every parser in
    ''' Button2 relies on lines always being consumed in these pairs.
    ''' </summary>
    Sub getcodes(ByVal f As Integer)
        dxcode = Trim(LineInput(f))
        dxval = Trim(LineInput(f))
    End Sub
    ''' <summary>
    ''' Unpacks the archive into a folder beside it named with the file stem plus "kmz", so bay.kmz
    ''' goes to baykmz. Any existing folder is deleted first because ExtractAll is told to throw on
    ''' existing files. Sets fstem to that folder and returns the path of its doc.kml.
    ''' </summary>
    Function kmz2kml(ByRef dfile As String) As String
        Dim zipt As New Ionic.Zip.ZipFile
        Dim dsp As String = Path.GetDirectoryName(dfile) & "\" & Path.GetFileNameWithoutExtension(dfile)
        If Directory.Exists(dsp & "kmz") Then
            Directory.Delete(dsp & "kmz", True)
        End If
        Try
            zipt.Initialize(dfile)
            zipt.ExtractAll(dsp & "kmz", Ionic.Zip.ExtractExistingFileAction.Throw)
        Finally
            zipt.Dispose()
        End Try
        fstem = dsp & "kmz"
        kmz2kml = fstem & "\doc.kml"
    End Function
    ''' <summary>
    ''' Byte 0 holds the binary exponent plus 129, and bytes 1 to 5 hold a 40-bit mantissa, lowest
    ''' byte first, whose top bit carries the sign. For example, -1 lies in binade f = 0 and gives
    ''' 129,0,0,0,0,128, while +1 gives the same bytes with a last byte of 0.
    ''' </summary>
    Sub float6(ByVal d As Double, ByVal filenoc As Integer)
        'output a 6 byte real used by tidal streams and depth contours
        Dim d1 As Double
        Dim b As Long
        Dim c(0 To 5) As Byte
        Dim f, i As Integer

        d1 = Math.Abs(d)
        ' Magnitudes below 2^-10 are written as six zero bytes.
        If d1 < 0.0009765625 Then
            'underflow
            For i = 0 To 5
                c(i) = 0
            Next
            FilePut(filenoc, c)
            Exit Sub
        End If
        ' The binades searched run from 2^-10 up to 2^15, covering magnitudes just under 32768.
        For f = -10 To 14
            If d1 >= 2 ^ f And d1 < 2 ^ (f + 1) Then
                'got binade - now decode bytes
                c(0) = f + 128 + 1
                ' b lies in [2^39, 2^40), so bit 39 is set for every value encoded here; d1 = 3 (f
                ' = 1) gives 0.75 × 2^40.
                b = CLng(Math.Pow(2, 8 * 5) * d1 / (2 ^ (f + 1)))
                c(1) = b Mod 256
                b = b \ 256
                c(2) = b Mod 256
                b = b \ 256
                c(3) = b Mod 256
                b = b \ 256
                c(4) = b Mod 256
                b = b \ 256
                c(5) = b Mod 256
                ' Bit 39 ends up as the top bit of c(5); it is cleared for zero and positive
                ' values and left set for negative ones.
                If d >= 0 Then c(5) = c(5) And 127
                FilePut(filenoc, c)
                Exit Sub
            End If
        Next
    End Sub
End Class
