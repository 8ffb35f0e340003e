' Turns one image named after a 10 km grid square into a warped, sharpened 10000×10000 grid-unit
' square image, and can re-tag tiles with GeoTIFF metadata copied from a matching source TIFF.
' dotile2OS takes the square's letters and two digits from the file name, sets up the tile source
' around the square's centre, then defines p2pw so warp_piece renders the square at the input's
' height. do_it shifts the copied tie points according to the quadrant suffix on the file name.
Imports FreeImageAPI
Module tile2OS
    Private dib As FIBITMAP
    Private dab As FIBITMAP
    ''' <summary>
    ''' Example name XY47…: milex = 4*10000 + 5000 = 45000 and miley = 75000, the centre of the
    ''' square, which os2ll converts to lat/lon.
    ''' </summary>
    Friend Sub dotile2OS(ByVal fname As String)
        dib = FreeImage.Load(FreeImage.GetFileType(fname, 0), fname, 0)
        Dim lat As Double
        Dim lon As Double
        Dim ne As Double
        Dim no As Double
        Dim x As Integer
        Dim zone As Integer
        Dim y As Integer
        Dim pixh As Integer
        Dim hem As String
        Dim ofn As String = IO.Path.GetFileNameWithoutExtension(fname)
        Dim rad As String
        Dim miley As Double
        Dim milex As Double
        pixh = FreeImage.GetHeight(dib)
        hem = Left$(ofn, 2)
        miley = Val(Mid$(ofn, 4, 1)) * 10000 + 5000
        milex = Val(Mid$(ofn, 3, 1)) * 10000 + 5000
        os2ll(hem, miley, milex, lat, lon)
        zone = 13
        milex = x : miley = y
        ll2xyz(milex, miley, zone, lat, lon)
        y = miley : x = milex
        minlata = lat : minlona = lon
        ' The tile margin grows with image size: pixh = 1024 gives 1024/512 + 2 = 4.
        preftmargin = pixh / 512 + 2
        prefturl = "C:\temp\mobac\sisland_2017-02-01_123036\Britain forge\{z}\{x}\{y}.png"
        preftzl = 14

        Form1.load_place("coords")
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, fidib, "d:\tile2osx.png", 0)
        mb.grid = -1
        ma = p2p
        Form1.warp_calc()
        p2pw.Initialize()
        p2pw.grid = -1
        ' The square is 10000 units across at pixh pixels: 2000 pixels gives 5 units per pixel,
        ' with tf4 negative so rows run downward.
        p2pw.tf1 = 10000 / pixh
        p2pw.tf2 = 0
        p2pw.tf3 = 0
        p2pw.tf4 = -10000 / pixh
        rad = Left$(ofn, 2)
        grid2m(rad, ne, no)
        p2pw.x0 = ne + Val(Mid$(ofn, 3, 1)) * 10000
        ' The extra 10000 places y0 at the top edge of the square, matching the top-left tie point
        ' used with a negative tf4.
        p2pw.y0 = no + Val(Mid$(ofn, 4, 1)) * 10000 + 10000
        highw = pixh
        widew = pixh
        ' Renders the whole pixh × pixh square in a single 24-bit warp_piece call.
        dab = Form1.warp_piece(0, pixh - 1, 0, pixh - 1, 2, 24, CType(253UI, RGBQUAD), False)
        unsharp(dab, 0.6, False)
        FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dab, "d:\tile2os.png", 0)
        FreeImage.Unload(dab)
        FreeImage.Unload(dib)

    End Sub
    Private Sub do_it()
        Dim mdb As FreeImageAPI.Metadata.MDM_GEOTIFF
        Dim mda As FreeImageAPI.Metadata.MDM_GEOTIFF
        Dim pscale(2) As Double
        Dim tie(5) As Double
        pscale(0) = 1 : pscale(1) = 1 : pscale(2) = 0
        tie(0) = 0 : tie(1) = 0 : tie(2) = 0 : tie(5) = 0
        Dim ofn As String
        ofn = IO.Path.GetFileName(fname)
        ofn = "E:\district2015\" & Left$(ofn, 2) & "\" & Left$(ofn, 4) & ".tif"
        If IO.File.Exists(ofn) Then
            Console.WriteLine(fname)
            dib = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_TIFF, ofn)
            mdb = New FreeImageAPI.Metadata.MDM_GEOTIFF(dib)
            mda = New FreeImageAPI.Metadata.MDM_GEOTIFF(dab)
            ' Tie points are read from the source metadata object, not from the loaded bitmap.
            tie = mdb.ModelTiePoints ' tags are not delivered with the DIB
            ' Quadrant suffix ne moves the tie point 5000 east, sw moves it 5000 south, se does
            ' both, and any other suffix leaves it unchanged.
            Select Case LCase(Microsoft.VisualBasic.Right(IO.Path.GetFileNameWithoutExtension(fname), 2))
                Case "ne"
                    tie(3) = tie(3) + 5000
            End Select
            Select Case LCase(Microsoft.VisualBasic.Right(IO.Path.GetFileNameWithoutExtension(fname), 2))
                Case "sw"
                    tie(4) = tie(4) - 5000
            End Select
            Select Case LCase(Microsoft.VisualBasic.Right(IO.Path.GetFileNameWithoutExtension(fname), 2))
                Case "se"
                    tie(3) = tie(3) + 5000
            End Select
            Select Case LCase(Microsoft.VisualBasic.Right(IO.Path.GetFileNameWithoutExtension(fname), 2))
                Case "se"
                    tie(4) = tie(4) - 5000
            End Select
            mda.ModelTiePoints = tie
            mda.ModelPixelScale = pscale

            mda.GeoDoubleParams = mdb.GeoDoubleParams
            mda.GeoASCIIParams = mdb.GeoASCIIParams
            mda.GeoKeyDirectory = mdb.GeoKeyDirectory

            Dim fil As String
            ' The output folder takes its name from the last two characters of the source folder
            ' and is created if missing.
            Dim ddir As String = "E:\ldwa\streetview\" & Microsoft.VisualBasic.Right(IO.Path.GetDirectoryName(ofn), 2) & "\"

            If Not IO.Directory.Exists(ddir) Then
                IO.Directory.CreateDirectory(ddir)
            End If
            fil = ddir & IO.Path.GetFileNameWithoutExtension(fname) & ".tif"
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_TIFF, dab, fil)


            FreeImage.Unload(dib)
        End If
        FreeImage.Unload(dab)
    End Sub
End Module
