' Loads a calibration or map file by path into the form's shared state. It first clears the
' per-load fields and, for small files that are not in a list of binary types, shows each text
' line. It then picks a reader routine by the file's extension and records the matched type in
' inext. Afterwards it reads shared fields such as jpts, indati, ipath, iwide and ihigh to decide
' what comes next: it reports unrecognised types or unmatched datums and stops, or it loads or
' decodes the image and sets corner pixel positions for some formats. Option Compare Text makes
' the = and <> string comparisons in this file ignore case.
Option Compare Text
Imports System.IO
Imports FreeImageAPI
Imports Ionic.Zip
Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
#End Region
    ''' <summary>
    ''' Entry point for one load. The checks run in a fixed order, and gft is set back to 1 partway
    ''' through, so a later call starts in the default mode.
    ''' </summary>
    Private Sub loadcal(ByVal gfile As String)
        Dim j, filenum As Integer
        Dim instr, gext As String
        Dim ex As Boolean
        Dim ret As String
        no_inpals = 0
        kmzfname = ""
        kmzfstem = ""
        zzip = False
        mapchanged = False
        calchanged = False
        outext = "png"
        p2p.Initialize()
        p2ll.Initialize()
        TextBox1.Text = tt
        Me.Refresh()
        croptrans = False
        chart_comments = ""
        disptt(gfile)
        ' GetExtension keeps the leading dot, and Mid from position 2 drops it. For example,
        ' "C:\maps\a.TIF" gives ".TIF", then "tif". A path with no extension gives "".
        gext = LCase(Microsoft.VisualBasic.Mid(System.IO.Path.GetExtension(gfile), 2))
        If gext <> "jp2" And gext <> "sid" And _
                gext <> "kmz" And _
                gext <> "ecw" And _
                gext <> "tif" And _
                gext <> "tiff" And _
                gext <> "wci" And _
                gext <> "pdf" And _
                gext <> "rmap" And gext <> "rtmap" And _
                gext <> "rmp" And _
                gext <> "fx4" And _
                gext <> "qct" And gext <> "zip" And _
                gext <> "tar" And _
                gext <> "gmap" And gext <> "sqlitedb" And gext <> "mbtiles" _
               And gft = 1 And FileLen(gfile) < 6000 Then 'check for disguised .ecw 
            filenum = FreeFile()
            FileOpen(filenum, gfile, OpenMode.Input)
            instr = ""
            ex = False
            ' Ends when getline sets ex or when a line starts with Chr(&H1A), the DOS end-of-file
            ' character. On the first pass ret has not been assigned yet, and Left returns "" for
            ' it, so the loop always starts.
            While (ex = False And Microsoft.VisualBasic.Left(ret, 1) <> Microsoft.VisualBasic.Chr(&H1A))
                ret = getline(instr, filenum, ex)
                ldisptt(ret)
            End While
            FileClose(filenum)
        End If
        ' Clears the state left by any earlier load before the reader runs.
        grcalcd = "x"
        fname = System.IO.Path.GetFileNameWithoutExtension(gfile)
        fext = LCase(Microsoft.VisualBasic.Mid(System.IO.Path.GetExtension(gfile), 2))
        prefext = fext
        fstem = System.IO.Path.GetDirectoryName(gfile)
        inw = 0
        inh = 0
        vcdib.SetNull()
        ncvert = 0
        decdeg = False
        prefturl = ""
        p2p.Initialize()
        p2p.grid = 0
        inext = ""
        inproj = ""
        ' In gft mode 2 the file goes to getecw with inext "tfw". If no_gdal reports true, the
        ' mode is set back to 1 and the load ends before anything else is tried. This branch does
        ' not return, so the extension checks below still run.
        If gft = 2 Then
            If no_gdal() Then
                gft = 1
                Return
            End If
            inext = "tfw"
            getecw(gfile)
        End If
        If fext = "gmap" Then
            inext = fext
            getgmap(gfile)
        End If
        ' inext is not set in this branch. If it stays empty, the unsupported-type message below
        ' is shown.
        If fext = "zip" Then
            getzip(gfile)
        End If
        If fext = "tif" Or fext = "tiff" Then
            inext = fext
            gettif(gfile)
        End If
        If fext = "tar" Then
            inext = fext
            gettar(gfile)
        End If
        If fext = "map" Then
            inext = fext
            getmap(gfile)
        End If
        ' Sets the mode back to 1 once the branches that depend on it have run.
        gft = 1
        If fext = "gux" Then
            inext = fext
            getgux(gfile)
        End If
        ' Like the gft 2 path, these extensions need no_gdal to report false, or the load stops
        ' here.
        If fext = "sid" Or fext = "jp2" Then
            If no_gdal() Then Return
            inext = "tfw"
            getecw(gfile)
        End If
        If fext = "tfw" Or fext = "jgw" Or fext = "pgw" Or _
        fext = "pngw" Or fext = "j2w" Then
            inext = "tfw"
            gettfw(gfile)
        End If
        If fext = "jpr" Then
            inext = fext
            getjpr(gfile)
        End If
        If fext = "cal" Then
            inext = fext
            getcal(gfile)
        End If
        If fext = "gmi" Then
            inext = fext
            getgmi(gfile)
        End If
        If fext = "mcd" Then
            inext = fext
            getmcd(gfile)
        End If
        If fext = "imp" Then
            inext = fext
            getimp(gfile)
        End If
        If fext = "p2g" Then
            inext = fext
            getp2g(gfile)
        End If
        If fext = "txt" Then
            inext = fext
            gettxt(gfile)
        End If
        If fext = "kmz" Then
            inext = fext
            getkmz(gfile)
        End If
        If fext = "kml" Then
            inext = fext
            getkml(gfile)
        End If
        If fext = "okm" Then
            inext = fext
            getokm(gfile)
        End If
        If fext = "tab" Then
            inext = fext
            gettab(gfile)
        End If
        If fext = "kap" Then
            inext = fext
            getkap(gfile)
        End If
        If fext = "wci" Then
            inext = fext
            getwci(gfile)
        End If
        If fext = "pdf" Then
            inext = fext
            getpdf(gfile)
        End If
        If fext = "wcd" Then
            inext = fext
            getwcd(gfile)
        End If
        If fext = "gcp" Then
            inext = fext
            getgcp(gfile)
        End If
        If fext = "rmap" Or fext = "rtmap" Then
            inext = fext
            ' prefvmread chooses between the two rmap readers. Both are tagged with the same
            ' inext.
            If prefvmread Then
                getrmapvif(gfile)
            Else
                getrmap(gfile)
            End If

        End If
        If fext = "rmp" Then
            inext = fext
            getrmp(gfile)
        End If
        If fext = "kal" Then
            inext = fext
            getkal(gfile)
        End If
        If fext = "qct" Then
            inext = fext
            getqct(gfile)
        End If
        If fext = "fx4" Then
            inext = fext
            getfx4(gfile)
        End If
        ' These two types return at once and skip all of the checks and image loading below.
        If fext = "sqlitedb" Or fext = "mbtiles" Then
            inext = fext
            getsql(gfile)
            Return
        End If
        If fext = "m" Then
            inext = fext
            getm(gfile)
        End If

        ' An empty inext means none of the extension checks above matched.
        If inext = "" Then ' not recognized input file
            MsgBox("Unsupported calibration type " + fext, MsgBoxStyle.OkOnly, "No support")
        Else
            ' A cal file whose calform is still 0 is rejected before any image work.
            If inext = "cal" And calform = 0 Then
                MsgBox("Unsupported CAL format", MsgBoxStyle.OkOnly, "No support")
                Return
            End If
            ' The image and datum steps run only when jpts is not zero. An indati of 0 means the
            ' datum name in indatn was not matched.
            If jpts <> 0 Then
                If indati = 0 Then
                    MsgBox("unable to match input datum " + indatn + "**")
                    Return
                End If
                ldisptt("Ipath " + ipath)

                ' A map file whose image path ends in ".kap" is decoded here into a new 8-bit
                ' image of iwide by ihigh with the palette in pal. If the memory cannot be
                ' allocated, End closes the whole application.
                If inext = "map" And Microsoft.VisualBasic.Right(LCase(ipath), 4) = ".kap" Then ' oziexplorer map with kap image
                    getmapkap(ipath)
                    fidib = FreeImage.AllocateEx(iwide, ihigh, 8, pal(1), FREE_IMAGE_COLOR_OPTIONS.FICO_DEFAULT, pal)
                    If fidib.IsNull Then
                        lmsgbox("Unable to allocate memory for kap image " + iwide.ToString + " x " + ihigh.ToString)
                        End
                    End If

                    rle_dec(ipath, fidib)

                Else
                    ' getidata is skipped for the listed types and called for every other matched
                    ' type.
                    If inext <> "tfw" And inext <> "tif" And inext <> "kml" And inext <> "kap" _
                        And inext <> "p2g" And inext <> "wci" And inext <> "pdf" _
                        And inext <> "rmap" And inext <> "rmp" And inext <> "qct" _
                        And inext <> "gmap" And inext <> "fx4" And inext <> "rtmap" Then
                        getidata(ipath, iwide, ihigh)
                    End If
                    If fext = "m" Then kill_collar(False)
                End If
                ' For calform 2 or 3, points 2 and 4 take the image width as x, and points 3 and 4
                ' take the height as y. For a 1000 x 800 image, point 4 becomes (1000, 800). The
                ' other coordinates keep the values the reader set.
                If inext = "cal" And (calform = 2 Or calform = 3) Then
                    pix(2) = iwide
                    pix(4) = iwide
                    piy(3) = ihigh
                    piy(4) = ihigh
                End If
                ' Sets the four points clockwise from the top-left image corner. For a 2000 x 1500
                ' image they are (0,0), (2000,0), (2000,1500) and (0,1500).
                If inext = "tab" And anquet_corners Then
                    disptt("Using Anquet Corners as calibration points")
                    pix(1) = 0
                    piy(1) = 0
                    pix(2) = iwide
                    piy(2) = 0
                    pix(3) = iwide
                    piy(3) = ihigh
                    pix(4) = 0
                    piy(4) = ihigh
                End If
                ' Gives every calibration point the input datum's name and index.
                For j = 1 To jpts
                    lld(j) = indatn 'reset later after known datum found
                    lln(j) = indati
                Next j
                disptt("Calibration file and image loaded")
            End If
        End If
    End Sub

End Class
