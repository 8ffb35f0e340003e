' Loads the program's preferences at startup. loadini first gives every setting a default. It then
' reads key=value lines from an ini file in the user's local application data folder and
' overwrites only the keys it recognises. After the file, it checks the registration key, resets
' external tool paths that no longer exist, and looks for 7-Zip and GDAL in the usual install
' folders. Option Compare Text makes every = and InStr comparison here case-insensitive, so
' mixed-case keys such as "Language" still match the lowercased key text.
Option Compare Text

Imports System.IO

Partial Friend Class Form1
	Inherits System.Windows.Forms.Form

    Private Sub loadini()
        Dim inifile, line As String
        Dim c As String
        Dim free As Integer
        Dim setts(10) As String
        debug = False

        ' Defaults are assigned before the file is read, so any key missing from the ini, or the
        ' whole ini being absent, leaves these values in force.
        preflang = "en"
        prefwarnor = True
        prefstretch = False
        prefwgs84 = False
        prefgrid = True
        preftw = 1024
        prefth = 1024
        prefgdo = 40
        prefgjq = 4
        prefgjs = 2
        prefagm = False
        preftrans = True
        prefwtfw = True
        prefwcal = True
        prefdither = False
        prefwjpr = True
        prefwgmi = True
        prefwtxt = True
        prefwmcd = True
        prefwclb = False
        prefwgeo = False
        prefthumb = True
        prefjnxthumb = False
        prefeditsave = False
        prefwcsv = False
        prefwimp = False
        prefwkml = False
        prefwjgw = False
        prefwtab = False
        prefkml = 2
        prefver = 0
        prefshortt = False
        pref8bit = True
        prefmobat = 1
        prefcalzone = "NE"
        prefjnxscale = 130.2084
        prefjnxpid = 0
        prefjnxcopy = "Unknown"
        prefjnxgtitle = "Group Title"
        prefjnxmapname = "{fname}"
        prefjnxask = True
        prefjnxsask = False
        prefjnxlevel = 3
        prefjnxout = False
        prefkmzask = False
        prefcropkap = True
        prefcropmap = False
        prefcropmpl = False
        prefcropmpx = False
        prefcropmpc = False
        prefvmread = False
        preftzl = 12
        prefturl = ""
        VMImage.vmTilesize = 1024
        ' Runs before the loop so that matchdatum lines add their pairs after this call.
        datummatch.init()
        degf = 1
        pref7z = ""
        preffwtools = ""
        prefgdal = ""
        prefprc = ""
        prefexif = ""
        pref7wr = ""
        preftfz = 30
        prefext = "map"
        prefkapcols = 7
        prefwjpg = False
        prefsharp = False
        prefsrtm = ""
        regkey = ""
        regok = False
        prefpoi = ""
        prefcountry = "GB"
        prefgeonames = "http://api.geonames.org/search?username=demo"
        prefuf = 1
        prefhemis = False
        preftfx = 1
        prefover = 3
        prefdpm = 3780
        preftmargin = 3
        prefrmpprov = ""
        prefrmpgroup = ""
        preftransrgb.rgbRed = 253
        preftransrgb.rgbGreen = 253
        preftransrgb.rgbBlue = 253
        preftransrgb.rgbReserved = 255
        prefrmppng = False
        prefsavedir = ""
        prefgncheck = True
        prefkeepcache = False
        prefmaptrans = False
        preffillosm = True
        prefimgsql = False
        prefnocrop = False
        form45loc.X = 25
        form45loc.Y = 25
        prefswapxy = False
        prefrubber = False
        form15trans = False
        polykap = False
        preflzw = True
        prefkapucase = True
        prefkappal = False
        preftile = False
        prefdmult = 0
        printgrid = True
        prefskiperr = False
        batchno = "0"
        googleapikey = ""
        lastplace = ""
        lastsql = ""
        myturls = 0
        ngp = 0
        kmlscale = 1
        shiftx = 0
        shifty = 0
        prefprdpi = 100
        prefpdfdpi = 250
        prefdz = 13
        temppath = ""
        prog_dir = ""
        track_dir = ""
        map_dir = ""
        oth_dir = ""
        ph_dir = ""
        mapprovider = "MAPC2MAPC"
        mapsupp = "x"c
        preflikeozi = False
        prefzoomadj = 100
        ' The default KAP string is parsed the same way as a "kapdata" line. Split gives METRES,
        ' MEAN LOWER LOW WATER, 01, an empty field, N, Y and a trailing empty field. That makes
        ' KAPPLY True because field 5 is "Y", and sets KAPzbase to "N".
        KAPdata = "METRES|MEAN LOWER LOW WATER|01||N|Y|"
        kaps = Split(KAPdata, "|")
        KAPPLY = (LCase(kaps(5)) = "y")
        KAPzbase = kaps(4)
        KAPid = "11111"
        lastdatum = -1
        ldn = ""
        prefkunder = True
        prefkillcollar = False
        prefrefit = True
        imgtosql.prefsrtmimg = False
        imgtosql.prefzoff = False
        prefesritrans = False
        prefgoogleroad = False
        prefdateline = False
        prefbilinear = False
        dpioverride = False
        dpix = False
        imgtosql.oversize = False
        subrescale = False
        keyoked = False
        daydskngt = False
        expert = False
        kmzrepro = True
        idrive = ""
        ' Only the presence of this file next to the executable is tested; its contents are not
        ' read, and sonar is never set back to False here.
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\sonarkey.txt") Then sonar = True
        preft2p = ""
        layersoff = ""
        bwpercent = 0.8

        ' ud is taken from nd before any "userdatum" line raises nd. It therefore holds the index
        ' that the first user datum from the ini will occupy.
        ud = nd + 1

        ' Acts as the "never checked" value until a stored "lastversioncheck" replaces it.
        lastvcheck = Date.FromBinary(0)

        inifile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapc2mapc.ini"
        If File.Exists(inifile) Then
            ' An existing ini turns expert mode on, but a later "expertmode" line can still turn
            ' it off again.
            expert = True
            free = FreeFile()
            ' The file is opened for input while other writers are blocked, so the settings cannot
            ' change part way through the read.
            FileOpen(free, inifile, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
            Do Until EOF(free)

                line = LineInput(free)
                ' Each line is split on "=". The key is then read from setts(1) and the value from
                ' setts(2).
                text_parse(line, True, "=", setts)
                ' The key is lowercased, and c keeps a lowercased copy of the value. Every boolean
                ' below is True only when the value is "true" in any case, so "showgrid=TRUE"
                ' gives True while "showgrid=yes" or an empty value gives False.
                setts(1) = LCase(setts(1))
                c = LCase(setts(2))
                ' Val returns 0 for text that does not start with a number, so a garbled numeric
                ' setting becomes 0 rather than raising an error.
                If setts(1) = "version" Then prefver = Val(setts(2))
                If setts(1) = "Language" Then preflang = setts(2)
                If setts(1) = "warnoverwrite" Then prefwarnor = (c = "true")
                If setts(1) = "stretchnotrotate" Then prefstretch = (c = "true")
                If setts(1) = "writewgs84" Then prefwgs84 = (c = "true")
                If setts(1) = "showgrid" Then prefgrid = (c = "true")
                If setts(1) = "7zip" Then pref7z = setts(2)
                If setts(1) = "fwtools" Then preffwtools = setts(2)
                If setts(1) = "gdal" Then prefgdal = setts(2)
                If setts(1) = "prc" Then prefprc = setts(2)
                If setts(1) = "exif" Then prefexif = setts(2)
                If setts(1) = "7wr" Then pref7wr = setts(2)
                If setts(1) = "degreeformat" Then degf = Val(setts(2))
                If setts(1) = "matchdatum" Then
                    ' The same line is parsed again with a different separator, and its third and
                    ' fourth pieces are uppercased and registered as a datum pairing.
                    text_parse(line, True, "=== ", setts)
                    datummatch.add(UCase(setts(2)), UCase(setts(3)))
                End If
                If setts(1) = "tilewidth" Then preftw = Val(setts(2))
                If setts(1) = "tileheight" Then prefth = Val(setts(2))
                If setts(1) = "garmindraworder" Then prefgdo = Val(setts(2))
                If setts(1) = "garminjpegquality" Then prefgjq = Val(setts(2))
                If setts(1) = "garminjpegsubsample" Then prefgjs = Val(setts(2))
                If setts(1) = "advancedgarminmapping" Then prefagm = (c = "true")
                If setts(1) = "kmztransparency" Then preftrans = (c = "true")
                If setts(1) = "shortergarmintilenames" Then prefshortt = (c = "true")
                If setts(1) = "puttfw" Then prefwtfw = (c = "true")
                If setts(1) = "putcal" Then prefwcal = (c = "true")
                If setts(1) = "putjpr" Then prefwjpr = (c = "true")
                If setts(1) = "putgmi" Then prefwgmi = (c = "true")
                If setts(1) = "puttxt" Then prefwtxt = (c = "true")
                If setts(1) = "putmcd" Then prefwmcd = (c = "true")
                ' In a VB statement the first = assigns and the second compares, so these
                ' unbracketed forms behave the same as the bracketed ones above.
                If setts(1) = "putcsv" Then prefwcsv = c = "true"
                If setts(1) = "putimp" Then prefwimp = c = "true"
                If setts(1) = "putkml" Then prefwkml = c = "true"
                If setts(1) = "putjgw" Then prefwjgw = c = "true"
                If setts(1) = "putclb" Then prefwclb = (c = "true")
                If setts(1) = "putgeo" Then prefwgeo = (c = "true")
                If setts(1) = "puttab" Then prefwtab = (c = "true")
                If setts(1) = "save8bit" Then pref8bit = (c = "true")
                If setts(1) = "thumbnail" Then prefthumb = (c = "true")
                If setts(1) = "jnxthumbnail" Then prefjnxthumb = (c = "true")
                If setts(1) = "saveafteredit" Then prefeditsave = c = "true"
                If setts(1) = "kmzask" Then prefkmzask = (c = "true")
                If setts(1) = "garminnamecheck" Then prefgncheck = (c = "true")
                If setts(1) = "keepcache" Then prefkeepcache = (c = "true")


                If setts(1) = "imagekml" Then prefkml = Val(setts(2))
                If setts(1) = "mobat" Then prefmobat = Val(setts(2))
                If setts(1) = "kapcols" Then prefkapcols = Val(setts(2))

                If setts(1) = "jnxscale" Then prefjnxscale = Val(setts(2))
                If setts(1) = "jnxlevel" Then prefjnxlevel = Val(setts(2))
                If setts(1) = "jnxcopy" Then prefjnxcopy = setts(2)
                If setts(1) = "jnxgtitle" Then prefjnxgtitle = setts(2)
                If setts(1) = "jnxmapname" Then prefjnxmapname = setts(2)
                If setts(1) = "jnxpid" Then prefjnxpid = Val(setts(2))
                If setts(1) = "jnxask" Then prefjnxask = (c = "true")
                If setts(1) = "jnxscaleask" Then prefjnxsask = c = "true"
                If setts(1) = "jnxoutchoice" Then prefjnxout = c = "true"

                If setts(1) = "vmread" Then prefvmread = c = "true"
                If setts(1) = "vmtilesize" Then VMImage.vmTilesize = Val(setts(2))


                If setts(1) = "cropkap" Then prefcropkap = c = "true"
                If setts(1) = "cropmap" Then prefcropmap = c = "true"
                If setts(1) = "cropmpl" Then prefcropmpl = c = "true"
                If setts(1) = "cropmpx" Then prefcropmpx = c = "true"
                If setts(1) = "cropmpc" Then prefcropmpc = c = "true"


                ' The lowercased copy is stored here, so the zone code keeps the case-folded text,
                ' unlike keys that store setts(2).
                If setts(1) = "calzone" Then prefcalzone = c

                If setts(1) = "tfz" Then preftfz = Val(setts(2))
                If setts(1) = "tfx" Then preftfx = Val(setts(2))
                If setts(1) = "bwpercent" Then bwpercent = Val(setts(2))

                ' The file extension is stored lowercased, for example "MAP" becomes "map".
                If setts(1) = "ext" Then prefext = c

                If setts(1) = "writejpeg" Then prefwjpg = c = "true"
                If setts(1) = "sharpen" Then prefsharp = c = "true"
                If setts(1) = "dither" Then prefdither = c = "true"

                ' Both the SRTM and POI image values are kept lowercased.
                If setts(1) = "srtm" Then prefsrtm = c
                If setts(1) = "poiimage" Then prefpoi = c
                ' The registration key is uppercased before storage, so the later decode and
                ' whitelist checks always see uppercase text.
                If setts(1) = "registrationkey" Then regkey = UCase(setts(2))
                If setts(1) = "tilezoom" Then preftzl = Val(setts(2))
                If setts(1) = "tileurl" Then prefturl = setts(2)
                If setts(1) = "unitsfeet" Then prefuf = Val(setts(2))
                If setts(1) = "overlay" Then prefover = Val(setts(2))
                If setts(1) = "dotspermetre" Then prefdpm = Val(setts(2))
                If setts(1) = "tilemargin" Then preftmargin = Val(setts(2))
                If setts(1) = "southernhemisphere" Then prefhemis = (c = "true")
                If setts(1) = "searchcountry" Then prefcountry = setts(2)
                If setts(1) = "geonamesurl" Then prefgeonames = setts(2)
                If setts(1) = "rmpprovider" Then prefrmpprov = setts(2)
                If setts(1) = "rmpgroup" Then prefrmpgroup = setts(2)
                If setts(1) = "rmppng" Then prefrmppng = (c = "true")
                If setts(1) = "lastplace" Then lastplace = setts(2)
                If setts(1) = "savedir" Then prefsavedir = setts(2)
                If setts(1) = "temppath" Then temppath = setts(2)
                If setts(1) = "t2pmapserver" Then preft2p = setts(2)
                ' A single number sets a grey: "200" gives red, green and blue of 200. Three
                ' comma-separated numbers such as "10,20,30" set each channel in turn. The alpha
                ' value set in the defaults is left alone.
                If setts(1) = "transcolour" Then
                    Dim mystring() As String
                    mystring = Split(setts(2), ",")
                    If UBound(mystring) = 0 Then
                        preftransrgb.rgbRed = Val(mystring(0))
                        preftransrgb.rgbGreen = Val(mystring(0))
                        preftransrgb.rgbBlue = Val(mystring(0))
                    Else
                        preftransrgb.rgbRed = Val(mystring(0))
                        preftransrgb.rgbGreen = Val(mystring(1))
                        preftransrgb.rgbBlue = Val(mystring(2))
                    End If
                End If
                If setts(1) = "printdpi" Then prefprdpi = Val(setts(2))
                If setts(1) = "pdfdpi" Then prefpdfdpi = Val(setts(2))
                If setts(1) = "defaultzoom" Then prefdz = Val(setts(2))
                ' The date is stored as the signed 64-bit value produced by Date.ToBinary and is
                ' rebuilt from it here.
                If setts(1) = "lastversioncheck" Then lastvcheck = Date.FromBinary(Val(setts(2)))
                If setts(1) = "calclikeozi" Then preflikeozi = c = "true"
                If setts(1) = "maptransparent" Then prefmaptrans = c = "true"
                If setts(1) = "fillosm" Then preffillosm = c = "true"
                If setts(1) = "imgsql" Then prefimgsql = c = "true"
                If setts(1) = "expertmode" Then expert = c = "true"
                If setts(1) = "nouputcrop" Then prefnocrop = c = "true"
                If setts(1) = "form45locx" Then form45loc.X = Val(setts(2))
                If setts(1) = "form45locy" Then form45loc.Y = Val(setts(2))
                If setts(1) = "imgswapxy" Then prefswapxy = c = "true"
                If setts(1) = "rubbersheeting" Then prefrubber = (c = "true")

                If setts(1) = "lzwcompresstif" Then preflzw = c = "true"
                If setts(1) = "zoomadjust" Then prefzoomadj = Val(setts(2))

                ' Commas are changed to dots because Val only reads a dot as the decimal point.
                ' "1,5" becomes 1.5, whereas Val("1,5") would stop at the comma and give 1.
                If setts(1) = "kmlscale" Then kmlscale = Val(Replace(setts(2), ",", "."))
                If setts(1) = "shiftx" Then shiftx = Val(Replace(setts(2), ",", "."))
                If setts(1) = "shifty" Then shifty = Val(Replace(setts(2), ",", "."))
                If setts(1) = "batchnumber" Then batchno = setts(2)
                If setts(1) = "idrive" Then idrive = (setts(2))
                If setts(1) = "googleapikey" Then
                    ' A value containing a colon carries a one-letter prefix: "x:ABC" sets mapsupp
                    ' to "x" and keeps "ABC" as the key. A value without a colon is taken whole
                    ' and mapsupp becomes "g".
                    googleapikey = Trim(setts(2))
                    If InStr(googleapikey, ":") = 0 Then
                        mapsupp = "g"c
                    Else
                        mapsupp = CChar(Strings.Left(googleapikey, 1))
                        googleapikey = Mid(googleapikey, 3)
                    End If
                End If
                If setts(1) = "kapdata" Then
                    KAPdata = setts(2)
                    ' Older five-field strings get the last two fields appended. For example
                    ' "METRES|X|01||" (UBound 4) becomes "METRES|X|01||N|Y|", so kaps(5) exists
                    ' for the KAPPLY test.
                    If UBound(Split(KAPdata, "|")) = 4 Then KAPdata = KAPdata & "N|Y|"
                    kaps = Split(KAPdata, "|")
                    KAPPLY = (LCase(kaps(5)) = "y")
                    KAPzbase = kaps(4)
                End If
                If setts(1) = "kapid" Then KAPid = setts(2)
                If setts(1) = "kapunderscore" Then prefkunder = c = "true"

                If setts(1) = "tileforosm" Then preftile = c = "true"
                If setts(1) = "transmargin" Then form15trans = c = "true"

                If setts(1) = "polykap" Then polykap = (c = "true")
                If setts(1) = "ucasekap" Then prefkapucase = c = "true"
                If setts(1) = "kappalette" Then prefkappal = c = "true"
                If setts(1) = "removecollar" Then prefkillcollar = c = "true"
                If setts(1) = "resizerefit" Then prefrefit = c = "true"
                If setts(1) = "srtmimg" Then imgtosql.prefsrtmimg = c = "true"
                If setts(1) = "zoff" Then imgtosql.prefzoff = c = "true"
                If setts(1) = "esritransparent" Then prefesritrans = c = "true"
                If setts(1) = "googleroadmap" Then prefgoogleroad = c = "true"
                If setts(1) = "pdflayersoff" Then layersoff = setts(2)
                If setts(1) = "oversize" Then imgtosql.oversize = c = "true"
                If setts(1) = "rotated" Then keyoked = c = "true"
                If setts(1) = "lastdatum" Then lastdatum = Val(setts(2))
                If setts(1) = "lastdatumname" Then ldn = setts(2)
                If setts(1) = "mapprovider" Then mapprovider = setts(2)
                If setts(1) = "autodark" Then prefdmult = Val(setts(2))
                If setts(1) = "ignoredateline" Then prefdateline = c = "true"

                If setts(1) = "bilinear" Then prefbilinear = c = "true"
                If setts(1) = "dpioverride" Then dpioverride = c = "true"
                If setts(1) = "dpix" Then dpix = c = "true"
                If setts(1) = "submenurescale" Then subrescale = c = "true"
                If setts(1) = "printgrid" Then printgrid = c = "true"
                If setts(1) = "daydskngt" Then daydskngt = c = "true"
                If setts(1) = "kmzreproject" Then kmzrepro = c = "true"
                If setts(1) = "skipbatcherrors" Then prefskiperr = c = "true"
                ' Each "myurl" line is appended from index 1 upward. When the counter passes the
                ' array's upper bound, the array grows with ten spare slots so later lines do not
                ' resize every time.
                If setts(1) = "myurl" Then
                    myturls = myturls + 1
                    If myturls > UBound(turl) Then ReDim Preserve turl(myturls + 10)
                    turl(myturls) = setts(2)
                End If
                If setts(1) = "lastsql" Then lastsql = setts(2)

                ' Uses the same append-and-grow pattern as the "myurl" lines, with ngp counting
                ' the stored places from index 1.
                If setts(1) = "geoplace" Then
                    ngp = ngp + 1
                    If ngp > UBound(geoplaces) Then ReDim Preserve geoplaces(ngp + 10)
                    geoplaces(ngp) = setts(2)
                End If

                ' At least four semicolon-separated folders are required; with fewer, none of the
                ' folder settings change. A fifth entry, if present, sets the photo folder.
                If setts(1) = "dirs" Then
                    dirs = Split(setts(2), ";")
                    If UBound(dirs) >= 3 Then
                        map_dir = dirs(0)
                        prog_dir = dirs(1)
                        track_dir = dirs(2)
                        oth_dir = dirs(3)
                        If UBound(dirs) >= 4 Then ph_dir = dirs(4)
                    End If
                End If

                ' Each "userdatum" line adds a datum after the built-in ones. Its six
                ' semicolon-separated fields are the name followed by the values for da, df, dx,
                ' dy and dz.
                If setts(1) = "userdatum" Then
                    nd = nd + 1
                    Dim lsetts() As String
                    lsetts = Split(setts(2), ";")
                    datums(nd).name = lsetts(0)
                    datums(nd).da = Val(lsetts(1))
                    datums(nd).df = Val(lsetts(2))
                    datums(nd).dx = Val(lsetts(3))
                    datums(nd).dy = Val(lsetts(4))
                    datums(nd).dz = Val(lsetts(5))
                End If
            Loop

            ' The following checks run only after the whole file has been read, so they see the
            ' final value of every key whatever the line order.
            FileClose(free)
            ' Settings written at version 560 or lower force keyoked on, overriding any "rotated"
            ' line.
            If prefver <= 560 Then keyoked = True
            unitsfeet = prefuf
            If regkey <> "" Then
                regok = regdecode(regkey, regname)
                ' When keyoked is off, a key accepted by whitelist2 is rejected even if it
                ' decoded.
                If (Not keyoked) And whitelist2(regkey) Then
                    regok = False
                End If

                ' Any text after a colon in regname is treated as feature letters, and regname
                ' keeps only the part before it.
                Dim regexplode() As String
                regexplode = Split(regname, ":")
                regname = regexplode(0)
                If UBound(regexplode) > 0 Then regfeatures = regexplode(1) Else regfeatures = ""
                If regfeatures <> "" Then
                    ' Every feature letter must be one of A, E, K, Q or U, compared
                    ' case-insensitively. For example "AK" passes, but "AZ" clears regok because
                    ' of the Z.
                    For i = 1 To Len(regfeatures)
                        If InStr("AEKQU", Mid(regfeatures, i, 1)) = 0 Then regok = False
                    Next
                End If
            End If
        End If

        ' With no stored temp path, the local application data folder is used instead.
        If temppath = "" Then temppath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' In each single-line If, the message and the clearing only happen when the saved file is
        ' missing; an existing path is kept silently.
        If (pref7z <> "") Then If File.Exists(pref7z) = False Then MsgBox("7zip location removed") : pref7z = ""
        If (prefprc <> "") Then If File.Exists(prefprc) = False Then MsgBox("PWMapConvert location removed") : prefprc = ""
        If (prefgdal <> "") Then If File.Exists(prefgdal) = False Then MsgBox("GDAL location removed") : prefgdal = ""
        ' Only runs when no valid path survived the checks above. The 32-bit Program Files
        ' location is tested second, so it wins when both copies exist.
        If (pref7z = "") Then
            If File.Exists("c:\program files\7-zip\7z.exe") Then pref7z = "c:\program files\7-zip\7z.exe" : MsgBox("7-zip located")
            If File.Exists("c:\program files (x86)\7-zip\7z.exe") Then pref7z = "c:\program files (x86)\7-zip\7z.exe" : MsgBox("7-zip located")
        End If
        ' Uses the same search order as 7-Zip, so the Program Files (x86) copy of gdal_translate
        ' is preferred when both are present.
        If (prefgdal = "") Then
            If File.Exists("c:\program files\gdal\gdal_translate.exe") Then prefgdal = "c:\program files\gdal\gdal_translate.exe" : MsgBox("GDAL Located")
            If File.Exists("c:\program files (x86)\gdal\gdal_translate.exe") Then prefgdal = "c:\program files (x86)\gdal\gdal_translate.exe" : MsgBox("GDAL Located")
        End If
        ' The flag is set when regname contains a fixed piece of text, matched case-insensitively.
        ' It is computed even when no key was read, in which case it tests whatever regname
        ' already holds.
        tiles_on_track = InStr(regname, "HALVERSON", CompareMethod.Text) <> 0

    End Sub

End Class
