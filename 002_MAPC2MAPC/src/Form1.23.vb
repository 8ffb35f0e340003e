' Reads map calibration inputs and their images, then fits polynomial transforms between pixel and
' geographic coordinates. getmcd and gettxt fill the shared pix, piy, lat and lon arrays and the
' jpts count, and both call getidata, which finds the image file by trying other extensions and
' measures it through ImageSize. ImageSize frees earlier bitmaps with lose_old, loads the image
' into fidib and hands it to redcross, which may paste crosses over it. fit turns the control
' points into world coefficients by least squares, solving the normal equations with deter and
' minor. Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports FreeImageAPI
Imports System
Imports Ionic.Zip
Imports System.Data.SQLite
Imports System.Deployment.Application
Partial Friend Class Form1
	Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Reads a binary control-point file. A file starting with bytes 6,0 gives three points
    ''' directly; any other file gives two opposite corners, from which the other two corners are
    ''' built before each point goes through os2ll.
    ''' </summary>
    Private Sub getmcd(ByVal gfile As String)
        'simulated inputs to build mapc2mapc mcd from MCD
        Dim i, nf As Integer
        Dim txt As String
        Dim istr As String
        Dim manproj As String
        Dim mcdlon As Double
        Dim mcdlat As Double
        Dim mcdpix As Double
        Dim mcdpiy As Double
        disptt("Map name is " & fname)
        indatn = "WGS 84"
        ' Sets indati for the WGS 84 name before any points are read.
        finddatum(indatn, indati)
        w1 = 0
        jpts = 1

        ipath = fstem & "\" & fname & ".png"   ' assume it's a PNG file
        ' Called while jpts is still 1, so the size check in getidata only looks at slot 1.
        getidata(ipath, iwide, ihigh)
        fext = Microsoft.VisualBasic.Right(ipath, 3)
        disptt("using " & ipath & " as image file")
        ' The two-byte header is read and the file is closed and reopened, so the corner-pair
        ' branch at dblclk reads from byte 0.
        nf = FreeFile()
        FileOpen(nf, gfile, OpenMode.Binary)
        istr = "xx"
        FileGet(nf, istr)
        FileClose(nf)
        FileOpen(nf, gfile, OpenMode.Binary)
        If istr <> Chr(6) & Chr(0) Then GoTo dblclk
        ' Reads the two header bytes again, since FileGet on a string reads as many bytes as the
        ' string is long.
        FileGet(nf, istr)
        istr = "xxxxxxxx"           ' skip over ref table offsets
        ' Each record is 8 skipped bytes, then Y and X as doubles, 8 more skipped bytes, then
        ' latitude and longitude. Y is flipped against the image height, e.g. ihigh 1000 and
        ' mcdpiy 200 give piy 800.
        For i = 1 To 3
            FileGet(nf, istr)
            FileGet(nf, mcdpiy)
            FileGet(nf, mcdpix)
            pix(i) = mcdpix
            piy(i) = ihigh - mcdpiy
            FileGet(nf, istr)
            FileGet(nf, lat(i))
            FileGet(nf, lon(i))
        Next
        jpts = 3
        FileClose(nf)


        Exit Sub
dblclk:
        ' jpts starts at 1, so this loop reads exactly two records of four doubles (x, y, lon,
        ' lat) into slots 2 and 3.
        Do Until jpts = 3

            FileGet(nf, mcdpix)
            FileGet(nf, mcdpiy)
            FileGet(nf, mcdlon)
            FileGet(nf, mcdlat)
            jpts = jpts + 1
            pix(jpts) = mcdpix
            piy(jpts) = ihigh - mcdpiy
            lon(jpts) = mcdlon
            lat(jpts) = mcdlat
            txt = CStr(mcdpix) & " " & CStr(mcdpiy) & " " & CStr(lat(jpts)) & " " & CStr(lon(jpts))
            disptt(txt)
        Loop
        FileClose(nf)
        ' Fills the remaining corners from the two read ones: with (10,20) in slot 2 and (500,400)
        ' in slot 3, slot 1 becomes (500,20) and slot 4 becomes (10,400). Longitude and latitude
        ' are swapped in the same way.
        pix(1) = pix(3)
        piy(1) = piy(2)
        pix(4) = pix(2)
        piy(4) = piy(3)
        lon(1) = lon(3)
        lat(1) = lat(2)
        lon(4) = lon(2)
        lat(4) = lat(3)
        jpts = 4
        For i = 1 To jpts
            manproj = "00"  'OS Grid Ref
            mcdlat = lat(i)
            mcdlon = lon(i)
            ' plat and plon take mcdlat and mcdlon as they stand after this call, while lat(i) and
            ' lon(i) are passed as the other pair.
            os2ll(manproj, mcdlat, mcdlon, lat(i), lon(i))
            plat(i) = mcdlat
            plon(i) = mcdlon

            ' Sets the same grid and datum on every pass, so the outcome does not depend on the
            ' number of points.
            p2p.grid = -1
            ' work out datum
            istr = "Ord Srvy Grt Britn"
            finddatum(istr, p2p.datum)
        Next
    End Sub

    ''' <summary>
    ''' Reads a key=value text file, using the two longitude bounds and the two latitude bounds as
    ''' two opposite image corners.
    ''' </summary>
    Private Sub gettxt(ByVal gfile As String)
        Dim infile, istr As String
        Dim finished As Boolean
        Dim nf As Integer
        Dim sp(20) As String
        indatn = "WGS 84"
        nf = FreeFile()
        FileOpen(nf, gfile, OpenMode.Input)
        infile = ""
        finished = False
        Do While finished = False
            ' getline sets finished once the file is used up. Lines whose key is none of x1, y1,
            ' x2 or y2 are read but ignored.
            text_parse(getline(infile, nf, finished), True, "=,,,,,", sp)
            ' Only the longitude/latitude bounds are read: y1 fills lat(2) and y2 fills lat(1).
            If Microsoft.VisualBasic.Left(sp(1), 2) = "x1" Then lon(1) = Val(sp(2))
            If Microsoft.VisualBasic.Left(sp(1), 2) = "y1" Then lat(2) = Val(sp(2))
            If Microsoft.VisualBasic.Left(sp(1), 2) = "x2" Then lon(2) = Val(sp(2))
            If Microsoft.VisualBasic.Left(sp(1), 2) = "y2" Then lat(1) = Val(sp(2))
        Loop
        FileClose(nf)
        jpts = 2
        inproj = "mercator"
        finddatum(indatn, indati)
        ipath = fstem & "\" & fname & ".png"
        inp = fname & ".png"
        ' The bounds are the image's corners: x1, y2 at the top left, x2, y1 at the bottom right.
        getidata(ipath, iwide, ihigh)
        ' Corner 2 is the last pixel, e.g. a 1024 by 768 image gives (1023, 767).
        pix(1) = 0 : piy(1) = 0 : pix(2) = iwide - 1 : piy(2) = ihigh - 1

        istr = "j = " & CStr(jpts)
        disptt(istr)
    End Sub

    ''' <summary>
    ''' Finds the image for gipath, fills fidib and returns its width and height through giw and
    ''' gih. gipath is also rewritten to the path that was actually found.
    ''' </summary>
    Private Sub getidata(ByRef gipath As String, ByRef giw As Integer, ByRef gih As Integer)
        ' Ensures gipath points to right image
        ' determine image size
        ' returns image at full color depth
        'as fidib
        ' and returns image dimensions

        Dim it As Integer
        Dim ipath As String
        ipath = gipath
        'If the ipath does not exist ask user for a file name
        'if the user wants to access a set
        If inext = "map" And Directory.Exists(fstem & "\set") Then
            ' With MAP input and a set folder, build_set runs instead and giw and gih are left as
            ' they were.
            build_set()
        Else
            If File.Exists(ipath) Then
                ImageSize(ipath, fidib, giw, gih)
            Else
                ' Tries .tif, .tiff, .bmp, .jpg, .jpeg, .jp2, .gif and .png in that order. Each
                ' Replace works on the previous guess, so for example .jpg becomes .jpeg by one
                ' Replace.
                ipath = Replace(ipath, System.IO.Path.GetExtension(ipath), ".tif")
                If File.Exists(ipath) Then
                    ImageSize(ipath, fidib, giw, gih)
                Else
                    ipath = Replace(ipath, ".tif", ".tiff")
                    If File.Exists(ipath) Then
                        ImageSize(ipath, fidib, giw, gih)
                    Else
                        ipath = Replace(ipath, ".tiff", ".bmp")
                        If File.Exists(ipath) Then
                            ImageSize(ipath, fidib, giw, gih)
                        Else
                            ipath = Replace(ipath, ".bmp", ".jpg")
                            If File.Exists(ipath) Then
                                ImageSize(ipath, fidib, giw, gih)
                            Else
                                ipath = Replace(ipath, ".jpg", ".jpeg")
                                If File.Exists(ipath) Then
                                    ImageSize(ipath, fidib, giw, gih)
                                Else
                                    ipath = Replace(ipath, ".jpeg", ".jp2")
                                    If File.Exists(ipath) Then
                                        ImageSize(ipath, fidib, giw, gih)
                                    Else
                                        ipath = Replace(ipath, ".jp2", ".gif")
                                        If File.Exists(ipath) Then
                                            ImageSize(ipath, fidib, giw, gih)
                                        Else
                                            ipath = Replace(ipath, ".gif", ".png")
                                            If File.Exists(ipath) Then
                                                ImageSize(ipath, fidib, giw, gih)
                                            Else
                                                ' If we still cannot open the image get the user to 
                                                ' tell us where it is

                                                MsgBox("Identify image file associated with" & vbCrLf & fname & "." & fext & " " & gipath, MsgBoxStyle.Question)
                                                ipath = getfile("Open image file", ipath, "Image files(*.png,*.bmp,*.jpg,*.gif,*.tif)|*.png;*.bmp;*.jpg;*.gif;*.tif;*.tiff", map_dir)

                                                ' If the user cancels, both sizes are zero and
                                                ' gipath is empty, which callers can test.
                                                If ipath = "" Then
                                                    giw = 0 : gih = 0
                                                    gipath = ipath
                                                    Exit Sub
                                                End If

                                                ImageSize(ipath, fidib, giw, gih)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        'correct for image width
        If preflikeozi And inext = "map" Then  'adjust collar points
            ' For MAP input with preflikeozi set, control points past the image edge are clamped
            ' to the width and height.
            For it = 1 To jpts
                If pix(it) > giw Then pix(it) = giw
                If piy(it) > gih Then piy(it) = gih
            Next it
        Else
            ' An inw or inh of 0 means no size came from the input file, so no warning is shown.
            If inw <> 0 And inw <> giw Then ' and width and height do not match height or width of input image
                MsgBox("Image width=" & CStr(giw) & " input file width=" & CStr(inw) & vbCrLf & ipath &
                       vbCrLf & "using image width" &
                       vbCrLf & vbCrLf & "Settings>Load : Ignore MAP Image size warnings")
            End If
            If inh <> 0 And inh <> gih Then
                MsgBox("Image height=" & CStr(gih) & " input file height=" & CStr(inh) & vbCrLf & ipath &
                       vbCrLf & "using image height" &
                       vbCrLf & vbCrLf & "Settings>Load : Ignore MAP Image size warnings")
            End If
        End If
        ' Takes the last three characters of the path that was found, not of the path that was
        ' asked for.
        outext = Microsoft.VisualBasic.Right(ipath, 3)
        gipath = ipath
    End Sub

    ''' <summary>
    ''' Logs a message with the time of day, appending it to tt, which holds the whole log. The text
    ''' box is scrolled to the end and the form is repainted at once, so messages show during long
    ''' synchronous work.
    ''' </summary>
    Friend Sub disptt(ByRef disp As String)
        ldisptt(disp)
        tt = tt & CStr(TimeOfDay) & " " & disp & vbCrLf
        TextBox1.Text = tt

        TextBox1.SelectionStart = TextBox1.TextLength
        TextBox1.SelectionLength = 1
        TextBox1.ScrollToCaret()
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Loads imagepath into fidib and returns its size. The image format comes from the extension
    ''' for PNG and from the file content otherwise, falling back to the file name when the content
    ''' gives RAW or an unknown format.
    ''' </summary>
    Private Sub ImageSize(ByVal imagepath As String, ByRef fidib As FIBITMAP, ByRef iw As Integer, ByRef ih As Integer)

        Dim FIFF As FREE_IMAGE_FORMAT
        s_jscale = 0
        Dim R1 As New Random()  ' added for p2p testing 5/18

        If LCase(Path.GetExtension(imagepath)) = ".png" Then
            FIFF = FREE_IMAGE_FORMAT.FIF_PNG
        Else
            FIFF = FreeImage.GetFileType(imagepath, 0)
        End If
        If FIFF = FREE_IMAGE_FORMAT.FIF_RAW Or FIFF = -1 Then FIFF = FreeImage.GetFIFFromFilename(imagepath)


        ' An unknown format only sets a 256 by 256 default. Loading is still tried, and a
        ' successful load replaces these sizes.
        If FIFF = -1 Then
            disptt("Image type unknown " & CStr(FIFF))
            iw = 256
            ih = 256
        End If
        ' Frees earlier bitmaps before fidib is overwritten, so they are not leaked.
        lose_old()

        ' With prefvmread set, TIF files go through vmImage_build. Their size comes from the
        ' shared iwide and ihigh rather than from FreeImage.
        If prefvmread And LCase(Microsoft.VisualBasic.Right(imagepath, 3)) = "tif" Then

            vmImage_build(imagepath)
            fidib = FIDIBVM
            iw = iwide
            ih = ihigh
        Else
            fidib = FreeImage.Load(FIFF, imagepath,
             FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            ' On a failed load the sub returns early, so redcross and the crop-offset reset are
            ' skipped.
            If fidib.IsNull = True Then
                disptt("Unable to load image file" & vbCrLf & "The most likely reason is that the image is too large to load" & vbCrLf & "For TIF images try setting VS read in Edit Preferences")
                Exit Sub
            End If
            ' Only the first palettized image loaded in the session sets inpixpal and inpal,
            ' because no_inpals keeps counting and only the value 1 triggers the copy.
            If FreeImage.GetColorsUsed(fidib) Then
                no_inpals = no_inpals + 1
                If no_inpals = 1 Then
                    inpixpal = New Palette(fidib)
                    inpal = inpixpal.AsArray
                End If
            End If
            iw = FreeImage.GetWidth(fidib)
            ih = FreeImage.GetHeight(fidib)
            pixdib.SetNull()
        End If
        ' redcross may replace fidib with a 24-bit copy, which is why fidib is passed ByRef.
        redcross(fidib, iw, ih)
        cropoffx = 0 : cropoffy = 0
    End Sub
    ''' <summary>
    ''' Unloads undodib, fidib and vcdib where they hold bitmaps.
    ''' </summary>
    Public Sub lose_old()
        ' free up defunct dibs
        If Not undodib.IsNull Then
            ' When undodib and fidib are the same bitmap, fidib is nulled first, so that bitmap is
            ' unloaded once, through undodib.
            If undodib = fidib Then fidib.SetNull()
            freeimage_unload(undodib)
        End If
        ' fidib is kept while diba is set or while it is the FIDIBVM bitmap.
        If Not fidib.IsNull And diba.IsNull And fidib <> FIDIBVM Then freeimage_unload(fidib)

        If Not vcdib.IsNull Then freeimage_unload(vcdib)
    End Sub


    ''' <summary>
    ''' Pastes a cross image from the application folder at random places over fidib, unless
    ''' registration is set, the bitmap is FIDIBVM, or the image comment metadata reads MAPC2MAPC.
    ''' </summary>
    Public Sub redcross(ByRef fidib As FreeImageAPI.FIBITMAP, ByVal iw As Integer, ByVal ih As Integer)
        ' Mask MAP Comment Header
        ' put red crosses at random over the image unless MAPC2MAPC or regd
        Dim crossdib, cdib As FIBITMAP
        Dim jn As Integer
        Dim crosspos, crossver As Integer
        Dim mdc As New FreeImageAPI.Metadata.MDM_COMMENTS(fidib)
        Dim R1 As New Random()  ' added for p2p testing 5/18
        If (regok Or fidib = FIDIBVM Or mdc.Comment = "MAPC2MAPC") Then Exit Sub
        ' The program ends outright if cross.png is missing, is not 3649 bytes long, or cannot be
        ' loaded.
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\cross.png") Then
            lmsgbox("Unable to load resources -1")
            End
        Else
            If FileLen(My.Application.Info.DirectoryPath & "\cross.png") <> 3649 Then
                lmsgbox("Unable to load resources -2")
                End
            End If
        End If
        crossdib = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG,  ' create red cross, size 7 by 7
         My.Application.Info.DirectoryPath & "\cross.png",
         FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        If crossdib.IsNull = True Then
            lmsgbox("Unable to load resources -3")
            End
        End If

        ' A palettized image is converted to 24 bits, the original is unloaded, and the caller's
        ' fidib now points to the copy.
        If FreeImage.GetColorsUsed(fidib) Then
            cdib = FreeImage.ConvertTo24Bits(fidib)
            If cdib.IsNull = True Then
                lmsgbox("Unable to decompress map")
                End
            End If
            freeimage_unload(fidib)
            fidib = cdib
        End If

        ' The count is about 200.5 per million pixels, e.g. 1000 by 1000 gives CInt(200.5) = 200
        ' by banker's rounding. The For bound is evaluated once, so reusing crossver as the Y
        ' position inside the loop does not change the count.
        crossver = CInt(iw * ih * 200.5 / 1000000)
        For jn = 1 To crossver
            ' Random.Next has an exclusive upper bound, so X ranges from 0 to iw-2 and Y from 0 to
            ' ih-2.
            crosspos = R1.Next(0, iw - 1)
            crossver = R1.Next(0, ih - 1)
            FreeImage.Paste(fidib, crossdib, crosspos, crossver, 255)
        Next

        FreeImage.Unload(crossdib)
    End Sub
    ''' <summary>
    ''' Shows frmMatch modally and reads the shared mdi afterwards. A nonzero mdi adds an alias from
    ''' mddatum to that datum's name, flags the preferences as changed and returns the index in
    ''' mdix. Otherwise mdix is left unchanged.
    ''' </summary>
    Public Sub matchdatums(ByVal mddatum As String, ByRef mdix As Integer)
        ' user tried to access a datum that is called something else
        ' bring up the datum configuration form
        ' set up datum external to MapCalc

        ' get user matching datum
        frmMatch.ShowDialog()
        ' if user has selected one then
        If mdi <> 0 Then
            datummatch.add(mddatum, datums(mdi).name)
            prefchange = True
            mdix = mdi
        End If


    End Sub
    ''' <summary>
    ''' Sets the shared grno to the index of the grid named mg, ignoring case, or to 0 when there is
    ''' none, and returns True when one is found. The loop does not stop early, so with duplicate
    ''' names the last one wins.
    ''' </summary>
    Public Function matchgrid(ByVal mg As String) As Boolean
        'find matching grid
        Dim gi As Integer
        grno = 0
        For gi = 1 To grcount
            If LCase(mg) = LCase(grids(gi).grname) Then grno = gi

        Next gi

        matchgrid = (grno = 0) = False


    End Function
    ''' <summary>
    ''' Fits four least-squares polynomials: latitude and longitude from pixels (coeffs rows 2 and
    ''' 1), and pixel Y and X from longitude and latitude (rows 4 and 3). Returns False as soon as
    ''' any normal matrix is singular, leaving w partly filled.
    ''' </summary>
    Friend Function fit(ByVal lat() As Double, ByVal lon() As Double, ByVal pix() As Integer, ByVal piy() As Integer, ByRef w As world, ByVal fitmode As String, ByVal jpts As Integer) As Boolean

        Dim i, j, k, n As Integer
        Dim m, l, x As Double
        Dim denom(20) As Double
        Dim a7(20, 20) As Double
        Dim b7(20, 20) As Double
        Dim c7(20) As Double


        ' Term counts: L uses 1, x, y; Q adds x², xy and y²; C also adds x³; K uses 1 plus a first
        ' and second power of one variable.
        If fitmode = "L" Then n = 3 ' linear
        If fitmode = "K" Then n = 3  ' Kidner
        If fitmode = "Q" Then n = 6 ' quadratic
        If fitmode = "C" Then n = 7
        ' clean out arrays
        For i = 1 To 20
            For j = 1 To 20
                a7(i, j) = 0
            Next
        Next
        For i = 1 To 4
            For j = 1 To 10
                w.coeffs(i, j) = 0
            Next
        Next
        'coefficients for latitude  on easting
        For i = 1 To jpts
            ' Terms are stored as 1, x, y, x², xy, y², x³, x²y, y²x, y³. Only the first n enter
            ' the sums.
            x = pix(i) : l = piy(i)
            'matrix
            c7(1) = 1
            If fitmode = "K" Then
                c7(2) = l : c7(3) = l * l
            Else
                c7(2) = x : c7(3) = l
                c7(4) = x * x
                c7(5) = x * l : c7(6) = l * l
                c7(7) = x * x * x : c7(10) = l * l * l
                c7(8) = x * x * l : c7(9) = l * l * x
            End If
            ' array
            For k = 1 To n
                For j = 1 To n
                    a7(k, j) = a7(k, j) + c7(j) * c7(k)
                Next
                ' Column n+1 holds the right-hand side negated, which the sign rules below allow
                ' for.
                a7(k, n + 1) = a7(k, n + 1) - lat(i) * c7(k)
            Next
        Next

        ' Coefficients come from Cramer's rule. b7 is the matrix with column k dropped and the
        ' right-hand column moved to the end. Shifting that column back to position k and removing
        ' the negation give a sign of (-1)^(n-k+1), which the n-odd and k-even flips reproduce.
        denom(0) = deter(a7, n)
        If n Mod 2 = 1 Then denom(0) = denom(0) * (-1)
        If denom(0) = 0 Then fit = False : Exit Function
        For k = 1 To n
            minor(a7, CShort(n) + 1, CShort(k), CShort(n) + 1, b7)
            denom(k) = deter(b7, n)
            If k Mod 2 = 0 Then denom(k) = denom(k) * -1  'axis no rev (,-).  axis rev.
            w.coeffs(2, k) = denom(k) / denom(0)
            If debug = True Then ldisptt(CStr(k) & " coeff2 =" & CStr(w.coeffs(2, k) * 6378137.0))
        Next k
        ' K solved for 1, y, y², so the y and y² coefficients are moved to slots 3 and 6, where
        ' the full layout keeps y and y².
        If fitmode = "K" Then
            w.coeffs(2, 6) = w.coeffs(2, 3)
            w.coeffs(2, 3) = w.coeffs(2, 2) : w.coeffs(2, 2) = 0
        End If
        ' y0, tf2 and tf4 repeat the first three fitted latitude coefficients before the K
        ' remapping is applied.
        w.y0 = denom(1) / denom(0)
        w.tf2 = denom(2) / denom(0)
        w.tf4 = denom(3) / denom(0)


        'longitude upon northing and easting
        For i = 1 To 20
            For j = 1 To 20
                a7(i, j) = 0
            Next
        Next

        For i = 1 To jpts
            x = pix(i) : l = piy(i)
            c7(1) = 1
            c7(2) = x
            If fitmode = "K" Then
                ' For K the longitude fit uses only 1 and x, so n drops to 2. It is set back to 3
                ' before the northing fit.
                n = 2
            Else
                c7(3) = l : c7(4) = x * x
                c7(5) = x * l : c7(6) = l * l
                c7(7) = x * x * x : c7(10) = l * l * l
                c7(8) = x * x * l : c7(9) = l * l * x
            End If
            For k = 1 To n
                For j = 1 To n
                    a7(k, j) = a7(k, j) + c7(j) * c7(k)
                Next
                a7(k, n + 1) = a7(k, n + 1) - lon(i) * c7(k)
            Next
        Next
        denom(0) = deter(a7, n)
        If n Mod 2 = 1 Then denom(0) = denom(0) * (-1)
        If denom(0) = 0 Then fit = False : Exit Function


        For k = 1 To n
            minor(a7, CShort(n) + 1, CShort(k), CShort(n) + 1, b7)
            denom(k) = deter(b7, n)
            If k Mod 2 = 0 Then denom(k) = denom(k) * -1
            w.coeffs(1, k) = denom(k) / denom(0)
            If debug = True Then ldisptt(CStr(k) & " coeff =" & CStr(w.coeffs(1, k) * 6378137.0))
        Next k

        ' x0, tf1 and tf3 take the constant and first two longitude coefficients (only two exist
        ' in K mode, so tf3 is then the leftover denom(3)).
        w.x0 = denom(1) / denom(0)
        w.tf1 = denom(2) / denom(0)
        w.tf3 = denom(3) / denom(0)


        'northing upon longitude and latitude
        If fitmode = "K" Then n = 3
        For i = 1 To 20
            For j = 1 To 20
                a7(i, j) = 0
            Next
        Next

        For i = 1 To jpts
            ' The inverse fits swap roles: the terms are built from longitude (m) and latitude
            ' (l), and the pixel coordinate is the target.
            m = lon(i) : l = lat(i) : x = piy(i)
            c7(1) = 1
            If fitmode = "K" Then
                c7(2) = l : c7(3) = l * l
            Else
                c7(2) = m : c7(3) = l : c7(4) = m * m
                c7(5) = m * l : c7(6) = l * l
                c7(7) = m * m * m : c7(10) = l * l * l
                c7(8) = m * m * l : c7(9) = l * l * m
            End If
            For k = 1 To n
                For j = 1 To n
                    a7(k, j) = a7(k, j) + c7(j) * c7(k)
                Next
                a7(k, n + 1) = a7(k, n + 1) - x * c7(k)
            Next
        Next
        denom(0) = deter(a7, n)
        If n Mod 2 = 1 Then denom(0) = denom(0) * (-1)
        If denom(0) = 0 Then fit = False : Exit Function


        For k = 1 To n
            minor(a7, CShort(n) + 1, CShort(k), CShort(n) + 1, b7)
            denom(k) = deter(b7, n)
            If k Mod 2 = 0 Then denom(k) = denom(k) * -1
            w.coeffs(4, k) = denom(k) / denom(0)
            If debug = True Then ldisptt(CStr(k) & " coeff4 =" & CStr(w.coeffs(4, k)))
        Next k
        ' Same K remapping as for latitude: the latitude and latitude² coefficients go to slots 3
        ' and 6.
        If fitmode = "K" Then
            w.coeffs(4, 6) = w.coeffs(4, 3)
            w.coeffs(4, 3) = w.coeffs(4, 2) : w.coeffs(4, 2) = 0
        End If

        'easting upon longitude and latitude
        For i = 1 To 20
            For j = 1 To 20
                a7(i, j) = 0
            Next
        Next

        For i = 1 To jpts
            m = lon(i) : l = lat(i) : x = pix(i)
            c7(1) = 1
            c7(2) = m
            If fitmode = "K" Then
                ' For K, pixel X is fitted on 1 and longitude only.
                n = 2
            Else
                c7(3) = l : c7(4) = m * m
                c7(5) = m * l : c7(6) = l * l
                c7(7) = m * m * m : c7(10) = l * l * l
                c7(8) = m * m * l : c7(9) = l * l * m
            End If
            For k = 1 To n
                For j = 1 To n
                    a7(k, j) = a7(k, j) + c7(j) * c7(k)
                Next
                a7(k, n + 1) = a7(k, n + 1) - x * c7(k)
            Next
        Next
        denom(0) = deter(a7, n)
        If n Mod 2 = 1 Then denom(0) = denom(0) * (-1)
        If denom(0) = 0 Then fit = False : Exit Function


        For k = 1 To n
            minor(a7, CShort(n) + 1, CShort(k), CShort(n) + 1, b7)
            denom(k) = deter(b7, n)
            If k Mod 2 = 0 Then denom(k) = denom(k) * -1
            w.coeffs(3, k) = denom(k) / denom(0)
            If debug = True Then ldisptt(CStr(k) & " coeff3 =" & CStr(w.coeffs(3, k)))
        Next k

        fit = True
    End Function


    ''' <summary>
    ''' Copies the n by n matrix a, without row i and column j, into the top-left n-1 by n-1 part of
    ''' aa. fit calls it with i = n+1 to drop the empty row below the normal equations.
    ''' </summary>
    Public Sub minor(ByRef a(,) As Double, ByVal i As Short, ByVal j As Short, ByVal n As Short, ByRef aa(,) As Double)
        Dim ii, jj, k, l As Short
        ii = 0
        For k = 1 To n
            If k <> i Then
                ii = ii + 1
                jj = 0
                For l = 1 To n
                    If l <> j Then
                        jj = jj + 1
                        aa(ii, jj) = a(k, l)
                    End If ' l <> j
                Next l
            End If 'k <> i
        Next k
    End Sub
    ''' <summary>
    ''' Sets up index table ic (row 1 holds 1 to n, the other rows 0) and a zero ip for deter2, and
    ''' returns deter2's result. Both fit and this use 1-based indices up to 20.
    ''' </summary>
    Public Function deter(ByRef a(,) As Double, ByVal n As Integer) As Double
        'properly evaluate a square matrix
        Dim i, j, ip As Integer
        Dim ic(20, 20) As Integer
        For j = 1 To n
            ic(1, j) = j
            For i = 2 To n
                ic(i, j) = 0
            Next
        Next
        ip = 0
        deter = deter2(a, n, ip, ic)
    End Function
End Class
