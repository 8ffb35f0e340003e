' Unpacks georeferenced map input for the form and prepares its working state. getzip extracts a
' ZIP into a per-log temp folder, then takes the world file and an EPSG code from a text file
' inside it. It picks the matching grid and leaves fname, fext and fstem pointing at the extracted
' world file. getecw runs the external GDAL translator to make a GeoTIFF with a TFW. getkmlvif
' sizes the tile-cache arrays for an image of a given size, and buildklist gathers .kml paths
' recursively into a shared array.
Option Compare Text

Imports BitMiracle.LibTiff.Classic
Imports BitMiracle.LibJpeg
Imports System.Data.Sqlite
Imports Ionic.Zip
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub getzip(ByRef gfile As String)
        Dim zp As New ZipFile
        zgfile = gfile
        If temppath = "" Then temppath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim ttext As String, dname As String = ""
        Dim ss As String, kstr As String
        Dim kp As Integer

        ' The folder is deleted and recreated so the scan below sees only files from this ZIP.
        ttext = temppath & "\mapc2mapc_" & logno & "\norway\"
        If IO.Directory.Exists(ttext) Then IO.Directory.Delete(ttext, True)
        IO.Directory.CreateDirectory(ttext)

        Try
        zp.Initialize(gfile)
        Dim basefull As String = IO.Path.GetFullPath(ttext)
        For Each ze As ZipEntry In zp
            Dim target As String = IO.Path.GetFullPath(IO.Path.Combine(basefull, ze.FileName.Replace("/", "\")))
            ' Entries whose resolved path falls outside the extraction folder, for example ones
            ' using "..", are skipped.
            If target.StartsWith(basefull, StringComparison.OrdinalIgnoreCase) Then
                ze.Extract(ttext, ExtractExistingFileAction.OverwriteSilently)
            End If
        Next
        Finally
            ' Disposing in Finally releases the archive even when an extraction throws.
            zp.Dispose()
        End Try
        grno = -1       'after extract look for world file for EPSG code, and any other file eg for legends
        ' The loop never breaks, so if several world files exist the last one listed wins.
        For Each ss In IO.Directory.GetFiles(ttext, "*", IO.SearchOption.AllDirectories)
            If LCase(System.IO.Path.GetExtension(ss)) = ".jgw" Or _
                LCase(System.IO.Path.GetExtension(ss)) = ".tfw" Or LCase(System.IO.Path.GetExtension(ss)) = ".pgw" Then
                ' This keeps the three letters after the dot, e.g. ".tfw" gives "tfw".
                fext = Mid(LCase(System.IO.Path.GetExtension(ss)), 2, 3)
                gfile = ss
            End If
            If LCase(System.IO.Path.GetExtension(ss)) = ".txt" Then
                dname = IO.File.ReadAllText(ss)
                kp = InStr(dname, "EPSG:")
                ' Any .txt without "EPSG:" ends the whole load, even if another text file has the
                ' code.
                If kp = 0 Then
                    lmsgbox("No EPSG code in ZIP file") : Exit Sub
                End If
                ' InStr is 1-based and dname(kp) is 0-based. For "EPSG:25833" InStr gives 1, so kp
                ' becomes 5, which indexes the "2" after the colon.
                kp += 4
                kstr = "EPSG"
                Do While kp < Len(dname) AndAlso (dname(kp) >= "0" And dname(kp) <= "9")
                    kstr &= dname(kp) : kp += 1
                Loop
                ' The colon is dropped, giving "EPSG25833 ". Under Option Compare Text the match
                ' below ignores case.
                dname = kstr & " "
                For iy As Integer = 1 To grcount
                    ' The code must be followed by a space or the end of the name; the loop does not
                    ' stop, so the last matching grid is used.
                    If dname = Strings.Left(grids(iy).grname & " ", Len(dname)) Then
                        grno = iy
                    End If
                Next
            End If
        Next
        If grno = -1 Then lmsgbox("Cannot match EPSG code in ZIP file") : Exit Sub    'no grid
        ' inext keeps the world-file extension after fext is recomputed from gfile.
        zzip = True : inext = fext
        fname = System.IO.Path.GetFileNameWithoutExtension(gfile)  'get filename
        fext = LCase(Mid(System.IO.Path.GetExtension(gfile), 2))
        fstem = System.IO.Path.GetDirectoryName(gfile)  'get pathname
    End Sub
    Private Sub getecw(ByRef gfile As String)   'no longer used - warn and use gdal

        Dim ttext As String

        If prefgdal = "" Then Exit Sub
        ' Paths are wrapped in quotes so folders with spaces survive the command line. TFW=yes
        ' asks GDAL to write the world file checked below.
        ttext = " -of GTiff " & geofunctions.gdal_config() & """ -co ""TFW=yes"" " & _
                "-co compress=lzw -co predictor=2 -co BIGTIFF=IF_SAFER " & _
                """" & fstem & "\" & fname & "." & fext & """ """ & fstem & "\" & fname & ".tif"""

        disptt(prefgdal & ttext)
        disptt(cmdshell("""" & prefgdal & """", ttext))
        fext = "tif"
        gfile = fstem & "\" & fname & "." & fext
        disptt(gfile)
        ' A failed conversion abandons this load only; fext is cleared so loadcal reads nothing.
        If Not (IO.File.Exists(gfile)) Then lmsgbox("No TIF file created from input by GDAL_TRANSLATE") : jpts = 0 : fext = "" : Exit Sub
        fext = "tfw" : mapchanged = True        'assume new image input was not referenced
        gfile = fstem & "\" & fname & "." & fext
        disptt(gfile)
        If Not (IO.File.Exists(gfile)) Then lmsgbox("No TFW file created from input by GDAL_TRANSLATE") : jpts = 0 : fext = "" : Exit Sub
    End Sub
    Private Sub getkmlvif(ByVal iwide, ByVal ihigh)

        vfile = temppath & "\mapc2mapc" & logno & ".vif"
        ' The lowercased file name with ".vif" turned into "vif" becomes the tile folder, e.g.
        ' "mapc2mapc3vif".
        vpath = Replace(LCase(vfile), ".vif", "vif", 1, -1, CompareMethod.Text)
        If IO.Directory.Exists(vpath) Then
            IO.Directory.Delete(vpath, True)
        End If
        IO.Directory.CreateDirectory(vpath)
        VMImage.vmh = ihigh : VMImage.vmw = iwide
        ldisptt("height " & ihigh)
        ldisptt("wide " & iwide)
        ' ntilex holds the last tile index, not the count. With iwide 1000 and tile size 256,
        ' (1255)\256-1 gives 3, i.e. columns 0 to 3.
        VMImage.ntilex = (iwide + vmTilesize - 1) \ vmTilesize - 1
        ldisptt("ntilex=" & VMImage.ntilex + 1)
        VMImage.ntiley = (ihigh + vmTilesize - 1) \ vmTilesize - 1
        ldisptt("ntiley=" & VMImage.ntiley + 1)
        VMImage.ntiley1 = VMImage.ntiley + 1

        ' The cache has ten more slots than the larger tile dimension. Each slot starts with
        ' vmtilemem -1, the current time and vmtilemod 0.
        VMImage.notilestore = max(VMImage.ntilex, VMImage.ntiley) + 10
        ReDim vmtileoff((VMImage.ntilex + 1) * (VMImage.ntiley + 1) - 1)
        ReDim vmtilelen((VMImage.ntilex + 1) * (VMImage.ntiley + 1) - 1)
        ReDim vmtiletime(VMImage.notilestore)
        ReDim vmtilemem(VMImage.notilestore)
        ReDim vmTileTable(VMImage.notilestore, vmTilesize - 1, vmTilesize - 1)
        ReDim vmtilemod(VMImage.notilestore)
        For iy As Integer = 0 To UBound(vmtilemem)
            vmtilemem(iy) = -1
            vmtiletime(iy) = TimeOfDay
            vmtilemod(iy) = 0
        Next
        VMImage.last_tile = -1
        VMImage.rr = New Random()
    End Sub
    Private Sub buildklist(ByRef kfiles() As String, ByVal stem As String)

        ' kmlk is incremented before each store, so the caller must reset it and size kfiles large
        ' enough. Files are added before those in subfolders.
        For Each tfile As String In IO.Directory.GetFiles(stem)
            If LCase(IO.Path.GetExtension(tfile)) = ".kml" Then
                kmlk += 1
                kfiles(kmlk) = tfile
            End If
        Next
        For Each dir As String In IO.Directory.GetDirectories(stem)
            buildklist(kfiles, dir)
        Next
    End Sub
End Class
