Imports System.Net

''' <summary>
''' Holds the program's shared state as module fields, plus the helpers that forms and other modules
''' call for pixels, drawing, logging, text and binary files. Image work goes through FreeImage
''' bitmaps. pixel_colour, pixel_colour24 and Set_Pixel_Colour shift coordinates by
''' cropoffx/cropoffy and pass the VMImage handle to VMImage. For other bitmaps they cache the last
''' bitmap's palette and bit depth in pixdib, pixcols, pixbpp and pal. Transparency is carried as
''' the preftransrgb colour with alpha 0, and trans, pixelsquare, rescale24 and the drawing routines
''' all keep that convention. ldisptt writes through myFW, which must be open before the first log
''' or message call, since lmsgbox also logs through ldisptt.
''' </summary>
Module Module1

    ''' <summary>
    ''' Palette that pixel_colour and pixel_colour24 read for indexed bitmaps. It is replaced by the
    ''' palette of whichever bitmap last refreshed the pixdib cache, so it matches only that bitmap.
    ''' The declaration gives 257 entries, 0 to 256.
    ''' </summary>
    Friend pal(256) As FreeImageAPI.RGBQUAD
    Friend datums(400) As datum
    Friend grids(2000) As grid
    ''' <summary>
    ''' trans returns tp(1) when a blend of two colours that are not the key lands on the key
    ''' colour, so that the blended pixel is not later read as transparent.
    ''' </summary>
    Friend tp(2) As FreeImageAPI.RGBQUAD
    ''' <summary>
    ''' whitelist and whitelist2 return False at once when this array has any element.
    ''' </summary>
    Friend comstr() As String
    Friend prefbilinear As Boolean = False
    Friend form15trans As Boolean = False
    ''' <summary>
    ''' dotiles, lln, clat and clon are only declared here; their sizes set the upper bounds other
    ''' code can index.
    ''' </summary>
    Friend dotiles(50000) As Integer
    ''' <summary>
    ''' pix and piy hold calibration pixel positions from index 1 upward. addpoint fills slot jpts +
    ''' 1 and moves jpts forward only when the point is accepted.
    ''' </summary>
    Friend pix(200) As Integer
    Friend piy(200) As Integer
    Friend lln(200) As Integer
    Friend clat(100) As Double
    Friend clon(100) As Double
    Friend lat(200) As Double
    Friend lon(200) As Double
    Friend plat(200) As Double
    Friend plon(200) As Double
    Friend lld(200) As String
    Friend cvertx(200) As Integer
    Friend cverty(200) As Integer
    Public formtfwmess As String = ""
    Friend tdno(200) As Integer
    Friend tdnd(200) As Integer
    ''' <summary>
    ''' neatline reorders vertices 2 and 3 of these corner arrays when ncvert is 5.
    ''' </summary>
    Friend cvlat(100) As Double
    Friend cvlon(100) As Double
    Friend s_jscale As Single = 0.0
    Friend geoplaces(20) As String
    Public aleut As Boolean = False
    Public turl(40) As String
    Friend mapmode As Byte = 1
    Public gwlat(100) As Double, gwlon(100) As Double, gwn(100) As Double, gwe(100) As Double, gwxoff(100) As Integer,
        gwyoff(100) As Integer, gwx(100) As Integer, gwy(100) As Integer, gwdib(100) As FreeImageAPI.FIBITMAP
    Friend drawtocache As Boolean = False
    Friend bindx As Short, exapps(60) As String, exmode(60) As String
    Friend mecont(4, 30) As String, calib_coords(100) As String
    ''' <summary>
    ''' Count of lines written to the log since the last reset. ldisptt ends the program once it
    ''' passes 400000.
    ''' </summary>
    Friend myfwlines As Integer = 0
    Friend track_select As Boolean = False, inpal(256) As FreeImageAPI.RGBQUAD
    Friend cname(100) As String, csel(100) As Byte
    ' Stands in for user32's GetInputState, which cannot be loaded here: input is reported as
    ' possibly waiting, so callers run DoEvents, which does nothing when none is.
    Friend Function GetInputState() As Integer
        Return 1
    End Function
    ''' <summary>
    ''' whitelist skips its download while dtt is not later than lastvcheck. A failed whitelist2
    ''' download moves lastvcheck back ten days, so the next whitelist call goes ahead.
    ''' </summary>
    Friend lastvcheck As DateTime, dtt As Date
    ''' <summary>
    ''' freeimage_unload never unloads these two handles, so they stay valid however often other
    ''' bitmaps are released.
    ''' </summary>
    Friend dibtile As FreeImageAPI.FIBITMAP, dib520 As FreeImageAPI.FIBITMAP
    Friend form33OK As Boolean
    Friend lang_text() As String
    Friend preflang As String, prefprc As String, temppath As String, prefjnxout As Boolean
    ''' <summary>
    ''' pixdib, pixcols, pixbpp and pixpal form the cache in pixel_colour and pixel_colour24. pixdib
    ''' names the bitmap whose colour count, bit depth and palette are currently loaded.
    ''' </summary>
    Friend aware As Boolean, fsize As Integer, mapsource As Integer, s_z As Integer, pixdib As FreeImageAPI.FIBITMAP, vcdib As FreeImageAPI.FIBITMAP, pixpal As FreeImageAPI.Palette, prefchange As Boolean
    ''' <summary>
    ''' pixel_colour and pixel_colour24 may unload fidib and replace it with a converted copy when a
    ''' palette cannot be read, so a handle to the old fidib is dead after that. iwide and ihigh are
    ''' the image size used for VM images and for clamping in addpoint.
    ''' </summary>
    Friend fidib As FreeImageAPI.FIBITMAP, fipath As String, ipath As String, inp As String, jpts As Integer, mpts As Integer, iwide As Integer, ihigh As Integer, iihigh As Integer, uwide As Integer, uhigh As Integer, cj As Integer
    ''' <summary>
    ''' drawline recolours with tcolour only pixels whose red + green + blue is at least tthresh.
    ''' makemark and iconmark paint with tcolour directly.
    ''' </summary>
    Friend overlaid As Boolean, fittedcoord As Boolean, tcolour As FreeImageAPI.RGBQUAD, tthresh As Integer, lfile As String, grcount As Integer, grcountm As Integer, diba As FreeImageAPI.FIBITMAP, dibb As FreeImageAPI.FIBITMAP
    Friend inproja As String, inprojb As String, prefover As Integer, filenol As Integer, tfz As Integer, nd As Integer, prjdata As String, outext As String, hemis As Boolean, inext As String, inproj As String, indatn As String
    Friend indati As Integer, prefdpm As Integer, map19 As Integer, lastdatum As Integer, topt As Integer, pref7z As String, prefuf As Integer, unitsfeet As Integer, calform As Integer, k500 As Double
    Friend prefstretch As Boolean, preflzw As Boolean, sprefwarnor As Boolean, prefwarnor As Boolean, prefwgs84 As Boolean, prefgrid As Boolean, prefagm As Boolean, preftrans As Boolean, prefeditsave As Boolean, prefext As String, preftfz As Integer
    Public prefthumb As Boolean, prefwjpr As Boolean, prefwtfw As Boolean, prefwcal As Boolean, prefwgmi As Boolean, prefshortt As Boolean, prefwtxt As Boolean, prefwmcd As Boolean, prefwcsv As Boolean, prefwimp As Boolean, prefwtab As Boolean
    Public prefkml As Integer, prefver As Integer, prefgdo As Integer, preftw As Integer, prefth As Integer, prefgjq As Integer, prefgjs As Integer, degf As Integer, prefwkml As Boolean, prefwjgw As Boolean, pref8bit As Boolean
    Friend tfx As Integer, mdi As Integer, mddatum As String, gth As Integer, gtw As Integer, ni As Integer, form41ret As Integer, nudged As Boolean
    Friend mb As world, p2ll As world, p2p As world, ma As world, mall As world, p2p9 As world
    Friend higha As Integer, highb As Integer, widea As Integer, wideb As Integer, thz As Integer, pdib As FreeImageAPI.FIBITMAP, zp As FreeImageAPI.FIBITMAP, zm As FreeImageAPI.FIBITMAP
    Friend crx1 As Integer, crx2 As Integer, cry1 As Integer, cry2 As Integer, rspercent As Single, mapchanged As Boolean, calchanged As Boolean, form45title() As String, caltype As Integer, form3mode As Integer, grno As Integer, calzone As String
    Friend form12OK As Boolean, form15OK As Boolean, form10OK As Boolean, form45OK As Boolean, form11mode As Integer, form11OK As Boolean, zzor As Integer, form10mode As Integer, fend As Integer
    Friend jnxpid As Integer, prefjnxpid As Integer, prefjnxlevel As Integer, jnxcopy As String, prefjnxcopy As String, jnxmapname As String, prefjnxmapname As String, jnxgtitle As String, prefjnxgtitle As String
    Friend prefjnxask As Boolean, prefkmzask As Boolean, prefjnxsask As Boolean, prefgncheck As Boolean, prefdither As Boolean, ttype As Integer, mobdtodev As Byte, mobts As Byte, dash As Byte, mgrid As String
    Friend maxz As Integer, minz As Integer, mobat As Integer, form15mode As Integer, form9OK As Boolean, form9mode As Integer, form2mode As Integer, form16OK As Boolean, dmult As Single
    Friend w1 As Double, w2 As Double, w3 As Double, w4 As Double, w5 As Double, w6 As Double, d1 As Double, d2 As Double, d3 As Double, d3a As Double, d4 As Double
    Friend c1 As Integer, c2 As Integer, nt9 As Integer, preftfx As Integer, prefdmult As Single
    Friend mpath1 As String, mpath2 As String, mspath As String, remerge As Boolean, docr As Boolean, jq As FreeImageAPI.FREE_IMAGE_SAVE_FLAGS, bbbb As Byte, cropstate As Integer, ncvert As Integer
    Friend undop2p As world, undodib As FreeImageAPI.FIBITMAP, undowhat As Integer, undomess As String, und3 As Double
    Public regname As String, regkey As String, regfeatures As String, regok As Boolean
    Public prefmobat As Integer
    Public prefjnxscale As Double, prefcalzone As String, preffwtools As String, prefgdal As String, fname As String, fstem As String, fext As String, prefjnxthumb As Boolean
    Public form2exit As Integer
    Public p2pw As world, highw As Integer, widew As Integer
    Public maxlata As Double, minlata As Double, maxlona As Double, minlona As Double
    ''' <summary>
    ''' Each pixel_colour, pixel_colour24 and Set_Pixel_Colour call adds cropoffx to x and subtracts
    ''' cropoffy from y, so callers can work in cropped-image coordinates.
    ''' </summary>
    Friend ntd As Integer, mapath As String, cropoffx As Integer, cropoffy As Integer
    Public form17mess As String, form17OK As Boolean
    Public form17scale As Integer, prefcropkap As Boolean, prefcropmap As Boolean, prefcropmpl As Boolean, prefcropmpx As Boolean, prefcropmpc As Boolean, prefvmread As Boolean
    Public form18ok As Boolean, prefkapcols As Integer, prefsrtm As String, prefpoi As String, prefwjpg As Boolean, prefsharp As Boolean, ticon As Boolean
    Public form9nomore As Boolean, prefhemis As Boolean, preftzl As Integer, preftmargin As Integer, prefturl As String, prefcountry As String
    Public form19OK As Boolean, form20OK As Boolean, nturl As Integer, utthresh As Integer
    Friend prefgeonames As String
    Public ngw As Integer
    ''' <summary>
    ''' myFW must be open before ldisptt or lmsgbox is first used; every log line is written and
    ''' flushed through it.
    ''' </summary>
    Public myFS As System.IO.FileStream
    Public myFW As System.IO.StreamWriter
    Public pdftemp As String, prefexif As String, form28ok As Boolean, mapsupp As Char
    Friend s_srcx As Integer, s_srcy As Integer, s_picw As Integer, s_pich As Integer, ngp As Integer, prefrmpprov As String, prefrmpgroup As String, myturls As Integer
    ''' <summary>
    ''' preftransrgb is the transparent key colour. Pixel reads return it with alpha 0 for
    ''' transparent or negative-coordinate pixels, and freeimage_clear fills bitmaps with it.
    ''' </summary>
    Friend lastplace As String, prefrmppng As Boolean, form23exit As Integer, form23file As String, preftransrgb As FreeImageAPI.RGBQUAD, prefsavedir As String
    Friend wgs84 As Integer, form31OK As Boolean, jnxw As Integer, jnxh As Integer, maxnorth As Double, minnorth As Double, maxeast As Double, mineast As Double
    Friend z As Integer, prefprdpi As Integer, prefdz As Integer, txx As Single, tyy As Single, prefpdfdpi As Integer, prefwclb As Boolean, prefwgeo As Boolean, prefkeepcache As Boolean
    Friend rubber As Boolean, keyoked As Boolean
    Friend map_dir As String, prog_dir As String, track_dir As String, oth_dir As String, ph_dir As String, cachepath As String
    ''' <summary>
    ''' When batchmode is non-empty and not "-wll", lmsgbox also appends each message to an error
    ''' file.
    ''' </summary>
    Friend batchmode As String, batchno As String
    Friend googleapikey As String, form30ok As Boolean, form36ok As Boolean, preflikeozi As Boolean, prefmaptrans As Boolean
    Friend batchlist() As String, preffillosm As Boolean, prefimgsql As Boolean, prefnocrop As Boolean, batcherr As Boolean
    Friend logno As Char, expert As Boolean, nexapps As Integer, oorxt As Integer, orxt As Integer, preft2p As String
    Friend form45loc As Point, prefswapxy As Boolean, prefrubber As Boolean, j45 As Integer, prefzoomadj As Single, KAPdata As String, KAPid As String, KAPname As String
    Friend prefkunder As Boolean, gdpm As Integer, win81 As Boolean, polykap As Boolean, prefgoogleroad As Boolean, dpix As Boolean, dpioverride As Boolean
    Friend form19mode As Integer, pixcols As Integer, pixbpp As Integer, form8mode As Integer, KAPscale As String
    Friend form37ok As Boolean, form37t2p As String, prefkapucase As Boolean, prefkillcollar As Boolean, pref7wr As String, mge As Integer, mgn As Integer, mgz As Integer
    Friend form40OK As Boolean, prefrefit As Boolean, preftile As Boolean
    Friend prefkappal As Boolean, prefesritrans As Boolean, prefdateline As Boolean, lastsql As String
    Friend kmlscale As Single, ave As Single
    Friend form045ok As Boolean, inpixpal As FreeImageAPI.Palette, no_inpals As Integer, layersoff As String, daydskngt As Boolean
    Friend form13ok As Boolean, printgrid As Boolean, form13lat As Double, form13lon As Double
    Friend form44ok As Boolean, form46ok As Boolean, form44scale As String, mapprovider As String, subrescale As Boolean, kmzrepro As Boolean, ud As Integer
    ''' <summary>
    ''' trans compares tp0 with the low 24 bits of packed colours, so it serves as the key colour as
    ''' an RGB integer.
    ''' </summary>
    Friend form47count As Integer, tp0 As Integer, form47clear As Boolean, mftif As String, mxftif As Short, form50page As Short, ntgpx As String, ntname As String
    ''' <summary>
    ''' tleft carries the fractional distance left over between trackicons calls. tix and tiy hold
    ''' where the last icon was placed, and that point sets the next icon's rotation.
    ''' </summary>
    Friend tleft As Single, bwpercent As Single, shiftx As Single, shifty As Single, tiles_on_track As Boolean, kmlvs As Boolean, debug As Boolean, tix As Single, tiy As Single
    Friend KAPPLY As Boolean, KAPzbase As String, kaps() As String, idrive As String
    ''' <summary>
    ''' In batch mode, prefskiperr makes the first lmsgbox call end the program before any dialog is
    ''' shown.
    ''' </summary>
    Friend sqminzoom As Integer, sqmaxzoom As Integer, form54ok As Boolean, prefskiperr As Boolean, form55ok As Boolean

    ''' <summary>
    ''' Appends one timestamped line to the log through myFW and counts lines in myfwlines.
    ''' </summary>
    Public Sub ldisptt(disp As String)
        'adds line to log file

        myfwlines += 1
        ' The counter is reset before lmsgbox is called because lmsgbox logs through this sub.
        ' Without the reset, each nested call would exceed the limit again and recurse without
        ' end.
        If myfwlines > 400000 Then
            'debug code
            myfwlines = 0
            lmsgbox("Log file overflow : " & disp)
            End
        End If
        ' Each line is stamped with Now and flushed at once, so the log is complete up to the last
        ' call even when a later step ends the program with End.
        myFW.WriteLine(Now & ":" & disp)
        myFW.Flush()

    End Sub

    ''' <summary>
    ''' Reports a message: sets batcherr, logs it with an "MSGBOX" prefix, writes it to the error
    ''' file in batch mode, and then shows a dialog.
    ''' </summary>
    Public Sub lmsgbox(disp As String)
        Dim ret As Integer

        batcherr = True
        ldisptt("MSGBOX " & disp)

        ' Batch mode other than "-wll" appends time, current file name and message to an error
        ' file in the user's local application data folder. This happens before the dialog, so the
        ' record exists even if the program ends here.
        If batchmode <> "" And batchmode <> "-wll" Then
            IO.File.AppendAllText(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mapc2mapc.err", Now & " " & fname & " " & disp & vbCrLf)
            ' With prefskiperr set the program stops here, so the dialog below is never reached in
            ' that mode.
            If prefskiperr Then End
        End If

        ret = MsgBox(disp)
    End Sub

    ''' <summary>
    ''' The Double and Long overloads of min and max are chosen by argument type; Byte or Integer
    ''' arguments widen to Long. On a tie, min returns b and max returns a, which gives the same
    ''' value either way.
    ''' </summary>
    Public Function min(a As Double, b As Double) As Double
        If a < b Then min = a Else min = b
    End Function

    Public Function min(a As Long, b As Long) As Long
        If a < b Then min = a Else min = b
    End Function

    Public Function max(a As Double, b As Double) As Double
        If a < b Then max = b Else max = a
    End Function

    Public Function max(a As Long, b As Long) As Long
        If a < b Then max = b Else max = a
    End Function

    ''' <summary>
    ''' Builds a new 24-bit bitmap of nw by nh from dib. VM images are handed to
    ''' VMImage.vmrescale24. Otherwise each output pixel is sampled from the source through
    ''' pixelsquare (blending neighbours) when by_square is set, or through pixel_colour (nearest
    ''' pixel).
    ''' </summary>
    Function rescale24(dib As FreeImageAPI.FIBITMAP, nw As Integer, nh As Integer, by_square As Boolean) As FreeImageAPI.FIBITMAP
        'rescales dib to nw x nh size. Uses own method if colorsused=0, otherwise faulty?
        'nw>nh

        Dim x As Integer, y As Integer, height As Integer, wide As Integer, cnt As Integer, rdib As FreeImageAPI.FIBITMAP
        Dim pc As FreeImageAPI.RGBQUAD

        ' The VMImage handle is not a real FreeImage bitmap, so it has to be caught before
        ' GetWidth or GetHeight are called on it.
        If dib = VMImage.FIDIBVM Then
            Return VMImage.vmrescale24(nw, nh, by_square)
        End If

        wide = FreeImageAPI.FreeImage.GetWidth(dib)
        height = FreeImageAPI.FreeImage.GetHeight(dib)

        ' Per-pixel resampling. Output x maps to source x * (wide - 1) / (nw - 1), so the first
        ' and last columns of both images line up; rows map the same way.
        If FreeImageAPI.FreeImage.GetColorsUsed(dib) >= 0 Then

            'doesn't work properly with palettised images??

            rdib = FreeImageAPI.FreeImage.Allocate(nw, nh, 24)

            For x = 0 To nw - 1
                For y = 0 To nh - 1
                    If by_square Then
                        ' Example: with nw = 101 and wide = 51, output x = 7 maps to source 3.5.
                        ' pixel_colour takes Integers and receives it rounded to 4, while
                        ' pixelsquare blends pixels 3 and 4 equally. Both nw and nh must exceed 1,
                        ' or the divisor becomes zero.
                        pixelsquare(dib, x / ((nw - 1) / (wide - 1)), height - 1 - (y / ((nh - 1) / (height - 1))), pc)
                    Else
                        pixel_colour(dib, x / ((nw - 1) / (wide - 1)), height - 1 - (y / ((nh - 1) / (height - 1))), pc)
                    End If
                    ' The source row is taken from the bottom (height - 1 - ...) and the result is
                    ' written at nh - 1 - y. The two flips cancel, so the top of the source stays
                    ' at the top of the output.
                    FreeImageAPI.FreeImage.SetPixelColor(rdib, x, nh - 1 - y, pc)
                Next y
            Next x

        Else

            ldisptt("Rescale filter box started")
            rdib = FreeImageAPI.FreeImage.Rescale(dib, nw, nh, FreeImageAPI.FREE_IMAGE_FILTER.FILTER_BOX)
            ldisptt("Rescale filter box ended")

        End If
        rescale24 = rdib
    End Function

    ''' <summary>
    ''' Samples dib at a fractional position. A fraction of 0.2 or less uses the lower pixel, above
    ''' 0.8 uses the next pixel, and anything between blends two or four neighbours through trans.
    ''' Returns False only when none of the pixels it needs could be read.
    ''' </summary>
    Function pixelsquare(dib As FreeImageAPI.FIBITMAP, x As Single, y As Single, ByRef pc As FreeImageAPI.RGBQUAD) As Boolean
        'get image pixel colour, interpolated if between pixels
        Dim a1 As Integer, a2 As Integer, b1 As Single, b2 As Single, c1 As FreeImageAPI.RGBQUAD, a12 As Boolean, a22 As Boolean, b12 As FreeImageAPI.RGBQUAD
        Dim mul1 As Single, mul2 As Single, dibwide As Integer, dibhigh As Integer, c2 As FreeImageAPI.RGBQUAD, pce As Boolean, c3 As FreeImageAPI.RGBQUAD
        Dim mux As Byte, muy As Byte
        mul1 = 0.2
        mul2 = 1.0 - mul1

        a1 = Int(x)
        b1 = x - a1
        a2 = Int(y)
        b2 = y - a2

        mux = 1
        ' Example: x = 3.9 becomes pixel 4 with no blend; x = 3.5 sets mux = 2 and blends pixels 3
        ' and 4 with weight 0.5; x = 3.1 uses pixel 3 alone. Int rounds down, so negative
        ' positions move toward the lower pixel too.
        If b1 > mul2 Then a1 = a1 + 1 Else If b1 > mul1 Then mux = 2

        muy = 1
        If b2 > mul2 Then a2 = a2 + 1 Else If b2 > mul1 Then muy = 2

        ' Both fractions fall in the outer bands, so one pixel read is enough and its success flag
        ' is returned directly.
        If mux = 1 And muy = 1 Then
            'simple pixel
            Return pixel_colour(dib, a1, a2, pc)
        End If

        ' Only y needs blending, between rows a2 and a2 + 1 with weight b2. If one of the reads
        ' failed, the other pixel is used unblended.
        If mux = 1 And muy = 2 Then
            a12 = pixel_colour(dib, a1, a2, c1)
            a22 = pixel_colour(dib, a1, a2 + 1, c2)
            If a12 And a22 <> 0 Then
                pc = trans(c1, c2, b2)
                pixelsquare = True
            ElseIf a12 Then
                pc = c1
                pixelsquare = True
            ElseIf a22 Then
                pc = c2
                pixelsquare = True
            Else
                pixelsquare = False
            End If
            Exit Function
        End If

        ' Only x needs blending, between columns a1 and a1 + 1 with weight b1, using the same
        ' fallback when one read fails.
        If mux = 2 And muy = 1 Then
            a12 = pixel_colour(dib, a1, a2, c1)
            a22 = pixel_colour(dib, a1 + 1, a2, c2)
            If a12 And a22 <> 0 Then
                pc = trans(c1, c2, b1)
                pixelsquare = True
            ElseIf a12 Then
                pc = c1
                pixelsquare = True
            ElseIf a22 Then
                pc = c2
                pixelsquare = True
            Else
                pixelsquare = False
            End If
            Exit Function
        End If

        ' Four-pixel case. Each row pair is blended by b1 first: the lower row into b12, the upper
        ' row into c3. Those two results are then blended by b2. The function's own return
        ' variable holds the fourth read's success flag until the final assignment.
        a12 = pixel_colour(dib, a1, a2, c2)
        a22 = pixel_colour(dib, a1, a2 + 1, c1)
        pce = pixel_colour(dib, a1 + 1, a2, b12)
        pixelsquare = pixel_colour(dib, a1 + 1, a2 + 1, c3)

        ' If either pixel of a row is missing, the row takes the one present pixel. a12 and a22
        ' now mean "this row produced a colour".
        If a12 And pce <> 0 Then
            b12 = trans(c2, b12, b1)
            a12 = True
        ElseIf a12 Then
            b12 = c2
            a12 = True
        ElseIf pce Then
            a12 = True
        Else
            a12 = False
        End If

        If a22 And pixelsquare <> 0 Then
            c3 = trans(c1, c3, b1)
            a22 = True
        ElseIf a22 Then
            c3 = c1
            a22 = True
        ElseIf pixelsquare Then
            a22 = True
        Else
            a22 = False
        End If

        ' Vertical blend of the two row results. A row with no readable pixel is skipped, and the
        ' function returns False only when neither row produced a colour.
        If a12 And a22 <> 0 Then
            pc = trans(b12, c3, b2)
            pixelsquare = True
        ElseIf a12 Then
            pc = b12
            pixelsquare = True
        ElseIf a22 Then
            pc = c3
            pixelsquare = True
        Else
            pixelsquare = False
        End If

    End Function

    ''' <summary>
    ''' Blends ta toward tb, with pc as tb's weight. Weights within 0.1 of either end snap to that
    ''' colour. A side equal to the key colour tp0 is never mixed in: the other colour is returned
    ''' whole. Alpha becomes 255 if either input is opaque, otherwise the larger of the two.
    ''' </summary>
    Function trans(ta As FreeImageAPI.RGBQUAD, tb As FreeImageAPI.RGBQUAD, pc As Single) As FreeImageAPI.RGBQUAD
        'transitions between two pixel values
        Dim x As UInteger, y As UInteger
        Dim ap As Single

        ' Equal inputs return at once, which skips the per-channel arithmetic for flat areas.
        If ta = tb Then Return ta
        ap = 1.0 - pc

        ' ap is ta's weight. pc below 0.1 keeps ta and pc above 0.9 takes tb, so only weights from
        ' 0.1 to 0.9 are actually mixed.
        If ap > 0.9 Then
            'this is commonest case
            Return ta

        ElseIf ap < 0.1 Then
            Return tb
        End If

        ' Only the low 24 bits (RGB) of the packed colour are compared with tp0, so a key-coloured
        ' pixel is recognised whatever its alpha byte holds.
        x = ta
        x = CType(x And 16777215, UInteger)
        If x = tp0 Then Return tb

        y = tb
        y = CType(y And 16777215, UInteger)
        If y = tp0 Then Return ta

        ' Per-channel linear mix. Example: red 100 and 200 with pc = 0.3 give 100 * 0.7 + 200 *
        ' 0.3 = 130, stored as a Byte.
        If ta.rgbRed = tb.rgbRed Then
            trans.rgbRed = ta.rgbRed
        Else
            trans.rgbRed = ta.rgbRed * ap + tb.rgbRed * pc
        End If
        If ta.rgbGreen = tb.rgbGreen Then
            trans.rgbGreen = ta.rgbGreen
        Else
            trans.rgbGreen = ta.rgbGreen * ap + tb.rgbGreen * pc
        End If
        If ta.rgbBlue = tb.rgbBlue Then
            trans.rgbBlue = ta.rgbBlue
        Else
            trans.rgbBlue = ta.rgbBlue * ap + tb.rgbBlue * pc
        End If
        If ta.rgbReserved = 255 Or tb.rgbReserved = 255 Then
            trans.rgbReserved = 255
        Else
            trans.rgbReserved = max(ta.rgbReserved, tb.rgbReserved)
        End If
        ' If the mixed colour happens to equal the key colour, it is replaced by tp(1). Otherwise
        ' a blend of two visible pixels would later be read as transparent.
        If trans.rgbRed = preftransrgb.rgbRed And trans.rgbGreen = preftransrgb.rgbGreen And trans.rgbGreen = preftransrgb.rgbGreen And CType(trans.uintValue And 16777215, UInteger) = tp0 And (x <> tp0 Or y <> tp0) Then trans = tp(1)
    End Function

    ''' <summary>
    ''' Reads one pixel as an RGBQUAD with alpha normalised: 255 for visible, 0 with the
    ''' preftransrgb colour for transparent. It uses the palette for indexed bitmaps and reloads the
    ''' cached palette information whenever dib differs from the last bitmap seen by it or by
    ''' pixel_colour24.
    ''' </summary>
    Function pixel_colour(dib As FreeImageAPI.FIBITMAP, xx As Integer, yy As Integer, ByRef pc As FreeImageAPI.RGBQUAD) As Boolean
        'gets rgbquad value for pixel xx,yy, uses palette if any

        Dim ind As Byte, x As Integer, y As Integer
        ' The transparent palette index is kept per function, so au is set only when this function
        ' is the one that notices a new bitmap.
        Static au As Integer

        ' The crop offsets are applied before the VM call as well, so VM reads and direct reads
        ' use the same shifted coordinates.
        x = xx + cropoffx
        y = yy - cropoffy

        '''''''''''''''''''''''''''''''''''''''''''
        If dib = VMImage.FIDIBVM Then Return VMImage.vmImage_Pixelcolour(x, y, pc)
        '''''''''''''''''''''''''''''''''''''''''''

        If x < 0 Or y < 0 Then
            '''''''
            pc = preftransrgb
            ' Negative coordinates, which the crop offsets can produce, return the key colour with
            ' alpha 0 and False. Positions past the right or top edge are passed on to FreeImage.
            pc.rgbReserved = 0
            Return False
        End If

        ' Cache refresh. A colour count of zero means direct colour and leaves pal untouched;
        ' otherwise the bitmap's palette is copied into pal together with its transparent index.
        If pixdib <> dib Then
            'something changed
            pixdib = dib
            pixcols = FreeImageAPI.FreeImage.GetColorsUsed(dib)
            pixbpp = FreeImageAPI.FreeImage.GetBPP(dib)
            If pixcols = 0 Then
                'figure what palette
            Else
                Try
                    pixpal = New FreeImageAPI.Palette(dib)
                    pal = pixpal.AsArray
                    au = FreeImageAPI.FreeImage.GetTransparentIndex(dib)
                Catch
                    ' When the palette cannot be read, fidib is replaced by a 32-bit copy and the
                    ' old fidib is unloaded. The program ends if the conversion fails. pixcols = 0
                    ' makes the rest of this call use the direct-colour path.
                    Dim jdib As FreeImageAPI.FIBITMAP
                    jdib = FreeImageAPI.FreeImage.ConvertTo32Bits(fidib)
                    If jdib.IsNull Then
                        lmsgbox("Unable to convert palette")
                        End
                    End If
                    FreeImageAPI.FreeImage.Unload(fidib)
                    fidib = jdib
                    pixcols = 0
                    pixbpp = 32
                End Try
            End If
        End If

        ' Direct colour: 24-bit pixels are always opaque. A zero alpha becomes the key colour with
        ' alpha 0, and any other alpha is raised to 255, so partial transparency is flattened to
        ' opaque.
        If pixcols = 0 Then
            pixel_colour = FreeImageAPI.FreeImage.GetPixelColor(dib, x, y, pc)
            'Note: an unsupported(?) palette can cause an exception on this call
            If pixbpp = 24 Then
                pc.rgbReserved = 255
            ElseIf pc.rgbReserved = 0 Then
                pc = preftransrgb
                pc.rgbReserved = 0
            Else
                pc.rgbReserved = 255
            End If
        Else
            ' Indexed colour: the colour comes from pal. A successfully read pixel whose index
            ' equals the bitmap's transparent index is returned as the key colour with alpha 0.
            pixel_colour = FreeImageAPI.FreeImage.GetPixelIndex(dib, x, y, ind)
            pc = pal(ind)
            If pixel_colour And ind = au Then
                pc = preftransrgb
                pc.rgbReserved = 0
            Else
                pc.rgbReserved = 255
            End If
        End If

    End Function

    ''' <summary>
    ''' Copies a 32-bit bitmap into a new 24-bit one pixel by pixel. Pixels with alpha 0 are written
    ''' as the key colour, so transparency survives as a colour key. A failed read or write is
    ''' reported through lmsgbox, and the loop carries on.
    ''' </summary>
    Function convert32to24(ByVal jdib As FreeImageAPI.FIBITMAP) As FreeImageAPI.FIBITMAP
        'converts 32-bit bit to 24 bit BMP

        Dim rx As Integer, ry As Integer, height As Integer, wide As Integer, b32to24 As FreeImageAPI.FIBITMAP, pc As FreeImageAPI.RGBQUAD
        height = FreeImageAPI.FreeImage.GetHeight(jdib)
        wide = FreeImageAPI.FreeImage.GetWidth(jdib)

        b32to24 = FreeImageAPI.FreeImage.Allocate(wide, height, 24)

        For rx = 0 To wide - 1
            For ry = 0 To height - 1
                If Not (FreeImageAPI.FreeImage.GetPixelColor(jdib, rx, ry, pc)) Then
                    lmsgbox("32to24 convert error")
                End If
                ' The key colour is substituted before the write, because the 24-bit target has no
                ' alpha to hold transparency.
                If pc.rgbReserved = 0 Then
                    pc = preftransrgb
                    pc.rgbReserved = 0
                End If
                If Not (FreeImageAPI.FreeImage.SetPixelColor(b32to24, rx, ry, pc)) Then
                    lmsgbox("32to24 convert error2")
                End If
            Next

        Next

        convert32to24 = b32to24
    End Function

    ''' <summary>
    ''' Same lookup as pixel_colour, but returns an RGBTRIPLE (no alpha). Transparent pixels come
    ''' back as the key colour's RGB, which is the only transparency signal left.
    ''' </summary>
    Function pixel_colour24(dib As FreeImageAPI.FIBITMAP, xx As Integer, yy As Integer, ByRef pc As FreeImageAPI.RGBTRIPLE) As Boolean
        'gets rgbtriple value for pixel xx,yy, uses palette if any

        Dim ind As Byte, x As Integer, y As Integer, pcc As FreeImageAPI.RGBQUAD, pcf As Boolean, i As UInteger
        ' Like au in pixel_colour, av is set only when this function refreshes the shared pixdib
        ' cache.
        Static av As Integer

        x = xx + cropoffx
        y = yy - cropoffy
        ' Only a successful VM read returns here. A failed VM read falls through to the ordinary
        ' checks below.
        If dib = VMImage.FIDIBVM Then
            pcf = VMImage.vmImage_Pixelcolour(x, y, pcc)
            If pcf Then
                i = pcc
                pc = CType(i And 16777215, FreeImageAPI.RGBTRIPLE)
                Return pcf
            End If
        End If

        If x < 0 Or y < 0 Then
            pc.rgbtRed = preftransrgb.rgbRed
            pc.rgbtBlue = preftransrgb.rgbBlue
            pc.rgbtGreen = preftransrgb.rgbGreen
            Return False
        End If

        If pixdib <> dib Then
            'something changed
            pixdib = dib
            pixcols = FreeImageAPI.FreeImage.GetColorsUsed(dib)
            pixbpp = FreeImageAPI.FreeImage.GetBPP(dib)
            If pixcols = 0 Then
                'figure what palette
            Else
                Try
                    pixpal = New FreeImageAPI.Palette(dib)
                    pal = pixpal.AsArray
                    av = FreeImageAPI.FreeImage.GetTransparentIndex(dib)
                Catch
                    Dim jdib As FreeImageAPI.FIBITMAP
                    ' This path converts to 24 bits rather than 32, so afterwards pixbpp = 24 and
                    ' no alpha test is made.
                    jdib = FreeImageAPI.FreeImage.ConvertTo24Bits(fidib)
                    If jdib.IsNull Then
                        lmsgbox("Unable to convert palette")
                        End
                    End If
                    FreeImageAPI.FreeImage.Unload(fidib)
                    fidib = jdib
                    pixcols = 0
                    pixbpp = 24
                End Try
            End If
        End If

        If pixcols = 0 Then
            pixel_colour24 = FreeImageAPI.FreeImage.GetPixelColor(dib, x, y, pcc)
            ' The packed 32-bit value is masked to its low 24 bits to form the triple. For 32-bit
            ' bitmaps the top byte (alpha) is checked separately, and zero means the key colour.
            i = pcc
            pc = CType(i And 16777215, FreeImageAPI.RGBTRIPLE)
            If pixbpp = 32 Then
                i = i >> 24
                If i = 0 Then
                    pc.rgbtRed = preftransrgb.rgbRed
                    pc.rgbtBlue = preftransrgb.rgbBlue
                    pc.rgbtGreen = preftransrgb.rgbGreen
                End If
            End If
        Else
            pixel_colour24 = FreeImageAPI.FreeImage.GetPixelIndex(dib, x, y, ind)
            ' An index equal to the transparent index gives the key colour; any other index is
            ' looked up in pal and masked to RGB.
            If ind = av Then
                pc.rgbtRed = preftransrgb.rgbRed
                pc.rgbtBlue = preftransrgb.rgbBlue
                pc.rgbtGreen = preftransrgb.rgbGreen
            Else
                i = pal(ind)
                pc = CType(i And 16777215, FreeImageAPI.RGBTRIPLE)
            End If
        End If

    End Function

    ''' <summary>
    ''' Writes one pixel at crop-shifted coordinates. VM images go to VMImage, and negative
    ''' positions are refused with False rather than passed to FreeImage.
    ''' </summary>
    Function Set_Pixel_Colour(dib As FreeImageAPI.FIBITMAP, xx As Integer, yy As Integer, ByRef pc As FreeImageAPI.RGBQUAD) As Boolean
        Dim x As Integer, y As Integer
        x = xx + cropoffx
        y = yy - cropoffy

        '''''''''''''''''''''''''''''''
        If dib = VMImage.FIDIBVM Then Return VMImage.vmImage_SetPixelcolour(x, y, pc)
        '''''''''''''''''''''''''''''''

        If x < 0 Or y < 0 Then
            Return False
        End If

        Set_Pixel_Colour = FreeImageAPI.FreeImage.SetPixelColor(dib, x, y, pc)
    End Function

    ''' <summary>
    ''' Format follows the current culture, so a comma decimal separator is swapped for a point.
    ''' Example: 3.5 with "0.00" gives "3,50" under a comma locale and "3.50" after Replace.
    ''' </summary>
    Function lformat(v As Double, s As String) As String
        'used to convert floating point format to always use . as decimal pt

        lformat = Replace(Format(v, s), ",", ".")
    End Function

    ''' <summary>
    ''' Turns a Double into text with a point decimal, a leading zero, and at most 12 characters (or
    ''' a shortened mantissa when there is an exponent).
    ''' </summary>
    Public Function lstr(v As Double) As String
        Dim u As Integer

        lstr = Trim(Replace(Str(v), ",", "."))
        ' Str writes 0.5 as ".5" and -0.5 as "-.5" (plus a leading space, removed by Trim), so a
        ' zero is inserted to give "0.5" and "-0.5".
        If Left(lstr, 1) = "." Then lstr = "0" & lstr
        If Left(lstr, 2) = "-." Then lstr = "-0" & Mid(lstr, 2)
        ' Long results are cut without rounding. With an exponent, at most the first 10 characters
        ' of the mantissa are kept: 1.23456789012345E-05 becomes 1.23456789E-05.
        If Len(lstr) > 12 Then
            u = InStr(LCase(lstr), "e")
            If u = 0 Then
                lstr = Left(lstr, 12)
            Else
                lstr = Left(lstr, min(10, u - 1)) & Mid(lstr, u)
            End If
        End If
    End Function

    ''' <summary>
    ''' Same decimal-point handling as lstr, but rounded to Single precision first, giving shorter
    ''' text and no length cap.
    ''' </summary>
    Public Function lsstr(v As Double) As String
        lsstr = Trim(Replace(Str(CSng(v)), ",", "."))
    End Function

    ''' <summary>
    ''' Draws a red, fully opaque cross 21 pixels across with tapering 5-pixel-wide arms, centred on
    ''' chx,chy. Rows are flipped with Height - y, and each pixel is clipped by setpixel.
    ''' </summary>
    Public Sub crosshairs(chdib As FreeImageAPI.FIBITMAP, Height As Integer, chx As Integer, chy As Integer)
        'Set_Pixel_Colour a 1 pixel wide cross on the current image centered at pixel chx,chy
        Dim i As Integer, j As Integer, stg(5) As String, red As FreeImageAPI.RGBQUAD
        red.rgbBlue = 0
        red.rgbGreen = 0
        red.rgbRed = 255
        red.rgbReserved = 255
        ' Each pattern string covers offsets -10 to 10 along an arm, and the five strings cover
        ' offsets -2 to 2 across it. The middle string leaves zeros two pixels either side of the
        ' centre, so the target point shows with a small gap around it.
        stg(1) = "111100000000000001111"
        stg(2) = "111111000000000111111"
        stg(3) = "111111110010011111111"
        stg(4) = stg(2)
        stg(5) = stg(1)
        For i = -10 To 10
            For j = -2 To 2
                If Mid(stg(j + 3), i + 11, 1) = "1" Then
                    setpixel(chdib, i + chx, Height - (j + chy), red)
                End If
            Next
        Next

        ' Same pattern with the axes swapped, which draws the vertical arm.
        For i = -2 To 2
            For j = -10 To 10
                If Mid(stg(i + 3), j + 11, 1) = "1" Then
                    setpixel(chdib, i + chx, Height - (j + chy), red)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes a pixel only inside the bitmap. Unlike Set_Pixel_Colour, it applies no crop offset
    ''' and does not handle VM images.
    ''' </summary>
    Public Sub setpixel(sdib As FreeImageAPI.FIBITMAP, x As Integer, y As Integer, red As FreeImageAPI.RGBQUAD)
        If x < 0 Or y < 0 Then Exit Sub
        If x < FreeImageAPI.FreeImage.GetWidth(sdib) And y < FreeImageAPI.FreeImage.GetHeight(sdib) Then
            FreeImageAPI.FreeImage.SetPixelColor(sdib, x, y, red)
        End If
    End Sub

    ''' <summary>
    ''' For linewidth above 5, draws a band of ten parallel lines at perpendicular offsets of ±1, ±3
    ''' … ±9 pixels. Only pixels at least tthresh bright are recoloured to tcolour, so darker map
    ''' detail shows through.
    ''' </summary>
    Public Sub drawline(chdib As FreeImageAPI.FIBITMAP, high As Integer, ByRef chx As Single, ByRef chy As Single, ByRef chxx As Single, ByRef chyy As Single, linewidth As Short, ByRef dd As Integer)
        'draw line on image from chx,chy to chxx,chyy
        'high=image height
        'linewidth<6 is drawn by drawlinea

        Dim i As Integer, j As Integer, x As Integer, y As Integer, xw As Integer, linegap As Integer, rri As FreeImageAPI.RGBQUAD, a As Single

        If linewidth <= 5 Then

            drawlinea(chdib, high, chx, chy, chxx, chyy, linewidth, dd)
            Exit Sub

        End If

        xw = FreeImageAPI.FreeImage.GetWidth(chdib)
        ' The length is rounded to whole pixels, and the path is walked in that many plus one
        ' steps. Example: from (0,0) to (3,4) the length is 5, giving steps i = 0 to 5. A zero
        ' length draws nothing.
        linegap = Math.Sqrt(((chxx - chx) ^ 2) + ((chyy - chy) ^ 2))
        If linegap = 0 Then Exit Sub

        For i = 0 To linegap
            For j = -10 To 10
                ' j Mod 2 is non-zero only for odd j (negative odd values give -1), so just odd
                ' offsets are drawn.
                If j Mod 2 Then
                    a = j
                    ' (-(dy), dx) / length is the unit normal to the line, so each odd j shifts
                    ' the point j pixels sideways from the centre line.
                    x = chx + (chxx - chx) * i / linegap - ((chyy - chy) * (a) / linegap)
                    y = chy + (chyy - chy) * i / linegap + ((chxx - chx) * (a) / linegap)
                    If x >= 0 And x <= xw And y >= 0 And y <= high Then
                        If FreeImageAPI.FreeImage.GetPixelColor(chdib, x, high - y, rri) Then x = x
                        ' Red, green and blue are summed as Integer, so the total can reach 765
                        ' without Byte overflow.
                        If CInt(rri.rgbRed) + rri.rgbGreen + rri.rgbBlue >= tthresh Then
                            If FreeImageAPI.FreeImage.SetPixelColor(chdib, x, high - y, tcolour) Then x = x
                        End If
                    End If

                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Stamps copies of icon tdib along the segment, rotated to face the direction from the last
    ''' placed icon (tix,tiy) to the segment end. dd and tleft carry over between calls, so icon
    ''' spacing stays even across consecutive segments of one track.
    ''' </summary>
    Public Sub trackicons(chdib As FreeImageAPI.FIBITMAP, high As Integer, ByRef chx As Single, ByRef chy As Single, ByRef chxx As Single, ByRef chyy As Single, ByRef dd As Integer, tdib As FreeImageAPI.FIBITMAP)
        'draw track icons on image from chx,chy to chxx,chyy
        'high=image height
        'step resolution according to size of icon image

        Dim i As Integer, x As Integer, y As Integer, xs As Integer
        Dim idist As Single, ddst As Integer, ldib As FreeImageAPI.FIBITMAP, ang As Single

        ' The spacing unit is the icon's mean side. An icon is stamped once dd reaches CInt(ddst *
        ' 3.3): for a 20 by 20 icon, every 66 one-pixel steps.
        ddst = (FreeImageAPI.FreeImage.GetWidth(tdib) + FreeImageAPI.FreeImage.GetHeight(tdib)) / 2

        If chyy - tiy <> 0 Then
            ang = Math.Atan2(chyy - tiy, chxx - tix)
        Else
            ' When the end point is level with the last icon, the angle is 180 * kdeg2rad if the
            ' last icon lies to its left, and 0 otherwise.
            If tix < chxx Then ang = 180 * kdeg2rad Else ang = 0
        End If
        ang *= -1
        ' FreeImage.Rotate takes an angle in degrees, so the negated Atan2 result is divided by
        ' kdeg2rad before the call. The rotated copy is unloaded on both exit paths.
        ldib = FreeImageAPI.FreeImage.Rotate(tdib, ang / kdeg2rad, preftransrgb)

        ' The leftover fraction is added before truncating. Example: a 10.7-pixel segment with
        ' tleft = 0.5 gives 11 steps and leaves 0.2 for the next call.
        idist = Math.Sqrt(((chxx - chx) ^ 2) + ((chyy - chy) ^ 2)) + tleft
        xs = Int(idist)
        tleft = idist - xs

        If xs = 0 Then
            FreeImageAPI.FreeImage.Unload(ldib)
            Exit Sub
        End If

        For i = 1 To xs

            dd = dd + 1

            ' Once the spacing count is reached, the icon is placed at the current step, tix and
            ' tiy move there so the next rotation is measured from it, and dd restarts from zero.
            If dd >= CInt(ddst * 3.3) Then
                x = CInt(chx + (i / xs) * (chxx - chx))
                y = chy + (i / xs) * (chyy - chy)
                iconmark(chdib, high, x, y, ldib, True)
                tix = x
                tiy = y
                dd = 0
            End If

        Next

        FreeImageAPI.FreeImage.Unload(ldib)

    End Sub

    ''' <summary>
    ''' Draws a small filled shape in tcolour centred on chx,chy. Its rows "00100", "01110", "11111"
    ''' form a diamond five pixels across. Y is flipped with high - y.
    ''' </summary>
    Public Sub makemark(chdib As FreeImageAPI.FIBITMAP, high As Integer, chx As Integer, chy As Integer)
        'make a 5 pixel '+' at chx,chy
        'high=image height

        Dim i As Integer, j As Integer, stg(5) As String, wdd As Integer

        stg(1) = "00100"
        stg(2) = "01110"
        stg(3) = "11111"
        stg(4) = stg(2)
        stg(5) = stg(1)
        wdd = FreeImageAPI.FreeImage.GetWidth(chdib)
        For i = -2 To 2
            For j = -2 To 2
                If Mid(stg(j + 3), i + 3, 1) = "1" Then
                    ' Bounds are checked in unflipped coordinates. Set_Pixel_Colour then applies
                    ' the crop offsets and refuses negative results.
                    If i + chx >= 0 And i + chx <= wdd And j + chy >= 0 And j + chy <= high Then
                        If Set_Pixel_Colour(chdib, i + chx, high - (j + chy), tcolour) Then i = i
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Copies the non-white pixels of tdib onto chdib, centred on chx,chy. With ticon set, each
    ''' copied pixel is painted tcolour instead of its own colour, so the icon shape takes the track
    ''' colour.
    ''' </summary>
    Public Sub iconmark(chdib As FreeImageAPI.FIBITMAP, high As Integer, chx As Integer, chy As Integer, tdib As FreeImageAPI.FIBITMAP, ticon As Boolean)
        'make a track icon from tdib at chx,chy, use tcolour as thresh
        'high=image height

        Dim i As Integer, j As Integer, pc As FreeImageAPI.RGBQUAD, wdd As Integer, wdt As Integer, htt As Integer, chx2 As Integer, chy2 As Integer, pce As FreeImageAPI.RGBQUAD
        wdd = FreeImageAPI.FreeImage.GetWidth(chdib)
        wdt = FreeImageAPI.FreeImage.GetWidth(tdib)
        htt = FreeImageAPI.FreeImage.GetHeight(tdib)

        For i = 0 To wdt - 1
            For j = 0 To htt - 1
                ' Icon columns run left to right, and icon row j is placed at chy + htt/2 - j
                ' before the usual high - y flip.
                chx2 = chx + i - Int(wdt / 2)
                chy2 = chy + Int(htt / 2) - j
                FreeImageAPI.FreeImage.GetPixelColor(tdib, i, j, pc)
                ' A pixel counts as background when red + green + blue is 750 or more.
                ' (250,250,250) is skipped, (249,250,250) is copied.
                If CInt(pc.rgbRed) + pc.rgbGreen + pc.rgbBlue < 750 Then
                    If chx2 >= 0 And chy2 >= 0 And chx2 < wdd And chy2 < high Then
                        If ticon Then pc = tcolour
                        If pixel_colour(chdib, chx2, high - chy2, pce) Then i = i
                        If Set_Pixel_Colour(chdib, chx2, high - chy2, pc) Then i = i
                    End If
                End If
            Next
        Next

    End Sub

    Public Function addpoint(pixx As Integer, pixy As Integer) As Boolean
        'accepts pixel coordinates for calibration
        'coordinates are checked for sanity on exit from Form5.

        pix(jpts + 1) = min(pixx, iwide - 1)
        ' Positions beyond the image are clamped to the last column or row; values below zero are
        ' not clamped here.
        piy(jpts + 1) = min(pixy, ihigh - 1)
        ' The dialog title and j45 both carry the number of the point being entered.
        form45title = {"Calibration point " & CStr(jpts + 1)}
        j45 = jpts + 1
        ' caltype 1 uses Form5 and caltypes 2 to 5 use Form4. Any other caltype shows no dialog,
        ' and the result is whatever form45OK already held.
        If caltype = 1 Then Form5.ShowDialog()
        If caltype = 2 Then Form4.ShowDialog()
        If caltype = 3 Then Form4.ShowDialog()
        If caltype = 4 Then Form4.ShowDialog()
        If caltype = 5 Then Form4.ShowDialog()

        ' jpts advances only when form45OK is true after the dialog, so a cancelled point leaves
        ' its slot to be overwritten next time.
        If form45OK Then jpts = jpts + 1
        addpoint = form45OK
    End Function

    ''' <summary>
    ''' Adjusts every pixel's channels. With dmult = -1 it stretches the range 32–224 to 0–255. Any
    ''' other dmult scales each channel's distance from 252 by dmult, so values below 1 push colours
    ''' toward 252 and values above 1 push them away from it. Palettised bitmaps are first converted
    ''' to 24 bits, and the new handle is returned through ddib.
    ''' </summary>
    Sub darken(ByRef ddib As FreeImageAPI.FIBITMAP, dmult As Single)
        'darkens image if dmult<0,lightens if dmult>0. Done from the reduced colour palette image.

        Dim x As Integer, y As Integer, pc As FreeImageAPI.RGBQUAD, wwide As Integer, hhigh As Integer, iip As Integer

        ' The VM handle has no FreeImage size, so the loaded image's iwide and ihigh are used
        ' instead.
        If ddib.Equals(VMImage.FIDIBVM) Then
            'VM
            hhigh = ihigh
            wwide = iwide
        Else
            hhigh = FreeImageAPI.FreeImage.GetHeight(ddib)
            wwide = FreeImageAPI.FreeImage.GetWidth(ddib)
            ' The original bitmap is unloaded after conversion, so callers must take the replaced
            ' ddib and drop any other copy of the old handle.
            If FreeImageAPI.FreeImage.GetColorsUsed(ddib) <> 0 Then
                'convert pics with an unsupported palette
                Dim jdib As FreeImageAPI.FIBITMAP
                jdib = FreeImageAPI.FreeImage.ConvertTo24Bits(ddib)
                FreeImageAPI.FreeImage.Unload(ddib)
                ddib = jdib
            End If
        End If
        Form1.ProgressBar1.Minimum = 0
        Form1.ProgressBar1.Maximum = wwide
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = True

        For x = 0 To wwide - 1
            Form1.ProgressBar1.Value = x
            Application.DoEvents()
            For y = 0 To hhigh - 1
                pixel_colour(ddib, x, y, pc)
                ' Example: a channel of 128 becomes (128 - 32) * 255 / 192 = 127.5, stored as 128.
                ' Values under 32 become 0, and values over 224 become 255.
                If dmult = -1 Then
                    'map so 32 goes to 0 and 224 goes to 255
                    iip = pc.rgbRed
                    If iip < 32 Then
                        iip = 0
                    ElseIf iip > 224 Then
                        iip = 255
                    Else
                        iip = (iip - 32) * 255 / 192
                    End If
                    pc.rgbRed = iip
                    iip = pc.rgbBlue
                    If iip < 32 Then
                        iip = 0
                    ElseIf iip > 224 Then
                        iip = 255
                    Else
                        iip = (iip - 32) * 255 / 192
                    End If
                    pc.rgbBlue = iip
                    iip = pc.rgbGreen
                    If iip < 32 Then
                        iip = 0
                    ElseIf iip > 224 Then
                        iip = 255
                    Else
                        iip = (iip - 32) * 255 / 192
                    End If
                    pc.rgbGreen = iip

                Else
                    'day display
                    iip = pc.rgbRed
                    ' Example: with dmult = 0.5, 100 becomes 252 - 152 * 0.5 = 176; with dmult =
                    ' 2, 200 becomes 252 - 104 = 148. Results are clamped to 0–255.
                    iip = 252 - ((252 - iip) * dmult)
                    If iip < 0 Then iip = 0
                    If iip > 255 Then iip = 255
                    pc.rgbRed = iip

                    iip = pc.rgbBlue
                    iip = 252 - ((252 - iip) * dmult)
                    If iip < 0 Then iip = 0
                    If iip > 255 Then iip = 255
                    pc.rgbBlue = iip

                    iip = pc.rgbGreen
                    iip = 252 - ((252 - iip) * dmult)
                    If iip < 0 Then iip = 0
                    If iip > 255 Then iip = 255
                    pc.rgbGreen = iip

                End If
                Set_Pixel_Colour(ddib, x, y, pc)
            Next y
        Next x
        Form1.ProgressBar1.Visible = False

    End Sub

    ''' <summary>
    ''' Two passes over the image. The first finds each channel's lowest and highest value; the
    ''' second stretches each channel linearly so that its lowest becomes 0 and its highest becomes
    ''' 255. Palettised bitmaps are converted to 24 bits first, as in darken.
    ''' </summary>
    Sub contrast(ByRef ddib As FreeImageAPI.FIBITMAP)
        'rescales the images colours to get maximum contrast

        Dim x As Integer, y As Integer, pc As FreeImageAPI.RGBQUAD, wwide As Integer, hhigh As Integer, jdib As FreeImageAPI.FIBITMAP
        Dim maxr As Integer = 256, minr As Integer = 0, maxg As Integer = 256, ming As Integer = 0, maxb As Integer = 256, minb As Integer = 0
        If ddib.Equals(VMImage.FIDIBVM) Then
            'VM
            hhigh = ihigh
            wwide = iwide
        Else
            hhigh = FreeImageAPI.FreeImage.GetHeight(ddib)
            wwide = FreeImageAPI.FreeImage.GetWidth(ddib)
            If FreeImageAPI.FreeImage.GetColorsUsed(ddib) <> 0 Then
                'convert pics with an unsupported palette
                jdib = FreeImageAPI.FreeImage.ConvertTo24Bits(ddib)
                FreeImageAPI.FreeImage.Unload(ddib)
                ddib = jdib
            End If
        End If

        Form1.ProgressBar1.Minimum = 0
        Form1.ProgressBar1.Maximum = wwide
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = True

        For x = 0 To wwide - 1
            Form1.ProgressBar1.Value = x \ 2
            Application.DoEvents()
            For y = 0 To hhigh - 1
                pixel_colour(ddib, x, y, pc)
                ' maxr, maxg and maxb track the smallest value seen and minr, ming and minb the
                ' largest, starting from 256 and 0.
                maxr = min(pc.rgbRed, maxr)
                minr = max(pc.rgbRed, minr)
                maxg = min(pc.rgbGreen, maxg)
                ming = max(pc.rgbGreen, ming)
                maxb = min(pc.rgbBlue, maxb)
                minb = max(pc.rgbBlue, minb)
            Next y
        Next x

        For x = 0 To wwide - 1
            Form1.ProgressBar1.Value = wwide \ 2 + x \ 2
            Application.DoEvents()
            For y = 0 To hhigh - 1
                pixel_colour(ddib, x, y, pc)
                ' Example: red ranging 40–200 maps 120 to (80 * 255) / 160 = 127.5, stored as 128.
                ' A channel holding one value everywhere is left unchanged.
                If maxr <> minr Then pc.rgbRed = ((pc.rgbRed - maxr) * 255) / (minr - maxr)
                If maxg <> ming Then pc.rgbGreen = ((pc.rgbGreen - maxg) * 255) / (ming - maxg)
                If maxb <> minb Then pc.rgbBlue = ((pc.rgbBlue - maxb) * 255) / (minb - maxb)
                Set_Pixel_Colour(ddib, x, y, pc)
            Next y
        Next x
        Form1.ProgressBar1.Visible = False

    End Sub

    ''' <summary>
    ''' Reads the applied screen DPI for the current user and converts it to dots per metre, falling
    ''' back to 3780 when the value is missing or zero.
    ''' </summary>
    Function dots_per_metre() As Integer
        'returns the screen dots per metre

        Dim rv As String, t As Decimal
        dots_per_metre = 3780
        Try
            ' A missing key makes OpenSubKey return Nothing, and the call on it then throws, which
            ' the Catch turns into a log line and the default.
            t = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Control Panel\Desktop\WindowMetrics").GetValue("AppliedDPI")
            ' Dividing by 0.0254 metres per inch: 96 dpi gives 3779.5, rounded to 3780; 120 dpi
            ' gives 4724.
            dots_per_metre = CType(t / 0.0254, Integer)
            ldisptt("gdpm=" & CStr(dots_per_metre) & " " & CStr(gdpm))
        Catch ex As Exception
            ldisptt("registry exception")
        End Try
        If dots_per_metre = 0 Then dots_per_metre = 3780
    End Function

    ''' <summary>
    ''' Returns the current user's UseDpiScaling registry value, or 0 on Windows versions numbered 5
    ''' or lower and when the value cannot be read.
    ''' </summary>
    Function dpi_scaling() As Integer
        'returns Windows claimed dpi scaling used

        Dim rv As String, t As Integer
        If Environment.OSVersion.Version.Major > 5 Then
            Try
                t = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\DWM").GetValue("UseDpiScaling")
                ldisptt("dpiscaling=" & CStr(t))
                dpi_scaling = t
            Catch ex As Exception
                ldisptt("registry exception : UseDpiScaling")
                dpi_scaling = 0
            End Try
        Else
            dpi_scaling = 0
        End If

    End Function

    ''' <summary>
    ''' Sharpens dib in place: each pixel is pushed away from a 5 by 5 weighted blur of its
    ''' neighbours by factor a. A five-column cache of source pixels lets the blur read values from
    ''' before the pass changes them. Only full-colour bitmaps are accepted.
    ''' </summary>
    Public Sub unsharp(dib As FreeImageAPI.FIBITMAP, Optional a As Single = 0.6, Optional bar As Boolean = False)
        'unsharp a by sharpmult on dib
        'bar set to show progress bar
        'solid background needs to be removed before calling

        Dim wwide As Integer, hhigh As Integer, yy(,,) As Integer, xx As Integer, yf As Integer, pc As FreeImageAPI.RGBQUAD
        Dim jj As Integer, ii As Integer, cc As Integer, d0 As Single, d1 As Single, d2 As Single, linecord(4) As Integer, ip As Integer, ipl As Integer
        Dim guass_sum As Single, gauss(4, 4) As Single, samp(3) As Single

        If dib.Equals(VMImage.FIDIBVM) Then
            wwide = iwide
            hhigh = ihigh
        Else
            If FreeImageAPI.FreeImage.GetColorsUsed(dib) <> 0 Then
                MsgBox("Can only sharpen full colour image")
                Exit Sub
            End If
            wwide = FreeImageAPI.FreeImage.GetWidth(dib)
            hhigh = FreeImageAPI.FreeImage.GetHeight(dib)
        End If

        ' The cache is indexed by slot (0–4), row and channel 1–3 for red, green and blue.
        ReDim yy(4, hhigh, 3)

        build_gauss_blur(gauss, guass_sum)

        'init lucacheline
        For xx = 0 To 4
            ' Slots 0–4 start with columns 0–4, and linecord starts as the identity map from
            ' kernel column to slot.
            linecord(xx) = xx
            ip = 4
            For yf = 0 To hhigh
                FreeImageAPI.FreeImage.GetPixelColor(dib, xx, yf, pc)
                yy(xx, yf, 1) = pc.rgbRed
                yy(xx, yf, 2) = pc.rgbGreen
                yy(xx, yf, 3) = pc.rgbBlue
            Next yf
        Next xx

        If bar Then
            Form1.ProgressBar1.Minimum = 0
            Form1.ProgressBar1.Maximum = wwide
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Visible = True
        End If

        ' Columns and rows within two pixels of the edge are not written, because the kernel would
        ' reach outside the image there.
        For xx = 2 To wwide - 2

            If bar Then Form1.ProgressBar1.Value = xx
            If bar Then If xx Mod 10 = 0 Then Application.DoEvents()

            For yf = 2 To hhigh - 2
                samp(1) = 0
                samp(2) = 0
                samp(3) = 0

                ' Sums the cached colours weighted by the gauss table. Dividing by its total
                ' (10.6) turns the sum into a weighted mean.
                For jj = 0 To 4
                    ipl = linecord(jj)
                    For ii = 0 To 4
                        For cc = 1 To 3
                            samp(cc) = samp(cc) + yy(ipl, yf + ii - 2, cc) * gauss(jj, ii)
                        Next cc
                    Next ii
                Next jj


                pixel_colour(dib, xx, yf, pc)
                pc.rgbReserved = 0

                d0 = pc.rgbRed
                d1 = samp(1) / guass_sum
                ' Example: original 100 and blur 80 with a = 0.6 give 100 + 20 * 0.6 = 112;
                ' original 10 and blur 40 give -8, clamped to 0.
                d2 = d0 + ((d0 - d1) * a)
                If d2 < 0 Then d2 = 0
                If d2 > 255 Then d2 = 255
                pc.rgbRed = d2

                d0 = pc.rgbGreen
                d1 = samp(2) / guass_sum
                d2 = d0 + ((d0 - d1) * a)
                If d2 < 0 Then d2 = 0
                If d2 > 255 Then d2 = 255
                pc.rgbGreen = d2

                d0 = pc.rgbBlue
                d1 = samp(3) / guass_sum
                d2 = d0 + ((d0 - d1) * a)
                If d2 < 0 Then d2 = 0
                If d2 > 255 Then d2 = 255
                pc.rgbBlue = d2

                pc.rgbReserved = 0
                Set_Pixel_Colour(dib, xx, yf, pc)
            Next yf

            'update linecache
            For ii = 0 To 4
                ' Every linecord entry drops by one. The entry that wraps from 0 to 4 names slot
                ' ip, which held the oldest cached column, and that slot is refilled with column
                ' xx + 3. The cache therefore always holds the five consecutive columns around the
                ' next xx.
                linecord(ii) = linecord(ii) - 1
                If linecord(ii) = -1 Then
                    linecord(ii) = 4
                    ip = ii
                End If
            Next ii

            ' The cache is filled straight from FreeImage, without the crop offset that
            ' pixel_colour and Set_Pixel_Colour apply.
            If xx < wwide - 3 Then
                For yf = 0 To hhigh - 1
                    FreeImageAPI.FreeImage.GetPixelColor(dib, xx + 3, yf, pc)
                    yy(ip, yf, 1) = pc.rgbRed
                    yy(ip, yf, 2) = pc.rgbGreen
                    yy(ip, yf, 3) = pc.rgbBlue
                Next yf
            End If

        Next xx
        If bar Then Form1.ProgressBar1.Visible = False
        ReDim yy(1, 1, 1)

    End Sub

    ''' <summary>
    ''' Fills a symmetric 5 by 5 weight table, peaking at 1.0 in the centre, and returns the sum of
    ''' all its weights.
    ''' </summary>
    Private Sub build_gauss_blur(ByRef gauss As Single(,), ByRef gauss_sum As Single)
        'builds gaussian blur

        Dim xx As Short, ii As Short

        gauss(0, 0) = 0.1
        gauss(0, 1) = 0.3
        gauss(0, 2) = 0.5
        gauss(0, 3) = 0.3
        gauss(0, 4) = 0.1

        gauss(1, 0) = 0.3
        gauss(1, 1) = 0.5
        gauss(1, 2) = 0.7
        gauss(1, 3) = 0.5
        gauss(1, 4) = 0.3

        gauss(2, 0) = 0.5
        gauss(2, 1) = 0.7
        gauss(2, 2) = 1.0
        gauss(2, 3) = 0.7
        gauss(2, 4) = 0.5


        ' Rows 3 and 4 copy rows 1 and 0, which makes the table mirror-symmetric top to bottom.
        For xx = 0 To 1
            For ii = 0 To 4
                gauss(4 - xx, ii) = gauss(xx, ii)
            Next ii
        Next xx

        ' The rows sum to 1.3, 2.3 and 3.4, so gauss_sum = 2 * 1.3 + 2 * 2.3 + 3.4 = 10.6.
        gauss_sum = 0.0
        For xx = 0 To 4
            For ii = 0 To 4
                gauss_sum = gauss_sum + gauss(xx, ii)
            Next ii
        Next xx
    End Sub

    ''' <summary>
    ''' For a palettised dib, makes transcolour its transparent colour. Every palette entry with
    ''' that RGB is flagged, and the first one becomes the transparent index. The full-colour dib24
    ''' is then checked at each flagged pixel, so that only pixels truly of that colour keep the
    ''' transparent index.
    ''' </summary>
    Public Sub MakeTrans(dib As FreeImageAPI.FIBITMAP, dib24 As FreeImageAPI.FIBITMAP, transcolour As FreeImageAPI.RGBQUAD)
        'Converts from palettised to transparent with supplied colour transparent
        'largely None to transcolour

        Dim x As Integer, y As Integer, w As Integer, h As Integer, colcnt As ULong, clr As FreeImageAPI.RGBQUAD
        Dim npal(256) As Byte, j As Integer, i As Integer, t As Integer, dd As Boolean, c As Byte
        Dim palecol(255) As FreeImageAPI.RGBQUAD, ctr As UInteger
        w = FreeImageAPI.FreeImage.GetWidth(dib)
        h = FreeImageAPI.FreeImage.GetHeight(dib)
        colcnt = FreeImageAPI.FreeImage.GetColorsUsed(dib)
        ctr = transcolour
        ctr = CType(ctr And 16777215, UInteger)

        If colcnt <> 0 Then

            ' j remains -1 when no palette entry matches, and then the bitmap is left unchanged.
            j = -1 'set to palette index of transcolour
            palecol = New FreeImageAPI.Palette(dib).AsArray
            For i = 0 To 255
                ' Palette entries are compared on their low 24 bits, so alpha differences do not
                ' stop a match.
                If CType(palecol(i).uintValue And 16777215, UInteger) = ctr Then
                    If j = -1 Then j = i 'first(?) occurence on pallette
                    npal(i) = 255 'mark it as transparent
                Else
                    npal(i) = 0
                    palecol(i).rgbReserved = 255
                End If
            Next
            If j <> -1 Then
                FreeImageAPI.FreeImage.SetTransparentIndex(dib, j)
                For x = 0 To w - 1
                    For y = 0 To h - 1
                        dd = FreeImageAPI.FreeImage.GetPixelIndex(dib, x, y, c)
                        If Not dd Then lmsgbox("MAketrans pixelindex1")
                        If npal(c) = 255 Then
                            dd = FreeImageAPI.FreeImage.GetPixelColor(dib24, x, y, clr)
                            ' A pixel whose index was flagged but whose true colour in dib24
                            ' differs is moved to index j + 1. A pixel truly of the key colour is
                            ' set to index j.
                            If CType(clr.uintValue And 16777215, UInteger) <> ctr Then
                                dd = FreeImageAPI.FreeImage.SetPixelIndex(dib, x, y, CType(j + 1, Byte))
                            Else
                                dd = FreeImageAPI.FreeImage.SetPixelIndex(dib, x, y, CType(j, Byte))
                            End If
                            If Not dd Then lmsgbox("Maketrans pixelindex2")
                        End If
                    Next y
                Next x
            End If
        Else
            'ponder
            'fidib converted to 32bpp, dib is as-is
        End If
    End Sub

    ''' <summary>
    ''' Draws n as two digits in black on a yellow p by p square, saves it as a PNG in local
    ''' application data, and reloads it through FreeImage as a new 24-bit bitmap that the caller
    ''' owns.
    ''' </summary>
    Friend Function number_icon(n As Integer, p As Integer) As FreeImageAPI.FIBITMAP
        'Get icon for n from disk, resize to p
        'overlay number n using drawstring
        Dim loadition As String, d As Integer, myfont As Font, mybrush As SolidBrush, mybrush2 As SolidBrush, rectf As Rectangle, myrect As PointF
        Dim mybmp As Bitmap, mygr As Graphics, myfib As FreeImageAPI.FIBITMAP, rti As FreeImageAPI.FIBITMAP

        loadition = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\number.png"
        d = p

        ' Font size and text position scale with p against a base of 30: p = 30 gives 12-point
        ' text at (4, 7), p = 60 gives 24-point at (8, 14).
        myfont = New System.Drawing.Font("Arial", Int(12 * d / 30))
        mybrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromName("Black"))
        mybrush2 = New System.Drawing.SolidBrush(System.Drawing.Color.FromName("Yellow"))
        myrect = New PointF(4, Int(7 * d / 30))
        mybmp = New Bitmap(CInt(d), CInt(d))

        mygr = Graphics.FromImage(mybmp)

        rectf.X = 0
        rectf.Y = 0
        rectf.Width = d
        rectf.Height = d
        mybrush2.Color = System.Drawing.Color.White
        mygr.FillRectangle(mybrush2, rectf)
        'overlay tile if useitl
        mybrush2.Color = System.Drawing.Color.FromName("Yellow")
        mygr.FillRectangle(mybrush2, rectf)

        myrect.X = Int(4 * d / 30)

        ' The "00" format pads single digits, so 7 is drawn as "07".
        mygr.DrawString(Format(n, "00"), myfont, mybrush, myrect)
        ' Through a FileStream, which takes the Windows path on every platform.
        Using fs As New System.IO.FileStream(loadition, System.IO.FileMode.Create) : mybmp.Save(fs, System.Drawing.Imaging.ImageFormat.Png) : End Using
        ' The same file name is rewritten on every call, so the PNG on disk always holds the
        ' latest icon.
        myfib = FreeImageAPI.FreeImage.Load(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, loadition, 0)
        rti = FreeImageAPI.FreeImage.ConvertTo24Bits(myfib)
        FreeImageAPI.FreeImage.Unload(myfib)
        number_icon = rti
    End Function

    ''' <summary>
    ''' Like number_icon, but draws any string s in black on a white px by py rectangle, with the
    ''' font sized from the height py, and goes through its own PNG file.
    ''' </summary>
    Friend Function string_icon(s As String, px As Integer, py As Integer) As FreeImageAPI.FIBITMAP
        'overlay string s using drawstring
        Dim loadition As String, d As Integer, myfont As Font, mybrush As SolidBrush, mybrush2 As SolidBrush, rectf As Rectangle, myrect As PointF
        Dim mybmp As Bitmap, mygr As Graphics, myfib As FreeImageAPI.FIBITMAP, rti As FreeImageAPI.FIBITMAP

        loadition = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\string.png"
        d = py

        myfont = New System.Drawing.Font("Arial", Int(12 * d / 30))
        mybrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromName("Black"))
        mybrush2 = New System.Drawing.SolidBrush(System.Drawing.Color.FromName("White"))
        myrect = New PointF(4, Int(7 * d / 30))
        mybmp = New Bitmap(CInt(px), CInt(py))

        mygr = Graphics.FromImage(mybmp)

        rectf.X = 0
        rectf.Y = 0
        rectf.Width = px
        rectf.Height = py
        mybrush2.Color = System.Drawing.Color.White
        mygr.FillRectangle(mybrush2, rectf)
        'overlay tile if useitl
        mybrush2.Color = System.Drawing.Color.FromName("White")
        mygr.FillRectangle(mybrush2, rectf)

        myrect.X = Int(4 * d / 30)

        mygr.DrawString(s, myfont, mybrush, myrect)
        ' Through a FileStream, which takes the Windows path on every platform.
        Using fs As New System.IO.FileStream(loadition, System.IO.FileMode.Create) : mybmp.Save(fs, System.Drawing.Imaging.ImageFormat.Png) : End Using
        myfib = FreeImageAPI.FreeImage.Load(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, loadition, 0)
        rti = FreeImageAPI.FreeImage.ConvertTo24Bits(myfib)
        FreeImageAPI.FreeImage.Unload(myfib)
        string_icon = rti
    End Function

    ''' <summary>
    ''' Sign of r with zero treated as positive, so the result is always 1 or -1.
    ''' </summary>
    Friend Function plus_sign(r As Double) As Double
        If r = 0 Then
            plus_sign = 1
        Else
            plus_sign = Math.Sign(r)
        End If
    End Function

    ''' <summary>
    ''' Sends s as a query value to the registration service. A reply whose first byte is "x" shows
    ''' an invalid-key message and clears regok. Network failures, and an empty reply, are caught
    ''' and change nothing.
    ''' </summary>
    Friend Sub reglog(s As String)
        'logs version-number def registration

        Dim wdclient As New WebClient

        Dim st As String = "http://www.registration.example/cgi-bin/reglog.cgi?x=" & s

        Try
            Dim response As Byte() = wdclient.DownloadData(st)
            If response(0) = Asc("x") Then
                MsgBox("Invalid registration key (5)")
                regok = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Checks a registration value against a downloaded list. It returns False and sets keyoked
    ''' when the list contains the value's code followed by "x", True when the list downloads but
    ''' lacks it, and False on any failure.
    ''' </summary>
    Friend Function whitelist2(r As String) As Boolean
        'check if user is in whitelist2

        Dim wdclient As New WebClient
        Dim stp As String, str2 As String

        If comstr.Count Then Return False

        ' The code is the upper-cased Md5FromString result of a fixed prefix joined to r. Its
        ' first character picks which list file is fetched, and checkurl adjusts the path before
        ' the download.
        stp = UCase(Md5FromString("The0" & r))
        str2 = "http://www.registration.example/white" & Left(stp, 1) & ".txt"
        checkurl(str2)
        Try
            Dim response = wdclient.DownloadString(str2)
            If InStr(LCase(response), LCase(stp & "x")) Then
                keyoked = True
                Return False
            End If
            Return True
        Catch ex As Exception
            ' On a failed download lastvcheck moves back ten days, so the dtt test in whitelist no
            ' longer skips the next check.
            lastvcheck = lastvcheck.AddDays(-10)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the downloaded whitelist contains r followed by "x", compared without
    ''' case. It returns False when command arguments exist, when dtt is not later than lastvcheck,
    ''' or on any download error.
    ''' </summary>
    Friend Function whitelist(r As String) As Boolean
        'check if user is in whitelist

        Dim wdclient As New WebClient
        Dim str2 As String

        If comstr.Count Then Return False
        If dtt <= lastvcheck Then Return False
        str2 = "http://www.registration.example/mapping/whitelist.txt"

        Try
            Dim response = wdclient.DownloadString(str2)
            If InStr(LCase(response), LCase(r & "x")) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits to_parse into parts(1), parts(2)… by matching the template's characters one after
    ''' another as separators. Example: "12,34 N" with template ", " gives "12", "34", "N" and
    ''' returns 3. parts must already be sized; parts(0) is never used.
    ''' </summary>
    Friend Function text_parse(to_parse As String, inspace As Boolean, ptemplate As String, ByRef parts() As String) As Integer
        'parse to_parse according to ptemplate, place the parts in parts array, number them from 1 upwd according to ptemplate
        'inspace - if true use spaces between quote marks to seperate
        'returns number of parts used/present in template.

        Dim ii As Integer = 0, jj As Integer = 1

        ' Leading spaces are skipped before the first part starts.
        While Mid(to_parse, ii + 1, 1) = " "
            ii = ii + 1
        End While
        parts(1) = ""

        While ii <> Len(to_parse)
            ii = ii + 1

            ' Only the next unused template character is looked for, so once a comma has been
            ' matched, later commas are kept as ordinary characters of the current part.
            If Mid(to_parse, ii, 1) = Mid(ptemplate, jj, 1) Then

                jj = jj + 1
                ' A new part that would pass the end of parts stops the parse with a message and
                ' returns the count reached so far.
                If jj > UBound(parts) Then
                    lmsgbox("Parse terminated")
                    Return jj - 1
                End If

                parts(jj) = ""
                ' A space separator swallows any run of spaces. ii is stepped back one because the
                ' loop advances it again before reading.
                If Mid(to_parse, ii, 1) = " " Then
                    While Mid(to_parse, ii, 1) = " "
                        ii = ii + 1
                    End While
                    ii = ii - 1
                End If

            Else

                ' Without inspace, spaces inside a part are dropped rather than kept.
                If inspace Then
                    parts(jj) = CStr(parts(jj) & Mid(to_parse, ii, 1))
                Else
                    If Mid(to_parse, ii, 1) <> " " Then parts(jj) = CStr(parts(jj) & Mid(to_parse, ii, 1))
                End If
            End If
        End While
        text_parse = jj
    End Function

    ''' <summary>
    ''' Sets every pixel of dib to the key colour with alpha 0. It fills a one-row strip and pastes
    ''' that strip over each row, and ends the program if dib or the strip cannot be allocated.
    ''' </summary>
    Friend Sub freeimage_clear(ByRef dib As FreeImageAPI.FIBITMAP)
        Dim x As Integer, height As Integer, cdib As FreeImageAPI.FIBITMAP, c As FreeImageAPI.RGBQUAD
        Dim wide As Integer
        wide = FreeImageAPI.FreeImage.GetWidth(dib)
        height = FreeImageAPI.FreeImage.GetHeight(dib)
        c.rgbRed = preftransrgb.rgbRed
        c.rgbBlue = preftransrgb.rgbBlue
        c.rgbGreen = preftransrgb.rgbGreen
        c.rgbReserved = 0
        If dib.IsNull Then
            lmsgbox("dib is null - freeimage.clear")
            End
        End If
        ' The strip has the same bit depth as dib, so each row paste copies like-for-like.
        cdib = FreeImageAPI.FreeImage.Allocate(wide, 1, FreeImageAPI.FreeImage.GetBPP(dib))

        If cdib.IsNull Then
            lmsgbox("cdib is null")
            End
        End If

        For x = 1 To wide
            If Not (FreeImageAPI.FreeImage.SetPixelColor(cdib, x - 1, 0, c)) Then
                ' SetPixelColor is expected to fail on indexed strips, so failures are reported
                ' only above 8 bits per pixel.
                If FreeImageAPI.FreeImage.GetBPP(dib) > 8 Then lmsgbox("cdib set pixel color " & CStr(x))
            End If
        Next

        For x = 1 To height
            ' An alpha argument of 256 makes FreeImage paste without blending, so the strip
            ' replaces each row outright.
            If Not (FreeImageAPI.FreeImage.Paste(dib, cdib, 0, x - 1, 256)) Then lmsgbox("cdib paste " & CStr(x))
        Next

        FreeImageAPI.FreeImage.Unload(cdib)
    End Sub

    ''' <summary>
    ''' Unloads dib and nulls the caller's handle, except for null handles and the shared dibtile
    ''' and dib520 bitmaps, which stay loaded.
    ''' </summary>
    Friend Sub freeimage_unload(ByRef dib As FreeImageAPI.FIBITMAP)
        If Not (dib.IsNull) Then
            If dib <> dibtile Then
                If dib <> dib520 Then
                    FreeImageAPI.FreeImage.Unload(dib)
                    dib.SetNull()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs s as a hex line and a printable line, with non-printable characters shown as ".".
    ''' Example: "A" followed by a line feed logs "410A" and "A.".
    ''' </summary>
    Friend Sub hextype(s As String)
        Dim s2 As String = "", s3 As String = ""

        For jjv = 1 To Len(s)
            s2 = s2 & Mid("0123456789ABCDEF", Asc(Mid(s, jjv, 1)) \ 16 + 1, 1) & Mid("0123456789ABCDEF", Asc(Mid(s, jjv, 1)) Mod 16 + 1, 1)
            If Asc(Mid(s, jjv, 1)) >= Asc(" ") And Asc(Mid(s, jjv, 1)) < 128 Then
                s3 = s3 & Mid(s, jjv, 1)
            Else
                s3 = s3 & "."
            End If
        Next
        ldisptt(s2)
        ldisptt(s3)
    End Sub

    ''' <summary>
    ''' Upper-cases only the ASCII letters a–z by subtracting 32 from their codes, so accented
    ''' letters are left as they are.
    ''' </summary>
    Friend Function uucase(s As String) As String
        Dim ii As Integer = 0, ic As Integer, s2 As String = ""
        For ii = 1 To Len(s)
            ic = Asc(Mid(s, ii, 1))
            If ic >= Asc("a") And ic <= Asc("z") Then
                s2 = s2 & Chr(ic - 32)
            Else
                s2 = s2 & Mid(s, ii, 1)
            End If
        Next
        uucase = s2
    End Function

    ''' <summary>
    ''' Keeps a character as given when it follows one that compares below "A" (space, digit, most
    ''' punctuation) or starts the string, and lower-cases it otherwise. Example: "NEW YORK" becomes
    ''' "New York", and "O'NEIL" becomes "O'Neil".
    ''' </summary>
    Friend Function tcase(s As String) As String
        Dim si As String, s2 As String = "", fg As Integer = 0
        For ii = 1 To Len(s)
            si = Mid(s, ii, 1)
            If fg = 1 Then
                s2 = s2 & LCase(si)
            Else
                s2 = s2 & si
            End If
            If si < "A" Then fg = 0 Else fg = 1
        Next
        tcase = s2
    End Function

    ''' <summary>
    ''' Lower-cases only ASCII A–Z by adding 32, the mirror of uucase.
    ''' </summary>
    Friend Function llcase(s As String) As String
        Dim ii As Integer = 0, ic As Integer, s2 As String = ""
        For ii = 1 To Len(s)
            ic = Asc(Mid(s, ii, 1))
            If ic >= Asc("A") And ic <= Asc("Z") Then
                s2 = s2 & Chr(ic + 32)
            Else
                s2 = s2 & Mid(s, ii, 1)
            End If
        Next
        llcase = s2
    End Function

    ''' <summary>
    ''' With exactly five corner vertices, swaps vertices 2 and 3 when vertex 2 is farther from
    ''' vertex 1 than vertex 3 is, so that vertex 2 ends up the nearer of the two. Distances are
    ''' taken directly in latitude and longitude units.
    ''' </summary>
    Friend Sub neatline()
        Dim rd As Double, sd As Double, td As Double
        If ncvert <> 5 Then Exit Sub
        rd = Math.Sqrt(((cvlat(1) - cvlat(2)) ^ 2) + ((cvlon(1) - cvlon(2)) ^ 2))
        sd = Math.Sqrt(((cvlat(1) - cvlat(3)) ^ 2) + ((cvlon(1) - cvlon(3)) ^ 2))
        If rd > sd Then
            td = cvlat(2)
            cvlat(2) = cvlat(3)
            cvlat(3) = td
            td = cvlon(2)
            cvlon(2) = cvlon(3)
            cvlon(3) = td
        End If
    End Sub

    ''' <summary>
    ''' Projects every track point to pixels with ll2xy using p2p, stores the result in tsx and tsy,
    ''' and passes each drawn step between consecutive points to drawgboxes so that the otiles grid
    ''' gets marked along the track.
    ''' </summary>
    Friend Sub dogtracks(ByRef otiles(,) As Byte)
        Dim i As Integer, j As Integer, xx1 As Integer, yy1 As Integer, sx As Single, sy As Single, ex As Single, ey As Single
        Dim newx As Single, newy As Single

        For j = 1 To trackmanager.tln
            ' Each track is a linked list: tlpoint gives its first point and tspoint the next, and
            ' an index of 0 ends the list (or marks an empty track).
            i = trackmanager.tlpoint(j)
            If i Then
                Do
                    Dim l As Integer = trackmanager.tspoint(i)
                    ll2xy(trackmanager.tslat(i), trackmanager.tslon(i), newx, newy, p2p)
                    trackmanager.tsx(i) = newx
                    trackmanager.tsy(i) = newy
                    If Not (trackmanager.tsnewt(i)) Then
                        ' The step length is rounded to an Integer, and a zero result skips the
                        ' point without moving xx1,yy1. Example: a 0.4-pixel move is skipped, a
                        ' 0.6-pixel move draws. Tiny moves therefore add up until they reach a
                        ' pixel.
                        If CInt(Math.Sqrt((xx1 - trackmanager.tsx(i)) ^ 2 + (yy1 - trackmanager.tsy(i)) ^ 2)) Then
                            sx = xx1
                            sy = yy1
                            ex = trackmanager.tsx(i)
                            ey = trackmanager.tsy(i)
                            drawgboxes(otiles, sx, sy, ex, ey)
                            xx1 = trackmanager.tsx(i)
                            yy1 = trackmanager.tsy(i)
                        End If
                    Else
                        ' A point that starts a new segment only moves the pen, so no line joins
                        ' separate segments.
                        xx1 = trackmanager.tsx(i)
                        yy1 = trackmanager.tsy(i)
                    End If
                    i = l
                Loop Until i = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes ii as four bytes at the file's current position, least significant byte first.
    ''' Example: 258 is written as 2, 1, 0, 0.
    ''' </summary>
    Friend Sub writeint(fileno As Integer, ii As UInteger)
        Dim i As Byte
        i = ii Mod 256
        FilePut(fileno, i)
        ii = ii \ 256
        i = ii Mod 256
        FilePut(fileno, i)
        ii = ii \ 256
        i = ii Mod 256
        FilePut(fileno, i)
        ii = ii \ 256
        i = ii Mod 256
        FilePut(fileno, i)
    End Sub

    ''' <summary>
    ''' Same byte-by-byte write at the current position. j is only advanced by 4 to keep the
    ''' caller's running offset; it does not choose where the bytes go.
    ''' </summary>
    Friend Sub writeint(fileno As Integer, ii As UInteger, ByRef j As UInteger)
        Dim i As Byte
        i = ii Mod 256
        FilePut(fileno, i)
        ii = ii \ 256
        i = ii Mod 256
        FilePut(fileno, i)
        ii = ii \ 256
        i = ii Mod 256
        FilePut(fileno, i)
        ii = ii \ 256
        i = ii Mod 256
        FilePut(fileno, i)
        j += 4
    End Sub

    ''' <summary>
    ''' FilePut writes the Integer as four bytes at the current position.
    ''' </summary>
    Friend Sub writeint(fileno As Integer, ii As Integer)
        FilePut(fileno, ii)
    End Sub

    ''' <summary>
    ''' j is the byte position passed to FilePut and is then advanced by 4, so repeated calls write
    ''' consecutive Integers.
    ''' </summary>
    Friend Sub writeint(fileno As Integer, ii As Integer, ByRef j As Long)
        FilePut(fileno, ii, j)
        j += 4
    End Sub

    Friend Sub writeint(fileno As Integer, ii As Integer, ByRef j As UInteger)
        FilePut(fileno, ii, j)
        j += 4
    End Sub

    Friend Sub writeint(fileno As Integer, ii As Integer, ByRef j As Integer)
        FilePut(fileno, ii, j)
        j += 4
    End Sub

    ''' <summary>
    ''' Reads a four-byte Integer from the current position.
    ''' </summary>
    Friend Function readint(fileno As Integer) As Integer
        Dim ii As Integer
        FileGet(fileno, ii)
        readint = ii
    End Function

    ''' <summary>
    ''' Reads at byte position j and advances j by 4, the counterpart of the positioned writeint
    ''' overloads.
    ''' </summary>
    Friend Function readint(fileno As Integer, ByRef j As Integer) As Integer
        Dim ii As Integer
        FileGet(fileno, ii, CLng(j))
        j += 4
        readint = ii
    End Function

    Friend Function readint(fileno As Integer, ByRef j As Long) As Integer
        Dim ii As Integer
        FileGet(fileno, ii, j)
        j += 4
        readint = ii
    End Function

    ''' <summary>
    ''' Keeps only digits, ".", ",", "e", "E" and "-". Example: "N 51,5°" gives "51,5".
    ''' </summary>
    Friend Function xtrim(s As String) As String
        'returns the subset of s containing only : 0-9 + - e E .
        Dim ii As Integer
        Dim st As String, rs As String = ""
        For ii = 1 To Len(s)
            st = Mid(s, ii, 1)
            If InStr("0123456789.,eE-", st) Then rs = rs & st
        Next
        Return rs
    End Function

    ''' <summary>
    ''' Inserts an extra path segment before every "/white" in url, changed in place through ByRef.
    ''' </summary>
    Private Sub checkurl(ByRef url As String)
        url = Replace(url, "/white", "/albion/white")
    End Sub

    ''' <summary>
    ''' Linear scan from index 0 to the last element using "=", returning True at the first equal
    ''' entry.
    ''' </summary>
    Friend Function in_list(s As String, ss() As String) As Boolean
        'returns true if string s in list array ss
        For i = 0 To UBound(ss)
            If ss(i) = s Then Return True
        Next
        Return False
    End Function

End Module
