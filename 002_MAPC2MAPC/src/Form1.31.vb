' Merges a second calibrated map into a base map and packages a generated map for export. Mapmerge
' runs load_a for the base map, then load_b for the merge files, and shows form8 modally,
' repeating with newly chosen merge files while form8 leaves remerge set. loadcal and calccal fill
' shared form fields (fidib, ipath, p2p, ihigh, iwide, inproj), which load_a and load_b copy into
' their own a and b fields, so each copy must happen before the next load overwrites them.
' write_zdat writes an SQL script for a region and zips it into a .zdat file next to a .gemf file.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Math
Imports Ionic.Zip
Imports Ionic.Zlib
Imports FreeImageAPI
Imports System.Data.SQLite

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Mapmerge()

        If dont_load() Then
            Return
        End If

        If prefvmread Then
            MsgBox("'Use VS for TIF' will be turned off")
            prefvmread = False
        End If

        load_a()
        ' load_a clears ipath before loading, so an empty ipath here means no base calibration was
        ' opened.
        If ipath = "" Then
            Return
        End If

        d3a = d3
        ' grcount is raised only after the base map loads, and every later exit path lowers it
        ' again.
        grcount = grcount + 1

        Dim s As String = get_b_files()
        If s = "" Then
            grcount = grcount - 1
            Return
        End If
        load_b(s)

        state = 0
        Do
            remerge = False
            form8.ShowDialog()
            If Not remerge Then
                Exit Do
            End If
            ' Before another merge file is loaded, the image handle and its path are cleared and
            ' ma is reset from p2p.
            fidib.SetNull()
            fipath = ""
            ma = p2p

            s = get_b_files()
            If s = "" Then
                grcount = grcount - 1
                Return
            End If
            load_b(s)

            ldisptt(higha & " haw " & widea)
            ldisptt(highb & " hbw " & wideb)
        Loop

        grcount = grcount - 1

        If Not mspath = "" Then
            ' The name and the lower-case extension without its dot come from mspath, so
            ' "C:\maps\out.TIF" gives fname "out" and fext "tif".
            inext = "xxx"
            fname = Path.GetFileNameWithoutExtension(mspath)
            fext = LCase(Mid(Path.GetExtension(mspath), 2))
            mapchanged = False
            pixdib.SetNull()
            write_cals()
        End If

        ' load_a made diba and fidib the same bitmap, so diba is nulled once fidib is unloaded.
        If Not fidib.IsNull Then
            freeimage_unload(fidib)
            diba.SetNull()
        End If

    End Sub

    Private Sub load_a()

        ipath = ""
        Dim s As String = getmapcal(
            "Open calibration file for base map")


        If s = "" Then
            Return
        End If
        loadcal(s)

        calccal(True)
        Dim bb As FIBITMAP
        diba = fidib
        ' A non-zero colour count marks a palette image. It is converted to 24 bits, and if that
        ' fails the program ends. Afterwards diba and fidib both hold the converted bitmap.
        If Not FreeImage.GetColorsUsed(diba) = 0 Then
            bb = FreeImage.ConvertTo24Bits(diba)
            If bb.IsNull Then
                lmsgbox("Unable to convert base map to 24 bits")
                End
            End If
            freeimage_unload(diba)
            ldisptt("Unpack base map")
            diba = bb
            fidib = diba
        End If
        ' These copy the shared calibration results into the base-map fields before load_b
        ' overwrites them.
        mall = p2ll
        ma = p2p
        higha = ihigh
        widea = iwide
        inproja = inproj

        fipath = ""
        mpath1 = ipath

    End Sub

    Private Function get_b_files() As String
        ' Multiselect is switched on only for this dialog and then switched off again.
        dlgFileOpen.Multiselect = True
        Dim s = getmapcal(
            "Open calibration file for merge map")
        dlgFileOpen.Multiselect = False
        Return s
    End Function

    Private Sub load_b(bfile As String)

        ipath = ""
        loadcal(bfile)
        calccal(True)
        dibb = fidib
        mb = p2p
        highb = ihigh
        wideb = iwide
        inprojb = inproj

        fipath = ""
        mpath2 = ipath

    End Sub

    ''' <summary>
    ''' Builds the lat/lon bounding box from the four image corners of the current calibration. The
    ''' first corner seeds all four bounds, and each of the other corners widens them. This keeps
    ''' the box correct for rotated maps.
    ''' </summary>
    Private Sub set_minmax(
ByRef minlat As Double,
ByRef maxlat As Double,
ByRef minlon As Double,
ByRef maxlon As Double
)

        Dim alat, alon As Double
        xy2ll(0, 0, maxlat, minlon, p2p)
        minlat = maxlat
        maxlon = minlon

        Dim wm1 As Integer = iwide - 1
        Dim hm1 As Integer = ihigh - 1

        xy2ll(wm1, hm1, alat, alon, p2p)
        minlat = min(alat, minlat)
        maxlat = max(alat, maxlat)
        minlon = min(alon, minlon)
        maxlon = max(alon, maxlon)

        xy2ll(0, hm1, alat, alon, p2p)
        minlat = min(alat, minlat)
        maxlat = max(alat, maxlat)
        minlon = min(alon, minlon)
        maxlon = max(alon, maxlon)

        xy2ll(wm1, 0, alat, alon, p2p)
        minlat = min(alat, minlat)
        maxlat = max(alat, maxlat)
        minlon = min(alon, minlon)
        maxlon = max(alon, maxlon)

    End Sub

Private Sub MergeMapsToolStripMenuItem_Click(
    sender As Object,
    e As EventArgs) Handles MergeMapsToolStripMenuItem.Click
    Mapmerge()

End Sub

    Friend Sub write_zdat(mpath As String)
        Dim s As String
        ' Single quotes are doubled for the SQL literal, so a name like O'Neil becomes O''Neil.
        Dim fn As String = Replace(Path.GetFileNameWithoutExtension(mpath), "'", "''")
        s = "--MXMARINER-DBVERSION:3^DELETE from regions WHERE name='{0}';^INSERT into [regions] ([name], [description], [image], [size], [installeddate] ) VALUES ('{0}', '{1}', '{0}', '1887492', '1410947572');^DELETE from charts where region='{0}';^"
        ' The names are filled in a single pass, so no inserted name is matched again. Name and
        ' image are upper case, the description lower case.
        s = String.Format(s, UCase(fn), LCase(fn))
        ' The placeholders take the .gemf size in bytes and the seconds from 1970 to the local
        ' time now.
        s = Replace(s, "1887492", CStr(FileLen(mpath)))
        s = Replace(s, "1410947572", CStr(DateDiff("s", "1970/01/01 00:00:00", Now)))
        ' Each ^ becomes a line feed, which puts every statement on its own line.
        s = Replace(s, "^", vbLf)
        ldisptt(s)
        File.WriteAllText(Replace(mpath, ".gemf", ".sql"), s)
        ' The old .zdat is deleted so the archive is built fresh. The SQL file is added at the
        ' archive root and then deleted.
        If File.Exists(Replace(mpath, ".gemf", ".zdat")) Then
            Kill(Replace(mpath, ".gemf", ".zdat"))
        End If
        Dim zip As New ZipFile(Replace(mpath, ".gemf", ".zdat")) With {.CompressionLevel = CompressionLevel.Level8}
        zip.AddFile(Replace(mpath, ".gemf", ".sql"), "")
        zip.Save()
        zip.Dispose()
        If File.Exists(Replace(mpath, ".gemf", ".sql")) Then
            Kill(Replace(mpath, ".gemf", ".sql"))
        End If
    End Sub



End Class
