''' <summary>
''' Preferences and Settings (Edit menu and the wizard). Edits the settings loadini reads and putini
''' writes, on the tabs the program's messages name: General, Load, Output files, Garmin and Other.
''' The callers run set_trans and putini afterwards. gett2ppath asks for the Time2Place database
''' without the form being shown.
''' </summary>
Public Class Form26

    ''' <summary>
    ''' Each setting is copied into its control under its tab; Button1_Click reads the same controls
    ''' back in the same order, so a setting added here needs its matching line there.
    ''' </summary>
    Private Sub Form26_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' General
        CheckBox1.Checked = prefwarnor
        CheckBox2.Checked = prefwgs84
        CheckBox3.Checked = prefstretch
        CheckBox4.Checked = prefgrid
        CheckBox5.Checked = prefeditsave
        CheckBox6.Checked = prefhemis
        ' printgrid is the same flag Form21 offers for its latitude/longitude print grid, so
        ' either form changes it.
        CheckBox7.Checked = printgrid
        CheckBox8.Checked = prefskiperr
        TextBox1.Text = degf
        TextBox2.Text = prefuf
        ' prefcountry is also what Form20 shows and saves as its search country.
        TextBox3.Text = prefcountry
        TextBox4.Text = prefcalzone
        ' Shown as red,green,blue so that set_rgb can read the text back unchanged.
        TextBox5.Text = preftransrgb.rgbRed & "," & preftransrgb.rgbGreen & "," & preftransrgb.rgbBlue
        TextBox6.Text = prefdpm
        TextBox7.Text = prefdz
        ' Fractional settings are written with lstr and read back with commas turned into points.
        TextBox8.Text = lstr(prefzoomadj)
        ' prefprdpi is the print resolution Form21 starts from and saves.
        TextBox9.Text = prefprdpi
        TextBox10.Text = prefpdfdpi
        TextBox11.Text = lstr(prefdmult)
        ' temppath is also where Form21 sends page files when printing.
        TextBox12.Text = temppath
        TextBox13.Text = prefsavedir
        ' Load
        CheckBox9.Checked = preflikeozi
        CheckBox10.Checked = prefvmread
        CheckBox11.Checked = prefswapxy
        CheckBox12.Checked = prefrubber
        CheckBox13.Checked = prefmaptrans
        CheckBox14.Checked = prefesritrans
        CheckBox15.Checked = prefdateline
        CheckBox16.Checked = prefbilinear
        CheckBox17.Checked = prefkillcollar
        CheckBox18.Checked = prefrefit
        CheckBox19.Checked = preffillosm
        CheckBox20.Checked = prefimgsql
        CheckBox21.Checked = prefgoogleroad
        CheckBox22.Checked = prefkeepcache
        ' The tile size belongs to VMImage and is edited on that class directly, not through a
        ' pref variable.
        TextBox14.Text = VMImage.vmTilesize
        TextBox15.Text = prefover
        ' preftzl is the default tile zoom level; Form19 accepts 1 to 22 for it.
        TextBox16.Text = preftzl
        ' prefturl is a tile source without its name; Form19 preselects the turl entry whose text
        ' after the first | equals it.
        TextBox17.Text = prefturl
        ' preftmargin is the margin Form20 offers and saves.
        TextBox18.Text = preftmargin
        ' Output files
        CheckBox23.Checked = prefwtfw
        CheckBox24.Checked = prefwcal
        CheckBox25.Checked = prefwjpr
        CheckBox26.Checked = prefwgmi
        CheckBox27.Checked = prefwtxt
        CheckBox28.Checked = prefwmcd
        CheckBox29.Checked = prefwcsv
        CheckBox30.Checked = prefwimp
        CheckBox31.Checked = prefwkml
        CheckBox32.Checked = prefwjgw
        CheckBox33.Checked = prefwclb
        CheckBox34.Checked = prefwgeo
        CheckBox35.Checked = prefwtab
        CheckBox36.Checked = pref8bit
        CheckBox37.Checked = prefthumb
        CheckBox38.Checked = prefwjpg
        CheckBox39.Checked = prefsharp
        CheckBox40.Checked = prefdither
        CheckBox41.Checked = preflzw
        CheckBox42.Checked = preftrans
        CheckBox43.Checked = prefkmzask
        CheckBox44.Checked = kmzrepro
        CheckBox45.Checked = prefkunder
        CheckBox46.Checked = prefkapucase
        CheckBox47.Checked = prefkappal
        CheckBox48.Checked = polykap
        CheckBox49.Checked = prefcropkap
        CheckBox50.Checked = prefcropmap
        CheckBox51.Checked = prefcropmpl
        CheckBox52.Checked = prefcropmpx
        CheckBox53.Checked = prefcropmpc
        CheckBox54.Checked = prefnocrop
        CheckBox55.Checked = form15trans
        CheckBox56.Checked = preftile
        CheckBox57.Checked = prefrmppng
        TextBox19.Text = prefkml
        TextBox20.Text = prefkapcols
        TextBox21.Text = prefmobat
        TextBox22.Text = preftfz
        TextBox23.Text = preftfx
        TextBox24.Text = prefext
        TextBox25.Text = prefrmpprov
        TextBox26.Text = prefrmpgroup
        ' Garmin
        CheckBox58.Checked = prefagm
        CheckBox59.Checked = prefshortt
        CheckBox60.Checked = prefgncheck
        CheckBox61.Checked = prefjnxask
        CheckBox62.Checked = prefjnxsask
        CheckBox63.Checked = prefjnxthumb
        CheckBox64.Checked = prefjnxout
        TextBox27.Text = preftw
        TextBox28.Text = prefth
        TextBox29.Text = prefgdo
        TextBox30.Text = prefgjq
        TextBox31.Text = prefgjs
        TextBox32.Text = lstr(prefjnxscale)
        TextBox33.Text = prefjnxlevel
        TextBox34.Text = prefjnxpid
        TextBox35.Text = prefjnxcopy
        TextBox36.Text = prefjnxgtitle
        TextBox37.Text = prefjnxmapname
        ' Other
        CheckBox65.Checked = dpioverride
        CheckBox66.Checked = dpix
        CheckBox67.Checked = subrescale
        CheckBox68.Checked = daydskngt
        ' The imgtosql settings are read and written on that module rather than through pref
        ' variables.
        CheckBox69.Checked = imgtosql.prefsrtmimg
        CheckBox70.Checked = imgtosql.prefzoff
        CheckBox71.Checked = imgtosql.oversize
        TextBox38.Text = pref7z
        TextBox39.Text = preffwtools
        TextBox40.Text = prefgdal
        TextBox41.Text = prefprc
        TextBox42.Text = prefexif
        TextBox43.Text = pref7wr
        TextBox44.Text = prefsrtm
        TextBox45.Text = prefpoi
        TextBox46.Text = preft2p
        TextBox47.Text = mapprovider
        TextBox48.Text = layersoff
        TextBox49.Text = idrive
        TextBox50.Text = lstr(kmlscale)
        TextBox51.Text = lstr(shiftx)
        TextBox52.Text = lstr(shifty)
        TextBox53.Text = lstr(bwpercent)
    End Sub

    ''' <summary>
    ''' Nothing is assigned until the tile size check passes, so a rejected OK leaves every setting
    ''' as it was and the form open.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Tile width 0 would stop putini writing the file, and both are divisors when tiling.
        If Val(TextBox27.Text) < 1 Or Val(TextBox28.Text) < 1 Then
            MsgBox("Tile width and height must be at least 1")
            Exit Sub
        End If
        ' General
        prefwarnor = CheckBox1.Checked
        prefwgs84 = CheckBox2.Checked
        prefstretch = CheckBox3.Checked
        prefgrid = CheckBox4.Checked
        prefeditsave = CheckBox5.Checked
        prefhemis = CheckBox6.Checked
        printgrid = CheckBox7.Checked
        prefskiperr = CheckBox8.Checked
        ' Val reads only the leading number, so blank or non-numeric text stores 0 and "1,5"
        ' stores 1; the fractional fields below swap commas for points first, giving 1.5.
        degf = Val(TextBox1.Text)
        prefuf = Val(TextBox2.Text)
        ' Country code and calibration zone are text and kept trimmed; Form20 trims the country
        ' the same way.
        prefcountry = Trim(TextBox3.Text)
        prefcalzone = Trim(TextBox4.Text)
        ' set_rgb leaves the colour unchanged when given exactly two comma-separated values.
        set_rgb(TextBox5.Text)
        prefdpm = Val(TextBox6.Text)
        prefdz = Val(TextBox7.Text)
        prefzoomadj = Val(Replace(TextBox8.Text, ",", "."))
        prefprdpi = Val(TextBox9.Text)
        prefpdfdpi = Val(TextBox10.Text)
        prefdmult = Val(Replace(TextBox11.Text, ",", "."))
        ' Paths and names are stored trimmed, as typed.
        temppath = Trim(TextBox12.Text)
        prefsavedir = Trim(TextBox13.Text)
        ' Load
        preflikeozi = CheckBox9.Checked
        prefvmread = CheckBox10.Checked
        prefswapxy = CheckBox11.Checked
        prefrubber = CheckBox12.Checked
        prefmaptrans = CheckBox13.Checked
        prefesritrans = CheckBox14.Checked
        prefdateline = CheckBox15.Checked
        prefbilinear = CheckBox16.Checked
        prefkillcollar = CheckBox17.Checked
        prefrefit = CheckBox18.Checked
        preffillosm = CheckBox19.Checked
        prefimgsql = CheckBox20.Checked
        prefgoogleroad = CheckBox21.Checked
        prefkeepcache = CheckBox22.Checked
        VMImage.vmTilesize = Val(TextBox14.Text)
        prefover = Val(TextBox15.Text)
        preftzl = Val(TextBox16.Text)
        ' Kept in the name-less form Form19 stores, so Form19 can match it to a list entry.
        prefturl = Trim(TextBox17.Text)
        preftmargin = Val(TextBox18.Text)
        ' Output files
        prefwtfw = CheckBox23.Checked
        prefwcal = CheckBox24.Checked
        prefwjpr = CheckBox25.Checked
        prefwgmi = CheckBox26.Checked
        prefwtxt = CheckBox27.Checked
        prefwmcd = CheckBox28.Checked
        prefwcsv = CheckBox29.Checked
        prefwimp = CheckBox30.Checked
        prefwkml = CheckBox31.Checked
        prefwjgw = CheckBox32.Checked
        prefwclb = CheckBox33.Checked
        prefwgeo = CheckBox34.Checked
        prefwtab = CheckBox35.Checked
        pref8bit = CheckBox36.Checked
        prefthumb = CheckBox37.Checked
        prefwjpg = CheckBox38.Checked
        prefsharp = CheckBox39.Checked
        prefdither = CheckBox40.Checked
        preflzw = CheckBox41.Checked
        preftrans = CheckBox42.Checked
        prefkmzask = CheckBox43.Checked
        kmzrepro = CheckBox44.Checked
        prefkunder = CheckBox45.Checked
        prefkapucase = CheckBox46.Checked
        prefkappal = CheckBox47.Checked
        polykap = CheckBox48.Checked
        prefcropkap = CheckBox49.Checked
        prefcropmap = CheckBox50.Checked
        prefcropmpl = CheckBox51.Checked
        prefcropmpx = CheckBox52.Checked
        prefcropmpc = CheckBox53.Checked
        prefnocrop = CheckBox54.Checked
        form15trans = CheckBox55.Checked
        preftile = CheckBox56.Checked
        prefrmppng = CheckBox57.Checked
        ' prefkml and the other numeric output settings take Val's leading number, 0 when blank.
        prefkml = Val(TextBox19.Text)
        prefkapcols = Val(TextBox20.Text)
        prefmobat = Val(TextBox21.Text)
        preftfz = Val(TextBox22.Text)
        preftfx = Val(TextBox23.Text)
        prefext = Trim(TextBox24.Text)
        prefrmpprov = Trim(TextBox25.Text)
        prefrmpgroup = Trim(TextBox26.Text)
        ' Garmin
        prefagm = CheckBox58.Checked
        prefshortt = CheckBox59.Checked
        prefgncheck = CheckBox60.Checked
        prefjnxask = CheckBox61.Checked
        prefjnxsask = CheckBox62.Checked
        prefjnxthumb = CheckBox63.Checked
        prefjnxout = CheckBox64.Checked
        ' Already known to be at least 1 from the check at the top.
        preftw = Val(TextBox27.Text)
        prefth = Val(TextBox28.Text)
        prefgdo = Val(TextBox29.Text)
        prefgjq = Val(TextBox30.Text)
        prefgjs = Val(TextBox31.Text)
        prefjnxscale = Val(Replace(TextBox32.Text, ",", "."))
        prefjnxlevel = Val(TextBox33.Text)
        prefjnxpid = Val(TextBox34.Text)
        prefjnxcopy = Trim(TextBox35.Text)
        prefjnxgtitle = Trim(TextBox36.Text)
        prefjnxmapname = Trim(TextBox37.Text)
        ' Other
        dpioverride = CheckBox65.Checked
        dpix = CheckBox66.Checked
        subrescale = CheckBox67.Checked
        daydskngt = CheckBox68.Checked
        imgtosql.prefsrtmimg = CheckBox69.Checked
        imgtosql.prefzoff = CheckBox70.Checked
        imgtosql.oversize = CheckBox71.Checked
        pref7z = Trim(TextBox38.Text)
        preffwtools = Trim(TextBox39.Text)
        prefgdal = Trim(TextBox40.Text)
        prefprc = Trim(TextBox41.Text)
        prefexif = Trim(TextBox42.Text)
        pref7wr = Trim(TextBox43.Text)
        prefsrtm = Trim(TextBox44.Text)
        prefpoi = Trim(TextBox45.Text)
        preft2p = Trim(TextBox46.Text)
        mapprovider = Trim(TextBox47.Text)
        layersoff = Trim(TextBox48.Text)
        idrive = Trim(TextBox49.Text)
        ' kmlscale, the shifts and bwpercent may be fractional, hence the comma swap.
        kmlscale = Val(Replace(TextBox50.Text, ",", "."))
        shiftx = Val(Replace(TextBox51.Text, ",", "."))
        shifty = Val(Replace(TextBox52.Text, ",", "."))
        bwpercent = Val(Replace(TextBox53.Text, ",", "."))
        ' loadini copies the units preference the same way after reading it.
        unitsfeet = prefuf
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel closes without copying any control back, so edits made on the form are lost.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads the transparent colour as loadini does: one number sets all three channels,
    ''' otherwise red, green and blue separated by commas. rgbReserved is left as it is.
    ''' </summary>
    Private Sub set_rgb(t As String)
        ' Split on commas after trimming: "255" gives one part and sets all three channels to 255;
        ' "255,0,128" sets them in order; "255,0" has two parts and matches neither branch, so the
        ' colour stays as it was. Blank text splits to one empty part and sets all three to 0.
        Dim rgb() As String = Split(Trim(t), ",")
        If UBound(rgb) = 0 Then
            preftransrgb.rgbRed = Val(rgb(0))
            preftransrgb.rgbGreen = Val(rgb(0))
            preftransrgb.rgbBlue = Val(rgb(0))
        ElseIf UBound(rgb) >= 2 Then
            preftransrgb.rgbRed = Val(rgb(0))
            preftransrgb.rgbGreen = Val(rgb(1))
            preftransrgb.rgbBlue = Val(rgb(2))
        End If
    End Sub

    ''' <summary>
    ''' Asks for the Time2Place database file and returns its path, "" when cancelled. The file
    ''' need not exist yet: sqtstart creates it.
    ''' </summary>
    Public Function gett2ppath() As String
        ' A save dialog lets the user type a file name that does not exist yet.
        Dim sd As New SaveFileDialog
        sd.Title = "Time2Place database file"
        sd.Filter = "All files (*.*)|*.*"
        ' Choosing an existing database is the usual case, so no overwrite warning is shown.
        sd.OverwritePrompt = False
        ' The dialog opens on the current database path.
        sd.FileName = preft2p
        ' On cancel the caller gets "" and preft2p is left alone, since this function never
        ' assigns it.
        If sd.ShowDialog() <> DialogResult.OK Then Return ""
        Return sd.FileName
    End Function
End Class
