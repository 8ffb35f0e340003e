' Writes the loaded, calibrated image out in several formats: TAR tile sets in four sizes,
' OziExplorer .map files with British National Grid references, .gmi calibration files and .p2g
' transform files. putTARtiles gets a target name through putfile. For each level it then writes a
' .map through putmapOS or putmap, cuts PNG tiles and packs both with an external 7-Zip. For each
' level it halves the form-wide image size, the pix and piy reference points and the p2p
' transform, so the .map writer sees that level's geometry, and restores them at the end. All
' writers build their paths from the shared fstem and fname.
Option Compare Text

Imports System.IO
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

#Region "Write files"

    ''' <summary>
    ''' Builds four tile levels, each half the pixel size of the one before, starting at the level
    ''' whose tmapm falls in a window around d3. Each level becomes a tiles folder holding a .map
    ''' and a set subfolder of PNG tiles, packed into fname_tars\t_&lt;level&gt;.tar, after which
    ''' the tiles folder is deleted.
    ''' </summary>
    Private Sub putTARtiles()
        Dim xmapscale As Integer
        Dim llcl(40), lccl(40) As Object
        Dim iwidel, ihighl As Integer
        Dim fstr As String
        Dim tfistr As String
        Dim tipath As String
        Dim tpyr As Integer
        Dim pscrootdir As String
        Dim savband As String
        Dim ofname As String
        Dim ntilesx, ntilesy As Integer
        Dim xtile, ytile As Integer
        Dim ix As Integer
        Dim tardib As FIBITMAP
        Dim pixdibl As FIBITMAP
        Dim cubename As String

        If fidib.IsNull Then
            MsgBox("No map loaded")
            Exit Sub
        End If

        ' A name is only asked for when either part is missing; the chosen path supplies both the
        ' folder and the bare name.
        If fstem = "" Or fname = "" Then
            ofname = putfile("Save TAR set", "*.tar", "tar files (*.tar)|*.tar")
            If ofname = "" Then Exit Sub
            fname = Path.GetFileNameWithoutExtension(ofname)
            fstem = Path.GetDirectoryName(ofname)
        End If

        Dim tmapm As Double
        ' tmapm halves with each step of tpyr. The window 0.7071 to 1.4285 spans a factor of about
        ' 2.02, so at most two levels can fall inside it, and the later, finer one wins. If none
        ' does, xmapscale stays 0.
        For tpyr = 0 To 21
            tmapm = 12756274.0 * kpi * Math.Cos(lat(1) * kdeg2rad) / (256 * Math.Pow(2, tpyr))
            If tmapm / d3 < 1.4285 And tmapm / d3 > 0.7071 Then xmapscale = tpyr
        Next
        ' The reference points are copied out because they are halved per level below and must be
        ' put back after the loop.
        For ix = 1 To 40
            llcl(ix) = pix(ix)
            lccl(ix) = piy(ix)
        Next
        disptt(xmapscale)
        pscrootdir = fstem & "\" & fname & "_tars"
        If Directory.Exists(pscrootdir) = False Then
            Directory.CreateDirectory(pscrootdir)
        End If
        iwidel = iwide
        ihighl = ihigh
        Dim p2pl As world = p2p
        Dim bestpass As Boolean
        Dim formsMsg As Integer
        ' The OS format question is only asked when ingb accepts the first reference point;
        ' otherwise putmap is used for every level.
        bestpass = ingb(lat(1), lon(1))
        If bestpass = True Then
            formsMsg = MsgBox("Write OS format .map file?", vbYesNo)
        Else
            formsMsg = Microsoft.VisualBasic.MsgBoxResult.No
        End If
        ProgressBar1.Minimum = 0
        ProgressBar1.Visible = True
        ProgressBar1.Value = 0

        ' Four passes, from xmapscale down to xmapscale - 3. iwide and ihigh start at full size
        ' and halve at the end of each pass.
        For tpyr = xmapscale To xmapscale - 3 Step -1
            ' Ceiling division: with iwide 1000 and preftw 256, (1000 + 255) / 256 = 4.90, so Int
            ' gives 4 tiles, the last one 232 pixels wide.
            ntilesx = Int((iwide + preftw - 1) / preftw)
            ntilesy = Int((ihigh + prefth - 1) / prefth)
            disptt("Tiles " & ntilesx & " by " & ntilesy)
            fstr = fstem & "\" & fname & "_tiles"
            tipath = pscrootdir & "\t_" & tpyr & ".tar"
            If Directory.Exists(fstr) = False Then
                Directory.CreateDirectory(fstr)
            End If
            ' The .map goes inside the tiles folder so 7-Zip packs it next to the set folder.
            ' putmapOS reads the current, halved iwide, ihigh, pix, piy and p2p.
            If formsMsg = Microsoft.VisualBasic.MsgBoxResult.Yes Then
                putmapOS(fstr)
            Else
                putmap(fstr)
            End If
            savband = fstem & "\" & fname & "_tiles\set"
            If Directory.Exists(savband) = False Then
                Directory.CreateDirectory(savband)
            End If
            tfistr = fstr & "\" & fname & ".set"
            disptt("Writing tiles to " & savband)
            ProgressBar1.Maximum = ntilesx
            ' The top level reuses fidib. Lower levels get a bicubic resample to the halved size,
            ' always from the full image and never from the previous level.
            If tpyr <> xmapscale Then
                tardib = FreeImage.Rescale(fidib, iwide, ihigh, FREE_IMAGE_FILTER.FILTER_BICUBIC)
            Else
                tardib = fidib
            End If
            ' A failed rescale ends the whole program rather than returning.
            If tardib.IsNull Then
                lmsgbox("Unable to rescale for TAR")
                End
            End If
            pixdib.SetNull()
            For xtile = 0 To ntilesx - 1
                ProgressBar1.Value = xtile
                Application.DoEvents()
                For ytile = 0 To ntilesy - 1
                    Dim pixx As Integer = xtile * preftw
                    Dim pixy As Integer = ytile * prefth
                    ' Edge tiles are clipped by min, so they can be smaller than preftw by prefth.
                    pixdibl = Image_copy(tardib, pixx, pixy, min(pixx + preftw, iwide), min(pixy + prefth, ihigh))
                    If pixdibl.IsNull Then
                        lmsgbox("Unable to tile Trekbuddy map")
                        Exit Sub
                    End If
                    ' Sharpening is applied only to resampled levels and only to images with no
                    ' palette, for which GetColorsUsed returns 0.
                    If prefsharp And tpyr <> xmapscale And FreeImage.GetColorsUsed(pixdibl) = 0 Then
                        unsharp(pixdibl, 0.6, False)
                    End If
                    If pixdibl.IsNull Then
                        lmsgbox("Unable to sharpen Trekbuddy map")
                        Exit Sub
                    End If
                    ' The reduction to 8 bits takes two steps. A 32-bit tile is first converted to
                    ' 24 bits, then NeuQuant quantization builds the palette. Each intermediate
                    ' bitmap is unloaded once its replacement exists.
                    If pref8bit And FreeImage.GetColorsUsed(pixdibl) = 0 Then
                        If FreeImage.GetBPP(pixdibl) = 32 Then
                            Dim pixdib24 As FIBITMAP = FreeImageAPI.FreeImage.ConvertTo24Bits(pixdibl)
                            freeimage_unload(pixdibl)
                            pixdibl = pixdib24
                            If pixdibl.IsNull Then
                                lmsgbox("Unable to convert24bits Trekbuddy map")
                                Exit Sub
                            End If
                        End If
                        Dim pixdib8 As FIBITMAP = FreeImageAPI.FreeImage.ColorQuantize(pixdibl, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)
                        freeimage_unload(pixdibl)
                        pixdibl = pixdib8
                        If pixdibl.IsNull Then
                            lmsgbox("Unable to quantize Trekbuddy map")
                            Exit Sub
                        End If
                    End If
                    ' Tiles are named by their pixel offset, so xtile 2 and ytile 1 with 256 by
                    ' 256 tiles give fname_512_256.png.
                    cubename = savband & "\" & fname & "_" & pixx & "_" & pixy & ".png"
                    If FreeImage.Save(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, pixdibl, cubename, FREE_IMAGE_SAVE_FLAGS.DEFAULT) = False Then
                        lmsgbox("unable to save " & cubename)
                        freeimage_unload(pixdibl)
                        Exit Sub
                    Else
                        freeimage_unload(pixdibl)
                    End If
                Next ytile
            Next xtile
            ' An older archive is removed first, so 7-Zip writes a fresh TAR instead of adding to
            ' the old one.
            If File.Exists(tipath) Then
                Kill(tipath)
            End If

            Dim cmdstr As String
            ' The archive type is tar at compression level 0. The inputs are the level's .map file
            ' and the whole set folder.
            cmdstr = """" & pref7z & """ a -ttar -mx0 """ & tipath & " "" """ & fstr & "\" & fname & ".map"" """ & savband & "\"""
            disptt(cmdstr)
            Try
                ' Shell waits for 7-Zip to finish before the archive is checked; a timeout of -1
                ' waits without limit.
                Shell(cmdstr, AppWinStyle.MinimizedFocus, True, -1)
            Catch
                lmsgbox("Call to 7-Zip failed")
                Exit Sub
            End Try

            ' The tiles folder is removed only when the archive exists, so a failed 7-Zip run
            ' leaves the tiles in place. Removing it also empties the set folder before the next
            ' level.
            If File.Exists(tipath) Then
                disptt("Deleting" & fstr)
                Directory.Delete(fstr, True)
            End If
            ' Only a resampled bitmap belongs to this method; fidib stays loaded.
            If tpyr <> xmapscale Then
                freeimage_unload(tardib)
            End If
            ' Integer division rounds down, so 1001 becomes 500.
            iwide = iwide \ 2
            ihigh = ihigh \ 2
            ' The calibration follows the halved pixels, so each level's .map has its own corners.
            p2p.tf1 = p2p.tf1 * 2 : p2p.tf2 = p2p.tf2 * 2 : p2p.tf3 = p2p.tf3 * 2 : p2p.tf4 = p2p.tf4 * 2
            p2p.tfxy = p2p.tfxy * 4 : p2p.tfyx = p2p.tfyx * 4
            For ix = 1 To 40
                pix(ix) = pix(ix) / 2
                piy(ix) = piy(ix) / 2
            Next
        Next
        ProgressBar1.Visible = False

        ' Restoring the saved size, points and transform leaves the form as it was before tiling.
        For ix = 1 To 40
            pix(ix) = llcl(ix)
            piy(ix) = lccl(ix)
        Next
        ihigh = ihighl
        iwide = iwidel
        p2p = p2pl
        cpath = fstem & "\" & fname & "_tars\  folder"
        disptt("Tiles and .map file written")
        state = 2
    End Sub
    ''' <summary>
    ''' Shows the save dialog until the chosen file's extension appears in the filter string or the
    ''' filter contains *.*. Option Compare Text makes the InStr tests case-insensitive, so
    ''' "Map.TAR" passes a "*.tar" filter. Returns the full path, or an empty string on cancel or on
    ''' any runtime error.
    ''' </summary>
    Friend Function putfile(ByVal pf_title As String, ByVal pf_name As String, ByVal pf_filter As String) As String
        On Error GoTo skip
Retrypf:
        DlgFileSave.Title = pf_title
        DlgFileSave.FileName = pf_name
        DlgFileSave.DefaultExt = ""
        DlgFileSave.Filter = pf_filter
        If fstem <> "" Then
            DlgFileSave.InitialDirectory = fstem
        End If
        Dim result As System.Windows.Forms.DialogResult = DlgFileSave.ShowDialog()
        If result = Windows.Forms.DialogResult.Cancel Then Return ""
        Dim ptmp As String = DlgFileSave.FileName
        Dim findex As Boolean = False
        If InStr(pf_filter, Path.GetExtension(ptmp)) <> 0 Then findex = True
        If InStr(pf_filter, "*.*") <> 0 Then findex = True
        If findex = True Then
            Return ptmp
        Else
            lmsgbox("Invalid file type")
            ' After the warning, the dialog is shown again with the same settings.
            GoTo Retrypf
        End If
skip:
        Return ""
    End Function
    ''' <summary>
    ''' Writes a version 2.2 .map in the British National Grid projection. It holds up to 30
    ''' reference points, four moving-map corners, the d3 value and the current image size.
    ''' </summary>
    Private Sub putmapOS(ByVal mmpath As String)
        Dim llmapOS As String
        Dim xstr As String
        Dim dataset As String
        Dim oshg As String
        Dim northd, easte As Double
        Dim osy, osx As Double
        Dim ivar As Long
        Dim ix As Integer

        ' A path that is not an existing folder is used as the file name. Otherwise the .map goes
        ' inside that folder.
        If Not Directory.Exists(mmpath) Then
            llmapOS = mmpath
        Else
            llmapOS = mmpath & "\" & fname & ".map"
        End If
        Dim fnum As Integer = FreeFile()
        FileOpen(fnum, llmapOS, OpenMode.Output)

        PrintLine(fnum, "OziExplorer Map Data File Version 2.2")
        PrintLine(fnum, fname & "." & fext)
        PrintLine(fnum, fstem & "\" & fname & "." & fext)
        PrintLine(fnum, "1 ,Map Code,")
        PrintLine(fnum, "Ord Srvy Grt Britn,WGS 84,   0.0000,   0.0000,WGS 84")
        PrintLine(fnum, "Reserved 1")
        PrintLine(fnum, "Reserved 2")
        PrintLine(fnum, "Magnetic Variation, , , E")
        PrintLine(fnum, "Map Projection,(BNG) British National Grid,PolyCal,No,AutoCalOnly,No,BSBUseWPX,No")
        ' Reference Points
        For ivar = 1 To min(jpts, 30)
            ' When p2p.grid is -1, the grid position comes from the pixel through xy2ll and
            ' m2grid; otherwise ll2os converts the stored latitude and longitude.
            If p2p.grid = -1 Then
                xy2ll(pix(CInt(ivar)), piy(CInt(ivar)), d3, d4, p2p)
                m2grid(CInt(p2pe), CInt(p2pn), oshg)
                ' Mod 100000 keeps only the part inside the lettered square: an easting of 456789
                ' gives 56789.
                easte = p2pe Mod 100000
                northd = p2pn Mod 100000
            Else
                ll2os(lat(CInt(ivar)), lon(CInt(ivar)), oshg, northd, easte)
            End If
            dataset = "Pointii,xy,  aaa,  bbb,in, deg,   , ,N,  ,  ,W, grid, ss,  eeeee,    nnnnn,N"
            xstr = Format(ivar, "00")
            dataset = Replace(dataset, "ii", xstr)
            xstr = CStr(pix(CInt(ivar)))
            dataset = Replace(dataset, "aaa", xstr)
            xstr = CStr(piy(CInt(ivar)))
            dataset = Replace(dataset, "bbb", xstr)
            dataset = Replace(dataset, "ss", oshg)
            dataset = Replace(dataset, "eeeee", Format(easte, "00000"))
            dataset = Replace(dataset, "nnnnn", Format(northd, "00000"))
            PrintLine(fnum, dataset)
        Next ivar
        ' Pads the point section to 30 lines with blank entries; when jpts is 30 or more, this
        ' loop does not run.
        For ix = jpts + 1 To 30
            dataset = "Pointii,xy,  ,  ,in, deg,   , ,N, ,  ,W, grid,   ,           ,           ,N"
            xstr = Format(ix, "00")
            dataset = Replace(dataset, "ii", xstr)
            PrintLine(fnum, dataset)
        Next ix
        PrintLine(fnum, "Projection Setup,,,,,,,,,,")
        '         MAP FEATURE AND TRACK FILE DEFINITIONS
        PrintLine(fnum, "Map Feature = MF ; Map Comment = MC     These follow if they exist")
        PrintLine(fnum, "Track File = TF      These follow if they exist")
        PrintLine(fnum, "Moving Map Parameters = MM?    These follow if they exist")
        PrintLine(fnum, "MM0 , Yes")
        PrintLine(fnum, "MMPNUM,4")
        ' Entries 101 to 104 of pix, piy, lat and lon are read only after make3134 runs, so the
        ' call must stay before the corner loops.
        make3134()
        ' Four corner defn
        For ix = 1 To 4
            dataset = "MMPXY,ii,xx,yy"
            dataset = Replace(dataset, "ii", Format(ix, "0"))
            dataset = Replace(dataset, "xx", Format(pix(100 + CInt(ix)), "000000"))
            dataset = Replace(dataset, "yy", Format(piy(100 + CInt(ix)), "000000"))
            PrintLine(fnum, dataset)
        Next
        For ix = 1 To 4
            dataset = "MMPLL,ii,xx,yy"
            osx = lon(100 + CInt(ix))
            osy = lat(100 + CInt(ix))
            wgs2x(osd, osy, osx, 0)
            dataset = Replace(dataset, "ii", Format(ix, "0"))
            dataset = Replace(dataset, "xx", lformat(osx, "###0.000000"))
            dataset = Replace(dataset, "yy", lformat(osy, "###0.000000"))
            PrintLine(fnum, dataset)
        Next
        dataset = "MM1B,mmmm"
        dataset = Replace(dataset, "mmmm", lformat(d3, "000.000000"))
        PrintLine(fnum, dataset)
        PrintLine(fnum, "MOP,Map Open Position,0,0")
        dataset = "IWH,Map Image Width/Height,wwww,hhhh"
        ' Uses the current iwide and ihigh, so inside putTARtiles each level's .map states that
        ' level's halved size.
        dataset = Replace(dataset, "wwww", Format(iwide, "00000"))
        dataset = Replace(dataset, "hhhh", Format(ihigh, "00000"))
        PrintLine(fnum, dataset)
        FileClose(fnum)
        disptt("OS datum .MAP written")
    End Sub
    ''' <summary>
    ''' Writes a .gmi file with these parts in order: the image name with a .jpg extension, its
    ''' size, one x;y;lon;lat line per reference point, the lat and lon of entries 101 and 103, and
    ''' a scale line from p2ll.
    ''' </summary>
    Private Sub putgmi()
        Dim gmipath As String
        gmipath = fstem & "\" & fname & ".gmi"
        ' The prompt is shown only when prefwarnor is set; otherwise an existing file is replaced
        ' without asking.
        If (File.Exists(gmipath) = True) And prefwarnor Then

            If MsgBox("OK to overwrite " & gmipath, MsgBoxStyle.OkCancel) = Microsoft.VisualBasic.MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim fnum As Integer = FreeFile()
        FileOpen(fnum, gmipath, OpenMode.Output)
        Dim dataset As String
        PrintLine(fnum, "Map Calibration data file v3.0")
        PrintLine(fnum, fname & ".jpg")
        PrintLine(fnum, Format(iwide, "#####0"))
        PrintLine(fnum, Format(ihigh, "#####0"))
        For n As Integer = 1 To jpts
            dataset = "xxxx;yyyy;nnnn;tttt"
            Dim xstr As String = CStr(pix(n))
            dataset = Replace(dataset, "xxxx", xstr)
            xstr = CStr(piy(n))
            dataset = Replace(dataset, "yyyy", xstr)
            dataset = Replace(dataset, "nnnn", lformat(lon(n), "###0.00000000"))
            dataset = Replace(dataset, "tttt", lformat(lat(n), "###0.00000000"))
            PrintLine(fnum, dataset)
        Next
        PrintLine(fnum, "Border and Scale")
        dataset = "pppp;qqqq;rrrr;ssss"
        dataset = Replace(dataset, "pppp", lformat(lat(101), "###0.00000000"))
        dataset = Replace(dataset, "qqqq", lformat(lon(101), "###0.00000000"))
        dataset = Replace(dataset, "rrrr", lformat(lat(103), "###0.00000000"))
        dataset = Replace(dataset, "ssss", lformat(lon(103), "###0.00000000"))
        PrintLine(fnum, dataset)
        dataset = "xxxx;yyyy"
        ' The scale pair is the reciprocal of p2ll.tf1 and the negated reciprocal of p2ll.tf4.
        dataset = Replace(dataset, "xxxx", lformat(1 / p2ll.tf1, "#####0.0000000"))
        dataset = Replace(dataset, "yyyy", lformat(-1 / p2ll.tf4, "#####0.0000000"))
        PrintLine(fnum, dataset)
        FileClose(fnum)
    End Sub
    ''' <summary>
    ''' Writes p2p one value per line in this order: four tf terms, x0, y0, the grid code and the
    ''' datum name. Grid-specific data follows, then 40 coefficients for grids -6 and -7.
    ''' </summary>
    Private Sub putp2g()
        Dim p2gpath As String
        Dim i, j As Short
        p2gpath = fstem & "\" & fname & ".p2g"
        If (File.Exists(p2gpath) = True) And prefwarnor Then
            If MsgBox("OK to overwrite " & p2gpath, MsgBoxStyle.OkCancel) = Microsoft.VisualBasic.MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim fnum As Integer = FreeFile()
        FileOpen(fnum, p2gpath, OpenMode.Output)
        PrintLine(fnum, lstr(p2p.tf1))
        PrintLine(fnum, lstr(p2p.tf2))
        PrintLine(fnum, lstr(p2p.tf3))
        PrintLine(fnum, lstr(p2p.tf4))
        PrintLine(fnum, lstr(p2p.x0))
        ' When either cross term is nonzero, y0 shares its line with them: a "000" prefix, then
        ' y0, tfxy and tfyx separated by "^".
        If p2p.tfxy <> 0 Or p2p.tfyx <> 0 Then
            PrintLine(fnum, "000" & lstr(p2p.y0) & "^" & lstr(p2p.tfxy) & "^" & lstr(p2p.tfyx))
        Else
            PrintLine(fnum, lstr(p2p.y0))
        End If
        ' A user-made grid is written as code -4, and its parameters go on the line after the
        ' datum.
        If p2p.grid > 0 Then
            If grids(p2p.grid).grmade = True Then
                PrintLine(fnum, -4)
            Else
                PrintLine(fnum, p2p.grid)
            End If
        Else
            PrintLine(fnum, p2p.grid)
        End If
        PrintLine(fnum, datums(p2p.datum).name)
        ' Grid -2 writes its zone and a made grid writes eight comma-separated parameters. A named
        ' grid writes its name, and any other code writes the placeholder xx.
        If p2p.grid = -2 Then
            PrintLine(fnum, p2p.zone)
        Else
            If p2p.grid > 0 Then
                If grids(p2p.grid).grmade Then
                    PrintLine(fnum, lstr(grids(p2p.grid).grt) & "," & _
            lstr(grids(p2p.grid).grtolat) & "," & _
            lstr(grids(p2p.grid).grtolon) & "," & _
            lstr(grids(p2p.grid).grsf) & "," & _
            lstr(grids(p2p.grid).grfe) & "," & _
            lstr(grids(p2p.grid).grfn) & "," & _
            lstr(grids(p2p.grid).grlat1) & "," & _
            lstr(grids(p2p.grid).grlat2))
                Else
                    PrintLine(fnum, grids(p2p.grid).grname)
                End If
            Else
                PrintLine(fnum, "xx")
            End If
        End If
        ' Coefficients are written row by row, i from 1 to 4 and j from 1 to 10.
        If p2p.grid = -6 Or p2p.grid = -7 Then
            For i = 1 To 4
                For j = 1 To 10
                    PrintLine(fnum, p2p.coeffs(i, j))
                Next
            Next
        End If
        FileClose(fnum)
    End Sub
#End Region

End Class
