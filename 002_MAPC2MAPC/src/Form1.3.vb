' Option Compare Text makes every string comparison below case-insensitive, including the
' directive tests and the "True" flag check. do_batch runs command-line processing. The input file
' comes first, and each following token is a directive that do_batch dispatches in turn, looping
' back through startb until the arguments run out. Calibration is loaded once before the first
' directive. Shared fields such as bindx, batchmode, fidib and the zoom range carry state between
' passes. load_lang and load_menus read the language text and wizard menu definitions from files
' in the application folder.
Option Compare Text

Imports FreeImageAPI
Imports System.Environment
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Drawing.Imaging

Partial Class Form1
    Inherits System.Windows.Forms.Form

    'The WIZARD mode menu button and hint text

Private Sub do_batch(ByVal comstr As String())

    Dim comandf, calib1, str, readstr, orgf As String

    Dim comd(5) As String

    Dim darkpar As Single
    Dim zmin, zmax As Integer


    ' bindx is the index into comstr of the next directive or argument; each branch advances it
    ' past whatever it consumes.
    bindx = 1
    comandf = comstr(0)
    If comandf = "-end" Then
        MsgBox("Batch process completed", , "MAPC2MAPC")
        End
    End If

    ' Paths without a drive colon, a leading \\ or a root are taken as relative to the current directory.
    If InStr(comandf, ":", CompareMethod.Text) = 0 And Microsoft.VisualBasic.Left(comandf, 2) <> "\\" And Not Path.IsPathRooted(comandf) Then
        comandf = CurrentDirectory + "\" + comandf
    End If

startb:
    ' With only the input file given, the directive defaults to "*", which writes the standard
    ' calibration output.
    If bindx = 1 And comstr.Count = 1 Then
        batchmode = "*"
    Else
        batchmode = Trim(LCase(comstr(bindx)))
    End If

    ldisptt("Batch mode = " + batchmode)

    'command line flavor, default to experienced user style dialogue 

    expert = True

    For Each elem In comstr
        ldisptt(elem)
    Next


    ' -qc and -tq take a directory, not a file, and delete it afterwards, so the existence check
    ' skips them.
    If File.Exists(comandf) = False And batchmode <> "-qc" And batchmode <> "-tq" Then
        Console.WriteLine(comandf + " does not exist")
        End
    End If

    bindx = bindx + 1

    'mobile atlas directives

    If batchmode = "-os" Then regok = True

    If batchmode = "-jnx" Then regok = True

    If batchmode = "-rmp" Then regok = True

    If batchmode = "-tos" Then regok = True


    ' Builds one atlas zoom level per pass, from 10 to 15, after deleting any existing output
    ' file.
    If batchmode = "-nt" Then

        ntgpx = comandf
        ntname = comstr(2)
        Form29.load_track_table(False)

        mapath = "E:\nationaltrails\" + ntname + ".mbtiles"
        If File.Exists(mapath) Then Kill(mapath)

        preftzl = 10

        Do

            prefturl = "V:\ostiles\{z}\{x}\{y}.png"
            load_tiles(0)
            ' The colour map is applied only from zoom 12 upward.
            If preftzl >= 12 Then colourmap()
            btrack = "nt"
            load_track()

            mazmin = preftzl
            mazmax = preftzl
            ' batchmode is set to -mi only for the atlas write and restored afterwards, so the
            ' loop keeps its own mode.
            batchmode = "-mi"
            write_mobile_atlas()
            batchmode = "-nt"

            If preftzl = 15 Then putGopt()

            mapchanged = False

            preftzl = preftzl + 1

        Loop Until preftzl > 15

        End

    End If


    If batchmode = "-sd" Then

        seadir(comandf)

        End

    End If

    If batchmode = "-mr" Then prefcropkap = True


    ' bindx equals 2 only on the first pass, so calibration is loaded once even when several
    ' directives are chained.
    If bindx = 2 Then

        If LCase(Path.GetExtension(comandf)) = ".ecw" Then gft = 2

        If LCase(Path.GetExtension(comandf)) <> ".jnx" And LCase(Path.GetExtension(comandf)) <> ".xml" _
            And batchmode <> "-qc" And batchmode <> "-tq" And batchmode <> "-tos" Then
            loadcal(comandf)
            ' The program ends if calibration yields no points.
            If jpts = 0 Then End
            calccal(True)
        End If
    End If

    If batchmode = "-wll" Then

        ma = p2p
        mb.grid = 0    ' WGS 84 lat/long
        finddatum("WGS 84", mb.datum)
        warp_map()
        prefwarnor = False
        write_cals()

    ElseIf batchmode = "-wm" Then

        ma = p2p
        mb.grid = -3    ' OSGB36 etrs89
        finddatum("WGS 84", mb.datum)
        warp_map()
        prefwarnor = False
        write_cals()

    ElseIf batchmode = "-dk" Then


        ' A nonzero colour count means a palettised bitmap, which is converted to 24 bits and the
        ' old bitmap unloaded before darkening.
        If FreeImage.GetColorsUsed(fidib) <> 0 Then
            Dim nbl As FIBITMAP
            nbl = FreeImage.ConvertTo24Bits(fidib)
            freeimage_unload(fidib)
            fidib = nbl
        End If
        darken(fidib, Val(comstr(bindx)))
        bindx = bindx + 1


    ElseIf batchmode = "-sh" Then

        If FreeImage.GetColorsUsed(fidib) <> 0 Then
            Dim nbl As FIBITMAP
            nbl = FreeImage.ConvertTo24Bits(fidib)
            freeimage_unload(fidib)
            fidib = nbl
        End If
        ' Consumes two arguments: an amount and a flag that counts as true only when it reads
        ' "True" in any case.
        Call unsharp(fidib, Val(comstr(bindx)), comstr(bindx + 1) = "True")
        bindx = bindx + 2

    ElseIf batchmode = "-lt" Then


        btrack = "lt"
        load_track()

        ' Skips the six arguments that follow this directive.
        bindx = bindx + 6

    ElseIf batchmode = "-cr" Then

        ' Consumes four crop coordinates, x1 y1 x2 y2.
        crx1 = Val(comstr(bindx))
        cry1 = Val(comstr(bindx + 1))
        crx2 = Val(comstr(bindx + 2))
        cry2 = Val(comstr(bindx + 3))

        cropstate = 1

        do_crop()

        bindx = bindx + 4

    ElseIf batchmode = "-os" Then

        prefwgs84 = False
        If Len(fname) = 6 Then darken(fidib, 1.5)
        If Len(fname) <> 2 Then
            btrack = "contour"
            load_track()
            btrack = "osm"
            load_track()
            btrack = "row"
            load_track()
            btrack = "rail"
            load_track()

            ' For a six-character fname, the 4th and 3rd characters give zmin and zmax, rounded
            ' down to even. For example, "7" and "5" become zmax 6 and zmin 4, which selects the
            ' ornament file ending "64.plo".
            If Len(fname) = 6 Then
                zmin = Val(Mid(fname, 4, 1))
                zmin = zmin - zmin Mod 2

                zmax = Val(Mid(fname, 3, 1))
                zmax = zmax - zmax Mod 2

                comandf = "e:\osm2016\" & Microsoft.VisualBasic.Left(fname, 2) & zmax & zmin & ".plo"
                load_ornaments(comandf)
            End If

            prefwarnor = False
            write_cals()

        End If

        write_mobile_atlas()

    ElseIf batchmode = "-b7" Then

        putbitmega()

    Else
        If batchmode = "-bx" Then

            putbitmega2012()

        ElseIf batchmode = "-az" Then

            putandrozic()

        ElseIf batchmode = "-pw" Then

            putprc()

        ElseIf batchmode = "-ec" Then

            putecw()

        ElseIf batchmode = "-qc" Then

            Call buildmxgemf(comandf, comstr(bindx))
            Directory.Delete(comstr(0), True)

        ElseIf batchmode = "-tq" Then

            Call mobat2t2p(comandf, comstr(bindx))
            Directory.Delete(comstr(0), True)

        ElseIf batchmode = "-ox" Then

            Call orux2mobat(comandf)

        ElseIf batchmode = "-pn" Then

            prefwarnor = False
            putpn()

        ElseIf batchmode = "-ma" Or batchmode = "-mb" Or batchmode = "-mm" Or batchmode = "-mg" Or batchmode = "-mf" _
            Or batchmode = "-mx" Or batchmode = "-mv" Or batchmode = "-mz" Or batchmode = "-mq" Or batchmode = "-mo" Or batchmode = "-ms" _
             Or batchmode = "-mt" Or batchmode = "-mi" Or batchmode = "-mn" Or batchmode = "-mr" Or batchmode = "-m2" _
              Or batchmode = "-mw" Or batchmode = "-mc" Or batchmode = "-my" Then


            ' Mobile atlas directives need two more arguments, a zoom range and an output path.
            If comstr.Count < bindx + 2 Then
                lmsgbox("Missing parameter for mobile atlas")
                End
            End If

            ' The zoom range must split on "-" into exactly two parts. For example, "10-14" gives
            ' mazmin 10 and mazmax 14.
            If text_parse(comstr(bindx), False, "-", comd) <> 2 Then
                lmsgbox("Invalid parameter for mobile atlas")
                End
            End If

            mazmin = Val(comd(1))
            ldisptt(mazmin)

            mazmax = Val(comd(2))
            ldisptt(mazmax)


            ' A range of 0-0 is accepted as is. Otherwise the minimum must be nonzero and not
            ' above the maximum.
            If mazmin = 0 And mazmax = 0 Then

            Else
                If (mazmin = 0 Or mazmax < mazmin) Then
                    lmsgbox("Invalid parameter for -ma/-mq")
                    End
                End If

            End If

            ' Quote characters are stripped from the output path.
            mapath = Replace(comstr(bindx + 1), Chr(34), "")
            Form38.Label1.Text = "Processing " + comandf
            Form38.Show()
            Form38.Refresh()
            ldisptt(mapath)

            ' A .jnx input is converted by jnx2mobat. Any other input is written from the loaded
            ' map.
            If LCase(Microsoft.VisualBasic.Right(comandf, 3)) <> "jnx" Then ' not jnx

                write_mobile_atlas()

            Else

                jnx2mobat(comandf)

            End If

            Form38.Close()

            bindx = bindx + 2

        ElseIf batchmode = "-jnx" Then

            prefagm = False
            prefjnxask = False
            ma = p2p
            mb.grid = 0    ' WGS 84 lat/long
            finddatum("WGS 84", mb.datum)

            prefwarnor = False

            ' The JNX export is set to a single 1x1 tile layout with no cropping and no prompts.
            jnxw = 1
            jnxh = 1
            jnxcrop = False

            putjnx()

        ElseIf batchmode = "-rmp" Then
            putrmp() ' rimap Garmin

        ElseIf batchmode = "-g" Then   ' geotiff kml file


            ma = p2p
            mb.grid = 0    ' WGS 84 lat/long
            finddatum("WGS 84", mb.datum)    ' needed for kmz output
            ' The map is warped to WGS 84 only when kmzrepro is set.
            If kmzrepro Then warp_map()
            putGtiles()    'export google tiles

        ElseIf Len(batchmode) >= 4 AndAlso Microsoft.VisualBasic.Left(batchmode, 4) = "-kap" Then

            orgf = Replace(comandf, Path.GetExtension(comandf), ".kap", 1, -1, CompareMethod.Text)

            ' The date field defaults to today's date when it is empty.
            If kaps(3) = "" Then kaps(3) = Format(Now(), "MM/dd/yyyy")
            KAPname = UCase(Path.GetFileNameWithoutExtension(orgf))
            KAPid = "11111"
            KAPscale = CInt(d3 * 10000)
            ' A numeric suffix overrides the scale. For example, "-kap50000" gives KAPscale 50000.
            ' Otherwise the scale is d3 times 10000.
            If Len(batchmode) > 4 Then KAPscale = Val(Mid(batchmode, 5))
            putkap(orgf)

        ElseIf batchmode = "-tar" Then
            putTARtiles()  'export google tiles

        ElseIf batchmode = "-gt" Then    ' geotiff to disk
            putgeotiff(3)

        ElseIf batchmode = "-gm" Then   '  geotiff into megaTIFF and delete
            putgeotiff(4)

        ElseIf batchmode = "-tn" Then

            Call write_RMAP(fstem + "\" + fname + ".rmap")

        ElseIf batchmode = "-tp" Then ' pseudo mobile atlas for gdal translate

            ' Zoom range 0-0 and placeholder path "XXX", with form15trans set for the translate
            ' output.
            mazmin = 0
            mazmax = 0
            mapath = "XXX"

            form15trans = True
            Call write_mobile_atlas()

        ElseIf Microsoft.VisualBasic.Left(batchmode, 3) = "-pd" Then

            ' The darkening factor follows "-pd". For example, "-pd1.5" darkens by 1.5 before
            ' calibration files are written.
            darkpar = Val(Mid(batchmode, 4))
            darken(fidib, darkpar)
            prefwarnor = 0
            mapchanged = True
            write_cals()

        ElseIf batchmode = "-7w" Then

            write_navikey()

        ElseIf batchmode = "-tos" Then

            tile2OS.dotile2OS(comandf)

        ElseIf batchmode = "*" Then   '   standard calibration output
            prefwarnor = False
            write_cals()

        Else
            Console.WriteLine("Invalid command line directive " + batchmode)
            lmsgbox("Invalid command line directive " + batchmode)
            End
        End If
    End If

    ' Any remaining arguments are handled as further directives on the same loaded map.
    If bindx < comstr.Count Then GoTo startb    ' loop back for next batch command

    ' When no batch error was recorded, sets a user-level environment variable "mapc2mapc" to
    ' "ok".
    If batcherr = False Then Environment.SetEnvironmentVariable("mapc2mapc", "ok", EnvironmentVariableTarget.User)

End Sub

Private Sub load_lang()

    'open the language file as label text
    Dim lcount As Integer
    Dim handle As Integer
    Dim langf As String
    ' The language file name is built from preflang, e.g. mapc_<preflang>.txt in the application
    ' folder.
    langf = My.Application.Info.DirectoryPath + "\" + "mapc_" + preflang + ".txt"
    If File.Exists(langf) = False Then
        lmsgbox("Missing language file")
        End
    End If

    handle = FreeFile()   'language file
    FileOpen(handle, langf, OpenMode.Input, OpenAccess.Default, OpenShare.LockWrite)

    ' The first line holds a count n, and n+1 following lines are read into lang_text(0..n). For
    ' example, a count of 3 reads four lines.
    lcount = Val(Trim(LineInput(handle)))   'number of lines to read
    ReDim lang_text(lcount)

    For i As Integer = 0 To lcount
        lang_text(i) = LineInput(handle)
    Next
    FileClose(handle)

End Sub

Private Sub load_menus()

    'open the wizard menus file 
    Dim txtf As String
    txtf = My.Application.Info.DirectoryPath + "\" + "wizard.txt"
    If File.Exists(txtf) = False Then
        lmsgbox("Missing menus file")
        End
    End If

    Dim fido, mno As Integer, str As String
    Dim bname(20) As String

    ' nexapps is reset so that reloading the file rebuilds the external application list from the
    ' start.
    nexapps = 0
    fido = FreeFile()   'menu options file
    FileOpen(fido, txtf, OpenMode.Input, OpenAccess.Default, OpenShare.LockWrite)
    Do Until EOF(fido)

        str = LineInput(fido)
        'read menu and hint text 
        If Microsoft.VisualBasic.Left(str, 1) = "[" Then

            ' For lines starting with "[", field 2 gives the menu number, field 3 the button text,
            ' and field 4 the hint, where each "^" becomes a line break.
            text_parse(str, True, "[]:", bname)
            mno = CInt(Val(bname(2)))
            menu_button(mno) = bname(3)
            menu_tip(mno) = Replace(bname(4), "^", vbCrLf, Compare:=vbTextCompare)

        End If


        'get names of third party applications

        If Microsoft.VisualBasic.Left(str, 1) = "=" Then

            ' Lines starting with "=" add an external application name and its mode, stored at
            ' index nexapps.
            text_parse(str, True, "=:", bname)
            If nexapps > UBound(exapps) Then
                lmsgbox("Wizard store full")
            End If
            exapps(nexapps) = bname(2)
            exmode(nexapps) = bname(3)
            nexapps = nexapps + 1

        End If

    Loop
    FileClose(fido)

End Sub

End Class
