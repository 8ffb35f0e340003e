' Exports the loaded map as a tiled mobile atlas in one of many output layouts, selected by mobat
' from a batch switch in batchmode or from the Form15 dialog. write_mobile_atlas first chooses a
' zoom range and resolves the output paths. It then opens the chosen container, such as a
' calibration XML, a store opened through an sq*start helper, a .gemf or .chart binary, or a
' scratch folder. Next it walks every zoom level and tile, renders each 256-pixel tile with
' warp_piece and passes it to marley through the shared mt_* fields. After the loop it closes or
' packs the container, for example by zipping the scratch folder or flattening its PNG files into
' one .aqm file. Option Compare Text makes the batchmode and inext string tests case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports FreeImageAPI
Imports Ionic.Zip

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads and changes many form-level fields that the helper routines also use (mobat, mpath,
    ''' fstem, fname, minz, maxz, p2pw, gj and others). It returns early without output when no map
    ''' is loaded, a dialog is cancelled or tile selection is cancelled, and it sets state to 2 only
    ''' when it runs to the end.
    ''' </summary>
    Public Sub write_mobile_atlas()

        Dim dimage, iu3, dib2 As FIBITMAP
        Dim savefile As String
        Dim klat, klon As Double
        Dim slat, slon As Single
        Dim minlat, maxlat, minlon, maxlon As Double
        Dim omaxlat, omaxlon, ominlat, ominlon As Double
        Dim tkm1b As Double
        Dim alpfn, orfpath, datumstring, donetext As String
        ' sqlitetiles is reused only to split mpath for mobat 10. avotoworld holds one
        ' pixel-to-world transform per zoom, filled by build_levels and indexed by zoom number, so
        ' zooms above 30 do not fit.
        Dim sqlitetiles() As String = New String(30) {}
        Dim avotoworld() As world = New world(30) {}
        Dim ik, zl2, gxbytes As Integer
        Dim thread1 As ThreadStart
        Dim t1 As Thread

        ' thread1 points at marley. When threading is used, a new Thread is built for each tile,
        ' because a started Thread object cannot be started again.
        thread1 = AddressOf marley
        t1 = New Thread(thread1)
        Dim levelblock(50000) As Byte
        Dim mt_active As Boolean
        ' mt_active is never set True in this method, so marley runs inline on this thread and t1
        ' is never started here.
        mt_active = False
        Dim psp, jal4, ladbroke, otto As Integer
        ' Scale label for each zoom, indexed by zoom number and written into the mobat 8 level
        ' headers; scales(10) is "1:512 000". The array has 29 entries, covering zooms 0 to 28.
        Dim scales() As String = New String() {"1:512 000 000", "1:256 000 000", "1:128 000 000", "1:64 000 000",
            "1:32 000 000", "1:16 000 000", "1:8 000 000", "1:4 000 000", "1:2 000 000", "1:1 000 000",
            "1:512 000", "1:256 000", "1:128 000", "1:64 000", "1:32 000", "1:16 000", "1:8 000",
            "1:4 000", "1:2 000", "1:1 000", "1:512", "1:128", "1:64", "1:32", "1:16", "1:8", "1:4", "1:2", "1:1"}

        Dim tl1, alpfiles, alpdata, alphdr As String
        Dim tl1c, tl2, tl3, tl4, tl5, tl6, tl7, tl8, tl9, dotilecount As Integer
        Dim tl3c, tl4c As Integer
        Dim alpnext, alpsize, alpcount As Long
        ' 1-based per-tile index for mobat 8, holding zoom, column, flipped row, PNG length and
        ' running byte offset. The arrays start with 1001 slots and grow by 1000 once alpcount
        ' reaches alsize.
        Dim alpl() As Long = New Long(1000) {}
        Dim alpos() As Long = New Long(1000) {}
        Dim alpz() As Byte = New Byte(1000) {}
        Dim alpx() As Integer = New Integer(1000) {}
        Dim alpy() As Integer = New Integer(1000) {}
        Dim alpic() As Byte
        Dim alsize As Long
        If fidib.IsNull Then MsgBox("No map loaded") : Exit Sub
        ' alsize tracks the shared upper bound of the five alp* index arrays.
        alsize = UBound(alpl)
        mt_started = False

        ' "$" and -1 mean that no mgm block has been opened yet; mgmimplode runs at the end only
        ' if mgmpath has moved off "$".
        mgmpath = "$"
        mgmx = -1
        mgmy = -1
        mgxpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mgm"
        form9nomore = False
        alpcount = 0 : alpdata = ""
        alpfiles = ""
        alpnext = 0 : alpsize = 0
        sqlcount = 0

        ' set_minmax fills the map's geographic bounds, which drive the zoom choice and the tile
        ' ranges below.
        Call set_minmax(minlat, maxlat, minlon, maxlon)
        zl2 = 21
        ' For a world-file map on grid -8 the origin is shifted by half a pixel (tf1/2, tf4/2),
        ' and the same shift is reversed near the end of the method.
        If inext = "tfw" And p2p.grid = -8 Then
            p2p.x0 = p2p.x0 - p2p.tf1 / 2 : p2p.y0 = p2p.y0 - p2p.tf4 / 2
        End If
        ' ma receives the current georeference and mb is set up as grid -8 with the datum that
        ' finddatum returns for "WGS 84".
        ma = p2p : mb.grid = -8 : datumstring = "WGS 84" : Call finddatum(datumstring, mb.datum)
        ' calc_zoom returns zl2, the most detailed zoom. It is given the cosine of the latitude
        ' nearest the equator, or 1 for grids -3 and -8 when doing_esri is set.
        If (p2p.grid = -3 Or p2p.grid = -8) And doing_esri Then
            zl2 = calc_zoom(1)
        Else
            zl2 = calc_zoom(Math.Cos(min(Math.Abs(maxlat), Math.Abs(minlat)) * kdeg2rad))
        End If
        ' The default export is four levels ending at zl2; for example, zl2 = 15 gives zooms 12 to
        ' 15.
        minz = zl2 - 3 : maxz = zl2
        ' Both assignments belong to the inner If, so a batch run copies the default range into
        ' mazmin and mazmax only while mazmin is still 0. The -rx switch then forces zooms 0 to 20
        ' and continues as -ma.
        If batchmode <> "" Then If mazmin = 0 Then mazmin = minz : mazmax = maxz
        If batchmode = "-rx" Then mazmin = 0 : mazmax = 20 : batchmode = "-ma"
        mobts = 0
        ' Each batch switch fixes mobat and the zoom range. Where mapath still holds the sentinel
        ' "XXX", the output path is derived from fstem and fname, and cpath gets the path shown to
        ' the user. Switches that use mazmax for both ends (-mr, -m2, -mz, -tp) export a single
        ' level.
        If batchmode = "jm" Then
            minz = zl2 : maxz = zl2 : mpath = mapath : mobat = 3
        ElseIf batchmode = "js" Then
            minz = zl2 : maxz = zl2 : mpath = mapath : mobat = 9
        ElseIf batchmode = "-os" Then
            mobat = 3 : mpath = "t:\ostiles\"
            If Len(fname) = 4 Then minz = 13 : maxz = 15
            If Len(fname) = 2 Then minz = 11 : maxz = 12
            If Len(fname) = 6 Then minz = 16 : maxz = 16
        ElseIf batchmode = "-ma" Then
            mobat = 3 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "_atlas"
            mpath = mapath : cpath = mapath & " folder"
        ElseIf batchmode = "-mr" Or batchmode = "-m2" Then
            ' These switches also force pref8bit on.
            mobat = 3 : pref8bit = True : minz = mazmax : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "_atlas"
            mpath = mapath : cpath = mapath & " folder"
        ElseIf batchmode = "-mb" Then
            mobat = 4 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "_atlas"
            mpath = mapath : cpath = mapath & " folder"
        ElseIf batchmode = "-my" Then
            mobat = 5 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "_atlas"
            mpath = mapath : cpath = mapath & " folder"
        ElseIf batchmode = "-ms" Then
            mobat = 9 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "_atlas"
            mpath = mapath : cpath = mapath & " folder"
        ElseIf batchmode = "-mg" Then
            mobat = 10 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "_mgmaps"
            mpath = mapath
            cpath = mapath & " folder"
        ElseIf batchmode = "-mm" Then
            mobat = 1 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "_atlas"
            mpath = mapath : cpath = mapath & " folder"
        ElseIf batchmode = "-mq" Then
            mobat = 8 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & ".aqm"
            ' For mobat 8 the tiles are first written into a scratch "alpine" folder under local
            ' application data and are later flattened into the .aqm file named by alpfn.
            mpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\alpine"
            alpfn = mapath : cpath = mapath
        ElseIf batchmode = "-mt" Then
            mobat = 7 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & ".sqlitedb"
            mpath = mapath : cpath = mapath

        ElseIf batchmode = "-mo" Then
            mobat = 6 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "\" & fname
            mpath = mapath : cpath = mapath & " folder"
        ElseIf batchmode = "-mf" Then
            mobat = 11 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & ".gemf"
            mpath = mapath : cpath = mapath

        ElseIf batchmode = "-mx" Then
            mobat = 13 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname
            mpath = mapath : cpath = mapath & " folder"
            orfpath = mpath & "\" & fname & ".otrk2.xml"
            alpfn = mpath & "\OruxMapsImages.db"
            ' Any existing -mx output folder is deleted with all its contents before a fresh one
            ' is made.
            If Directory.Exists(mpath) Then Directory.Delete(mpath, True)
            Directory.CreateDirectory(mpath)
        ElseIf batchmode = "-mv" Then
            mobat = 2 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & "_atlas"
            mpath = mapath : cpath = mapath & " folder"

        ElseIf batchmode = "-mz" Then
            ' -mz exports only the top level; its tiles are staged in an "OSZ" scratch folder,
            ' which is emptied first and zipped into alpfn at the end.
            mobat = 12 : minz = mazmax : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & ".osz"
            alpfn = mapath : cpath = mapath
            mpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\OSZ"
            If Directory.Exists(mpath) Then Directory.Delete(mpath, True)
            Directory.CreateDirectory(mpath)
        ElseIf batchmode = "-mi" Then
            mobat = 14 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & ".mbtiles"
            mpath = mapath : cpath = mapath
        ElseIf batchmode = "-tp" Then
            mobat = 15 : minz = mazmax : maxz = mazmax
        ElseIf batchmode = "-mn" Then
            mobat = 16 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & ".nmap"
            mpath = mapath : cpath = mapath
        ElseIf batchmode = "-mw" Then
            mobat = 17 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & ".sqlite"
            mpath = mapath : cpath = mapath
        ElseIf batchmode = "-mc" Then
            mobat = 18 : minz = mazmin : maxz = mazmax
            If mapath = "XXX" Then mapath = fstem & "\" & fname & ".chart"
            mpath = mapath : cpath = mapath
        Else
            mobat = prefmobat
            form15mode = 1 : Form15.ShowDialog()
            If Not form15OK Then Exit Sub
            prefmobat = mobat
            ' With mobdtodev set, or with no current file name, the destination is asked for;
            ' otherwise it is built beside the source from fstem and fname.
            If mobdtodev Or fstem = "" Or fname = "" Then
                If mobat = 8 Then
                    DlgFileSave.FileName = fname & ".aqm" : savefile = putfile("Save mobile atlas", "*.aqm", "AQM files (*.aqm)|*.aqm")
                    If savefile = "" Then Exit Sub
                    alpfn = savefile
                    mpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\alpine"
                    ' The scratch folder is cleared so that tiles from an earlier run are not
                    ' packed into the new file.
                    If Directory.Exists(mpath) Then Directory.Delete(mpath, True)
                ElseIf mobat = 10 Then
                    DlgFileSave.FileName = "cache.conf" : savefile = putfile("Save mobile atlas", "cache.conf", "Conf files (*.conf)|*.conf")
                    If savefile = "" Then Exit Sub
                    mpath = Path.GetDirectoryName(savefile)
                ElseIf mobat = 11 Then
                    DlgFileSave.FileName = fname & ".gemf" : savefile = putfile("Save mobile atlas", "*.gemf", "GEMF files(*.gemf)|*.gemf")
                    If savefile = "" Then Exit Sub
                    mpath = savefile
                ElseIf mobat = 12 Then
                    DlgFileSave.FileName = fname & ".osz" : savefile = putfile("Save mobile atlas", "*.osz", "AFTrack/Multiplans files(*.osz)|*.osz")
                    If savefile = "" Then Exit Sub
                    alpfn = savefile
                    mpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\OSZ"
                    If Directory.Exists(mpath) Then Directory.Delete(mpath, True)
                    Directory.CreateDirectory(mpath)
                ElseIf mobat = 13 Then
                    DlgFileSave.FileName = "OruxMapsImages.db" : savefile = putfile("Save mobile atlas", "OruxMapsImages.db", "ORUX sqlite(*.db)|*.db")
                    If savefile = "" Then Exit Sub
                    alpfn = savefile
                    orfpath = Path.GetDirectoryName(alpfn) & "\" & fname & ".otrk2.xml"
                ElseIf mobat = 14 Then
                    ' The overwrite prompt is switched off only for this dialog so that an
                    ' existing file can reach the merge question asked later; it is restored right
                    ' away.
                    DlgFileSave.OverwritePrompt = False
                    DlgFileSave.FileName = fname & ".mbtiles" : savefile = putfile("Save mobile atlas", fname & ".mbtiles", "SQLite files (*.mbtiles)|*.mbtiles")
                    DlgFileSave.OverwritePrompt = True
                    If savefile = "" Then Exit Sub
                    mpath = savefile
                ElseIf mobat = 16 Then
                    DlgFileSave.OverwritePrompt = False
                    DlgFileSave.FileName = fname & ".nmap" : savefile = putfile("Save mobile atlas", fname & ".nmap", "NMAP files (*.nmap)|*.nmap")
                    DlgFileSave.OverwritePrompt = True
                    If savefile = "" Then Exit Sub
                    mpath = savefile
                ElseIf mobat = 17 Then
                    DlgFileSave.OverwritePrompt = False
                    DlgFileSave.FileName = fname & ".sqlite" : savefile = putfile("Save mobile atlas", fname & ".sqlite", "SQLite files (*.sqlite)|*.sqlite")
                    DlgFileSave.OverwritePrompt = True
                    If savefile = "" Then Exit Sub
                    mpath = savefile
                ElseIf mobat = 18 Then
                    DlgFileSave.FileName = fname & ".chart" : savefile = putfile("Save mobile atlas", "*.chart", "Naviator files(*.chart)|*.chart")
                    If savefile = "" Then Exit Sub
                    mpath = savefile
                ElseIf mobat <> 7 Then
                    FolderBrowserDialog1.Description = "Set folder for saving maps"
                    FolderBrowserDialog1.SelectedPath = fstem
                    If FolderBrowserDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
                    mpath = FolderBrowserDialog1.SelectedPath & "\"
                Else
                    DlgFileSave.OverwritePrompt = False
                    DlgFileSave.FileName = fname & ".sqlitedb" : savefile = putfile("Save mobile atlas", fname & ".sqlitedb", "SQLite files (*.sqlitedb)|*.sqlitedb")
                    DlgFileSave.OverwritePrompt = True
                    If savefile = "" Then Exit Sub
                    mpath = savefile
                End If
            Else
                If mobat = 6 Then
                    mpath = fstem & "\" & fname
                ElseIf mobat = 7 Then
                    mpath = fstem & "\" & fname & ".sqlitedb"
                ElseIf mobat = 14 Then
                    mpath = fstem & "\" & fname & ".mbtiles"
                ElseIf mobat = 16 Then
                    mpath = fstem & "\" & fname & ".nmap"
                ElseIf mobat = 17 Then
                    mpath = fstem & "\" & fname & ".sqlite"
                ElseIf mobat = 18 Then
                    mpath = fstem & "\" & fname & ".chart"
                ElseIf mobat = 10 Then
                    mpath = fstem & "\" & fname & "_mgmaps"
                ElseIf mobat = 11 Then
                    mpath = fstem & "\" & fname & ".gemf"
                ElseIf mobat = 12 Then
                    alpfn = fstem & "\" & fname & ".osz"
                    mpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\OSZ"
                    If Directory.Exists(mpath) Then Directory.Delete(mpath, True)
                ElseIf mobat = 13 Then
                    orfpath = fstem & "\" & fname & "_atlas\" & fname & ".otrk2.xml"
                    alpfn = fstem & "\" & fname & "_atlas\OruxMapsImages.db"
                    mpath = fstem & "\" & fname & "_atlas"
                ElseIf mobat = 8 Then
                    alpfn = fstem & "\" & fname & ".aqm"
                    mpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\alpine"
                    If Directory.Exists(mpath) Then Directory.Delete(mpath, True)
                Else
                    mpath = fstem & "\" & fname & "_atlas"
                End If
                ' The single-file formats 7, 11, 14, 16, 17 and 18 keep their file at mpath, so no
                ' folder may be created there.
                If Not Directory.Exists(mpath) And mobat <> 7 And mobat <> 11 And mobat <> 14 And mobat <> 16 _
                    And mobat <> 17 And mobat <> 18 Then Directory.CreateDirectory(mpath)

            End If
        End If
        ' batchmode is cleared unless expert is set, so the batch-only branches further down only
        ' apply in expert mode.
        If Not expert Then batchmode = ""
        jq = setjq()
        ' mobat 6 writes a top-level calibration XML with layers="true" that names the map; each
        ' zoom later gets its own subfolder and layer XML.
        If mobat = 6 Then
            If Not Directory.Exists(mpath) Then Directory.CreateDirectory(mpath)
            orfpath = mpath & "\" & fname & ".otrk2.xml" : ldisptt(orfpath)
            ofileno = FreeFile() : FileOpen(ofileno, orfpath, OpenMode.Output)
            Call xmlprint(ofileno, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            Call xmlprint(ofileno, "<OruxTracker xmlns=""http://oruxtracker.com/app/res/calibration""")
            Call xmlprint(ofileno, " versionCode=""2.1"">")
            Call xmlprint(ofileno, "<MapCalibration layers=""true"" layerLevel=""0"">")
            Call xmlprint(ofileno, "<MapName><![CDATA[" & fname & "]]></MapName>")
            Call xmlprint(ofileno, "</MapCalibration>")
            Call xmlprint(ofileno, "</OruxTracker>") : FileClose(ofileno)
        End If
        ' mobat 10 writes cache.conf with three fixed settings into the target folder. sqltemptile
        ' and qmaptile name scratch image files, made unique per run by logno.
        If mobat = 10 Then
            If Not Directory.Exists(mpath) Then Directory.CreateDirectory(mpath)
            orfpath = mpath & "\cache.conf" : ldisptt(orfpath)
            ofileno = FreeFile() : FileOpen(ofileno, orfpath, OpenMode.Output)
            PrintLine(ofileno, "version=3") : PrintLine(ofileno, "tiles_per_file=64") : PrintLine(ofileno, "hash_size=1")
            FileClose(ofileno) : sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temp" & logno & ".png"
            qmaptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\qmap" & logno & ".jpg"
        End If
        ' Any existing .gemf file is replaced, and the path is rebuilt with an upper-cased base
        ' name: C:\maps\Alps.gemf becomes C:\maps\ALPS.gemf. fstem and fname stay changed for the
        ' rest of the run.
        If mobat = 11 Then
            If File.Exists(mpath) Then Kill(mpath)
            fstem = Path.GetDirectoryName(mpath)
            fname = UCase(Path.GetFileNameWithoutExtension(mpath))
            mpath = fstem & "\" & fname & ".gemf"
            gemfFS = New FileStream(mpath, FileMode.Create, FileAccess.Write)
            gemfBW = New BinaryWriter(gemfFS) : Call ldisptt(mpath & " gemf")
            sqltemptile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\temp" & logno & ".png"
            ' gj is the 1-based file position of the next byte. Each 32-bit word goes through
            ' bigend and advances gj by 4, and the later Seek(gj - 1) depends on this count being
            ' exact.
            u32 = 4 : gj = 1
            gemfBW.Write((bigend(u32)))
            gj = gj + 4
            u32 = 256
            gemfBW.Write((bigend(u32)))
            gj = gj + 4
            u32 = 1 : gemfBW.Write((bigend(u32)))
            gj = gj + 4
            u32 = 0
            gemfBW.Write((bigend(u32)))
            gj = gj + 4
            ' The provider name is written as its length followed by its characters, and gj
            ' advances by the character count. That count equals the bytes written only for ASCII
            ' names, because BinaryWriter encodes characters as UTF-8 by default.
            u32 = Len(mapprovider)
            gemfBW.Write((bigend(u32)))
            gj = gj + 4
            gemfBW.Write(mapprovider.ToCharArray())
            gj = gj + u32

            ' Number of levels; zooms 12 to 15 give 4.
            u32 = maxz - minz + 1
            gemfBW.Write((bigend(u32)))
            gj = gj + 4


        End If
        ' mobat 13 opens its calibration XML here and keeps ofileno open through the whole zoom
        ' loop; it is closed after the loop. sqxstart opens the image store at alpfn.
        If mobat = 13 Then
            If File.Exists(alpfn) Then
                ' Declining the overwrite prompt leaves before anything has been written; if
                ' prefwarnor is off, the old file is deleted without asking.
                If prefwarnor Then If MsgBox("Overwrite " & alpfn & " ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
                Kill(alpfn)
            End If

            Call ldisptt(orfpath)
            ofileno = FreeFile() : FileOpen(ofileno, orfpath, OpenMode.Output)
            Call xmlprint(ofileno, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            Call xmlprint(ofileno, "<OruxTracker xmlns=""http://oruxtracker.com/app/res/calibration""")
            Call xmlprint(ofileno, " versionCode=""3.0"">")
            Call xmlprint(ofileno, "<MapCalibration layers=""true"" layerLevel=""0"">")
            Call xmlprint(ofileno, "<MapName><![CDATA[" & fname & "]]></MapName>")

            Call sqxstart(alpfn, False)
            ' Zoom bounds are stored as 17 minus the zoom and only ever widened, so a merge keeps
            ' older levels. maxz 15 and minz 12 give 2 and 5.
            sqlminzoom = min(sqlminzoom, 17 - maxz) : sqlmaxzoom = max(sqlmaxzoom, 17 - minz)
            Call sqlbegin()
        End If
        ' Merge prompt: Yes keeps the file and adds tiles to it, No deletes it first, and Cancel
        ' leaves before anything is opened.
        If mobat = 7 Then
            If batchmode = "" And File.Exists(mpath) Then
                Dim askres As Integer
                askres = MsgBox("Merge with existing file ?", MsgBoxStyle.YesNoCancel, mpath & " already exists")
                If askres = MsgBoxResult.No Then Kill(mpath)
                If askres = MsgBoxResult.Cancel Then Exit Sub
            End If
            ' sqlbegin is called after the store is opened; the later sqlcommit and sqlend calls
            ' close the same work.
            Call sqlstart(mpath, False) : sqlminzoom = min(sqlminzoom, 17 - maxz) : sqlmaxzoom = max(sqlmaxzoom, 17 - minz) : sqlbegin()
        End If
        If mobat = 14 Then
            If batchmode = "" And File.Exists(mpath) Then
                Dim askres As Integer
                askres = MsgBox("Merge with existing file ?", MsgBoxStyle.YesNoCancel, mpath & " already exists")
                If askres = MsgBoxResult.No Then Kill(mpath)
                If askres = MsgBoxResult.Cancel Then Exit Sub
            End If
            Dim sfname As String
            ' fname is swapped to the chosen file's base name only while sqbstart runs, then
            ' restored for the tile naming below.
            sfname = fname : fname = Path.GetFileNameWithoutExtension(mpath)
            Call sqbstart(mpath, False) : fname = sfname : sqlminzoom = min(sqlminzoom, 17 - maxz) : sqlmaxzoom = max(sqlmaxzoom, 17 - minz) : Call sqlbegin()
        End If
        If mobat = 15 Then
            ' mobat 15 keeps plain zoom numbers rather than the 17-minus form used above.
            Call sqtstart(fname, False) : sqlminzoom = minz : sqlmaxzoom = maxz : sqlbegin()
        End If
        If mobat = 16 Then
            If batchmode = "" And File.Exists(mpath) Then
                Dim askres As Integer
                askres = MsgBox("Merge with existing file ?", MsgBoxStyle.YesNoCancel, mpath & " already exists")
                If askres = MsgBoxResult.No Then Kill(mpath)
                If askres = MsgBoxResult.Cancel Then Exit Sub
            End If
            Call sqnstart(mpath, False) : sqlbegin()
        End If
        If mobat = 17 Then
            If batchmode = "" And File.Exists(mpath) Then
                Dim askres As Integer
                askres = MsgBox("Merge with existing file ?", MsgBoxStyle.YesNoCancel, mpath & " already exists")
                If askres = MsgBoxResult.No Then Kill(mpath)
                If askres = MsgBoxResult.Cancel Then Exit Sub
            End If
            Call sqostart(mpath, False) : sqlbegin()
        End If
        ' The .chart output is a raw binary file. nvptr counts the bytes written so far and nnv
        ' counts the index entries, while nvname, nvpng and nvlen start with 101 slots for the
        ' index written at the end.
        If mobat = 18 Then
            ofileno = FreeFile()
            If File.Exists(mpath) Then Kill(mpath)
            FileOpen(ofileno, mpath, OpenMode.Binary, OpenAccess.Write)
            nvptr = 0
            nnv = 0
            ReDim nvname(100)
            ReDim nvpng(100)
            ReDim nvlen(100)
        End If
        ' Each header is appended to alpdata as its length, a null and its text, for example
        ' "120", a null and 120 characters, 124 in all. alpflat records it in the alpfiles index
        ' at offset alpnext, and alpnext then moves to the end of alpdata.
        If mobat = 8 Then
            alphdr = "[map]" & vbLf & "id = " & fname & vbLf & "name = " & fname & vbLf & "version = 2" & vbLf & "date = " & DateString & vbLf & "creator = Unknown" & vbLf & "software = MAPC2MAPC " & progver & vbLf & vbLf
            alpdata = alpdata & Len(alphdr) & vbNullChar & alphdr
            alpflat(alpfiles, alpnext, alpsize, "V2HEADER", alphdr)
            alpnext = Len(alpdata)
        End If
        ' vzoom defaults to the lowest exported zoom when it is unset (-1).
        If vzoom = -1 Then vzoom = minz

        ' build_levels sets each zoom's tile range in atilex..btilex and atiley..btiley, and its
        ' transform in avotoworld(zoom).
        Call build_levels(minz, maxz, maxlat, minlat, maxlon, minlon, atilex, atiley, btilex, btiley, avotoworld)
        minlata = minlat : maxlata = maxlat : minlona = minlon : maxlona = maxlon


        Dim elementtotal As Integer
        ' dotiles holds one flag word per tile of the largest level, maxz; for example, 40 by 30
        ' tiles need 1200 entries. If the allocation fails, the method leaves with a message.
        elementtotal = (btilex(maxz) - atilex(maxz) + 1) * (btiley(maxz) - atiley(maxz) + 1)
        Try
            ReDim dotiles(elementtotal)
        Catch ex As Exception
            MsgBox("Unable to allocate memory for tile selection") : Exit Sub
        End Try
        Dim tilearraysize As Integer
        tilearraysize = UBound(dotiles)
        ' 1073741823 has every bit from 2^0 to 2^29 set, so the per-zoom test against 2^zl passes
        ' for every tile until a selection clears bits.
        For elementtotal = 1 To tilearraysize : dotiles(elementtotal) = 1073741823 : Next elementtotal


        ' When mobts is non-zero, tile_selection lets the user clear tiles and sets form9OK;
        ' otherwise every tile goes ahead.
        If mobts <> 0 Then
            Call tile_selection(minz, maxz, atilex, atiley, btilex, btiley, avotoworld)
        Else : form9OK = True
        End If
        ' On cancel, the stores opened for 7, 14, 16 and 17 are committed and closed with True.
        ' Other outputs keep whatever was already written.
        If Not form9OK Then
            donetext = "Mobile atlas cancelled" : Call disptt(donetext)
            If mobat = 7 Then sqlcommit()
            If mobat = 7 Then sqlend(True)
            If mobat = 14 Then sqlcommit() : sqbend(True)
            If mobat = 16 Then sqlcommit() : sqnend(True)
            If mobat = 17 Then sqlcommit() : Call sqoend(True)
            Exit Sub
        End If
        If batchmode = "" Then Cursor.Current = Cursors.WaitCursor


        ' Main loop: one pass per zoom from the coarsest to the most detailed level.
        For zl = minz To maxz
            zlc = zl
            ' mobat13 handles a whole level on its own, and GoTo 16 jumps straight to Next zl,
            ' skipping the rest of this body.
            If mobat = 13 Then Call mobat13(zl, avotoworld) : GoTo 16
            sqlcount = 0
            ' Folder naming for zlc: mobat 9 uses "z5" and mobat 6 zero-pads to two digits, so 5
            ' becomes "05".
            If mobat = 9 Then zlc = "z" & zlc
            If mobat = 6 And Len(zlc) = 1 Then zlc = "0" & zlc
            If batchmode = "" Or huge Then Label2.Text = "Atlas at Zoom level : " & zl
            ' Level header: xtratio and ytratio are 2^zl/360, and the offsets are 2^(zl-1). Row
            ' limits are flipped as 2^zl minus the tile row, so at zl 10 rows 300..310 give ytmin
            ' 714 and ytmax 724.
            If mobat = 8 Then
                alphdr = "[level]" & vbLf & "id = " & zl & vbLf & "Name = " & fname & vbLf & "scale = " & scales(zl) & vbLf & "datasource = " & fname & vbLf & "copyright = unknown" & vbLf & "projection = mercator" & vbLf & "geoid = sphere" _
                & vbLf & "xtsize = 256" & vbLf & "ytsize = 256" & vbLf & "xtratio = " & lstr(2 ^ zl / 360) & vbLf & "ytratio = " & lstr(2 ^ zl / 360) & vbLf & "xtoffset = " & lformat(2 ^ (zl - 1), "#####0.0") & vbLf & "ytoffset = " & lformat(2 ^ (zl - 1), "#####0.0") _
                & vbLf & "xtmin = " & atilex(zl) & vbLf & "xtmax = " & btilex(zl) & vbLf & "ytmin = " & ((2 ^ zl) - btiley(zl)) & vbLf & "ytmax = " & ((2 ^ zl) - atiley(zl)) _
                & vbLf & "background = #FFFFFF" & vbLf & "imgformat = PNG" & vbLf & vbLf
                alpdata = alpdata & Len(alphdr) & vbNullChar & alphdr
                alpflat(alpfiles, alpnext, alpsize, "V2LEVEL", alphdr)
                alpnext = Len(alpdata)
            End If
            If mobat = 11 Then
                If zl = minz Then
                    ' On the first level, gjoffr is set to the position just past one 32-byte
                    ' range record per level. tl6 totals the tiles on the assumption that the
                    ' count quadruples at each level: 6 tiles at the first of two levels give 6 +
                    ' 24 = 30. gjoffi then reserves 12 bytes per tile after gjoffr, which is 360
                    ' bytes for 30 tiles.
                    gjoffr = gj + 32 * (maxz - minz + 1)
                    tl7 = (btilex(zl) - atilex(zl) + 1) * (btiley(zl) - atiley(zl) + 1)
                    tl6 = 0
                    For ladbroke = minz To maxz
                        tl6 = tl6 + tl7
                        tl7 = tl7 * 4
                        Call ldisptt("ntl =" & tl6)
                    Next ladbroke
                    gjoffi = gjoffr + (tl6 * 12)
                    Call ldisptt(gjoffr & " gr " & gxbytes)
                End If

                ' Each level writes a 32-byte range record at gj: zoom, x range, y range, two zero
                ' words, and gjoffr - 1 as a 0-based offset.
                u32 = zl
                gemfBW.Seek(gj - 1, SeekOrigin.Begin)
                gemfBW.Write((bigend(u32)))
                gj = gj + 4
                u32 = atilex(zl) : gemfBW.Write((bigend(u32)))
                gj = gj + 4
                u32 = btilex(zl) : gemfBW.Write((bigend(u32)))
                gj = gj + 4
                u32 = atiley(zl) : gemfBW.Write((bigend(u32)))
                gj = gj + 4
                u32 = btiley(zl) : gemfBW.Write((bigend(u32)))
                gj = gj + 4
                u32 = 0
                gemfBW.Write((bigend(u32)))
                gj = gj + 4
                u32 = 0
                gemfBW.Write((bigend(u32)))
                gj = gj + 4
                u32 = gjoffr - 1
                gemfBW.Write((bigend(u32)))
                gj = gj + 4
            End If
            If batchmode = "" Then Call ldisptt(btilex(zl) & " btilexy " & btiley(zl))
            ' The main form's bar and label are used in interactive or huge runs; otherwise
            ' Form38's bar shows progress, hidden for mobat 13.
            If batchmode = "" Or huge Then
                Application.DoEvents()
                ProgressBar1.Visible = True
                ' The bar range is widened to whole blocks of 8 so that the dotilecount values
                ' from the mobat 10 block loop stay inside it; atilex 13 and btilex 20 give 8 to
                ' 27.
                ProgressBar1.Minimum = (atilex(zl) \ 8) * 8
                ProgressBar1.Maximum = btilex(zl) + 7
            Else
                Form38.ProgressBar1.Visible = (mobat <> 13)
                Form38.ProgressBar1.Minimum = (atilex(zl) \ 8) * 8
                Form38.ProgressBar1.Maximum = btilex(zl) + 7
            End If
            widew = (btilex(zl) - atilex(zl) + 1) * 256 : highw = (btiley(zl) - atiley(zl) + 1) * 256
            minlata = minlat : maxlata = maxlat : minlona = minlon : maxlona = maxlon
            If batchmode = "" Then Call ldisptt(atilex(zl) & " aztilexy " & atiley(zl))
            If batchmode = "" Then Call ldisptt(btilex(zl) & " bzilexy " & btiley(zl))
            widew = (btilex(zl) - atilex(zl) + 1) * 256 : highw = (btiley(zl) - atiley(zl) + 1) * 256
            If batchmode = "" Then Call ldisptt("New image is " & widew & " wide by " & highw & " high")
            If batchmode = "" Then Call ldisptt("New image is " & btilex(zl) - atilex(zl) + 1 & " tiles wide by " & btiley(zl) - atiley(zl) + 1 & " high")
            If batchmode = "" Then Call ldisptt("Tile coordinates of top left + " & atilex(zl) & " xy " & atiley(zl))
            ' Metres per pixel at the mid latitude: 12756274 times pi is the equator's length,
            ' divided by the world width of 256*2^zl pixels. At zl 10 on the equator this is about
            ' 152.9 m. The value is only logged.
            tkm1b = 12756274.0 * kpi * Math.Cos((maxlat + minlat) / 2 * kdeg2rad) / (256 * (2 ^ zl))
            If batchmode = "" Then Call ldisptt("New metres per pixel (MM1B) = " & tkm1b)
            ' p2pw takes this level's transform. For levels below zl2 its tf1 and tf4 are halved
            ' for rendering and doubled back after the level, so those two steps must stay paired.
            p2pw = avotoworld(zl)
            widew = (btilex(zl) - atilex(zl) + 1) * 256 : highw = (btiley(zl) - atiley(zl) + 1) * 256
            ' Pixel (0,0) is the top-left corner and (widew, highw) the bottom-right. The XML
            ' below writes omaxlon as minLon and the TL longitude, and ominlon as maxLon and the
            ' BR longitude, so these names follow corners, not sizes.
            Call xy2ll(0, 0, klat, klon, avotoworld(zl)) : omaxlat = klat : omaxlon = klon
            If batchmode = "" Then Call ldisptt(omaxlat & " omaxmin " & omaxlon)
            Call xy2ll(widew, highw, klat, klon, avotoworld(zl)) : ominlat = klat : ominlon = klon
            If batchmode = "" Then Call ldisptt(ominlat & " omintmax " & ominlon & " " & tl1c & " pxy " & tl4)
            minlata = minlat : maxlata = maxlat : minlona = minlon : maxlona = maxlon
            If zl < zl2 And batchmode <> "-os" Then p2pw.tf1 = p2pw.tf1 / 2 : p2pw.tf4 = p2pw.tf4 / 2
            tl5 = 0 : zzor = CInt(2 ^ zl)
            ' mobat 6 gives each level a folder "fname zlc" with its own calibration XML: chunk
            ' counts, size in pixels, bounds and four corner points.
            If mobat = 6 Then  '-----------ORUX
                tl1 = mpath & "\" & fname & " " & zlc
                If Not Directory.Exists(tl1) Then Directory.CreateDirectory(tl1)
                orfpath = tl1 & "\" & fname & " " & zlc & ".otrk2.xml"
                Call ldisptt(orfpath)

                ofileno = FreeFile()
                FileOpen(ofileno, orfpath, OpenMode.Output)
                Call xmlprint(ofileno, "<OruxTracker xmlns=""http://oruxtracker.com/app/res/calibration""  versionCode=""2.1"">")
                Call xmlprint(ofileno, "<MapCalibration layers=""false"" layerLevel=""" & zlc & """>")
                Call xmlprint(ofileno, "<MapName><![CDATA[" & fname & " " & zlc & "]]></MapName>")
                Call xmlprint(ofileno, "<MapChunks xMax=""" & btilex(zl) - atilex(zl) + 1 & """ yMax=""" & btiley(zl) - atiley(zl) + 1 & """ datum=""WGS84"" projection=""Mercator"" img_height=""256"" img_width=""256"" file_name=""" & fname & " " & zlc & """ />")
                Call xmlprint(ofileno, "<MapDimensions height=""" & (btiley(zl) - atiley(zl) + 1) * 256 & """ width=""" & (btilex(zl) - atilex(zl) + 1) * 256 & """ />")
                Call xmlprint(ofileno, "<MapBounds minLat=""" & lformat(ominlat, "###.00000000") & """ maxLat=""" & lformat(omaxlat, "###.00000000") & """ minLon=""" & lformat(omaxlon, "###.00000000") & """ maxLon=""" & lformat(ominlon, "###.00000000") & """ />")
                Call xmlprint(ofileno, "<CalibrationPoints>")
                Call xmlprint(ofileno, "<CalibrationPoint corner=""TL"" lon=""" & lformat(omaxlon, "###.00000000") & """ lat=""" & lformat(omaxlat, "###.00000000") & """ />")
                Call xmlprint(ofileno, "<CalibrationPoint corner=""BR"" lon=""" & lformat(ominlon, "###.00000000") & """ lat=""" & lformat(ominlat, "###.00000000") & """ />")
                Call xmlprint(ofileno, "<CalibrationPoint corner=""TR"" lon=""" & lformat(ominlon, "###.00000000") & """ lat=""" & lformat(omaxlat, "###.00000000") & """ />")
                Call xmlprint(ofileno, "<CalibrationPoint corner=""BL"" lon=""" & lformat(omaxlon, "###.00000000") & """ lat=""" & lformat(ominlat, "###.00000000") & "0"" />")
                Call xmlprint(ofileno, "</CalibrationPoints>")
                Call xmlprint(ofileno, "</MapCalibration>")
                Call xmlprint(ofileno, "</OruxTracker>") : FileClose(ofileno)
            ElseIf mobat = 13 Then
                Call xmlprint(ofileno, "<OruxTracker xmlns=""http://oruxtracker.com/app/res/calibration""  versionCode=""2.1"">")
                Call xmlprint(ofileno, "<MapCalibration layers=""false"" layerLevel=""" & zlc & """>")
                Call xmlprint(ofileno, "<MapName><![CDATA[" & fname & " " & zlc & "]]></MapName>")
                Call xmlprint(ofileno, "<MapChunks xMax=""" & btilex(zl) - atilex(zl) + 1 & """ yMax=""" & btiley(zl) - atiley(zl) + 1 & """ datum=""WGS84"" projection=""Mercator"" img_height=""256"" img_width=""256"" file_name=""" & fname & " " & zlc & """ />")
                Call xmlprint(ofileno, "<MapDimensions height=""" & (btiley(zl) - atiley(zl) + 1) * 256 & """ width=""" & (btilex(zl) - atilex(zl) + 1) * 256 & """ />")
                Call xmlprint(ofileno, "<MapBounds minLat=""" & lformat(ominlat, "###.00000000") & """ maxLat=""" & lformat(omaxlat, "###.00000000") & """ minLon=""" & lformat(omaxlon, "###.00000000") & """ maxLon=""" & lformat(ominlon, "###.00000000") & """ />")
                Call xmlprint(ofileno, "<CalibrationPoints>")
                Call xmlprint(ofileno, "<CalibrationPoint corner=""TL"" lon=""" & lformat(omaxlon, "###.00000000") & """ lat=""" & lformat(omaxlat, "###.00000000") & """ />")
                Call xmlprint(ofileno, "<CalibrationPoint corner=""BR"" lon=""" & lformat(ominlon, "###.00000000") & """ lat=""" & lformat(ominlat, "###.00000000") & """ />")
                Call xmlprint(ofileno, "<CalibrationPoint corner=""TR"" lon=""" & lformat(ominlon, "###.00000000") & """ lat=""" & lformat(omaxlat, "###.00000000") & """ />")
                Call xmlprint(ofileno, "<CalibrationPoint corner=""BL"" lon=""" & lformat(omaxlon, "###.00000000") & """ lat=""" & lformat(ominlat, "###.00000000") & "0"" />")
                Call xmlprint(ofileno, "</CalibrationPoints>")
                Call xmlprint(ofileno, "</MapCalibration>")
                Call xmlprint(ofileno, "</OruxTracker>")

            ElseIf mobat = 10 Then
                ' mobat 10 names the level folder after the last part of mpath plus the zoom, so
                ' C:\out\Alps at zoom 12 gives C:\out\Alps\Alps_12.
                sqlitetiles = mpath.Split("\"c, "/"c) : jal4 = UBound(sqlitetiles)

                tl1 = mpath & "\" & sqlitetiles(jal4) & "_" & zlc

            ElseIf mobat = 12 Then
                ' Manifest.txt is rewritten at each level, so after the loop it describes maxz,
                ' the only level folder that gets zipped.
                orfpath = mpath & "\Manifest.txt" : Call ldisptt(orfpath)
                tl1 = mpath & "\" & zlc
                ofileno = FreeFile()
                FileOpen(ofileno, orfpath, OpenMode.Output)
                PrintLine(ofileno, "zoom=" & zl)
                PrintLine(ofileno, "minx=" & atilex(zl))
                PrintLine(ofileno, "maxx=" & btilex(zl))
                PrintLine(ofileno, "miny=" & atiley(zl))
                PrintLine(ofileno, "maxy=" & btiley(zl))
                FileClose(ofileno)


            Else
                tl1 = mpath & "\" & zlc
            End If
            ' Only formats that keep loose tile files get a level folder.
            If Not Directory.Exists(tl1) And mobat <> 7 _
                   And mobat <> 8 And mobat <> 11 And mobat <> 13 And mobat <> 14 And mobat <> 15 And mobat <> 16 And mobat <> 17 And mobat <> 18 Then Directory.CreateDirectory(tl1)
            Dim qxx, qyy, qx2, qy2 As Integer
            qxx = 0 : qyy = 0 : qx2 = 0 : qy2 = 0
            tl6 = atilex(zl) : tl7 = btilex(zl) : tl8 = atiley(zl) : tl9 = btiley(zl)
            ' For mobat 10 the loops walk whole 8 by 8 blocks. qxx..qyy and qx2..qy2 are block
            ' numbers, tl6..tl9 run 0..7 inside a block, and dotilecount = tl3 + tl4c*8 and tl4 =
            ' tl2 + tl3c*8 rebuild absolute tile numbers. Other formats keep the block numbers at
            ' 0, so the inner loops run straight over the tile range.
            If mobat = 10 Then qxx = atilex(zl) \ 8 : qyy = btilex(zl) \ 8 : qx2 = atiley(zl) \ 8 : qy2 = btiley(zl) \ 8 : tl6 = 0 : tl7 = 7 : tl8 = 0 : tl9 = 7
            For tl4c = qxx To qyy
                For tl3c = qx2 To qy2
                    For tl3 = tl6 To tl7

                        dotilecount = tl3 + tl4c * 8
                        ' In batch runs, messages are pumped only when GetInputState reports
                        ' pending input.
                        If batchmode = "" Or huge Or Not expert Then
                            ProgressBar1.Value = dotilecount : Application.DoEvents()

                        Else
                            If mobat <> 13 Then Form38.ProgressBar1.Value = dotilecount
                            If GetInputState() <> 0 Then Application.DoEvents()
                        End If
                        tl1c = dotilecount
                        ' aleut wraps the column into the world width, so at zl 2 column 5 becomes
                        ' 1. The wrapped value names folders and is matched by the ntr filter,
                        ' while rendering still uses dotilecount.
                        If aleut Then tl1c = tl1c Mod (2 ^ zl)

                        ' Column folder is mpath\zlc\column; mobat 6 collects the whole level in
                        ' one "set" folder, and mobat 10 keeps the level path chosen above.
                        If mobat = 5 Then
                            tl1 = mpath & "\" & zlc & "\" & tl1c
                        ElseIf mobat = 6 Then
                            tl1 = mpath & "\" & fname & " " & zlc & "\set"
                        ElseIf mobat <> 10 Then
                            tl1 = mpath & "\" & zlc & "\" & tl1c
                        End If
                        If Not Directory.Exists(tl1) And mobat <> 7 And mobat <> 9 And mobat <> 10 _
                            And mobat <> 11 And mobat <> 13 And mobat <> 14 And mobat <> 15 And mobat <> 16 And mobat <> 17 And mobat <> 18 Then Directory.CreateDirectory(tl1)
                        For tl2 = tl8 To tl9
                            tl4 = tl2 + tl3c * 8
                            ' When ntr > 0, only tiles whose wrapped column and row appear in
                            ' trlx/trly are made. With no match the For leaves ik at ntr + 1, and
                            ' Continue For moves on to the next row.
                            If ntr <> 0 Then
                                For ik = 1 To ntr
                                    If trlx(ik) = tl1c AndAlso trly(ik) = tl4 Then Exit For
                                Next ik
                                If ik = ntr + 1 Then Continue For
                            End If
                            ' These bounds reject the padding tiles that the mobat 10 block loop
                            ' produces outside the level's range.
                            If dotilecount >= atilex(zl) And dotilecount <= btilex(zl) Then
                                If tl4 >= atiley(zl) And tl4 <= btiley(zl) Then
                                    ' Column-major 1-based index into dotiles. With atilex 10,
                                    ' atiley 20 and 3 rows, column 11 row 21 gives 1*3 + 1 + 1 =
                                    ' 5.
                                    tl5 = (dotilecount - atilex(zl)) * (btiley(zl) - atiley(zl) + 1) + tl4 - atiley(zl) + 1
                                    ' The tile is made only if this zoom's bit, 2^zl, is still set
                                    ' in its flag word.
                                    If (dotiles(tl5) And zzor) = zzor Then
                                        ' Scale-down: warp_piece renders a 520-pixel-square window
                                        ' (512 plus 4 pixels on each side), Rescale halves it to
                                        ' 260, and Copy from 2 to 258 drops the 2-pixel margin,
                                        ' leaving 256 by 256. The margin gives the bicubic filter
                                        ' real neighbours at tile edges.
                                        If zl < zl2 And batchmode <> "-os" Then  '--------scaledown
                                            dimage = warp_piece((dotilecount - atilex(zl)) * 512 - 4, (dotilecount - atilex(zl) + 1) * 512 - 1 + 4, (tl4 - atiley(zl)) * 512 - 4, (tl4 - atiley(zl) + 1) * 512 - 1 + 4, 2, 24, preftransrgb, False)
                                            iu3 = FreeImage.Rescale(dimage, 260, 260, FREE_IMAGE_FILTER.FILTER_BICUBIC)
                                            freeimage_unload(dimage)
                                            dimage = FreeImage.Copy(iu3, 2, 2, 258, 258) : freeimage_unload(iu3)
                                            ' For grid -3 with tf2 and tf3 both zero, the map's
                                            ' northern and southern edges are turned into tile
                                            ' coordinates with ll2xyz. When an edge falls inside
                                            ' this tile row, a band of up to four pixel rows
                                            ' beside it is painted preftransrgb across the tile.
                                            If p2p.grid = -3 AndAlso p2p.tf2 = 0 AndAlso p2p.tf3 = 0 Then
                                                Dim xx, yy As Double
                                                Dim ixx, ixy As Integer
                                                Dim cxt As Single
                                                xx = slon : yy = slat : Call ll2xyz(xx, yy, zl, maxlat, maxlon) : slat = yy : slon = xx
                                                If Int(slat) = tl4 Then
                                                    ' cxt is the edge's pixel offset inside the tile.
                                                    ' FreeImage counts rows from the bottom, so row ixx
                                                    ' from the top is 256 - ixx - 1. For slat = tl4 +
                                                    ' 0.5, cxt is 128, ixy is 127, and top rows 124..127
                                                    ' are painted.
                                                    cxt = (slat - tl4) * 256
                                                    If cxt - Int(cxt) > 0.5 Then
                                                        ixy = cxt - 1
                                                    Else : ixy = Int(cxt) - 1
                                                    End If
                                                    For ixx = max(0, ixy - 3) To ixy : For psp = 0 To iwide - 1
                                                            FreeImage.SetPixelColor(dimage, psp, 256 - ixx - 1, preftransrgb)
                                                        Next psp : Next ixx
                                                End If
                                                ' Southern edge: the band runs from ixy up to ixy +
                                                ' 3, capped at 255, with the loop stepping downward.
                                                xx = slon : yy = slat : Call ll2xyz(xx, yy, zl, minlat, minlon) : slat = yy : slon = xx
                                                If Int(slat) = tl4 Then
                                                    cxt = (slat - tl4) * 256
                                                    If cxt - Int(cxt) > 0.5 Then
                                                        ixy = Int(cxt) + 1
                                                    Else : ixy = Int(cxt)
                                                    End If
                                                    For ixx = min(255, ixy + 3) To ixy Step -1 : For psp = 0 To iwide - 1
                                                            FreeImage.SetPixelColor(dimage, psp, 256 - ixx - 1, preftransrgb)
                                                        Next psp : Next ixx
                                                End If

                                            End If
                                            iu3 = dimage
                                        Else : iu3 = warp_piece((dotilecount - atilex(zl)) * 256, (dotilecount - atilex(zl) + 1) * 256 - 1, (tl4 - atiley(zl)) * 256, (tl4 - atiley(zl) + 1) * 256 - 1, 2, 24, preftransrgb, False)
                                        End If

                                        ' When nowt is set, except for mobat 8 and 3, the tile is
                                        ' dropped. A .gemf output still records an empty tile
                                        ' through gemf_no_tile, after any running worker has been
                                        ' joined so that the two never write at once.
                                        If nowt And mobat <> 8 And mobat <> 3 Then
                                            If mobat = 11 Then
                                                If mt_started Then t1.Join() : mt_started = False  '------tmarley
                                                Call gemf_no_tile()
                                            End If
                                            Call freeimage_unload(iu3)
                                        Else
                                            ' Threaded path: the previous worker is joined before
                                            ' the mt_* fields it reads are overwritten, a fresh
                                            ' Thread is built, and the worker gets its own clone
                                            ' of the image. The inline path hands over iu3 itself.
                                            If mt_active Then
                                                If mt_started Then t1.Join()
                                                t1 = New Thread(thread1)
                                                t1.Name = "Marley"
                                                mt_tdib = FreeImage.Clone(iu3)
                                            Else
                                                mt_tdib = iu3
                                            End If
                                            ' marley's inputs are the wrapped column, the row and
                                            ' the target folder.
                                            mt_px = tl1c
                                            mt_py = tl4
                                            mt_spath = tl1                    '------tmarley
                                            If mt_active Then
                                                mt_started = True
                                                t1.Start()
                                            Else
                                                marley()
                                            End If
                                        End If
                                    ElseIf mobat = 11 Then
                                        ' A tile that was not selected still gets an empty .gemf
                                        ' entry, so every tile in the level's range has one.
                                        If mt_started Then t1.Join() : mt_started = False  '------tmarley
                                        Call gemf_no_tile()
                                    End If
                                End If
                            End If
                        Next tl2
                    Next tl3
                Next tl3c
            Next tl4c

            ' The last worker must finish before the level's bookkeeping and the scale restore
            ' below.
            If mt_started Then t1.Join() : mt_started = False  '------tmarley


            Call freeimage_unload(dib2)
            If Not dib2.IsNull Then freeimage_unload((dib2))
            ' Restores the scale that was halved before this level's tiles were rendered.
            If zl < zl2 And batchmode <> "-os" Then p2pw.tf1 = p2pw.tf1 * 2 : p2pw.tf4 = p2pw.tf4 * 2
            ' mobat 8 indexes the level from the PNG files actually present in the scratch folder.
            If mobat = 8 Then
                For tl1c = atilex(zl) To btilex(zl)
                    For tl4 = atiley(zl) To btiley(zl)
                        alpcount = alpcount + 1
                        ' The index arrays grow in steps of 1000; a failed grow ends the program.
                        If alpcount >= alsize Then
                            alsize = alsize + 1000
                            Try
                                ReDim Preserve alpz(alsize)
                                ReDim Preserve alpx(alsize)
                                ReDim Preserve alpy(alsize)
                                ReDim Preserve alpos(alsize)
                                ReDim Preserve alpl(alsize)
                                Call ldisptt("Alpu = " & alsize)
                            Catch ex As Exception
                                lmsgbox("Unable to allocate for alpinequest indexes") : End
                            End Try
                        End If
                        alpz(alpcount) = zl
                        alpx(alpcount) = tl1c
                        ' Files are looked up under the flipped row: at zl 3, row 2 becomes 6.
                        alpy(alpcount) = (2 ^ zl - tl4)
                        tl1 = mpath & "\" & zlc & "\" & tl1c
                        If aleut Then tl1 = mpath & "\" & zlc & "\" & (tl1c Mod (2 ^ zl))
                        ' A missing tile gives back its slot by decrementing alpcount, so the
                        ' index keeps no gaps.
                        If Not File.Exists(tl1 & "\" & alpy(alpcount) & ".png") Then alpcount = alpcount - 1 : Continue For
                        alpl(alpcount) = FileLen(tl1 & "\" & alpy(alpcount) & ".png")
                        ' Each tile takes its length digits, a null and its bytes, so a first tile
                        ' of 1234 bytes puts the next offset at 1234 + 4 + 1 = 1239.
                        If alpcount = 1 Then alpos(alpcount) = 0 Else alpos(alpcount) = alpos(alpcount - 1) + alpl(alpcount - 1) + Len(CStr(alpl(alpcount - 1))) + 1
                    Next tl4
                Next tl1c
                ' Sentinel offset after the last tile, so that tile i's size can be read as
                ' alpos(i + 1) - alpos(i).
                alpos(alpcount + 1) = alpos(alpcount) + alpl(alpcount) + Len(CStr(alpl(alpcount))) + 2
            End If
            If batchmode = "" Or huge Then
                ProgressBar1.Visible = False
            Else
                Form38.ProgressBar1.Visible = False
            End If
16:
        Next zl
        Label2.Text = ""
        If mobat = 7 Then sqlcommit()
        If mobat = 7 Then sqlend(False)
        If mobat = 14 Then sqlcommit() : sqbend(False)
        If mobat = 15 Then sqlcommit() : Label2.Text = "Table " & sqtend(False) & " created in T2P database " & preft2p
        If mobat = 16 Then sqlcommit() : sqnend(False)
        If mobat = 17 Then sqlcommit() : Call sqoend(False)
        ' mgmimplode runs only if the tile writer moved mgmpath off the "$" set at the start.
        If mobat = 10 Then If mgmpath <> "$" Then Call mgmimplode(mgmpath, mgmx, mgmy)
        ' The writer is closed before write_zdat, which is given only the file path.
        If mobat = 11 Then
            gemfBW.Close() : Call write_zdat(mpath)
        ElseIf mobat = 12 Then
            If File.Exists(alpfn) Then Kill(alpfn)
            ' The zip stores entries without compression: Manifest.txt at the root and the maxz
            ' folder under its zoom name.
            Dim p23 As New ZipFile(alpfn)
            p23.CompressionLevel = Ionic.Zlib.CompressionLevel.None
            p23.AddFile(mpath & "\Manifest.txt", "")
            p23.AddDirectory(mpath & "\" & maxz, maxz)
            p23.Save()
            p23.Dispose()
        ElseIf mobat = 13 Then
            Call xmlprint(ofileno, "</MapCalibration>")
            Call xmlprint(ofileno, "</OruxTracker>") : FileClose(ofileno)
            Call sqlcommit() : Call sqxend(False)


        ElseIf mobat = 8 Then
            ' zl2 now tracks the previous zoom, and 99 never matches one, so "@LEVEL" marks each
            ' zoom change. Each tile's "x_y" entry gets its size from adjacent offsets, and "#END"
            ' records the total.
            zl2 = 99
            For tl3 = 1 To alpcount
                If alpz(tl3) <> zl2 Then
                    alpflat(alpfiles, alpnext, alpsize, "@LEVEL", "")
                    zl2 = alpz(tl3)
                End If
                alpflat(alpfiles, alpnext, alpsize, alpx(tl3) & "_" & alpy(tl3), alpos(tl3 + 1) - alpos(tl3))
            Next tl3
            alpflat(alpfiles, alpnext, alpsize, "#END", alpos(alpcount + 1))
            If File.Exists(alpfn) Then Kill(alpfn)
            Dim altt As Integer
            altt = FreeFile()
            FileOpen(altt, alpfn, OpenMode.Binary)
            ' File layout: "FLATPACK1", the index length + 1 and a null; the index prefixed with
            ' alpsize and ended with a null; the headers in alpdata; then the tile stream. In that
            ' stream each new level starts with "0" and a null, each tile is its length digits, a
            ' null and its PNG bytes, and a final "0" and null ends it.
            alpfiles = alpsize & alpfiles
            FilePut(altt, "FLATPACK1" & Len(alpfiles) + 1 & vbNullChar)
            FilePut(altt, alpfiles & vbNullChar)
            FilePut(altt, alpdata)
            zl2 = 99
            For tl3 = 1 To alpcount
                If alpz(tl3) <> zl2 Then
                    zl2 = alpz(tl3)
                    FilePut(altt, "0" & vbNullChar)
                End If
                tl1 = mpath & "\" & alpz(tl3) & "\" & alpx(tl3) & "\" & alpy(tl3) & ".png"
                If aleut Then tl1 = mpath & "\" & alpz(tl3) & "\" & (alpx(tl3) Mod (2 ^ alpz(tl3))) & "\" & alpy(tl3) & ".png"
                Dim alpir As Integer
                alpir = FreeFile()
                ' Each PNG is read whole into a byte array sized to the file; FileGet fills it
                ' through a System.Array reference.
                ReDim alpic(FileLen(tl1) - 1)
                FileOpen(alpir, tl1, OpenMode.Binary, OpenAccess.Read)
                Dim tt As System.Array = alpic
                FileGet(alpir, tt)
                alpic = tt : FileClose(alpir)

                FilePut(altt, alpl(tl3) & vbNullChar)
                FilePut(altt, alpic)
            Next tl3
            FilePut(altt, "0" & vbNullChar)
            FileClose(altt)
            ' The scratch folder is removed once its tiles are packed into alpfn.
            If Directory.Exists(mpath) Then Directory.Delete(mpath, True)
        ElseIf mobat = 18 Then  '----------naviator
            ' The .chart index is written after the tile data at byte nvptr: the entry count, then
            ' for each entry its name length, name, nvpng and nvlen, so nvptr grows by 4 + k + 8
            ' per entry. Two names of 5 and 7 characters give 4 + 17 + 19 = 40 bytes.
            FilePut(ofileno, nnv, nvptr + 1)
            nvindx = nvptr : nvptr = nvptr + 4
            For otto = 1 To nnv
                k = Len(nvname(otto))
                FilePut(ofileno, k, nvptr + 1) : nvptr = nvptr + 4
                FilePut(ofileno, nvname(otto), nvptr + 1, False)
                writeint(ofileno, nvpng(otto))
                writeint(ofileno, nvlen(otto))
                nvptr = nvptr + k + 8
            Next
            ' The index size is appended at the current position (record -1) as a trailer, and the
            ' index arrays are then released.
            k = nvptr - nvindx : FilePut(ofileno, k, -1)
            FileClose(ofileno) : ReDim nvpng(1) : ReDim nvlen(1) : ReDim nvname(1)
        End If
        ' dotiles shrinks back to its small default size to free the per-tile flags.
        ReDim dotiles(50000)
        Cursor.Current = Cursors.Default
        If batchmode = "" Then donetext = "Done Mobile Atlas" : Call disptt(donetext)
        ' Undoes the half-pixel origin shift made at the start for world-file maps on grid -8.
        If inext = "tfw" And p2p.grid = -8 Then
            p2p.x0 = p2p.x0 + p2p.tf1 / 2 : p2p.y0 = p2p.y0 + p2p.tf4 / 2
        End If
        state = 2
    End Sub


End Class
