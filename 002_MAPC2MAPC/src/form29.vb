''' <summary>
''' Keeps a list of loaded GPS tracks and lets the user load, save, restyle, edit and hand them over
''' to Form1. Each track is one numbered entry in shared 1-based arrays (name, path, colour, width,
''' dash, modified and edit flags). Its points form a chain in the ts arrays: tlpoint gives the
''' first point, tspoint each next one, and 0 ends it. The CheckedListBox shows tracks in number
''' order, so list index + 1 is the track number used by every button. The private field tli holds
''' the track last picked, and is 0 when nothing is selected.
''' </summary>
Public Class Form29
    'track manager
    Private tli As Int32
    ''' <summary>
    ''' Adds one track entry per chosen KML or GPX file and reads its points into the point chain,
    ''' then refreshes the list; with_colour decides whether Form10 is shown to pick the style
    ''' first.
    ''' </summary>
    Public Sub load_track_table(ByVal with_colour As Boolean)
        'load a track/mark/route file using form10 to prompt
        Dim lpos As Int32, point As Int32, lt As Int32, lname As String, l As String, lbuf As String
        Dim tok(40) As String, endpart As Boolean, part As Boolean, cml As Int32
        Dim eww As Boolean
        ' tthresh is saved in utthresh and put back at the end of the load; cancelling Form10
        ' returns before any file is read.
        utthresh = tthresh : If with_colour Then
            form10mode = 4 ' ask for colour and width of track
            Form10.ShowDialog()
            If form10OK = False Then Return
        Else
            ' Without the style prompt the track is drawn red, using the current width and dash.
            form10mode = 4 : tcolour.rgbRed = 255 : tcolour.rgbGreen = 0 : tcolour.rgbBlue = 0
        End If
        utthresh = tthresh
        Dim flist() As String
        ' In batch mode "-nt" the single file named by ntgpx is loaded without showing a dialog.
        If batchmode = "-nt" Then
            ReDim flist(0) : flist(0) = ntgpx
        Else
            lname = gettfile("Load track/route", "", "Track/marks/routes files(*.kml,*.gpx)|*.kml;*.gpx", "kmlgpx", track_dir)
            flist = dlgfileopent.FileNames()
        End If
        tcolour.rgbReserved = 255
        For Each lname In flist
            ' An empty or missing name leaves the sub at once, so any later files in the list are
            ' not loaded.
            If lname = "" Then Exit Sub
            If System.IO.File.Exists(lname) = False Then Exit Sub
            ldisptt("Load track table " & ttype & lname)
            lpos = FreeFile() : FileOpen(lpos, lname, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
            lbuf = ""
            Cursor.Current = Cursors.WaitCursor : endpart = False
            ' Each file becomes a new track number, and the current style globals are copied into
            ' that entry.
            tln = tln + 1 : tlname(tln) = System.IO.Path.GetFileName(lname)
            tlpath(tln) = lname
            tlcolour(tln) = tcolour : tldash(tln) = dash : tlwide(tln) = ttype
            tlmod(tln) = False : tledit(tln) = False
            lt = 0
            If LCase(System.IO.Path.GetExtension(lname)) = ".kml" Then
                'kml file
                xfield(1) = "coordinates" : xfield(2) = "when"
                xtestword(1) = "Folder" : xtestword(2) = "MultiGeometry" : xtestword(3) = "Polygon"
                xpos = 1
                Do While endpart = False
                    ' getxml reads the next Placemark, putting the coordinates text in xvalue(1)
                    ' and the "when" text in xvalue(2); endpart turns True at the end of the file.
                    getxml(lbuf, "Placemark", "Placemark", "Placemark", 2, 3, endpart, lpos)
                    ' part is forced True, so the first point of every Placemark starts a new
                    ' segment.
                    part = xbool(1) : part = True
                    xvalue(1) = Replace(xvalue(1), Chr(10), " ") : xvalue(1) = Replace(xvalue(1), Chr(13), " ") : xvalue(1) = LTrim(xvalue(1))
                    ' Coordinates are separated by spaces; a leftover shorter than six characters
                    ' is dropped rather than parsed.
                    Do While Len(xvalue(1)) > 5
                        cml = InStr(xvalue(1), " ")
                        If cml = 0 Then
                            l = xvalue(1) : xvalue(1) = ""
                        Else
                            l = Strings.Left(xvalue(1), cml - 1) : xvalue(1) = LTrim(Mid(xvalue(1), cml + 1))
                        End If
                        ' A leading "^" marks the point as a new segment; a "^" inside the token
                        ' splits it, and the part from the caret is pushed back to the front of
                        ' the text for the next pass.
                        cml = InStr(l, "^")
                        If cml = 1 Then
                            l = Mid(l, 2) : part = True
                        ElseIf cml <> 0 Then
                            xvalue(1) = Mid(l, cml) & " " & xvalue(1) : l = Strings.Left(l, cml - 1)
                        End If
                        ' KML writes longitude first, so for "1.5,52.0,0" tok(1) 1.5 becomes the
                        ' longitude d2 and tok(2) 52.0 the latitude d1.
                        text_parse(l, False, ",,,,,,,,,,,,,,,,,,,,,,,,,", tok) : d1 = Val(tok(2)) : d2 = Val(tok(1))
                        ' tsadd supplies the index of a new point; the first point read from the
                        ' file is stored as the start of the track.
                        lt = lt + 1 : point = tsadd() : If lt = 1 Then tlpoint(tln) = point
                        tslat(point) = d1 : tslon(point) = d2 : tstime(point) = xvalue(2)
                        ' tssecs holds seconds since 1970/01/01 00:00:00; an empty time, a time
                        ' starting "0000" or one DateDiff cannot parse stores -1.
                        If Strings.Left(tstime(point), 4) <> "0000" And tstime(point) <> "" Then
                            Try
                                tssecs(point) = DateDiff("s", "1970/01/01 00:00:00", tstime(point))
                            Catch ex As Exception
                                tssecs(point) = -1
                            End Try
                        Else
                            tssecs(point) = -1
                        End If
                        tsnewt(point) = part : part = False
                    Loop
                Loop
            ElseIf LCase(System.IO.Path.GetExtension(lname)) = ".gpx" Then
                'gpx file
                part = True : eww = False : xfield(1) = "cmt" : xfield(2) = "time" : xfield(3) = "ele"
                xtestword(1) = "trkseg" : xtestword(2) = "rte"
                xpos = 1
                Do While endpart = False
                    ' getxml returns the text of the next trkpt, wpt or rtept tag, with cmt, time
                    ' and ele values placed in xvalue(1..3).
                    l = getxml(lbuf, "trkpt", "wpt", "rtept", 3, 2, endpart, lpos)
                    If endpart = False Then
                        text_parse(l, True, """""""""@@@", tok)
                        ' The tag is split on quotes, so the attributes may come as lat then lon
                        ' or as lon then lat; the third token shows which value is the longitude.
                        If InStr(LCase(tok(3)), "lon") <> 0 Then
                            d1 = Val(tok(2)) : d2 = Val(tok(4))
                        Else
                            d1 = Val(tok(4)) : d2 = Val(tok(2))
                        End If
                        lt = lt + 1 : point = tsadd() : If lt = 1 Then tlpoint(tln) = point
                        tslat(point) = d1
                        If d2 < -900 Then
                            If eww = False Then xbool(1) = True
                            eww = True : d2 = d2 + 360
                        End If
                        tslon(point) = d2 : tstime(point) = xvalue(2)
                        If Strings.Left(tstime(point), 4) <> "0000" AndAlso tstime(point) <> "" Then
                            Try
                                tssecs(point) = DateDiff("s", "1970/01/01 00:00:00", tstime(point))
                            Catch ex As Exception
                                tssecs(point) = -1
                            End Try
                        Else
                            tssecs(point) = -1
                        End If
                        ' A track point takes its new-segment flag from xbool(1) and a route point
                        ' from xbool(2); a waypoint, and the first point of the file, always
                        ' starts a new segment.
                        If Strings.Left(l, 5) = "trkpt" Then part = xbool(1)
                        If Strings.Left(l, 5) = "rtept" Then part = xbool(2)
                        If Strings.Left(l, 3) = "wpt" Then part = True
                        If lt = 1 Then part = True
                        tsnewt(point) = part : part = False
                    End If
                Loop
            Else
                ' Any extension other than .kml or .gpx shows a message and then ends the whole
                ' program.
                lmsgbox("logic error track file typr") : End
            End If
            ' Setting the last point's link to 0 ends this track's chain.
            FileClose(lpos) : tspoint(point) = 0
            ' When tiles_on_track is set, Form1 runs track2tiles after each file is loaded.
            If tiles_on_track Then Form1.track2tiles()
        Next
        Cursor.Current = Cursors.Default
        Call load_list()
        ' The count, name and length shown are those of the last file read.
        Label1.Text = lt & " points loaded from " & lname & " length " & Format(tslen(tln) / 1000, "####0.00") & " km"
        tthresh = utthresh

    End Sub

    ''' <summary>
    ''' Returns the bounding box of every point in every loaded track through the four ByRef
    ''' arguments.
    ''' </summary>
    Public Sub trackarea(ByRef minlat As Double, ByRef minlon As Double, ByRef maxlat As Double, ByRef maxlon As Double)
        'return area
        Dim maxtl As Int32 = tln, point As Int32, ttl As Int32
        ' With no points loaded, the box stays at these starting values: 999 for the minima and
        ' -999 for the maxima.
        minlat = 999 : minlon = 999 : maxlat = -999 : maxlon = -999
        For ttl = 1 To maxtl
            point = tlpoint(ttl)
            If point <> 0 Then
                Do
                    minlat = min(minlat, tslat(point))
                    maxlat = max(maxlat, tslat(point))
                    minlon = min(minlon, tslon(point))
                    maxlon = max(maxlon, tslon(point))
                    point = tspoint(point)
                Loop While point <> 0
            End If
        Next
        ldisptt(minlat & " tracklat " & maxlat)
        ldisptt(minlon & " tracklon " & maxlon)
    End Sub

    ''' <summary>
    ''' Shows the open dialog with multi-select and returns the first chosen file, or "" on cancel
    ''' or a missing file; initdir is updated to the folder chosen.
    ''' </summary>
    Public Function gettfile(ByVal gf_title As String, _
                            ByVal gf_name As String, _
                            ByVal gf_filter As String, _
                            ByVal gf_valid As String, _
                            ByRef initdir As String) As String
        'prompt and open files
        Dim t As Int32, gf_ok As Boolean
        dlgfileopent.InitialDirectory = initdir
        dlgfileopent.Title = gf_title
        dlgfileopent.FileName = gf_name
        dlgfileopent.Multiselect = True
        ' gf_valid packs 3-letter extensions together; its first three letters give the default
        ' extension.
        If Len(gf_valid) > 0 Then dlgfileopent.DefaultExt = "*." & Strings.Left(gf_valid, 3)
        If dlgfileopent.DefaultExt = "*.map" Then dlgfileopent.DefaultExt = "*.*" Else dlgfileopent.FilterIndex = 1
        dlgfileopent.Filter = gf_filter
jtdv:   If dlgfileopent.ShowDialog() = DialogResult.Cancel Then Return ""
        gettfile = dlgfileopent.FileNames(0)
        ' For "kmlgpx" the loop tests "kml" then "gpx" against the last three characters of the
        ' chosen name; a mismatch shows a message and opens the dialog again.
        gf_ok = False : For t = 1 To Len(gf_valid) Step 3
            If LCase(Strings.Right(dlgfileopent.FileName, 3)) = LCase(Mid(gf_valid, t, 3)) Then gf_ok = True
        Next
        If Len(gf_valid) = 0 Then gf_ok = True
        If gf_ok = False Then lmsgbox("Invalid file type") : GoTo jtdv
        If System.IO.File.Exists(gettfile) = False Then gettfile = "" : Return gettfile
        initdir = System.IO.Path.GetDirectoryName(dlgfileopent.FileName)
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'cancel
        Button3.Visible = False : Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        'close
        Button3.Visible = False : Button9.Visible = False : Me.Close()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'load
        Button3.Visible = False : Button9.Visible = False : Call load_track_table(True)
    End Sub

    Private Sub Form29_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Button3.Visible = False : Button8.Text = "Edit" : Button9.Visible = False
        Call load_list()
    End Sub

    Private Sub load_list()
        'load the track list
        Dim t As Int32, l As String
        ' Items are removed one by one from index 0 and then added again for tracks 1 to tln, so
        ' list position p shows track p+1; "*" marks a modified track and "+" one being edited.
        Do While CheckedListBox1.Items.Count <> 0 : CheckedListBox1.Items.RemoveAt(0) : Loop
        For t = 1 To tln
            l = tlname(t) : If tlmod(t) Then l &= "*"
            If tledit(t) Then l &= "+"
            CheckedListBox1.Items.Add(l)
        Next
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        'remove
        Button3.Visible = False
        ' The selected track is deleted and the list rebuilt so that positions match the track
        ' numbers again.
        If CheckedListBox1.SelectedIndex <> -1 Then tsdel(CheckedListBox1.SelectedIndex + 1)
        Call load_list() : Button9.Visible = False
    End Sub

    ''' <summary>
    ''' Writes track t as a GPX 1.1 file and returns the file name without extension.
    ''' </summary>
    Private Function save_track(ByVal t As Int32, ByVal pfile As String) As String
        Dim p As Int32, lc As Int32, i As Int32
        Dim hiddt As Int32
        ' FilterIndex 1 (GPX route files) writes rte/rtept elements; any other index writes
        ' trk/trkseg/trkpt.
        hiddt = dlgfilesavet.FilterIndex
        i = FreeFile() : FileOpen(i, pfile, OpenMode.Output, OpenAccess.Write)
        PrintLine(i, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        PrintLine(i, "<gpx version=""1.1""")
        PrintLine(i, "creator=""MAPC2MAPC """)
        PrintLine(i, "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""")
        PrintLine(i, "xmlns=""http://www.topografix.com/GPX/1/1""")
        PrintLine(i, "xsi:schemaLocation=""http://www.topografix.com/GPX/1/1 http://www.topografix.com/GPX/1/1/gpx.xsd"">")
        If hiddt = 1 Then PrintLine(i, "<rte>") Else PrintLine(i, "<trk><name><![CDATA[" & System.IO.Path.GetFileNameWithoutExtension(pfile) & "]]></name><trkseg>")
        If hiddt = 1 Then PrintLine(i, "<name><![CDATA[" & System.IO.Path.GetFileNameWithoutExtension(pfile) & "]]></name>")
        p = tlpoint(t) : lc = 0
        Do While p <> 0
            ' Each point after the first that is flagged as a new segment closes the current route
            ' or track and opens another, so segments survive a save.
            lc = lc + 1 : If lc > 1 AndAlso tsnewt(p) Then
                If hiddt = 1 Then PrintLine(i, "</rte>") Else PrintLine(i, "</trkseg></trk>")
                If hiddt = 1 Then PrintLine(i, "<rte>") Else PrintLine(i, "<trk><trkseg>")
            End If
            If hiddt = 1 Then PrintLine(i, "<rtept lat=""" & Trim(lstr(tslat(p))) & """ lon=""" & Trim(lstr(tslon(p))) & """>") _
            Else PrintLine(i, "<trkpt lat=""" & Trim(lstr(tslat(p))) & """ lon=""" & Trim(lstr(tslon(p))) & """>")
            If tstime(p) <> "" Then PrintLine(i, "<time>" & tstime(p) & "</time>")
            ' Each point is named by its position in the chain, counting from 1.
            PrintLine(i, "<name><![CDATA[" & lc & "]]></name>")
            If hiddt = 1 Then PrintLine(i, "</rtept>") Else PrintLine(i, "</trkpt>")
            p = tspoint(p)
        Loop
        If hiddt = 1 Then PrintLine(i, "</rte>") Else PrintLine(i, "</trkseg></trk>")
        PrintLine(i, "</gpx>")
        FileClose(i)
        ' After the write the track is no longer marked as modified.
        tlmod(t) = False
        Label1.Text = "Track saved " & pfile
        Return System.IO.Path.GetFileNameWithoutExtension(pfile)
    End Function

    ''' <summary>
    ''' Shows the save dialog and returns the chosen name; cancel or any runtime error makes it
    ''' return "".
    ''' </summary>
    Public Function puttfile(ByVal pf_title As String, _
                            ByVal pf_name As String, _
                            ByVal pf_filter As String, _
                            ByVal pf_valid As String, _
                            ByRef initdir As String) As String
        On Error GoTo L1
        dlgfilesavet.InitialDirectory = initdir
        dlgfilesavet.Title = pf_title : dlgfilesavet.FileName = pf_name
        dlgfilesavet.DefaultExt = "" : dlgfilesavet.Filter = pf_filter
        Dim t As Int32, pf_ok As Boolean
jtdv:   If dlgfilesavet.ShowDialog() = DialogResult.Cancel Then GoTo L1
        puttfile = dlgfilesavet.FileName
        pf_ok = False : For t = 1 To Len(pf_valid) Step 3
            If LCase(Strings.Right(dlgfilesavet.FileName, 3)) = LCase(Mid(pf_valid, t, 3)) Then pf_ok = True
        Next
        ' A name that ends with the whole pf_valid text is also accepted.
        If LCase(Strings.Right(dlgfilesavet.FileName, Len(pf_valid))) = LCase(pf_valid) Then pf_ok = True
        If pf_ok = False And Len(pf_valid) > 0 Then MsgBox("Invalid file type") : GoTo jtdv
        initdir = System.IO.Path.GetDirectoryName(dlgfilesavet.FileName) : dlgfilesavet.InitialDirectory = initdir
        Return puttfile
L1:     puttfile = ""


    End Function

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        'save
        Dim rc As String, t As String
        Button3.Visible = False : Button9.Visible = False
        If CheckedListBox1.SelectedIndex <> -1 Then
            ' The chosen file type picks route or track output, and the saved file name becomes
            ' the track's new list name.
            rc = puttfile("Save Route or Track", fname & ".gpx", "GPX route files|*.gpx|GPX track files|*.gpx", "gpxgpx", track_dir)
            If rc <> "" Then t = save_track(CheckedListBox1.SelectedIndex + 1, rc) : If t <> "" Then tlname(CheckedListBox1.SelectedIndex + 1) = t
        End If
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        'properties
        If CheckedListBox1.SelectedIndex <> -1 Then
            ' Stores the picked track and shows Button3, so a later style change applies to this
            ' track.
            tli = CheckedListBox1.SelectedIndex + 1
            Dim tk As Single
            tk = tslen(CheckedListBox1.SelectedIndex + 1) : Button3.Visible = True
            Label1.Text = "Track " & tlname(CheckedListBox1.SelectedIndex + 1) & " length " & Format(tk / 1000, "####0.00") & " km"
        End If
    End Sub



    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        'change style
        Form10.ShowDialog() : Button3.Visible = False
        ' All three style values are copied only when Form10 returns OK.
        If form10OK Then tlcolour(tli) = tcolour : tlwide(tli) = ttype : tldash(tli) = dash
    End Sub

    Private Sub CheckedListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckedListBox1.SelectedIndexChanged
        'select track
        tli = CheckedListBox1.SelectedIndex + 1 : If tledit(tli) Then Button8.Text = "Stop Edit" Else Button8.Text = "Edit"
        If tli <> 0 Then Button9.Visible = True

    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        'start stop edit
        If CheckedListBox1.SelectedIndex <> -1 Then
            tli = CheckedListBox1.SelectedIndex + 1
            ' Turning edit on closes the manager; turning it off just refreshes the list.
            tledit(tli) = Not tledit(tli)
            If tledit(tli) Then Me.Close()
            Call load_list() : Button9.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Moves the picked track to Form1: an unsaved change may be saved first, then the track is
    ''' written to a temporary GPX file that Form1 reads.
    ''' </summary>
    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        'fix onto form1
        Dim rc As String
        If tlmod(tli) Then
            If MsgBox("Modified tracks not saved : OK to save or Cancel", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                rc = puttfile("Save Route or Track", fname & ".gpx", "GPX route files|*.gpx|GPX track files|*.gpx", "gpxgpx", track_dir)
                If rc <> "" Then save_track(tli, rc)
            End If
        End If
        rc = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & _
        "\temptrack.gpx" : dlgfilesavet.FilterIndex = 2
        save_track(tli, rc)
        ' The style globals are set from the track before load_track, which reads those globals.
        Form1.btrack = "bt" : tcolour = tlcolour(tli) : ttype = tlwide(tli) : dash = tldash(tli)
        Form1.load_track()
        ' The track is removed from this manager only after Form1 has loaded it, and the temporary
        ' file is deleted afterwards.
        tsdel(tli) : Call load_list()
        Button9.Visible = False
        If System.IO.File.Exists(rc) Then Kill(rc)
        Me.Refresh()

    End Sub
End Class
