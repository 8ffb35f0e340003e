''' <summary>
''' Renders the map subfiles inside .img containers into 256-pixel PNG tiles per zoom under an
''' _atlas folder, and can add contour tiles and pack all tiles into a .sqlitedb file. img2sql reads
''' each container's subfile table and its TRE levels and subdivisions. It decodes the RGN points,
''' polylines and polygons of subdivisions within the input bounds and draws them through plotpoint
''' and plotpixel. pointcache keeps a 64 by 64 slot tile cache, saving evicted tiles and reloading
''' ones already on disk. Labels and POIs are queued while drawing and painted by endz, whose
''' flushcache hands the cache to a background writer thread. Module fields carry this state, so
''' startz must precede a zoom's subdivisions and endz must follow them.
''' </summary>
Module imgtosql
    ''' <summary>
    ''' One subfile directory entry read from a 512-byte record. sfname and sftype are fixed 8- and
    ''' 3-character fields, and sfpart separates parts of the same subfile; only part 0 of a TRE is
    ''' processed. sfblock1 is the first block, kept unsigned so values above 32767 survive.
    ''' </summary>
    Structure fat
        Dim truesub As Byte
        Dim sfname As String
        Dim sftype As String
        Dim sfsize As Integer
        Dim sfpart As Int16
        Dim sfblock1 As UInt16
    End Structure
    ''' <summary>
    ''' One map level from the TRE level table. zoom keeps only the low four bits of its byte and
    ''' bitscoord sets the coordinate resolution. sub1..sublast are the 1-based indexes into
    ''' subdivns of this level's subdivisions, filled while the subdivisions are read.
    ''' </summary>
    Structure mld
        Dim zoom As Byte
        Dim bitscoord As Byte
        Dim subdivs As Integer
        Dim sub1 As Integer
        Dim sublast As Integer
    End Structure
    ''' <summary>
    ''' One TRE subdivision. rgnptrx is the raw 24-bit offset into RGN data and rgnptr is the same
    ''' offset with 2^24 added for each wrap seen so far. The centres are in degrees, while width
    ''' and height count coordinate steps of cshift degrees, where cshift = 360 / 2^bitscoord of the
    ''' owning level.
    ''' </summary>
    Structure subdivn
        Dim rgnptr As Integer
        Dim rgnptrx As Integer
        Dim objtypes As Byte
        Dim loncentre As Double
        Dim latcentre As Double
        Dim width As Short
        Dim height As Short
        Dim nextlevel As Short
        Dim cshift As Double
    End Structure
    ''' <summary>
    ''' Polygon edge in whole-map pixel coordinates at the current zoom, from (x1,y1) to (x2,y2);
    ''' build_polys fills an array of these as a closed ring for polygfill.
    ''' </summary>
    Structure segment
        Dim x1 As Integer
        Dim x2 As Integer
        Dim y1 As Integer
        Dim y2 As Integer
    End Structure
    ''' <summary>
    ''' Side length of the tile cache. The same constant is used as the literal 64 in bit tests such
    ''' as bc And cacheside, so changing it changes those tests too.
    ''' </summary>
    Const cacheside As Integer = 64
    ''' <summary>
    ''' Cache slots of 256x256 24-bit tiles. Slot (x Mod 64, y Mod 64) holds tile (tx, ty) of the
    ''' current zoom, and tx = -1 marks an empty slot.
    ''' </summary>
    Dim tcache(cacheside - 1, cacheside - 1) As FreeImageAPI.FIBITMAP
    Dim tx(cacheside - 1, cacheside - 1) As Integer
    Dim ty(cacheside - 1, cacheside - 1) As Integer
    Dim tcx, tcy, tpx, tpy As Long
    ''' <summary>
    ''' Maps a zoom number (0 to 17) to the index in mlds of the level drawn at that zoom; set_zs
    ''' fills it.
    ''' </summary>
    Dim zlevels(17) As Integer
    Dim ddebug As Boolean = False
    Dim b3(2) As Byte
    Dim b4(3) As Byte
    Dim plab As String
    Dim glevel As Integer = 0
    Dim plabtest As String
    Dim zmin, zmax, z As Integer
    Dim bpos As Short
    Dim fpos As Long
    Dim bbit As Byte
    ''' <summary>
    ''' Working vertex lists for one polyline or polygon, 1-based, in degrees (px longitude, py
    ''' latitude). The l and r arrays hold the offset casing lines in pixels. All of them are
    ''' regrown by 50 entries when full.
    ''' </summary>
    Dim px(100), py(100), pxr(100), pyr(100), _
            pxl(100), pyl(100) As Double
    Dim npxy As Integer
    Dim dd As Integer
    Dim dm As Integer
    Dim wint As Integer
    Dim wsf As Int16
    ''' <summary>
    ''' Pixel bounds of the current TRE at the current zoom, set in startz; polygfill clips every
    ''' fill to them.
    ''' </summary>
    Dim zwest, znorth, zeast, zsouth As Long
    ''' <summary>
    ''' Current TRE bounds in degrees: north, south, east, west, read per TRE by img2sql and
    ''' setbounds.
    ''' </summary>
    Dim tren, tres, tree, trew As Double
    ''' <summary>
    ''' Per-type render tables filled by load_grenders: acolour and aoth serve polygons, while
    ''' lcolour, llw (width), llt (dash flag) and loth serve polylines. aoth and loth are brightness
    ''' thresholds, and 768 means the type is not drawn.
    ''' </summary>
    Dim acolour(255) As FreeImageAPI.RGBQUAD
    Dim lcolour(255) As FreeImageAPI.RGBQUAD
    Dim llw(255) As Byte
    Dim llt(255) As Byte
    Dim aoth(255) As Short
    Dim loth(255) As Short
    Dim pwhite As FreeImageAPI.RGBQUAD
    ''' <summary>
    ''' Per-zoom index range of every tile brought into the cache, widened in pointcache. A zxmin of
    ''' 99999999 means no tile exists at that zoom, which srtmimg and tile2sql test.
    ''' </summary>
    Dim zxmax(30), zxmin(30), zymax(30), zymin(30) As Integer
    ''' <summary>
    ''' POI icons loaded by load_pois, together with the type codes they are matched to; poino
    ''' counts them.
    ''' </summary>
    Dim pois(100) As FreeImageAPI.FIBITMAP
    Dim poicode(100) As Integer
    Dim poino As Integer
    ''' <summary>
    ''' Rectangles already claimed by labels and icons, each with the zoom it belongs to. tooclose
    ''' searches and extends these lists, and ntxl is reset per input file.
    ''' </summary>
    Dim txlz(1000) As Int16
    Dim txlxmax(1000), txlymax(1000), txlxmin(1000), txlymin(1000) As Long
    Dim ntxl As Integer
    ''' <summary>
    ''' Background tile writer. flushcache copies the cache into ftcache/ftx/fty and starts
    ''' flushthread, with fz and fzpath naming the zoom and folder it writes to. fc_started marks a
    ''' thread that may still be running and must be joined first.
    ''' </summary>
    Dim fc_started As Boolean
    Dim fc_threadstart As New System.Threading.ThreadStart(AddressOf flushthread)
    Dim fc_thread As New System.Threading.Thread(fc_threadstart)
    Dim fx, fy, fz As Integer
    Dim fzpath As String
    Dim ftcache(63, 63) As FreeImageAPI.FIBITMAP
    Dim ftx(cacheside - 1, cacheside - 1) As Integer
    Dim fty(cacheside - 1, cacheside - 1) As Integer
    ''' <summary>
    ''' Background label plotter: do_textlines passes one rotated label bitmap at a time to
    ''' textthread through txdibrot, txtexthigh, txptx and txpty.
    ''' </summary>
    Dim tx_started As Boolean
    Dim tx_threadstart As New System.Threading.ThreadStart(AddressOf textthread)
    Dim tx_thread As New System.Threading.Thread(tx_threadstart)
    Dim txdibrot As FreeImageAPI.FIBITMAP
    Dim txtexthigh As Integer
    Dim txptx, txpty As Long
    Dim txtcolour As FreeImageAPI.RGBQUAD
    ''' <summary>
    ''' 1000x100 GDI+ canvas on which each label is drawn in black before its pixels are copied into
    ''' tiles; erect covers all of it and is used to clear it.
    ''' </summary>
    Dim img As Bitmap
    Dim erect As Rectangle
    Dim labelbox As Boolean
    Dim netptr, netoff As Integer
    Dim lblmult, lbl6mult, netmult As Long
    ''' <summary>
    ''' Queued boxed labels (pixel centre and text), filled by textbox, drawn by do_textboxes and
    ''' emptied by startz.
    ''' </summary>
    Dim tbx(10), tby(10) As Long
    Dim tbs(10) As String
    Dim ntb As Integer
    ''' <summary>
    ''' Queued POIs (pixel position, label text and type code), filled by plottext and drawn by
    ''' do_poitexts.
    ''' </summary>
    Dim tpoix(10), tpoiy(10) As Long
    Dim tbcode(10) As Integer
    Dim tps(10) As String
    Dim tpt(10) As Integer
    Dim ntp, ntx As Integer
    ''' <summary>
    ''' Queued line labels (two endpoints in degrees, a colour and a text), filled by textline and
    ''' drawn by do_textlines.
    ''' </summary>
    Dim txx1(10), txy1(10), txx2(10), txy2(10) As Double
    Dim txc(10) As FreeImageAPI.RGBQUAD
    Dim txs(10) As String
    Public form39ok As Boolean
    Public prefsrtmimg As Boolean
    Public prefzoff As Boolean
    Public oversize As Boolean
    Dim cc1, cc2, cc3, cc4 As Long
    Public iminlat, imaxlat, iminlon, imaxlon As Double
    Dim fsize As Integer
    Dim mfp As Integer
    ''' <summary>
    ''' Closed polygon ring handed from build_polys to polygfill.
    ''' </summary>
    Public pcoord() As segment
    Dim haspoi, hasipoi, haspolyl, haspolyg, bb As Byte
    ''' <summary>
    ''' Whole content of the current input file, XORed with its first byte when that byte is
    ''' nonzero. Positions used with it are 1-based, hence the recurring bx(pos - 1).
    ''' </summary>
    Dim bx() As Byte
    ''' <summary>
    ''' Start and end offsets of each RGN section of the current subdivision, relative to rgnptr.
    ''' buildptrs sets them, and they are advanced as records are decoded.
    ''' </summary>
    Dim poistart, poiend, ipoistart, ipoiend As Integer
    Dim polylstart, polylend, polygstart, polygend As Integer
    Dim rgnhl As Short
    ''' <summary>
    ''' rgnptr is the 1-based position of the current map's RGN data; rgnsize bounds the last
    ''' subdivision's sections.
    ''' </summary>
    Dim rgnptr, rgndo, rgnsize As Integer
    ''' <summary>
    ''' Absolute 1-based positions of the LBL label data and of the LBL6 table. A label pointer is
    ''' scaled by lblmult, or lbl6mult, before it is added to them.
    ''' </summary>
    Dim lblptr, lbloff, lbl6off, lbl6ptr As Integer
    Dim filenog As Integer
    Dim subdivns() As subdivn
    Dim mlds() As mld
    ''' <summary>
    ''' Type of the record being decoded. polygfill and drawgline look up their thresholds as
    ''' aoth(ptype) and loth(ptype).
    ''' </summary>
    Public ptype As Byte = 255
    Dim ptype2 As Byte
    Dim pptype, plbl As Integer
    Dim dlat, dlon As Short
    Dim pilat, pilon As Double
    Dim ltext As String
    Dim lblenc As Byte
    ''' <summary>
    ''' mpath is the _atlas output folder, mzpath its subfolder for the current zoom and mxpath the
    ''' column folder used last.
    ''' </summary>
    Dim mpath, mzpath, mxpath As String
    Dim gotmain As Long


    ''' <summary>
    ''' Converts the given files into tiles under one _atlas folder named after the first file, then
    ''' draws contours and builds the database when those preferences are set. It returns early when
    ''' the Form39 dialog leaves form39ok False. A TRE with no matching RGN subfile shows a message
    ''' and ends the program.
    ''' </summary>
    Public Sub img2sql(ByVal gfiles() As String)
        ' Text canvas shared by every label routine.
        img = New Bitmap(1000, 100)
        erect.X = 0
        erect.Y = 0
        erect.Width = 1000
        erect.Height = 100
        dd = 0
        cc1 = 0
        cc2 = 0
        cc3 = 0
        cc4 = 0
        drawtocache = True
        Dim mi, zi As Integer
        Dim fatblockno, filesave, fati As Integer
        Dim fatblock As Integer
        Dim gfile As String
        Dim ssig, sident As String
        Dim ba, bc, bmult As Byte
        Dim blocksize As Integer
        Dim fi, fio As Integer
        Dim hl As Short
        Dim tre_mlptr, tre_mlsize, tre_subptr, tre_subsize As Integer
        Dim TRE_polyptr, TRE_polysize As Integer
        Dim polyitemsize As Short
        Dim TRE_plineptr, TRE_plinesize As Integer
        Dim plineitemsize As Short
        Dim TRE_pointstrptr, TRE_pointstrsize As Integer
        Dim pointstritemsize As Short
        Dim msi, totsub, subi, subnoi, pp As Integer
        Dim rgnadd As UInteger
        Dim bl6 As Byte
        plabtest = "A49"
        ' Sentinel ranges, so that pointcache's min/max updates start from the first tile and
        ' zooms that were never drawn stay recognisable.
        For mi = 1 To 30
            zxmin(mi) = 99999999
            zxmax(mi) = -99999999
            zymin(mi) = 99999999
            zymax(mi) = -99999999
        Next
        ' setbounds must run first, because the dialog, the subdivision skip test and tile2sql all
        ' rely on iminlat..imaxlon.
        setbounds(gfiles)
        Form39.ShowDialog()
        If Not form39ok Then Exit Sub
        load_grenders()
        load_pois()
        pwhite = preftransrgb
        tcolour.rgbReserved = 255
        mpath = IO.Path.GetDirectoryName(gfiles(0)) _
                    & "\" & IO.Path.GetFileNameWithoutExtension(gfiles(0)) & _
                    "_atlas"
        ' Earlier output is removed so that pointcache does not load tiles from a previous run
        ' back into the cache.
        If IO.Directory.Exists(mpath) Then
            IO.Directory.Delete(mpath, True)
        End If
        IO.Directory.CreateDirectory(mpath)
        For filesave = 0 To UBound(gfiles)
            gfile = gfiles(filesave)
            Form1.disptt("Processing " & gfile)

            fatblockno = 0
            fati = 0
            ' Only the slot handles are cleared here; any tiles still held were handed to the
            ' flush thread by the previous endz.
            For zi = 0 To cacheside - 1
                For mi = 0 To cacheside - 1
                    tcache(zi, mi).SetNull()
                    tx(zi, mi) = -1
                Next
            Next

            ' The file is held both in bx, which the record decoders read, and as an open handle,
            ' which the header parsing reads with FileGet at 1-based positions.
            bx = IO.File.ReadAllBytes(gfile)
            filenog = FreeFile()
            FileOpen(filenog, gfile, OpenMode.Binary, OpenAccess.Read)

            ' A nonzero first byte acts as an XOR key. Both bx and a temporary copy on disk are
            ' decoded with it and the handle is reopened on the copy, so both views agree;
            ' re-reading byte 1 then gives 0.
            FileGet(filenog, bb, 1)
            If bb Then
                temppath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "temp.img"
                FileClose(filenog)
                For mi = 0 To UBound(bx)
                    bx(mi) = bx(mi) Xor bb
                Next
                IO.File.WriteAllBytes(temppath, bx)
                FileOpen(filenog, temppath, OpenMode.Binary, OpenAccess.Read)
                FileGet(filenog, bb, 1)
            End If
            ddisp(IO.Path.GetFileName(gfile))
            ssig = "xxxxxxxx"
            FileGet(filenog, ssig, 17, False)
            ddisp("sig", ssig)
            sident = "xxxxxxxx"
            FileGet(filenog, sident, 66, False)
            ddisp("ident", sident)

            FileGet(filenog, ba, 98)
            FileGet(filenog, bb, )
            ' Block size is two raised to the sum of the bytes at 98 and 99; for example 9 and 0
            ' give 512. It turns subfile block numbers into positions below.
            blocksize = 2 ^ CByte(ba + bb)
            ddisp("blocksize", CStr(blocksize))

            ' Reads a 4-byte integer that bounds the subfile table. When it is zero, 512-byte
            ' blocks are scanned from 4099 for the seven-character signature, and the value is set
            ' 1027 below the position just after the match.
            FileGet(filenog, fatblockno, 1037)
            ddisp("First sf offset", CStr(fatblockno))

            If fatblockno = 0 Then
                fatblock = 4099
                Do
                    sident = "xxxxxxx"
                    FileGet(filenog, sident, fatblock, False)
                    fatblock = fatblock + 512
                Loop Until sident = "GARMIN "
                fatblockno = fatblock - 1027
            End If

            ' Holds one entry per 512-byte record from 1537 up to fatblockno + 1. For fatblockno
            ' 2048 that gives records at 1537 and 2049, and an upper bound of 1 + 512 / 512 = 2.
            Dim fats(1 + (fatblockno - 1536) / 512) As fat

            fatblock = 1537
            Do
                fati = fati + 1
                fats(fati).sfname = "xxxxxxxx"
                fats(fati).sftype = "xxx"
                FileGet(filenog, fats(fati).truesub, fatblock)
                FileGet(filenog, fats(fati).sfname, , False)
                FileGet(filenog, fats(fati).sftype, , False)
                FileGet(filenog, fats(fati).sfsize)
                FileGet(filenog, fats(fati).sfpart)
                ' The first block number is the 16-bit value 32 bytes into the record. It is read
                ' signed and then widened, so -1 becomes 65535.
                FileGet(filenog, wsf, fatblock + 32)
                wint = wsf
                If wint < 0 Then wint = wint + 65536
                fats(fati).sfblock1 = wint
                ddisp(fats(fati).sfname, fats(fati).sftype, fats(fati).sfsize)
                fatblock = fatblock + 512
            Loop While fatblock <= fatblockno + 1

            For fi = 1 To fati
                ddisp(fats(fi).sfname, "#######################################")
                ' Only the first part of each TRE subfile starts a map; its RGN, LBL and NET are
                ' the subfiles with the same name.
                If fats(fi).sftype = "TRE" And fats(fi).sfpart = 0 Then

                    rgnptr = 0
                    For fj As Integer = 1 To fati
                        If fats(fi).sfname = fats(fj).sfname And _
                                fats(fj).sftype = "RGN" Then
                            ' Positions are 1-based, hence the +1. The header's data offset is
                            ' then added so rgnptr points at the RGN data, to which subdivision
                            ' offsets are relative.
                            rgnptr = fats(fj).sfblock1 * blocksize + 1
                            ddisp(hexval(rgnptr))
                            FileGet(filenog, rgnhl, rgnptr)
                            FileGet(filenog, rgndo, rgnptr + 21)
                            FileGet(filenog, rgnsize, rgnptr + 25)
                            ddisp("RGN HEADER len " & rgnhl, rgnsize, hexval(rgnptr))
                            rgnptr = rgnptr + rgndo
                            Exit For
                        End If
                    Next
                    If rgnptr = 0 Then
                        MsgBox("No RGN for TRE " & fats(fi).sfname)
                        End
                    End If

                    For fj As Integer = 1 To fati
                        If fats(fi).sfname = fats(fj).sfname And _
                                    fats(fj).sftype = "LBL" Then
                            ' LBL header: the label data offset and the pointer shift sit at 21
                            ' and 29, the LBL6 table offset and its shift at 87 and 95, and the
                            ' encoding byte that labeltext switches on at 30. Both pointers end up
                            ' absolute.
                            lblptr = fats(fj).sfblock1 * blocksize + 1
                            ddisp(hexval(lblptr))
                            FileGet(filenog, lbloff, lblptr + 21)
                            FileGet(filenog, bmult, lblptr + 29)
                            lblmult = 2 ^ bmult
                            FileGet(filenog, lbl6off, lblptr + 87)
                            FileGet(filenog, bmult, lblptr + 95)
                            lbl6mult = 2 ^ bmult
                            FileGet(filenog, lblenc, lblptr + 30)
                            lbl6ptr = lblptr + lbl6off
                            lblptr = lblptr + lbloff
                            ddisp("LBL HEADER len " & lbloff, hexval(lblptr), hexval(lbl6ptr))
                            Exit For
                        End If
                    Next

                    For fj As Integer = 1 To fati
                        If fats(fi).sfname = fats(fj).sfname And _
                                    fats(fj).sftype = "NET" Then
                            ' build_polys uses NET records to reach the label of a polyline whose
                            ' label flag bit is set; netmult scales the record offset.
                            netptr = fats(fj).sfblock1 * blocksize + 1
                            ddisp(hexval(netptr))
                            FileGet(filenog, netoff, netptr + 21)
                            FileGet(filenog, bmult, netptr + 29)
                            netmult = 2 ^ bmult
                            netptr = netptr + netoff
                            ddisp("NET HEADER len " & netoff, hexval(netptr))
                            Exit For
                        End If
                    Next

                    fio = fats(fi).sfblock1 * blocksize + 1
                    FileGet(filenog, hl, fio)
                    ssig = "xxxxxxxxxx"
                    FileGet(filenog, ssig, , False)
                    ddisp("Treehl", CStr(hl))
                    ddisp("Tretype", ssig)

                    ' TRE bounds, as 24-bit map units in the order north, east, south, west;
                    ' startz turns them into the pixel clip box that polygfill uses.
                    tren = coord3(filenog, fio + 21)
                    tree = coord3(filenog, fio + 24)
                    tres = coord3(filenog, fio + 27)
                    trew = coord3(filenog, fio + 30)
                    ddisp("Tre north", CStr(tren))
                    ddisp("Tre east", CStr(tree))
                    ddisp("Tre south", CStr(tres))
                    ddisp("Tre west", CStr(trew))

                    ddisp("levels and subdivisions-----------")
                    FileGet(filenog, tre_mlptr, fio + 33)
                    FileGet(filenog, tre_mlsize, )
                    FileGet(filenog, tre_subptr, )
                    FileGet(filenog, tre_subsize, )
                    ddisp(CStr(tre_mlptr), CStr(tre_mlsize))
                    ddisp(CStr(tre_subptr), CStr(tre_subsize))

                    ddisp("overviews-------------------")
                    ' The overview section locations are read only for debug output.
                    FileGet(filenog, TRE_polyptr, fio + 74)
                    FileGet(filenog, TRE_polysize, )
                    FileGet(filenog, polyitemsize, )
                    ddisp(CStr(TRE_polyptr), CStr(TRE_polysize), CStr(polyitemsize))

                    FileGet(filenog, TRE_plineptr, fio + 88)
                    FileGet(filenog, TRE_plinesize, )
                    FileGet(filenog, plineitemsize, )
                    ddisp(CStr(TRE_plineptr), CStr(TRE_plinesize), CStr(plineitemsize))

                    FileGet(filenog, TRE_pointstrptr, fio + 102)
                    FileGet(filenog, TRE_pointstrsize, )
                    FileGet(filenog, pointstritemsize, )
                    ddisp(CStr(TRE_pointstrptr), CStr(TRE_pointstrsize), CStr(pointstritemsize))

                    ' Each level record is 4 bytes, so a 16-byte table gives 4 levels, stored
                    ' 1-based.
                    ReDim mlds(tre_mlsize / 4)
                    ddisp("Map levels -----------------")
                    totsub = 0
                    For msi = 1 To UBound(mlds)
                        ' Level record: a zoom byte (low nibble kept), the bits per coordinate,
                        ' then a 16-bit little-endian subdivision count; bytes 3 and 1 give 259.
                        FileGet(filenog, mlds(msi).zoom, fio + tre_mlptr + (msi - 1) * 4)
                        FileGet(filenog, mlds(msi).bitscoord)
                        FileGet(filenog, ba, )
                        FileGet(filenog, bb, )
                        mlds(msi).subdivs = bb
                        mlds(msi).subdivs = mlds(msi).subdivs * 256 + ba
                        totsub = totsub + mlds(msi).subdivs
                        mlds(msi).zoom = mlds(msi).zoom And 15
                        ddisp(CStr(mlds(msi).zoom), CStr(mlds(msi).bitscoord), CStr(mlds(msi).subdivs))
                    Next

                    ddisp("sub divisions ------------------------")
                    ' Subdivision records are read in sequence after a single seek, so the field
                    ' order below must match the file exactly.
                    ReDim subdivns(totsub)
                    Seek(filenog, fio + tre_subptr)
                    subi = 0
                    rgnadd = 0
                    For msi = 1 To UBound(mlds)
                        mlds(msi).sub1 = subi + 1
                        ddisp(" level ", CStr(mlds(msi).zoom))
                        For subnoi = 1 To mlds(msi).subdivs
                            subi = subi + 1
                            mlds(msi).sublast = subi
                            FileGet(filenog, ba, )
                            FileGet(filenog, bb, )
                            FileGet(filenog, bc)
                            pp = bc
                            If pp < 0 Then pp = pp + 256
                            pp = pp * 256 + bb
                            ' 24-bit little-endian RGN offset: bytes 0x10, 0x20, 0x01 give
                            ' 0x012010 = 73744.
                            subdivns(subi).rgnptrx = pp * 256 + ba
                            If subi > 1 Then
                                ' Offsets only grow within the table, so a smaller value is taken
                                ' as a wrap past 2^24, and this and every later subdivision get
                                ' another 2^24 added.
                                If subdivns(subi).rgnptrx < subdivns(subi - 1).rgnptrx Then
                                    rgnadd = rgnadd + 2 ^ 24
                                End If
                            End If
                            subdivns(subi).rgnptr = subdivns(subi).rgnptrx + rgnadd

                            FileGet(filenog, subdivns(subi).objtypes)
                            set_objs(subdivns(subi).objtypes)
                            pp = Seek(filenog)
                            subdivns(subi).loncentre = coord3(filenog, pp)
                            pp = Seek(filenog)
                            subdivns(subi).latcentre = coord3(filenog, pp)

                            FileGet(filenog, ba, )
                            FileGet(filenog, bb, )
                            pp = bb And 127
                            ' Width uses 15 bits; the top bit of the high byte is masked out.
                            subdivns(subi).width = pp * 256 + ba

                            FileGet(filenog, subdivns(subi).height)
                            ' Degrees per coordinate step at this level: 24 bits give 360 / 2^24,
                            ' about 0.0000215 degrees, and with 18 bits each step is 64 times
                            ' larger.
                            subdivns(subi).cshift = 360.0 / 2 ^ mlds(msi).bitscoord
                            ' Records of the last level have no 2-byte next-level field, so
                            ' reading one there would misalign every following record.
                            If msi < UBound(mlds) Then
                                FileGet(filenog, subdivns(subi).nextlevel)
                            End If
                        Next
                        ddisp("subptrs", CStr(mlds(msi).sub1), CStr(mlds(msi).sublast))
                    Next

                    ' prefzoff shifts every level one zoom lower.
                    If prefzoff Then
                        set_zs(1)
                    Else
                        set_zs(0)
                    End If

                    ' Each zoom draws only the subdivisions of the level set_zs assigned to it, so
                    ' several zooms may draw the same level.
                    For z = zmin To zmax
                        startz()
                        ldisptt("Processing  " & fats(fi).sfname & " zoom " & CStr(z) & " " & _
                            cc1 & " " & cc2 & " " & cc3 & " " & cc4)
                        For subnoi = mlds(zlevels(z)).sub1 To mlds(zlevels(z)).sublast
                            Form1.Label2.Text = "Processing " & fats(fi).sfname & _
                                " zoom " & z & " sub " & subnoi


                            ' Keeps the form responsive during long runs, which also lets UI
                            ' events run in the middle of drawing.
                            Application.DoEvents()
                            ' Skips a subdivision when its box, the centre plus or minus width or
                            ' height times cshift, lies wholly outside the bounds of all inputs.
                            If subdivns(subnoi).loncentre - subdivns(subnoi).width _
                                    * subdivns(subnoi).cshift > imaxlon Then Continue For
                            If subdivns(subnoi).loncentre + subdivns(subnoi).width _
                                    * subdivns(subnoi).cshift < iminlon Then Continue For
                            If subdivns(subnoi).latcentre - subdivns(subnoi).height _
                                    * subdivns(subnoi).cshift > imaxlat Then Continue For
                            If subdivns(subnoi).latcentre + subdivns(subnoi).height _
                                    * subdivns(subnoi).cshift < iminlat Then Continue For


                            ddisp("zs", z, subnoi)
                            buildptrs(subnoi)
                            ddisp(subnoi, "-----------------------------")

                            If haspoi Then
                                ddisp("POI ", poistart, poiend)
                                Do
                                    ' POI record: a type byte, a 3-byte label field, then 16-bit
                                    ' signed longitude and latitude deltas. A subtype byte follows
                                    ' only when bit 128 of the third label byte is set; it is read
                                    ' either way but counts only in the 9-byte case.
                                    mfp = rgnptr + poistart
                                    ptype = bx(mfp - 1)
                                    mfp = mfp + 1

                                    ba = bx(mfp - 1)
                                    mfp = mfp + 1
                                    bb = bx(mfp - 1)
                                    mfp = mfp + 1
                                    bc = bx(mfp - 1)
                                    mfp = mfp + 1
                                    ' The label pointer is the low 22 bits. Bytes 0x05, 0x00, 0x41
                                    ' give 0x010005, and bit 64 is set.
                                    pp = bc And 63
                                    pp = pp * 256 + bb
                                    plbl = pp * 256 + ba

                                    ' mfp is 1-based, so bx(mfp) is the high byte and bx(mfp - 1)
                                    ' the low one. A high byte of 128 or more is made negative:
                                    ' high 0xFF and low 0x10 give -240.
                                    dlon = bx(mfp)
                                    If dlon >= 128 Then dlon = dlon - 256
                                    bb = bx(mfp - 1)
                                    mfp = mfp + 2
                                    dlon = dlon * 256 + bb
                                    dlat = bx(mfp)
                                    If dlat >= 128 Then dlat = dlat - 256
                                    bb = bx(mfp - 1)
                                    mfp = mfp + 2
                                    dlat = dlat * 256 + bb
                                    ptype2 = bx(mfp - 1)
                                    mfp = mfp + 1

                                    ' Deltas are counted in cshift units from the subdivision
                                    ' centre.
                                    pilat = subdivns(subnoi).latcentre + dlat * _
                                        subdivns(subnoi).cshift
                                    pilon = subdivns(subnoi).loncentre + dlon * _
                                        subdivns(subnoi).cshift

                                    ' cacheside is 64, so this tests bit 64 of the third label
                                    ' byte. When it is set, the 22-bit value indexes the LBL6
                                    ' table, scaled by lbl6mult, and the real label pointer is
                                    ' taken from the 3 bytes found there.
                                    If bc And cacheside Then
                                        mfp = lbl6ptr + plbl * lbl6mult
                                        ba = bx(mfp - 1)
                                        mfp = mfp + 1
                                        bb = bx(mfp - 1)
                                        mfp = mfp + 1
                                        bl6 = bx(mfp - 1)
                                        mfp = mfp + 1
                                        pp = bl6 And 63
                                        pp = pp * 256 + bb
                                        plbl = pp * 256 + ba
                                    End If

                                    ' The full type code is the type byte's low 7 bits times 256
                                    ' plus the subtype, so 0x2F and 0x0B give 0x2F0B. Without a
                                    ' subtype the low byte is 0. The record length, 9 or 8 bytes,
                                    ' advances poistart.
                                    If (bc And 128) = 128 Then
                                        pptype = (ptype And 127)
                                        pptype = pptype * 256 + ptype2
                                        poistart = poistart + 9
                                    Else
                                        pptype = (ptype And 127) * 256
                                        poistart = poistart + 8
                                    End If
                                    plab = labeltext(plbl)
                                    ' POIs are only queued here; endz draws them after all
                                    ' geometry of this zoom.
                                    plottext(pilat, pilon, plab, pptype)
                                    ddisp(lsstr(pilat), lsstr(pilon), plab & " " & CStr(pptype))

                                Loop While poistart < poiend
                            End If

                            ' The indexed POI section uses the same record layout and the same
                            ' handling as the POI section above.
                            If hasipoi Then
                                ddisp("IPOI ", ipoistart, ipoiend)
                                Do
                                    mfp = rgnptr + ipoistart
                                    ptype = bx(mfp - 1)
                                    mfp = mfp + 1

                                    ba = bx(mfp - 1)
                                    mfp = mfp + 1
                                    bb = bx(mfp - 1)
                                    mfp = mfp + 1
                                    bc = bx(mfp - 1)
                                    mfp = mfp + 1
                                    pp = bc And 63
                                    pp = pp * 256 + bb
                                    plbl = pp * 256 + ba

                                    dlon = bx(mfp)
                                    If dlon >= 128 Then dlon = dlon - 256
                                    bb = bx(mfp - 1)
                                    mfp = mfp + 2
                                    dlon = dlon * 256 + bb
                                    dlat = bx(mfp)
                                    If dlat >= 128 Then dlat = dlat - 256
                                    bb = bx(mfp - 1)
                                    mfp = mfp + 2
                                    dlat = dlat * 256 + bb
                                    ptype2 = bx(mfp - 1)
                                    mfp = mfp + 1

                                    pilat = subdivns(subnoi).latcentre + dlat * _
                                        subdivns(subnoi).cshift
                                    pilon = subdivns(subnoi).loncentre + dlon * _
                                        subdivns(subnoi).cshift

                                    If bc And cacheside Then
                                        mfp = lbl6ptr + plbl * lbl6mult
                                        ba = bx(mfp - 1)
                                        mfp = mfp + 1
                                        bb = bx(mfp - 1)
                                        mfp = mfp + 1
                                        bl6 = bx(mfp - 1)
                                        mfp = mfp + 1
                                        pp = bl6 And 63
                                        pp = pp * 256 + bb
                                        plbl = pp * 256 + ba
                                    End If

                                    If (bc And 128) = 128 Then
                                        pptype = (ptype And 127)
                                        pptype = pptype * 256 + ptype2
                                        ipoistart = ipoistart + 9
                                    Else
                                        pptype = (ptype And 127) * 256
                                        ipoistart = ipoistart + 8
                                    End If
                                    plab = labeltext(plbl)
                                    plottext(pilat, pilon, plab, pptype)
                                    ddisp(lsstr(pilat), lsstr(pilon), plab & " " & CStr(pptype))

                                Loop While ipoistart < ipoiend
                            End If

                            ' Polylines are drawn before polygons in each subdivision. polygfill
                            ' only paints pixels whose RGB sum is at least aoth(ptype), so a
                            ' polygon with a high threshold leaves darker lines already drawn in
                            ' place.
                            If haspolyl Then
                                build_polys("L", polylstart, polylend, subnoi)
                            End If

                            If haspolyg Then
                                build_polys("G", polygstart, polygend, subnoi)
                            End If

                        Next

                        ' Draws the queued labels and POIs for this zoom and hands its tiles to
                        ' the flush thread.
                        endz()
                    Next
                End If
            Next
            FileClose(filenog)

            ' Claimed label rectangles are kept per file, so labels of the next input may overlap
            ' this one's.
            ntxl = 0
        Next

        ptype = 255
        ldisptt("Processed " & cc1 & " " & cc2 & " " & cc3 & " " & cc4)


        ' Contours are drawn after all maps, into tiles that pointcache reloads from disk.
        If prefsrtmimg Then
            srtmimg()
            ldisptt("Processed contours " & cc1 & " " & cc2 & " " & cc3 & " " & cc4)
        End If

        If prefimgsql Then
            Form1.disptt("Creating Database")
            ' The database is named after the first input and built from the _atlas folder, which
            ' tile2sql then deletes.
            tile2sql(gfiles(0))
        End If

        Form1.Label2.Text = ""
    End Sub

    ''' <summary>
    ''' Adds contour tiles. It runs the program set in prefsrtm and then srtm2plt.exe for 0.7-degree
    ''' cells across the area of the zoom 14 tiles, clipped to the input bounds. It then draws each
    ''' cell's contours through Form1.load_track at every zoom from 12 to 16 that has tiles. It does
    ''' nothing when zoom 14 has no tiles.
    ''' </summary>
    Private Sub srtmimg()
        Dim i, j As Integer
        Dim sf1exe As String
        Dim ocache(3) As Integer
        If zxmin(14) = 99999999 Then Exit Sub
        Form1.disptt("Loading contours")
        ' Converts tile corners to degrees: the top-left of the first tile and the far corner of
        ' the last tile (index + 1).
        xyz2ll(zxmin(14), zymin(14), 14, maxlata, minlona)
        xyz2ll(zxmax(14) + 1, zymax(14) + 1, 14, minlata, maxlona)
        Dim slat, slon As Double
        Dim sinc As Double = 0.7
        Dim osmfile, osmdir As String
        maxlata = min(maxlata, imaxlat)
        minlata = max(minlata, iminlat)
        maxlona = min(maxlona, imaxlon)
        minlona = max(minlona, iminlon)
        ' With latitude bounds 50.0 to 51.0, cells start at 50.0 and 50.7, and min ends the second
        ' cell at 51.0.
        For slat = minlata To maxlata Step sinc
            For slon = minlona To maxlona Step sinc
                osmfile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\srtm" & logno & ".osm"
                osmdir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\srtm"
                sf1exe = """" & prefsrtm & """" & " -bounds1 " & lstr(slat) & " " & lstr(slon) & " " & lstr(min(maxlata, slat + sinc)) & " " & lstr(min(maxlona, slon + sinc)) & " -o """ & osmfile & """ -d """ & osmdir & """"
                ldisptt(sf1exe)
                ' Shell with wait set to True blocks until each program exits, so the .osm file is
                ' complete before it is read.
                Shell(sf1exe, AppWinStyle.NormalFocus, True)
                sf1exe = """" & My.Application.Info.DirectoryPath & "\srtm2plt.exe"" """ & osmfile & """"
                ldisptt(sf1exe)
                Shell(sf1exe, AppWinStyle.NormalFocus, True)
                ' Slots are marked empty so that pointcache reloads tiles from disk; flushcache
                ' has already passed the previous tiles' handles to the writer thread.
                For i = 0 To cacheside - 1
                    For j = 0 To cacheside - 1
                        tx(i, j) = -1
                    Next
                Next
                ' Cells whose output file is 500 bytes or smaller are skipped.
                If FileLen(osmfile) <= 500 Then Continue For
                For sqlz = 12 To 16
                    If zxmin(sqlz) = 99999999 Then Continue For
                    z = sqlz
                    Form1.Label2.Text = "Processing zoom " & CStr(z) & " contours"
                    Application.DoEvents()
                    mzpath = mpath & "\" & z

                    Form1.btrack = "srtm"
                    ' Zooms 12 and 13 load the track named srtm100; the others load srtm.
                    If sqlz < 14 Then Form1.btrack = "srtm100"
                    Form1.load_track()
                    Form1.btrack = ""
                    Form1.Label2.Text = "Processing zoom " & CStr(z) & " flush cache"
                    Application.DoEvents()
                    ' Each zoom is flushed before the next one, because the cache holds the tiles
                    ' of one zoom only.
                    flushcache()
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Hands the whole tile cache to a new background writer and leaves the cache empty for further
    ''' drawing. It first waits for the previous writer, since ftcache/ftx/fty are shared and a
    ''' second copy would overwrite handles still being saved.
    ''' </summary>
    Private Sub flushcache()
        Dim axi, ayi As Integer
        If fc_started Then
            ldisptt("joining " & CStr(z))
            fc_thread.Join()
            fc_started = False
        End If
        For axi = 0 To cacheside - 1
            For ayi = 0 To cacheside - 1
                ftx(axi, ayi) = tx(axi, ayi)
                fty(axi, ayi) = ty(axi, ayi)
                ' Handles move to the flush arrays, and setting tx to -1 means the main thread
                ' keeps none of them.
                ftcache(axi, ayi) = tcache(axi, ayi)
                tx(axi, ayi) = -1
            Next
        Next
        ' fz and fzpath fix the zoom and folder now, since z and mzpath change while the thread
        ' runs.
        fz = z
        fzpath = mzpath
        fc_thread = New System.Threading.Thread(fc_threadstart)
        fc_started = True
        fc_thread.Start()
    End Sub

    ''' <summary>
    ''' Saves each occupied flush slot as zoom\x\y.png, or zoom\y\x.png when prefswapxy is set,
    ''' quantising to 8 bits first when pref8bit is set. Every bitmap it visits is freed, and a
    ''' failed save is reported but the bitmap is still freed.
    ''' </summary>
    Private Sub flushthread()

        Dim axf, ayf As Integer
        Dim mpathz, fname As String

        For axf = 0 To cacheside - 1
            For ayf = 0 To cacheside - 1
                If ftx(axf, ayf) = -1 Then Continue For
                fx = ftx(axf, ayf)
                fy = fty(axf, ayf)
                ' cc3 counts the tiles this thread writes.
                cc3 = cc3 + 1

                If prefswapxy Then
                    mpathz = fzpath & "\" & fy
                    If Not IO.Directory.Exists(mpathz) Then IO.Directory.CreateDirectory(mpathz)
                    fname = mpathz & "\" & fx & ".png"
                Else
                    mpathz = fzpath & "\" & fx
                    If Not IO.Directory.Exists(mpathz) Then IO.Directory.CreateDirectory(mpathz)
                    fname = mpathz & "\" & fy & ".png"
                End If
                If pref8bit Then
                    Dim tdib As FreeImageAPI.FIBITMAP = FreeImageAPI.FreeImage.ColorQuantize(ftcache(axf, ayf), FreeImageAPI.FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)
                    FreeImageAPI.FreeImage.Unload(ftcache(axf, ayf))
                    ftcache(axf, ayf) = tdib
                End If
                If Not FreeImageAPI.FreeImage.Save(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, ftcache(axf, ayf), fname, FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.DEFAULT) Then
                    Form1.disptt("Unable to save " & fname)
                End If
                FreeImageAPI.FreeImage.Unload(ftcache(axf, ayf))
            Next
        Next
        ' Cleared when done, so the next flushcache or tile2sql skips the join.
        fc_started = False
    End Sub

    ''' <summary>
    ''' Packs the _atlas tiles into name.sqlitedb in gpath's folder, with sqlbegin and sqlcommit
    ''' around each tile column. Each column folder is deleted after its commit and the whole atlas
    ''' at the end. Zooms are stored as 17 - z, so z 14 becomes 3. Cancelling the overwrite prompt
    ''' leaves the tiles on disk.
    ''' </summary>
    Private Sub tile2sql(ByVal gpath As String)
        Dim sqlfile As String = IO.Path.GetDirectoryName(gpath) & "\" & IO.Path.GetFileNameWithoutExtension(gpath) & ".sqlitedb"
        Dim zpath, filepath, mty As String
        Dim dib, fildib As FreeImageAPI.FIBITMAP
        Dim xz, yz, zz, xy1, xy2, ya1, ya2 As Integer
        Dim fx1, fy1 As Double


        If IO.File.Exists(sqlfile) And prefwarnor Then
            If MsgBox("OK to overwrite  " & sqlfile, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                If fc_started Then
                    ldisptt("joining sql " & CStr(sqlz))
                    fc_thread.Join()
                    fc_started = False
                End If
                Exit Sub
            End If
        End If

        sqlminzoom = 31
        sqlmaxzoom = -1
        If IO.File.Exists(sqlfile) Then Kill(sqlfile)
        fildib = FreeImageAPI.FreeImage.Allocate(256, 256, 24)
        freeimage_clear(fildib)
        sqlstart(sqlfile, False)
        zpath = IO.Path.GetDirectoryName(gpath) & "\" & _
                IO.Path.GetFileNameWithoutExtension(gpath) & "_atlas"

        ' Before reading the zoom that was flushed last, waits for the writer thread so that all
        ' of its tiles are on disk.
        For zz = 1 To 30
            If zz = fz Then
                If fc_started Then
                    Form1.Label2.Text = "Waiting for thread " & CStr(zz)
                    ldisptt("joining sql " & CStr(sqlz))
                    fc_thread.Join()
                    fc_started = False
                End If
            End If
            ' Tile range that covers the input bounds at this zoom: from the tile holding the
            ' north-west corner to one past the tile holding the south-east corner.
            ll2xyz(fx1, fy1, zz, imaxlat, iminlon)
            xy1 = Int(fx1)
            ya1 = Int(fy1)
            ll2xyz(fx1, fy1, zz, iminlat, imaxlon)
            xy2 = Int(fx1) + 1
            ya2 = Int(fy1) + 1
            ' Zooms with no tiles drawn are skipped.
            If zxmin(zz) = 99999999 Then Continue For
            sqlminzoom = min(sqlminzoom, 17 - zz)
            sqlmaxzoom = max(sqlmaxzoom, 17 - zz)
            Form1.Label2.Text = "Creating SQLITEDB zoom " & CStr(zz)
            Application.DoEvents()
            For xz = zxmin(zz) To zxmax(zz)
                sqlbegin()
                For yz = zymin(zz) To zymax(zz)
                    filepath = zpath & "\" & CStr(zz) & "\" & CStr(xz) & "\" & CStr(yz) & ".png"
                    sqlz = zz
                    sqlx = xz
                    sqly = yz
                    If IO.File.Exists(filepath) Then
                        dib = FreeImageAPI.FreeImage.Load(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, filepath, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        If dib.IsNull Then
                            Form1.disptt("dob is null " & CStr(sqlz) & " " & CStr(sqlx) & " " & CStr(sqly))
                            Continue For
                        End If
                        ' Only tiles inside that range are written to the database; any other
                        ' tiles in the folder are dropped.
                        If xz >= xy1 And xz <= xy2 And yz >= ya1 And yz <= ya2 Then
                            sqlputdib(dib, "W"c)
                        End If
                        FreeImageAPI.FreeImage.Unload(dib)
                    End If
                Next
                mty = zpath & "\" & CStr(zz) & "\" & CStr(xz)
                ' The column folder is removed once its tiles have been read.
                If IO.Directory.Exists(mty) Then IO.Directory.Delete(mty, True)
                sqlcommit()
            Next
        Next
        IO.Directory.Delete(zpath, True)
        sqlend(False)
    End Sub

    ''' <summary>
    ''' Decodes the polyline (lorp "L") or polygon records between pstart and pend of subdivision ss
    ''' and draws them at the current zoom. Each record has a header with the type, label, first
    ''' point and bit-stream length, followed by a bit stream of x/y deltas. Lines are drawn segment
    ''' by segment with optional casing and a queued label. Polygons become a closed ring of pixel
    ''' edges that polygfill fills.
    ''' </summary>
    Public Sub build_polys(ByVal lorp As String, ByVal pstart As Integer, _
            ByVal pend As Integer, ByVal ss As Integer)

        ddisp("POLY" & lorp, CStr(pstart), CStr(pend))
        Dim b1, b2, bc, bsize, bnet As Byte
        Dim pl1 As Integer
        Dim plength, infl1, infl2 As Integer
        Dim xx, yy, xt, yt As Long
        Dim bmx, bmy As Double
        Dim sxin, syin As Int16
        Dim txx, tyy As Long
        Dim xp, yp, dist, bearing, xr, yr As Double
        Dim txcache, lastflag, bw2 As Integer
        Dim ll1, dt1 As Integer
        Dim segi, segj, sgx As Integer
        Dim winnerng As FreeImageAPI.RGBQUAD
        Do
            ' Header: a type byte and three label bytes. Bit 64 of the third byte flags an extra
            ' bit per point, and bit 128 makes the label field a NET record offset. Then come
            ' 16-bit signed longitude and latitude deltas from the subdivision centre.
            mfp = rgnptr + pstart
            ptype = bx(mfp - 1)

            b1 = bx(mfp)
            b2 = bx(mfp + 1)
            bc = bx(mfp + 2)
            mfp = mfp + 4

            If bc And cacheside Then
                txcache = 1
            Else
                txcache = 0
            End If
            If bc And 128 Then
                lastflag = 1
            Else
                lastflag = 0
            End If
            pl1 = (bc And 63)
            pl1 = pl1 * 256 + b2
            plbl = pl1 * 256 + b1

            dlon = bx(mfp)
            If dlon >= 128 Then dlon = dlon - 256
            bb = bx(mfp - 1)
            mfp = mfp + 2
            dlon = dlon * 256 + bb
            dlat = bx(mfp)
            If dlat >= 128 Then dlat = dlat - 256
            bb = bx(mfp - 1)
            mfp = mfp + 2
            dlat = dlat * 256 + bb

            pilat = subdivns(ss).latcentre + dlat * _
                subdivns(ss).cshift
            pilon = subdivns(ss).loncentre + dlon * _
                subdivns(ss).cshift
            npxy = 1

            px(1) = pilon
            py(1) = pilat

            ' Length of the bit stream: one byte, or two little-endian bytes when bit 128 of the
            ' type byte is set. The 10 fixed header bytes, including the bit-size byte, are added
            ' to pstart first.
            b1 = bx(mfp - 1)
            mfp = mfp + 1
            plength = b1
            pstart = pstart + 10
            ' A header that runs past the section end stops decoding.
            If pstart > pend Then Exit Do
            If ptype And 128 Then
                b2 = bx(mfp - 1)
                mfp = mfp + 1
                plength = b2
                plength = plength * 256 + b1
                pstart = pstart + 1
            End If
            ' Lines keep 6 type bits and polygons 7; both index the 256-entry render tables.
            If lorp = "L" Then
                ptype = ptype And 63
            Else
                ptype = ptype And 127
            End If

            ' Bit-size byte: the low nibble is for x and the high nibble for y. Values up to 9 get
            ' 2 added, and a larger value n becomes 2n - 7, so 0x4A gives 13 bits for x and 6 for
            ' y.
            bsize = bx(mfp - 1)
            mfp = mfp + 1
            bc = bsize Mod 16
            bb = bsize \ 16

            If bc <= 9 Then
                bc = bc + 2
            Else
                bc = (bc * 2) - 9 + 2
            End If
            If bb <= 9 Then
                bb = bb + 2
            Else
                bb = (bb * 2) - 9 + 2
            End If

            ' fpos marks the first bit-stream byte. mfp is restored to it after the label lookup,
            ' and from then on getbits advances both together.
            fpos = mfp
            If plbl Then
                If lastflag = 1 Then
                    ' With the NET flag set, the label field is an offset, times netmult, to a NET
                    ' record whose first 3 bytes hold the real 22-bit label pointer.
                    mfp = netptr + plbl * netmult
                    b1 = bx(mfp - 1)
                    b2 = bx(mfp)
                    bnet = bx(mfp + 1)
                    mfp = mfp + 3
                    plbl = ((bnet And 63) * 256 + b2) * 256 + b1
                End If
                plab = labeltext(plbl)
            Else
                plab = ""
            End If
            mfp = fpos
            If plab = plabtest Then
                ddisp(">>>>>>>>>>>>>>>>> " & CStr(plength), CStr(bb), CStr(bc))
            End If
            ' pstart now points just past this record's bit stream; that ends the point loop and
            ' is where the next record starts.
            pstart = pstart + plength

            ' A bit position past 8 makes the first read load a fresh byte.
            bpos = 9

            ' Per axis, a first bit of 1 takes the next bit (0 or 1) as that axis's mode, and a
            ' first bit of 0 gives mode 2.
            b1 = getbits1()
            If b1 = 1 Then
                sxin = getbits1()
            Else
                sxin = 2
            End If

            b1 = getbits1()
            If b1 = 1 Then
                syin = getbits1()
            Else
                syin = 2
            End If

            If closeto(py(1), px(1), 51.35074, -2.84911) Then
                ddisp(CStr(py(npxy)), CStr(px(npxy)), CStr(npxy))
            End If

            Do
                ' With bit 64 set in the label byte, each point carries one extra leading bit,
                ' which is read and ignored.
                If txcache = 1 Then getbits(txcache)
                txx = getdelta(sxin, bc)
                tyy = getdelta(syin, bb)

                ' Stops once the byte reader has moved past the end of the stream, and the deltas
                ' read on that pass are discarded. The npxy test means every record yields at
                ' least two points.
                If fpos - rgnptr > pstart And npxy > 1 Then Exit Do
                npxy = npxy + 1
                ' The vertex arrays grow by 50; the offset arrays are reallocated to match and are
                ' refilled below for lines.
                If npxy > UBound(px) Then
                    ReDim Preserve px(UBound(px) + 50)
                    ReDim Preserve py(UBound(py) + 50)
                    ReDim pxl(UBound(px) + 50)
                    ReDim pxr(UBound(px) + 50)
                    ReDim pyl(UBound(px) + 50)
                    ReDim pyr(UBound(px) + 50)
                End If
                ' Points accumulate deltas in cshift units, each relative to the previous point.
                px(npxy) = px(npxy - 1) + txx * subdivns(ss).cshift
                py(npxy) = py(npxy - 1) + tyy * subdivns(ss).cshift
            Loop

            ' Lines use width llw, a dash step of 16 (82 when llt is set) and colour lcolour; dd
            ' is the dash phase shared by all segments of this line.
            If lorp = "L" Then
                tcolour = 0
                ll1 = llw(ptype)
                dash = 16
                If llt(ptype) Then dash = 82
                tcolour = lcolour(ptype)
                dd = 0
                dt1 = 0
                makebezier(px, py, npxy)
                ReDim pxl(UBound(px))
                ReDim pxr(UBound(px))
                ReDim pyl(UBound(px))
                ReDim pyr(UBound(px))
                ' Projects each point to pixels (tile coordinate times 256) and draws the segment
                ' from the previous point, which xt/yt hold.
                For segi = 1 To npxy
                    xt = xx
                    yt = yy
                    ll2xyz(bmx, bmy, z, py(segi), px(segi))
                    xx = bmx * 256
                    yy = bmy * 256
                    ' The anchor for a boxed label is the midpoint of the middle segment; with 6
                    ' points that is the segment from point 3 to point 4.
                    If segi = npxy \ 2 + 1 Then
                        infl1 = (xt + xx) / 2
                        infl2 = (yt + yy) / 2
                    End If
                    If ll1 > 2 Then
                        bw2 = 2
                    Else
                        bw2 = 1
                    End If
                    ' A loth of 768 can never be met, because a pixel's RGB sum is at most 765, so
                    ' such types are not drawn.
                    If segi > 1 And loth(ptype) < 768 Then
                        dist = drawgline(xt, yt, xx, yy, ll1, dd, dm)
                        ' Types below 9 get casing. For each non-empty segment, points offset bw2
                        ' pixels either side of both ends are stored as right and left edge
                        ' vertices.
                        If ptype < 9 Then
                            bearing = 0
                            If dist Then
                                dt1 = dt1 + 1 ' index for left/right arrays
                                ' The angle from asin, negated when the segment heads right, gives
                                ' a unit perpendicular (sin, cos) for the offsets.
                                bearing = Math.Asin((yy - yt) / Math.Sqrt((yy - yt) ^ 2 + (xx - xt) ^ 2))
                                If xx > xt Then
                                    bearing = -bearing
                                End If
                                xp = Math.Sin(bearing)
                                yp = Math.Cos(bearing)
                                ' If the new right-side start lies closer to the previous left
                                ' vertex than to the previous right one, the offset is negated so
                                ' each edge line stays on one side.
                                If dt1 > 1 Then
                                    xr = xt + bw2 * xp
                                    yr = yt + bw2 * yp
                                    If (xr - pxr(dt1 - 1)) ^ 2 + (yr - pyr(dt1 - 1)) ^ 2 _
                                        > (xr - pxl(dt1 - 1)) ^ 2 + (yr - pyl(dt1 - 1)) ^ 2 _
                                        Then bw2 = -bw2
                                End If
                                pxr(dt1 - 1) = xt + bw2 * xp
                                pyr(dt1 - 1) = yt + bw2 * yp
                                pxl(dt1 - 1) = xt - bw2 * xp
                                pyl(dt1 - 1) = yt - bw2 * yp
                                pxr(dt1) = xx + bw2 * xp
                                pyr(dt1) = yy + bw2 * yp
                                pxl(dt1) = xx - bw2 * xp
                                pyl(dt1) = yy - bw2 * yp
                            End If
                        End If
                    End If
                Next

                '' draw edge lines
                If ptype < 9 Then
                    ' Casing is drawn in half of the line colour.
                    winnerng.rgbRed = tcolour.rgbRed \ 2
                    winnerng.rgbGreen = tcolour.rgbGreen \ 2
                    winnerng.rgbBlue = tcolour.rgbBlue \ 2
                    tcolour = winnerng
                    ' ll1 is 0 when oversize and 1 otherwise, and drawgline adds 1 when oversize,
                    ' so casing is drawn at width 1 in both cases.
                    If oversize Then
                        ll1 = 0
                    Else
                        ll1 = 1
                    End If
                    For sgx = 1 To dt1
                        drawgline(pxr(sgx - 1), pyr(sgx - 1), pxr(sgx), pyr(sgx), ll1, 0, 0)
                    Next
                    For sgx = 1 To dt1
                        drawgline(pxl(sgx - 1), pyl(sgx - 1), pxl(sgx), pyl(sgx), ll1, 0, 0)
                    Next
                End If
                ' "xxx" is labeltext's result for a zero label pointer, so unlabelled lines queue
                ' nothing.
                If plab <> "xxx" And loth(ptype) < 768 Then
                    If labelbox Then
                        textbox(infl1, infl2, plab)
                    Else
                        ' Line labels use half of the already lightened line colour.
                        tcolour.rgbRed = tcolour.rgbRed / 2
                        tcolour.rgbGreen = tcolour.rgbGreen / 2
                        tcolour.rgbBlue = tcolour.rgbBlue / 2

                        ' The label baseline runs between points near the middle: points 1 and 2
                        ' for 3 points, and points 3 and 6 for 8 points.
                        If npxy < 5 Then
                            textline(px(npxy \ 2), py(npxy \ 2), px(npxy \ 2 + 1), py(npxy \ 2 + 1), plab, tcolour)
                        Else
                            textline(px(npxy \ 2 - 1), py(npxy \ 2 - 1), px(npxy \ 2 + 2), py(npxy \ 2 + 2), plab, tcolour)
                        End If
                    End If
                End If
            Else
                ' Polygons: the first point is repeated after the last to close the ring, so
                ' pcoord holds npxy edges and the last one returns to the start.
                ReDim pcoord(npxy - 1)
                If npxy = UBound(px) Then
                    ReDim Preserve px(UBound(px) + 1)
                    ReDim Preserve py(UBound(py) + 1)
                End If
                px(npxy + 1) = px(1)
                py(npxy + 1) = py(1)
                For segi = 0 To npxy - 1
                    ll2xyz(bmx, bmy, z, py(segi + 1), px(segi + 1))
                    pcoord(segi).x1 = bmx * 256
                    pcoord(segi).y1 = bmy * 256
                    ll2xyz(bmx, bmy, z, py(segi + 2), px(segi + 2))
                    pcoord(segi).x2 = bmx * 256
                    pcoord(segi).y2 = bmy * 256
                Next

                tcolour = acolour(ptype)
                Dim closepg As Boolean = True
                ' Type 50 is filled only when every pair of vertices lies within 4024 pixels in
                ' both x and y; a single far pair skips the fill.
                If ptype = 50 Then
                    For segi = 0 To npxy - 2
                        For segj = segi + 1 To npxy - 1
                            If Math.Abs(pcoord(segi).x1 - pcoord(segj).x1) <= 4024 And _
                                    Math.Abs(pcoord(segi).y1 - pcoord(segj).y1) <= 4024 Then

                            Else
                                closepg = False
                            End If
                        Next
                    Next
                End If
                If aoth(ptype) < 768 Then
                    If closepg Then
                        polygfill(pcoord, tcolour)
                    End If
                End If
            End If
            ' The vertex arrays shrink back to 51 entries for the next record.
            ReDim px(50)
            ReDim py(50)
        Loop While pstart < pend
    End Sub

    ''' <summary>
    ''' Even-odd scanline fill of the closed edge list pf in pixels, clipped to the current TRE's
    ''' pixel box. For each pixel it counts the edges that cross its row to its right. An odd count
    ''' means inside, and the pixel goes to plotpoint with the polygon's aoth threshold. Rows are
    ''' handled in column strips 2048 pixels wide.
    ''' </summary>
    Public Sub polygfill(ByVal pf() As segment, ByVal fill_colour As FreeImageAPI.RGBQUAD)


        Dim gxi, gyi As Long
        Dim rxleft(UBound(pf)) As Single
        Dim xrange(UBound(pf)) As Single
        Dim xxint As Integer
        Dim gx1, gy1, gx3, gy3 As Integer
        Dim ints() As Integer
        Dim nintersects, lint, lastint As Integer
        Dim last As Integer
        Dim nxline() As Byte
        Dim last2, xk As Long
        Dim z1 As Integer

        Dim zs As Integer

        ReDim ints(UBound(pf))
        gx1 = min(pf(0).x1, pf(0).x2)
        gy1 = min(pf(0).y1, pf(0).y2)
        gx3 = max(pf(0).x1, pf(0).x2)
        gy3 = max(pf(0).y1, pf(0).y2)
        last = UBound(pf)
        For zs = 0 To last
            gx1 = min(gx1, min(pf(zs).x1, pf(zs).x2))
            gy1 = min(gy1, min(pf(zs).y1, pf(zs).y2))
            gx3 = max(gx3, max(pf(zs).x1, pf(zs).x2))
            gy3 = max(gy3, max(pf(zs).y1, pf(zs).y2))
            ' xrange is each edge's change in x per unit of y. Horizontal edges keep 0 and never
            ' cross a row.
            z1 = pf(zs).y2 - pf(zs).y1
            If z1 Then
                xrange(zs) = (pf(zs).x2 - pf(zs).x1) / z1
            End If
        Next
        gy1 = max(znorth, gy1)
        gy3 = min(gy3, zsouth - 1)
        gx1 = max(zwest, gx1)
        gx3 = min(gx3, zeast - 1)

        ' nxline marks the rows where the list of crossing edges must be rebuilt: the first row,
        ' and the row of and after each vertex. Between marked rows the same edges cross every
        ' row, so the previous row's list is reused.
        ReDim nxline(gy3 - gy1 + 1)
        For gyi = gy1 To gy3 + 1
            nxline(gyi - gy1) = 0
        Next
        nxline(0) = 1
        For zs = 0 To last
            If pf(zs).y1 >= gy1 And pf(zs).y1 <= gy3 Then
                nxline(pf(zs).y1 - gy1) = 1
                nxline(pf(zs).y1 - gy1 + 1) = 1
            End If
            If pf(zs).y2 >= gy1 And pf(zs).y2 <= gy3 Then
                nxline(pf(zs).y2 - gy1) = 1
                nxline(pf(zs).y2 - gy1 + 1) = 1
            End If
        Next
        For last2 = gx1 To gx3 Step 2048
            xk = min(gx3, last2 + 2047)
            For gyi = gy1 To gy3
                If nxline(gyi - gy1) = 1 Then
                    lint = -1
                    For zs = 0 To UBound(pf)
                        ' Half-open crossing test: an edge counts for a row when exactly one
                        ' endpoint has y greater than the row, so a vertex shared by two edges is
                        ' not counted twice.
                        If (pf(zs).y1 > gyi) <> (pf(zs).y2 > gyi) Then
                            lint = lint + 1
                            ints(lint) = zs
                        End If
                    Next
                End If

                For zs = 0 To UBound(pf)
                    ' Horizontal offset of each edge from its x1 at this row; adding x1 gives the
                    ' x where the edge crosses.
                    rxleft(zs) = xrange(zs) * (gyi - pf(zs).y1)
                Next
                lastint = -1
                For gxi = last2 To xk
                    ' Crossings are recounted only once x reaches lastint, the smallest endpoint x
                    ' among the edges counted as lying to the right. Before that point no crossing
                    ' can have been passed, so the last count stays valid.
                    If gxi >= lastint Then
                        lastint = 999999999
                        nintersects = 0
                        For xxint = 0 To lint
                            zs = ints(xxint)
                            If (pf(zs).y1 > gyi) <> (pf(zs).y2 > gyi) Then
                                If gxi < rxleft(zs) + pf(zs).x1 Then
                                    nintersects = nintersects + 1
                                    lastint = min(lastint, min(pf(zs).x1, pf(zs).x2))
                                End If
                            End If
                        Next
                        ' With no crossing to the right, the rest of the row is outside.
                        If nintersects = 0 Then Exit For
                    End If
                    ' For a square spanning x 10 to 20, x 5 has 2 crossings to its right and is
                    ' outside, while x 15 has 1 and is inside.
                    If nintersects Mod 2 = 1 Then
                        plotpoint(gxi, gyi, fill_colour, aoth(ptype))
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Draws a segment in whole-map pixels with the current tcolour and returns its length rounded
    ''' to a whole number. A zero-length segment draws nothing and sets the end point to the start.
    ''' Widths up to 5 go to linedraw.drawlinea. Thicker lines are plotted point by point with a
    ''' dash pattern whose phase dd carries to the next call through the ByRef argument.
    ''' </summary>
    Private Function drawgline(ByRef chx As Long, ByRef chy As Long, _
        ByRef chxx As Long, ByRef chyy As Long, ByVal linewidth As Int16, _
        ByRef dd As Integer, ByVal dm As Integer) As Long
        Dim dline As Long
        Dim tdist As Long
        Dim xi, yi As Long
        Dim dotinc As Single
        Dim thicol As Color

        tdist = Math.Sqrt((chxx - chx) ^ 2 + (chyy - chy) ^ 2)
        drawgline = tdist
        If tdist = 0 Then '' otherwise screws up rotated texts
            chxx = chx
            chyy = chy
            Exit Function
        End If
        If oversize Then linewidth = linewidth + 1
        If linewidth <= 5 Then
            linedraw.drawlinea(tcache(0, 0), 256, chx, chy, chxx, chyy, linewidth, dd)
        Else
            ' Thick lines use loth(ptype) as the plotpoint threshold and also store it in tthresh
            ' for plotpixel.
            tthresh = loth(ptype)
            thicol = Color.FromArgb(tcolour.rgbRed, tcolour.rgbGreen, tcolour.rgbBlue)
            tdist = Math.Sqrt((chxx - chx) ^ 2 + (chyy - chy) ^ 2)
            ' Steps one pixel along the line and 0.49 pixels across it. dd grows by dash each step
            ' and wraps after (width + 1) * dm, and points are drawn only in the first half of the
            ' cycle. With width 7, dm 10 and dash 16, dd goes 16 and 32 (drawn), 48, 64 and 80
            ' (skipped), then 96 wraps to 0 (drawn).
            For dline = 0 To tdist
                dd = dd + dash
                If dd > (linewidth + 1) * dm Then dd = 0
                For dotinc = -0.5 * linewidth To 0.5 * linewidth Step 0.49
                    If dd >= (linewidth + 1) * dm / 2 Then Continue For
                    ' The point lies dline pixels along the segment and dotinc pixels along its
                    ' perpendicular.
                    xi = chx + ((chxx - chx) * dline) / tdist - ((chyy - chy) _
                            * dotinc) / tdist
                    yi = chy + ((chyy - chy) * dline) / tdist + ((chxx - _
                            chx) * dotinc) / tdist
                    plotpoint(xi, yi, thicol, loth(ptype))
                Next
            Next
        End If
    End Function

    ''' <summary>
    ''' Reads one coordinate delta of nobits bits from the bit stream. sgn 0 returns the bits as a
    ''' positive value, sgn 1 as a negative one, and sgn 2 reads one more bit as the sign; any other
    ''' sgn reads the bits and returns 0. In mode 2 a zero value with sign bit 1 is an escape: it is
    ''' counted in xxx, another value is read, and each escape adds 2^nobits - 1 to the magnitude.
    ''' </summary>
    Public Function getdelta(ByVal nobits As Int32, _
                    ByVal sgn As Integer) As Long
        Dim i1 As Int32
        Dim i2 As Integer
        Dim xxx As Integer = 0
        Do
            i1 = getbits(nobits)
            If sgn = 0 Then
                getdelta = i1
                Exit Do
            ElseIf sgn = 1 Then
                getdelta = -i1
                Exit Do
            ElseIf sgn = 2 Then
                i2 = getbits1()
                If i1 Then
                    If xxx > 0 Then
                        Dim z As Long
                        z = 2 ^ nobits
                        If i2 = 0 Then
                            ' With nobits 3 and one escape, bits 2 with sign 0 give 7 * 1 + 2 = 9,
                            ' and sign 1 gives -7 - (8 - 2) = -13.
                            getdelta = (z - 1) * xxx + i1
                            Exit Do
                        Else
                            getdelta = -(z - 1) * xxx - (z - i1)
                            Exit Do
                        End If
                    Else
                        If i2 = 0 Then
                            getdelta = i1
                            Exit Do
                        Else
                            ' Without escapes, sign 1 wraps the value below zero: 5 gives 5 - 8 =
                            ' -3 for nobits 3.
                            getdelta = i1 - 2 ^ nobits
                            Exit Do
                        End If
                    End If

                Else
                    If i2 = 0 Then
                        getdelta = 0
                        Exit Do
                    Else
                        xxx = xxx + 1
                    End If
                End If
            Else
                Exit Do
            End If
        Loop
    End Function

    ''' <summary>
    ''' Reads nobits bits, least significant first, from bx at the 1-based position mfp. It loads a
    ''' new byte whenever bpos reaches 8 and advances mfp and fpos together. From a fresh byte 22
    ''' (binary 10110), three bits are 0, 1, 1, giving 6, and the remaining bits, 2, stay in bbit.
    ''' </summary>
    Public Function getbits(ByVal nobits As Int32) As Long
        Dim ib As Long = 0
        Dim ind As Long = 1
        Dim iii As Int16 = 0
        Do
            If bpos >= 8 Then
                bbit = bx(mfp - 1)
                mfp = mfp + 1
                fpos = fpos + 1
                bpos = 0
            End If
            bpos = bpos + 1
            ib = ib + (bbit And 1) * ind
            bbit = bbit \ 2
            ind = ind * 2
            iii = iii + 1
        Loop While iii <> nobits
        getbits = ib
    End Function


    ''' <summary>
    ''' Single-bit form of getbits. It shares bpos, bbit, mfp and fpos with getbits, so both read
    ''' the same stream.
    ''' </summary>
    Public Function getbits1() As Byte
        If bpos >= 8 Then
            bbit = bx(mfp - 1)
            mfp = mfp + 1
            fpos = fpos + 1
            bpos = 0
        End If
        bpos = bpos + 1
        getbits1 = bbit And 1
        bbit = bbit \ 2
    End Function

    ''' <summary>
    ''' Queues a boxed label at pixel (ptx, pty) for do_textboxes. Empty text is ignored, and the
    ''' lists grow by 50.
    ''' </summary>
    Public Sub textbox(ByVal ptx As Long, ByVal pty As Long, ByVal cc As String)
        If cc = "" Then Exit Sub
        ntb = ntb + 1
        If ntb > UBound(tbs) Then
            ReDim Preserve tbx(UBound(tbs) + 50)
            ReDim Preserve tby(UBound(tbs) + 50)
            ReDim Preserve tbs(UBound(tbs) + 50)
        End If
        tbx(ntb) = ptx
        tby(ntb) = pty
        tbs(ntb) = cc
    End Sub


    ''' <summary>
    ''' Draws every queued boxed label as a filled rectangle with a border and the text centred on
    ''' the anchor. A label whose padded box overlaps one already claimed at this zoom is skipped,
    ''' and tooclose claims the box of each label that is drawn.
    ''' </summary>
    Sub do_textboxes()
        Dim cc As String
        Dim xx, yy As Long
        Dim dib As FreeImageAPI.FIBITMAP
        Dim txi, tyi As Integer
        Dim sf As New System.Drawing.StringFormat
        Dim maxx, maxy As Short
        Dim ccount, ctot As Integer
        Dim g As Graphics = Graphics.FromImage(img)
        Dim msizef As SizeF
        Dim b As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        Dim trc As FreeImageAPI.RGBQUAD

        If oversize Then
            fsize = 12
        Else
            fsize = 7
        End If
        Dim ff As New Font("Ariel", fsize)
        Dim pts(3) As Point
        For tbi As Integer = 1 To ntb
            xx = tbx(tbi)
            yy = tby(tbi)
            cc = tcase(tbs(tbi))

            msizef.Width = 1000
            msizef.Height = 100
            sf.Alignment = StringAlignment.Near
            msizef = g.MeasureString(cc, ff, msizef, sf, ccount, ctot)
            maxx = msizef.Width
            maxy = msizef.Height
            dash = 16
            If tooclose(xx + maxx / 2 + 4, xx - maxx / 2 - 4, yy + maxy / 2 + 4, yy - maxy / 2 - 4) Then
                Continue For
            End If
            tcolour = 16777215
            ' Fills the box area directly in each tile with the colour set above. pointcache
            ' selects the tile, and the y index is flipped because bitmap rows run bottom-up.
            For txi = xx - maxx / 2 - 3 To xx + maxx / 2 + 3
                For tyi = yy - maxy / 2 - 2 To yy + maxy / 2 + 0
                    pointcache(txi, tyi)
                    FreeImageAPI.FreeImage.SetPixelColor(lddib, _
                        txi Mod 256, 255 - tyi Mod 256, tcolour)
                Next
            Next
            tcolour = 0
            ' The border lines have width 0, so drawgline passes them to linedraw.drawlinea.
            drawgline(xx - maxx / 2 - 3, yy - maxy / 2 - 2, xx + maxx / 2 + 3, yy - maxy / 2 - 2, 0, 1000, 1000)
            drawgline(xx - maxx / 2 - 3, yy + maxy / 2 + 0, xx + maxx / 2 + 3, yy + maxy / 2 + 0, 0, 1000, 1000)
            drawgline(xx - maxx / 2 - 3, yy - maxy / 2 - 2, xx - maxx / 2 - 3, yy + maxy / 2 + 0, 0, 1000, 1000)
            drawgline(xx + maxx / 2 + 3, yy - maxy / 2 - 2, xx + maxx / 2 + 3, yy + maxy / 2 + 0, 0, 1000, 1000)
            tcolour = 0
            xx = xx - maxx / 2
            yy = yy - maxy / 2
            ' The text is drawn in black at the canvas origin and every non-white pixel is copied.
            ' The canvas is 100 rows high, hence 100 - tyi when reading its bottom-up copy.
            g.FillRectangle(System.Drawing.Brushes.White, erect)
            g.DrawString(cc, ff, b, pts(0))
            dib = FreeImageAPI.FreeImage.CreateFromBitmap(img)
            For txi = 1 To msizef.Width
                For tyi = 0 To msizef.Height
                    If FreeImageAPI.FreeImage.GetPixelColor(dib, txi - 1, 100 - tyi, trc) AndAlso _
                        ((trc.rgbRed <> 255) Or _
                        (trc.rgbGreen <> 255) Or _
                        (trc.rgbBlue <> 255)) Then
                        plotpoint(xx + txi - 1, yy + tyi - 3, trc, 0)

                    End If
                Next
            Next
            FreeImageAPI.FreeImage.Unload(dib)
        Next
        ff.Dispose()
        b.Dispose()
        g.Dispose()
        sf.Dispose()
    End Sub

    ''' <summary>
    ''' Queues a label along the segment (x1,y1)-(x2,y2), given in degrees, with its colour; empty
    ''' text is ignored.
    ''' </summary>
    Public Sub textline(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal cc As String, ByVal tcolour As FreeImageAPI.RGBQUAD)
        If Len(cc) = 0 Then Exit Sub
        ntx = ntx + 1
        If ntx > UBound(txs) Then
            ReDim Preserve txx1(UBound(txs) + 50)
            ReDim Preserve txy1(UBound(txs) + 50)
            ReDim Preserve txx2(UBound(txs) + 50)
            ReDim Preserve txy2(UBound(txs) + 50)
            ReDim Preserve txc(UBound(txs) + 50)
            ReDim Preserve txs(UBound(txs) + 50)
        End If
        txx1(ntx) = x1
        txy1(ntx) = y1
        txx2(ntx) = x2
        txy2(ntx) = y2
        txc(ntx) = tcolour
        txs(ntx) = cc
    End Sub


    ''' <summary>
    ''' Draws each queued line label rotated to its segment and blends its pixels into tiles with
    ''' plotpixel. Angles above 1 degree are rotated by GDI+ and angles below -1 degree by
    ''' FreeImage. The collision test comes after rendering, and a label whose box overlaps an
    ''' earlier one at this zoom is not plotted.
    ''' </summary>
    Sub do_textlinesy()
        Dim dibh, dibw As Integer
        Dim xcent, ycent As Double
        Dim sf As New System.Drawing.StringFormat
        Dim maxx, maxy As Short
        Dim ccount, ctot As Integer
        Dim g As Graphics = Graphics.FromImage(img)
        Dim msizef As SizeF
        Dim b As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        Dim ftext As FreeImageAPI.FIBITMAP
        Dim rstr As FreeImageAPI.FIBITMAP
        Dim txrot As FreeImageAPI.FIBITMAP
        Dim dib As FreeImageAPI.FIBITMAP
        Dim irot As Double
        Dim sr1, sc1 As Double
        Dim tx1, ty1, tx11, ty11 As Double
        Dim ptx, pty As Long
        Dim xoff, yoff As Integer
        Dim pcolour As FreeImageAPI.RGBQUAD
        Dim tstring As String

        If oversize Then
            fsize = 12
        Else
            fsize = 7
        End If
        Dim ff As New Font("Ariel", fsize, FontStyle.Bold)
        Dim pts(3) As Point
        For tbi As Integer = 1 To ntx
            tx11 = txx1(tbi)
            ty11 = txy1(tbi)
            tx1 = txx2(tbi)
            ty1 = txy2(tbi)
            tcolour = txc(tbi)
            tstring = tcase(txs(tbi))
            msizef.Width = 1000
            msizef.Height = 100
            sf.Alignment = StringAlignment.Near
            msizef = g.MeasureString(tstring, ff, msizef, sf, ccount, ctot)

            maxx = msizef.Width + 6
            maxy = msizef.Height
            dibw = maxx + 2 + maxy
            ftext = FreeImageAPI.FreeImage.Allocate(dibw, dibw, 32)
            freeimage_clear(ftext)

            ll2xyz(xcent, ycent, z, (ty11 + ty1) / 2, (tx11 + tx1) / 2)
            ptx = xcent * 256
            pty = ycent * 256

            ' Angle of the segment, with the longitude difference scaled by cos(latitude) so it is
            ' measured as on the map; a vertical segment gets -90 degrees. From (0,0) to (1,1) at
            ' latitude 0 the angle is atan(1) = 45 degrees.
            If tx11 = tx1 Then
                irot = -90 * kdeg2rad
            Else
                irot = Math.Atan((ty11 - ty1) / (tx11 - tx1) / Math.Cos(ty11 * kdeg2rad))
            End If
            g.FillRectangle(System.Drawing.Brushes.White, erect)
            sr1 = Math.Sin(irot)
            sc1 = Math.Cos(irot)
            If (irot / kdeg2rad) > 1 Then
                pts(0).X = Math.Round(maxy * sr1)
                pts(0).Y = 0
                g.RotateTransform(CSng(irot / kdeg2rad))
                g.DrawString(tstring, ff, b, pts(0))
                g.RotateTransform(CSng(irot / kdeg2rad * -1))
                dib = FreeImageAPI.FreeImage.CreateFromBitmap(img)

                ftext = FreeImageAPI.FreeImage.Copy(dib, 0, 0, Math.Round(maxx * sc1 + maxy * sr1), Math.Round(maxx * sr1 + maxy * sc1))
            Else
                g.DrawString(tstring, ff, b, pts(0))
                dib = FreeImageAPI.FreeImage.CreateFromBitmap(img)
                rstr = FreeImageAPI.FreeImage.Copy(dib, 0, 0, CInt(maxx), CInt(maxy))

                Dim xx1 As Boolean = FreeImageAPI.FreeImage.Paste(ftext, rstr, 0, Math.Round((dibw - maxy) / 2), 256)
                FreeImageAPI.FreeImage.Unload(rstr)

                If xx1 = False Then lmsgbox("imgsql pate text failed")
            End If
            FreeImageAPI.FreeImage.Unload(dib)
            If (irot / kdeg2rad) < -1 Then
                txrot = FreeImageAPI.FreeImage.RotateEx(ftext, irot / kdeg2rad, _
                                       0, 0, dibw / 2, dibw / 2, True)
            Else
                txrot = FreeImageAPI.FreeImage.Clone(ftext)
            End If
            FreeImageAPI.FreeImage.Unload(ftext)
            dibw = FreeImageAPI.FreeImage.GetWidth(txrot)
            dibh = FreeImageAPI.FreeImage.GetHeight(txrot)
            ' Collision box around the centre: half the text length times |cos| and |sin|, plus 5
            ' pixels. For maxx 60 at angle 0 that is x ±35 and y ±5.
            Dim xt1 As Long = ptx + Math.Abs(sc1) * maxx / 2 + 5
            Dim yt1 As Long = pty + Math.Abs(sr1) * maxx / 2 + 5
            Dim xt2 As Long = ptx - Math.Abs(sc1) * maxx / 2 - 5
            Dim yt2 As Long = pty - Math.Abs(sr1) * maxx / 2 - 5
            If Not tooclose(xt1, xt2, yt1, yt2) Then
                xoff = 0 - dibw / 2
                yoff = 0 - dibh / 2 + maxy / 2
                For txr As Integer = 0 To dibw - 1
                    For tyr As Integer = 0 To dibh - 1
                        Dim xg As Boolean = FreeImageAPI.FreeImage.GetPixelColor(txrot, txr, dibh - tyr - 1, pcolour)
                        If Not xg Then
                            lmsgbox("img2sql pixelcolour failed")
                            End
                        End If
                        ' Transparent pixels (alpha 0) and near-white pixels are skipped. The rest
                        ' are blended by plotpixel with an opacity taken from the red channel.
                        If pcolour.rgbReserved <= 0 Then Continue For

                        If pcolour.rgbRed >= 250 And _
                                pcolour.rgbGreen >= 250 And _
                                pcolour.rgbBlue >= 250 Then Continue For

                        plotpixel(ptx + xoff, pty + tyr + yoff, _
                                (pcolour.rgbRed - 0) / 180)

                    Next
                    xoff = xoff + 1
                Next
            End If
            FreeImageAPI.FreeImage.Unload(txrot)
        Next


    End Sub
    ''' <summary>
    ''' Draws every queued line label. Each text is rendered flat, pasted centred into a square
    ''' transparent bitmap, and rotated by FreeImage when the angle is more than 1 degree either
    ''' way. textthread then plots it in the background, one thread at a time: each new label waits
    ''' for the previous one, and all are joined before returning. Labels that collide with an
    ''' earlier one at this zoom are skipped before rendering.
    ''' </summary>
    Sub do_textlines()
        Dim ftext As FreeImageAPI.FIBITMAP
        Dim sf As New System.Drawing.StringFormat
        Dim maxx, maxy As Short
        Dim ccount, ctot As Integer
        Dim g As Graphics = Graphics.FromImage(img)
        Dim msizef As SizeF
        Dim b As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        Dim rstr As FreeImageAPI.FIBITMAP
        Dim txrot As FreeImageAPI.FIBITMAP
        Dim irot As Double
        Dim ty2 As Integer
        Dim sr1, sc1 As Double
        Dim tx1, ty1, tx11, ty11 As Double
        Dim ptx, pty As Long
        Dim xcent, ycent As Double
        Dim tstring As String
        Dim wide_edge As Integer
        If oversize Then
            fsize = 12
        Else
            fsize = 7
        End If
        Dim ff As New Font("Ariel", fsize, FontStyle.Bold)
        Dim pts(3) As Point
        For tbi As Integer = 1 To ntx
            tx11 = txx1(tbi)
            ty11 = txy1(tbi)
            tx1 = txx2(tbi)
            ty1 = txy2(tbi)
            tstring = tcase(txs(tbi))
            msizef.Width = 1000
            msizef.Height = 100
            sf.Alignment = StringAlignment.Near
            msizef = g.MeasureString(tstring, ff, msizef, sf, ccount, ctot)

            maxx = msizef.Width + 6
            maxy = msizef.Height
            ' The square's side is text length + 2 + text height. A rectangle's diagonal never
            ' exceeds its width plus its height, so the text fits at any rotation about the
            ' centre.
            wide_edge = maxx + 2 + maxy
            ll2xyz(xcent, ycent, z, (ty11 + ty1) / 2, (tx11 + tx1) / 2)
            ptx = xcent * 256
            pty = ycent * 256
            If tx11 = tx1 Then
                irot = -90 * kdeg2rad
            Else
                irot = Math.Atan((ty11 - ty1) / (tx11 - tx1) / Math.Cos(ty11 * kdeg2rad))
            End If
            sr1 = Math.Sin(irot)
            sc1 = Math.Cos(irot)
            Dim xt1 As Long = ptx + Math.Abs(sc1) * maxx / 2 + 5
            Dim yt1 As Long = pty + Math.Abs(sr1) * maxx / 2 + 5
            Dim xt2 As Long = ptx - Math.Abs(sc1) * maxx / 2 - 5
            Dim yt2 As Long = pty - Math.Abs(sr1) * maxx / 2 - 5
            If tooclose(xt1, xt2, yt1, yt2) Then Continue For

            g.FillRectangle(System.Drawing.Brushes.White, erect)
            g.DrawString(tstring, ff, b, pts(0))
            Dim dib As FreeImageAPI.FIBITMAP = FreeImageAPI.FreeImage.CreateFromBitmap(img)
            rstr = FreeImageAPI.FreeImage.Copy(dib, 0, 0, CInt(maxx), CInt(maxy))

            ftext = FreeImageAPI.FreeImage.Allocate(wide_edge, wide_edge, 32)
            freeimage_clear(ftext)
            Dim xx1 As Boolean = FreeImageAPI.FreeImage.Paste(ftext, rstr, 0, Math.Round((wide_edge - maxy) / 2), 256)
            FreeImageAPI.FreeImage.Unload(rstr)

            If xx1 = False Then lmsgbox("imgsql pate text failed")

            FreeImageAPI.FreeImage.Unload(dib)
            If Math.Abs(irot / kdeg2rad) > 1 Then
                txrot = FreeImageAPI.FreeImage.RotateEx(ftext, irot / kdeg2rad, _
                                0, 0, wide_edge / 2, wide_edge / 2, True)
            Else
                txrot = FreeImageAPI.FreeImage.Clone(ftext)
            End If

            FreeImageAPI.FreeImage.Unload(ftext)
            ty2 = maxy
            ' The previous textthread must finish before its shared inputs (txdibrot, tcolour and
            ' the position) are replaced.
            If tx_started Then tx_thread.Join() : tx_started = False
            tcolour = txc(tbi)
            txdibrot = txrot
            txtexthigh = ty2
            txptx = ptx
            txpty = pty
            ' The thread takes ownership of txrot and unloads it.
            tx_thread = New System.Threading.Thread(tx_threadstart)
            tx_started = True
            tx_thread.Start()
        Next
        If tx_started Then tx_thread.Join() : tx_started = False
        ff.Dispose()
        b.Dispose()
        g.Dispose()
        sf.Dispose()
    End Sub

    ''' <summary>
    ''' Plots one rotated label bitmap, centred on (txptx, txpty), column by column with plotpixel
    ''' and then frees it. Its local tcolour only receives each pixel's colour; plotpixel blends
    ''' toward the module tcolour that do_textlines set.
    ''' </summary>
    Private Sub textthread()
        Dim tx1, ty1, dibh, dibw As Integer
        Dim tcolour As FreeImageAPI.RGBQUAD
        dibw = FreeImageAPI.FreeImage.GetWidth(txdibrot)
        dibh = FreeImageAPI.FreeImage.GetHeight(txdibrot)
        tx1 = 0 - dibw / 2
        ty1 = 0 - dibh / 2 + txtexthigh / 2
        For txr As Integer = 0 To dibw - 1
            For tyr As Integer = 0 To dibh - 1
                Dim xg As Boolean = FreeImageAPI.FreeImage.GetPixelColor(txdibrot, txr, dibh - tyr - 1, tcolour)
                If Not xg Then
                    lmsgbox("img2sql pixelcolour failed")
                    End
                End If
                If tcolour.rgbReserved <= 0 Then Continue For
                If tcolour.rgbRed >= 250 And _
                        tcolour.rgbGreen >= 250 And _
                        tcolour.rgbBlue >= 250 Then Continue For
                ' Opacity comes from the red channel: red 0 gives the full text colour, while red
                ' 180 keeps about 89% of the existing pixel (see plotpixel).
                plotpixel(txptx + tx1, txpty + tyr + ty1, _
                        (tcolour.rgbRed - 0) / 180)
            Next
            tx1 = tx1 + 1
        Next
        FreeImageAPI.FreeImage.Unload(txdibrot)
        tx_started = False
    End Sub

    ''' <summary>
    ''' Tests a label rectangle against every rectangle claimed at the current zoom. On overlap it
    ''' returns True; otherwise it claims the rectangle and returns False. Overlap is strict on both
    ''' axes, so boxes that only touch do not collide. A claim of x 0..100, y 0..20 blocks x
    ''' 90..150, y 10..30.
    ''' </summary>
    Function tooclose(ByVal ptxmax As Long, ByVal ptxmin As Long, _
            ByVal ptymax As Long, ByVal ptymin As Long) As Boolean
        Dim ti As Long

        For ti = 1 To ntxl
            If z = txlz(ti) Then
                If ptxmin < txlxmax(ti) And ptxmax > txlxmin(ti) Then
                    If ptymin < txlymax(ti) And ptymax > txlymin(ti) Then
                        tooclose = True
                        Exit Function
                    End If
                End If
            End If
        Next
        ntxl = ntxl + 1
        If ntxl > UBound(txlz) Then
            ReDim Preserve txlz(ntxl + 500)
            ReDim Preserve txlxmax(ntxl + 500)
            ReDim Preserve txlymax(ntxl + 500)
            ReDim Preserve txlxmin(ntxl + 500)
            ReDim Preserve txlymin(ntxl + 500)
        End If
        txlz(ntxl) = z
        txlxmax(ntxl) = ptxmax
        txlymax(ntxl) = ptymax
        txlxmin(ntxl) = ptxmin
        txlymin(ntxl) = ptymin
    End Function


    ''' <summary>
    ''' Queues a POI with its type code at its pixel position for the current zoom (tile coordinates
    ''' times 256).
    ''' </summary>
    Public Sub plottext(ByVal lat As Double, ByVal lon As Double, ByVal cc As String, ByVal pptype As Integer)
        ntp = ntp + 1
        If ntp > UBound(tps) Then
            ReDim Preserve tpoix(UBound(tps) + 50)
            ReDim Preserve tpoiy(UBound(tps) + 50)
            ReDim Preserve tpt(UBound(tps) + 50)
            ReDim Preserve tps(UBound(tps) + 50)
        End If
        Dim mpx, mpy As Double
        ll2xyz(mpx, mpy, z, lat, lon)
        Dim ptpx, ptpy As Long
        ptpx = mpx * 256
        ptpy = mpy * 256
        tpoix(ntp) = ptpx
        tpoiy(ntp) = ptpy
        tps(ntp) = cc
        tpt(ntp) = pptype
    End Sub


    ''' <summary>
    ''' Draws every queued POI: its icon, or a 7x7 red square when no icon matches the type, with
    ''' its name to the right unless a collision or marker text prevents it. Names containing "eee"
    ''' or "xxx" (labeltext's error and no-label results) are never drawn, and three name-and-type
    ''' pairs are turned into "xxx".
    ''' </summary>
    Public Sub do_poitexts()
        Dim txcolour As FreeImageAPI.RGBQUAD
        Dim tx1, ty1, osize As Long
        Dim txpoi, rpoi As FreeImageAPI.FIBITMAP
        Dim txi, tyi As Integer
        Dim sf As New System.Drawing.StringFormat
        Dim ccount, ctot, cw As Integer
        Dim g As Graphics = Graphics.FromImage(img)
        Dim msizef As SizeF
        Dim b As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        Dim dibtext As FreeImageAPI.FIBITMAP
        Dim tcc As String

        Dim poidisp As Byte
        If oversize Then
            fsize = 14
        Else
            fsize = 8
        End If
        If oversize Then
            osize = 11
        Else
            osize = 6
        End If
        Dim ff As New Font("Ariel", fsize, FontStyle.Bold)
        Dim pts(3) As Point
        For tbi As Integer = 1 To ntp
            tcc = tcase(tps(tbi))
            tx1 = tpoix(tbi)
            ty1 = tpoiy(tbi)
            pptype = tpt(tbi)
            If Trim(tcc) = "Parking" And pptype = hex2dec("2f0b") Then tcc = "xxx"
            If Trim(tcc) = "Toilets" And pptype = hex2dec("2f0c") Then tcc = "xxx"
            If Trim(tcc) = "Toilets" And pptype = hex2dec("4e00") Then tcc = "xxx"
            msizef.Width = 1000
            msizef.Height = 100
            sf.Alignment = StringAlignment.Near
            msizef = g.MeasureString(tcc, ff, msizef, sf, ccount, ctot)
            poidisp = 0
            If InStr(tcc, "eee") = 0 And InStr(tcc, "xxx") = 0 Then
                cw = msizef.Width + 3
            Else
                cw = 0
            End If
            ' poidisp 0 draws the icon and the name, 1 draws the icon only because the name's box
            ' collides, and 2 draws nothing because even the icon's box collides. Each tooclose
            ' call that returns False claims its box.
            If tooclose(tx1 + cw + osize, tx1 - osize, ty1 + osize, ty1 - osize) Then
                If tooclose(tx1 + osize, tx1 - osize, ty1 + osize, ty1 - osize) Then
                    poidisp = 2
                Else
                    poidisp = 1
                End If
            End If
            If poidisp <> 2 Then
                pointcache(tx1, ty1)
                txcolour.rgbRed = 255
                txcolour.rgbBlue = 0
                txcolour.rgbGreen = 0
                txcolour.rgbReserved = 255
                txpoi.SetNull()
                ' The last icon with a matching code wins.
                For poii As Integer = 1 To poino
                    If pptype <> poicode(poii) Then Continue For

                    txpoi = pois(poii)
                Next
                If txpoi.IsNull Then
                    For txi = -3 To 3
                        For tyi = -3 To 3
                            plotpoint(tx1 + txi, ty1 + tyi, txcolour, 0)
                        Next
                    Next
                    ' For the square marker the name starts at its right edge, 6 pixels up.
                    tx1 = tx1 + 3
                    ty1 = ty1 - 6
                Else
                    If oversize Then
                        rpoi = FreeImageAPI.FreeImage.Rescale(txpoi, 20, 20, FreeImageAPI.FREE_IMAGE_FILTER.FILTER_BICUBIC)
                    Else
                        rpoi = FreeImageAPI.FreeImage.Clone(txpoi)
                    End If
                    tx1 = tx1 - FreeImageAPI.FreeImage.GetWidth(rpoi) / 2
                    ty1 = ty1 - FreeImageAPI.FreeImage.GetHeight(rpoi) / 2
                    ' Copies the non-white icon pixels column by column. tx1 advances once per
                    ' column, so it ends at the icon's right edge, where the name then starts.
                    For txi = 1 To FreeImageAPI.FreeImage.GetWidth(rpoi)
                        For tyi = 1 To FreeImageAPI.FreeImage.GetHeight(rpoi)
                            Dim xi As Byte = CByte(FreeImageAPI.FreeImage.GetPixelColor(rpoi, txi - 1, FreeImageAPI.FreeImage.GetHeight(rpoi) - tyi, txcolour))
                            If txcolour.rgbRed <> 255 Or _
                                    txcolour.rgbGreen <> 255 Or _
                                    txcolour.rgbBlue <> 255 Then
                                plotpoint(tx1, ty1 + tyi - 1, txcolour, 0)
                            End If
                        Next
                        tx1 = tx1 + 1
                    Next
                    FreeImageAPI.FreeImage.Unload(rpoi)
                End If

                If poidisp = 0 And InStr(tcc, "eee") = 0 And InStr(tcc, "xxx") = 0 Then
                    pts(0).X = 0
                    pts(0).Y = 0


                    g.FillRectangle(System.Drawing.Brushes.White, erect)

                    g.DrawString(tcc, ff, b, pts(0))
                    dibtext = FreeImageAPI.FreeImage.CreateFromBitmap(img)
                    For txi = 1 To msizef.Width
                        For tyi = 0 To msizef.Height
                            If FreeImageAPI.FreeImage.GetPixelColor(dibtext, txi - 1, 100 - tyi, txcolour) AndAlso _
                                    ((txcolour.rgbRed <> 255) Or _
                                    (txcolour.rgbGreen <> 255) Or _
                                    (txcolour.rgbBlue <> 255)) Then
                                plotpoint(tx1 + txi - 1, ty1 + tyi - 3, txcolour, 0)
                            End If
                        Next

                    Next
                    FreeImageAPI.FreeImage.Unload(dibtext)

                End If
            End If

        Next
        ff.Dispose()
        b.Dispose()
        g.Dispose()
        sf.Dispose()
    End Sub
    ''' <summary>
    ''' Decodes the label at pointer lptr in the current map's LBL data according to lblenc. A zero
    ''' pointer returns "xxx", and a read past the data returns the pointer followed by "eee".
    ''' labelbox is set True when a special code is met. Any other encoding returns without text.
    ''' </summary>
    Public Function labeltext(ByVal lptr As Integer) As String
        Dim cstr3, fval As Integer
        Dim cstr2 As String
        Dim c1o, c2o, c3o, c4o As Byte
        labelbox = False

        If lptr = 0 Then
            labeltext = "xxx"
            Exit Function
        End If
        cstr2 = ""
        If lblenc = 6 Then
            Try
                ' Encoding 6 packs four 6-bit codes into every 3 bytes. The codes index " A..Z",
                ' five spaces, the digits and six spaces, and a code above 47 ends the text. Bytes
                ' 0x04, 0x20, 0xFF give codes 1, 2, 3 and 63, that is "ABC".
                cstr3 = lblptr + lptr * lblmult
                Do
                    c1o = bx(cstr3 - 1)
                    c2o = bx(cstr3)
                    c3o = bx(cstr3 + 1)
                    cstr3 = cstr3 + 3
                    fval = c1o * 256 + c2o
                    fval = fval * 256 + c3o
                    c1o = (fval And &HFC0000) \ 2 ^ 18
                    c2o = (fval And &H3F000) \ 2 ^ 12
                    c3o = (fval And &HFC0) \ 2 ^ 6
                    c4o = (fval And &H3F)

                    If c1o > 47 Then labeltext = cstr2 : Exit Function
                    cstr2 = cstr2 & Mid$(" ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                            & "     " & "0123456789" & "      ", c1o + 1, 1)

                    If c2o > 47 Then labeltext = cstr2 : Exit Function
                    cstr2 = cstr2 & Mid$(" ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                            & "     " & "0123456789" & "      ", c2o + 1, 1)

                    If c3o > 47 Then labeltext = cstr2 : Exit Function
                    cstr2 = cstr2 & Mid$(" ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                            & "     " & "0123456789" & "      ", c3o + 1, 1)

                    If c4o > 47 Then labeltext = cstr2 : Exit Function
                    cstr2 = cstr2 & Mid$(" ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                            & "     " & "0123456789" & "      ", c4o + 1, 1)

                    ' Code 47 appears as a space and marks the label for a box.
                    If c1o = 47 Or c2o = 47 Or c3o = 47 Or c4o = 47 Then labelbox = True
                Loop
            Catch
                labeltext = lptr & "eee"
                Exit Function
            End Try
        End If

        If lblenc = 9 Or lblenc = 10 Then
            Try
                ' Encodings 9 and 10 store one byte per character and end with 0. Bytes 1 to 6 are
                ' not copied and set labelbox.
                cstr3 = lblptr + lptr * lblmult
                Do
                    c1o = bx(cstr3 - 1)
                    cstr3 = cstr3 + 1
                    If c1o = 0 Then
                        labeltext = cstr2
                        Exit Function
                    End If
                    If c1o <= 6 Then
                        labelbox = True
                    Else
                        cstr2 = cstr2 & Chr(c1o)
                    End If
                Loop
            Catch
                labeltext = lptr & "eee"
            End Try
        End If
    End Function
    ''' <summary>
    ''' Assigns a map level to each zoom by zoom = bitscoord - 8 - zoff, with zoff lowered by 1 when
    ''' oversize. A zoom without a level of its own reuses the previous zoom's level. With levels of
    ''' 18, 20, 22 and 24 bits and zoff 0, zooms 10..16 use levels 1, 1, 2, 2, 3, 3, 4. It uses the
    ''' module z as its loop variable.
    ''' </summary>
    Public Sub set_zs(ByVal zoff As Integer)
        If oversize Then
            zoff = zoff - 1
        End If
        zmin = mlds(1).bitscoord - 8 - zoff
        zmax = mlds(UBound(mlds)).bitscoord - 8 - zoff
        zlevels(zmin) = 1
        For z = zmin + 1 To zmax
            zlevels(z) = zlevels(z - 1)
            For zji As Integer = 1 To UBound(mlds)
                If z = mlds(zji).bitscoord - 8 - zoff Then
                    zlevels(z) = zji
                End If
            Next
            ddisp("z", CStr(z), CStr(zlevels(z)))
        Next
    End Sub

    ''' <summary>
    ''' Makes the tile that holds pixel (x, y) current in lddib. The tile is (x \ 256, y \ 256), and
    ''' its slot is that pair Mod 64; a slot holding another tile is saved with putasdib first. The
    ''' tile is then loaded from its PNG if one exists, or otherwise allocated and cleared. x 70000,
    ''' y 45000 is tile (273, 175) in slot (17, 47).
    ''' </summary>
    Sub pointcache(ByVal x As Long, ByVal y As Long)
        Dim x256, y256 As Integer
        Dim xg, yg As Integer

        x256 = x Mod 256
        y256 = y Mod 256
        tcx = ((x - x256) \ 256) Mod cacheside
        tcy = ((y - y256) \ 256) Mod cacheside
        xg = (x - x256) \ 256
        yg = (y - y256) \ 256

        If xg <> tx(tcx, tcy) Or yg <> ty(tcx, tcy) Then
            If tx(tcx, tcy) <> -1 Then
                sqlx = tx(tcx, tcy)
                sqly = ty(tcx, tcy)
                sqlz = z
                cc1 = cc1 + 1
                putasdib(tcx, tcy)
            End If
            sqlx = xg
            sqly = yg
            sqlz = z

            Dim spath As String
            If prefswapxy Then
                mxpath = mzpath & "\" & CStr(sqly)
                spath = mxpath & "\" & CStr(sqlx) & ".png"
            Else
                mxpath = mzpath & "\" & CStr(sqlx)
                spath = mxpath & "\" & CStr(sqly) & ".png"
            End If
            If IO.File.Exists(spath) Then
                cc2 = cc2 + 1
                tcache(tcx, tcy) = FreeImageAPI.FreeImage.Load(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, spath, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                ' Paletted tiles, those with a nonzero colour count, are converted to 24 bits
                ' before drawing.
                If FreeImageAPI.FreeImage.GetColorsUsed(tcache(tcx, tcy)) Then
                    Dim xdib As FreeImageAPI.FIBITMAP
                    xdib = FreeImageAPI.FreeImage.ConvertTo24Bits(tcache(tcx, tcy))
                    FreeImageAPI.FreeImage.Unload(tcache(tcx, tcy))
                    tcache(tcx, tcy) = xdib
                End If
            Else
                tcache(tcx, tcy) = FreeImageAPI.FreeImage.Allocate(256, 256, 24)
                freeimage_clear(tcache(tcx, tcy))
            End If
            ' The zoom's tile range is widened for every tile brought into the cache, whether or
            ' not anything is drawn on it.
            zxmin(sqlz) = min(zxmin(sqlz), sqlx)
            zymin(sqlz) = min(zymin(sqlz), sqly)
            zxmax(sqlz) = max(zxmax(sqlz), sqlx)
            zymax(sqlz) = max(zymax(sqlz), sqly)
            tx(tcx, tcy) = xg
            ty(tcx, tcy) = yg
        End If
        lddib = tcache(tcx, tcy)
    End Sub

    ''' <summary>
    ''' Saves the tile in slot (dx, dy) to the path for sqlx, sqly at the current zoom, quantised to
    ''' 8 bits when pref8bit is set, and frees it. The caller must set sqlx and sqly first.
    ''' </summary>
    Sub putasdib(ByVal dx As Integer, ByVal dy As Integer)
        Dim fname As String
        If prefswapxy Then
            mxpath = mzpath & "\" & CStr(sqly)
            If Not IO.Directory.Exists(mxpath) Then
                IO.Directory.CreateDirectory(mxpath)
            End If
            fname = mxpath & "\" & CStr(sqlx) & ".png"
        Else
            mxpath = mzpath & "\" & CStr(sqlx)
            If Not IO.Directory.Exists(mxpath) Then
                IO.Directory.CreateDirectory(mxpath)
            End If
            fname = mxpath & "\" & CStr(sqly) & ".png"
        End If
        If pref8bit Then
            Dim tdib As FreeImageAPI.FIBITMAP = FreeImageAPI.FreeImage.ColorQuantize(tcache(dx, dy), FreeImageAPI.FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)
            FreeImageAPI.FreeImage.Unload(tcache(dx, dy))
            tcache(dx, dy) = tdib
        End If
        If Not FreeImageAPI.FreeImage.Save(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, tcache(dx, dy), fname, FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.DEFAULT) Then
            Form1.disptt("Unable to save " & fname)
        End If
        FreeImageAPI.FreeImage.Unload(tcache(dx, dy))
    End Sub
    ''' <summary>
    ''' Sets one pixel, given in whole-map pixel coordinates, to colour c. With oth nonzero the
    ''' pixel is painted only when its existing RGB sum is at least oth. For example, oth 600 paints
    ''' over white (765) but not over (200,200,150), whose sum is 550; oth 0 always paints.
    ''' </summary>
    Public Sub plotpoint(ByVal x As Long, ByVal y As Long, ByVal c As FreeImageAPI.RGBQUAD, ByVal oth As Int16)


        Dim x256, y256 As Integer
        Dim existing As FreeImageAPI.RGBQUAD
        Dim tr As Short
        x256 = x Mod 256
        y256 = y Mod 256
        pointcache(x, y)
        tr = oth
        If oth Then
            cc4 = cc4 + 1
            FreeImageAPI.FreeImage.GetPixelColor(lddib, x256, 255 - y256, existing)
            tr = existing.rgbRed
            tr = tr + existing.rgbBlue
            tr = tr + existing.rgbGreen
        End If
        ' tr equals oth when oth is 0, so the test passes.
        If oth <= tr Then
            FreeImageAPI.FreeImage.SetPixelColor(lddib, x256, 255 - y256, c)
        End If
    End Sub
    ''' <summary>
    ''' Finishes a zoom by drawing POIs, then line labels, then boxed labels, so each later kind
    ''' avoids the rectangles the earlier ones claimed. The cache is flushed last.
    ''' </summary>
    Sub endz()
        Form1.Label2.Text = "Processing zoom " & CStr(z) & " pois"
        Application.DoEvents()
        do_poitexts()
        Form1.Label2.Text = "Processing zoom " & CStr(z) & " labels"
        Application.DoEvents()
        do_textlines()
        Form1.Label2.Text = "Processing zoom " & CStr(z) & " textboxes"
        Application.DoEvents()
        do_textboxes()
        Form1.Label2.Text = "Processing zoom " & CStr(z) & " flush cache"
        Application.DoEvents()
        flushcache()
    End Sub
    ''' <summary>
    ''' Prepares a zoom: it creates the zoom's folder, marks every cache slot empty and turns the
    ''' TRE bounds into the pixel box polygfill uses. It also updates the stored zoom range as 17 -
    ''' z and empties the label queues. flushcache must already have taken the previous zoom's
    ''' tiles.
    ''' </summary>
    Sub startz()
        Dim xi, yi As Integer
        mzpath = mpath & "\" & z
        If Not IO.Directory.Exists(mzpath) Then
            IO.Directory.CreateDirectory(mzpath)
        End If
        For xi = 0 To cacheside - 1
            For yi = 0 To cacheside - 1
                tx(xi, yi) = -1
            Next
        Next
        ll2xyz(d1, d2, z, tren, trew)
        zwest = d1 * 256
        znorth = d2 * 256
        ll2xyz(d1, d2, z, tres, tree)
        zeast = d1 * 256
        zsouth = d2 * 256
        sqlminzoom = min(sqlminzoom, 17 - z)
        sqlmaxzoom = max(sqlmaxzoom, 17 - z)
        ntb = 0
        ntp = 0
        ntx = 0
    End Sub

    ''' <summary>
    ''' Works out where each present section of subdivision s starts and ends, as offsets from
    ''' rgnptr. With n sections present, the data begins with n - 1 two-byte pointers; the first
    ''' section starts right after them and each later one at the next pointer. A section ends where
    ''' the next present one starts. The last section ends at the next subdivision's offset, or at
    ''' rgnsize for the last subdivision.
    ''' </summary>
    Public Sub buildptrs(ByVal s As Integer)
        Dim rgnstartp, polystartp, polyj, totpolys As Integer
        set_objs(subdivns(s).objtypes)  ' set has?oi etc
        rgnstartp = subdivns(s).rgnptr
        polystartp = rgnstartp + rgnptr
        If s < UBound(subdivns) Then
            poiend = subdivns(s + 1).rgnptr
            ipoiend = subdivns(s + 1).rgnptr
            polylend = subdivns(s + 1).rgnptr
            polygend = subdivns(s + 1).rgnptr
        Else
            poiend = rgnsize
            ipoiend = rgnsize
            polylend = rgnsize
            polygend = rgnsize
        End If
        totpolys = haspoi + hasipoi + haspolyl + haspolyg
        polyj = totpolys
        If haspoi Then
            poistart = rgnstartp + (polyj * 2) - 2
            totpolys = totpolys - 1
        End If
        If hasipoi Then
            If totpolys = polyj Then
                ipoistart = rgnstartp + (polyj * 2) - 2
            Else
                ' Pointers are read from the 1-based position polystartp and are relative to the
                ' subdivision's start. For example, POIs with polylines give n = 2, poistart =
                ' start + 2, and polylstart from the single pointer.
                ipoistart = getshortu(filenog, polystartp) + rgnstartp
                polystartp = polystartp + 2
            End If
            totpolys = totpolys - 1
            If haspoi Then poiend = ipoistart
        End If
        If haspolyl Then
            If totpolys = polyj Then
                polylstart = rgnstartp + (polyj * 2) - 2
            Else
                polylstart = getshortu(filenog, polystartp) + rgnstartp
                polystartp = polystartp + 2
            End If
            totpolys = totpolys - 1
            If hasipoi Then
                ipoiend = polylstart
            ElseIf haspoi Then
                poiend = polylstart
            End If
        End If
        If haspolyg Then
            If totpolys = polyj Then
                polygstart = rgnstartp + (polyj * 2) - 2
            Else
                polygstart = getshortu(filenog, polystartp) + rgnstartp
                polystartp = polystartp + 2
            End If
            totpolys = totpolys - 1
            If haspolyl Then
                polylend = polygstart
            ElseIf hasipoi Then
                ipoiend = polygstart
            ElseIf haspoi Then
                poiend = polygstart
            End If
        End If
    End Sub

    ''' <summary>
    ''' Little-endian 16-bit value from bx at the 1-based position p: bx(p - 1) is the low byte and
    ''' bx(p) the high one.
    ''' </summary>
    Public Function getshort(ByVal fileno As Integer, ByVal p As Integer) As Integer
        Dim si1 As Integer
        Dim si2 As Byte
        si1 = bx(p)
        si2 = bx(p - 1)
        getshort = si1 * 256 + si2
    End Function

    ''' <summary>
    ''' Same read as getshort. Both bytes come from a Byte array, so the result always lies in 0 to
    ''' 65535.
    ''' </summary>
    Public Function getshortu(ByVal fileno As Integer, ByVal p As Integer) As Integer
        Dim si1 As Integer
        Dim si2 As Byte
        si1 = bx(p)
        If si1 < 0 Then si1 = si1 + 256
        si2 = bx(p - 1)
        getshortu = si1 * 256 + si2
    End Function

    ''' <summary>
    ''' Section flags from a subdivision's type byte: bit 16 for POIs, 32 for indexed POIs, 64 for
    ''' polylines (cacheside is 64) and 128 for polygons.
    ''' </summary>
    Public Sub set_objs(ByVal b As Byte)
        haspoi = 0
        hasipoi = 0
        haspolyl = 0
        haspolyg = 0
        If b And 16 Then haspoi = 1
        If b And 32 Then hasipoi = 1
        If b And cacheside Then haspolyl = 1
        If b And 128 Then haspolyg = 1
    End Sub

    ''' <summary>
    ''' Reads a 24-bit little-endian signed coordinate at the 1-based position cptr and converts it
    ''' to degrees as value * 360 / 2^24. Bytes 0x00, 0x00, 0x40 give 4194304, that is 90 degrees,
    ''' and 0x00, 0x00, 0xC0 give -90.
    ''' </summary>
    Function coord3(ByVal fileno As Integer, ByVal cptr As Integer) As Double
        Dim s1 As Int16
        Dim b1 As Byte
        FileGet(fileno, b1, cptr)
        FileGet(fileno, s1)
        coord3 = (s1 * 256.0F + b1) * 360.0F / 2 ^ 24
    End Function
    ''' <summary>
    ''' Debug output, written only when ddebug is set; the overloads join their parts with spaces.
    ''' </summary>
    Sub ddisp(ByVal s As String)
        If Not ddebug Then Exit Sub
        ldisptt(s)
    End Sub
    Sub ddisp(ByVal s1 As String, ByVal s2 As String)
        ddisp(s1 & " " & s2)
    End Sub
    Sub ddisp(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String)
        ddisp(s1 & " " & s2 & " " & s3)
    End Sub
    ''' <summary>
    ''' Loads the render settings from imgrenders.txt beside the program, skipping its first line.
    ''' Every type starts with threshold 768, which can never be met, so types missing from the file
    ''' are not drawn. A tbs(1) of "L" marks a polyline row and anything else a polygon row. tbs(2)
    ''' is the hex type and tbs(3) an RRGGBB colour.
    ''' </summary>
    Private Sub load_grenders()
        Dim fn, gi As Integer
        Dim tbs(20) As String
        For gi = 0 To 255
            aoth(gi) = 768
            loth(gi) = 768
        Next
        fn = FreeFile()
        FileOpen(fn, My.Application.Info.DirectoryPath & "\imgrenders.txt", OpenMode.Input)
        LineInput(fn)
        Do While Not (EOF(fn))
            text_parse(LineInput(fn), True, ",,,,,,,,,", tbs)
            gi = hex2dec(tbs(2))
            If tbs(1) = "L" Then

                lcolour(gi).rgbRed = hex2dec(Mid(tbs(3), 1, 2))
                lcolour(gi).rgbGreen = hex2dec(Mid(tbs(3), 3, 2))
                lcolour(gi).rgbBlue = hex2dec(Mid(tbs(3), 5, 2))
                ' Line colours other than type 0x16 are moved a third of the way to white, so 0x30
                ' becomes 48 + 207 / 3 = 117.
                If gi <> &H16 Then
                    lcolour(gi).rgbRed = lcolour(gi).rgbRed + (255 - lcolour(gi).rgbRed) / 3
                    lcolour(gi).rgbGreen = lcolour(gi).rgbGreen + (255 - lcolour(gi).rgbGreen) / 3
                    lcolour(gi).rgbBlue = lcolour(gi).rgbBlue + (255 - lcolour(gi).rgbBlue) / 3
                End If
                llw(gi) = Val(tbs(4))
                llt(gi) = Val(tbs(5))
                loth(gi) = Val(tbs(6))
            Else
                acolour(gi).rgbRed = hex2dec(Mid(tbs(3), 1, 2))
                acolour(gi).rgbGreen = hex2dec(Mid(tbs(3), 3, 2))
                acolour(gi).rgbBlue = hex2dec(Mid(tbs(3), 5, 2))
                aoth(gi) = Val(tbs(4))
            End If

        Loop
        FileClose(fn)
    End Sub

    ''' <summary>
    ''' Blends the module tcolour into one pixel, with palpha as the share kept from the existing
    ''' pixel. palpha is scaled by 0.66666 and then mapped through 1 - (1 - p)^2, so 1 becomes 0.667
    ''' and then 0.889. Above 0.95 nothing is drawn, and at 0.1 or less the colour is set outright.
    ''' Pixels whose RGB sum is below tthresh are left alone.
    ''' </summary>
    Public Sub plotpixel(ByVal x As Long, ByVal y As Long, ByVal palpha As Single)

        Dim red, green As Integer
        Dim r As Long
        Dim fc1 As FreeImageAPI.RGBQUAD
        palpha = Math.Abs(palpha) * 0.66666
        palpha = 1 - (1 - palpha) * (1 - palpha)
        If palpha > 0.95 Then Exit Sub

        Dim i, j As Integer
        ' With drawtocache, coordinates are whole-map pixels routed through the tile cache.
        ' Otherwise they index lddib directly and are checked against ldwide and ldhigh.
        If drawtocache Then
            ldwide = 256
            ldhigh = 256
            i = x Mod 256
            j = y Mod 256
            pointcache(x, y)
        Else
            i = x
            j = y
        End If
        If i < 0 Then Exit Sub
        If j < 0 Then Exit Sub
        If i > ldwide Then Exit Sub
        If j > ldhigh - 1 Then Exit Sub

        If pixel_colour(lddib, i, ldhigh - 1 - j, fc1) Then
            r = 0
        End If
        r = fc1.rgbRed
        r = r + fc1.rgbGreen
        r = r + fc1.rgbBlue

        If r < tthresh Then Exit Sub
        If palpha <= 0.1 Then
            If Set_Pixel_Colour(lddib, i, ldhigh - 1 - j, tcolour) = False Then
                r = -1
                Exit Sub
            End If
            Exit Sub
        End If
        Dim newc As FreeImageAPI.RGBQUAD

        newc.rgbReserved = 255
        red = fc1.rgbRed
        green = tcolour.rgbRed
        newc.rgbRed = (red * palpha) + (green * (1 - palpha))
        red = fc1.rgbGreen
        green = tcolour.rgbGreen
        newc.rgbGreen = (red * palpha) + (green * (1 - palpha))
        red = fc1.rgbBlue
        green = tcolour.rgbBlue
        newc.rgbBlue = (red * palpha) + (green * (1 - palpha))
        If Not Set_Pixel_Colour(lddib, i, ldhigh - 1 - j, newc) Then
            r = -1
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Loads every file in the pois folder as a 24-bit icon. Its type code is read as hex from
    ''' characters 4 to 7 of the file name, so "poi2f0b.png" gives 0x2F0B. The arrays hold up to 100
    ''' icons.
    ''' </summary>
    Private Sub load_pois()
        Dim dib As FreeImageAPI.FIBITMAP
        poino = 0
        For Each fi As String In IO.Directory.GetFiles(My.Application.Info.DirectoryPath & "\pois")
            poino = poino + 1
            poicode(poino) = hex2dec(Mid(IO.Path.GetFileName(fi), 4, 4))
            dib = FreeImageAPI.FreeImage.Load(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, fi, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            pois(poino) = FreeImageAPI.FreeImage.ConvertTo24Bits(dib)
            FreeImageAPI.FreeImage.Unload(dib)
        Next

    End Sub

    ''' <summary>
    ''' Computes the bounding box of all inputs in degrees, the union of the bounds of every
    ''' first-part TRE subfile in every file, into iminlat..imaxlon. It parses each container the
    ''' same way img2sql does, including XOR decoding through a temporary copy, but reads nothing
    ''' else.
    ''' </summary>
    Private Sub setbounds(ByVal gfiles() As String)
        Dim b1 As Byte
        Dim b4() As Byte
        Dim xi, fati, fatblock, fatblockno, fj, fio As Integer
        Dim ssig, sident As String
        Dim ba, bb As Byte
        Dim hl As Short
        ' The bounds start inverted, so the first TRE's bounds replace them.
        imaxlon = -180
        iminlon = 180
        imaxlat = -90
        iminlat = 90

        For Each fi As String In gfiles
            fati = 0
            fatblockno = 0
            filenog = FreeFile()
            FileOpen(filenog, fi, OpenMode.Binary, OpenAccess.Read)
            FileGet(filenog, b1, 1)
            If b1 Then
                temppath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "temp.img"
                FileClose(filenog)
                b4 = IO.File.ReadAllBytes(fi)
                For xi = 0 To UBound(b4)
                    b4(xi) = b4(xi) Xor b1
                Next
                IO.File.WriteAllBytes(temppath, b4)
                FileOpen(filenog, temppath, OpenMode.Binary, OpenAccess.Read)
                FileGet(filenog, b1, 1)
            End If
            ddisp(IO.Path.GetFileName(fi))
            ssig = "xxxxxxxx"
            FileGet(filenog, ssig, 17, False)
            ddisp("sig", ssig)
            sident = "xxxxxxxx"
            FileGet(filenog, sident, 66, False)
            ddisp("ident", sident)

            FileGet(filenog, ba, 98)
            FileGet(filenog, bb, )
            Dim blocksize As Integer = 2 ^ CByte(ba + bb)
            ddisp("blocksize", CStr(blocksize))

            FileGet(filenog, fatblockno, 1037)
            ddisp("First sf offset", CStr(fatblockno))

            If fatblockno = 0 Then
                fatblock = 4099
                Do
                    sident = "xxxxxxx"
                    FileGet(filenog, sident, fatblock, False)
                    fatblock = fatblock + 512
                Loop Until sident = "GARMIN "
                fatblockno = fatblock - 1027
            End If

            Dim fats(1 + (fatblockno - 1536) / 512) As fat

            fatblock = 1537
            Do
                fati = fati + 1
                fats(fati).sfname = "xxxxxxxx"
                fats(fati).sftype = "xxx"
                FileGet(filenog, fats(fati).truesub, fatblock)
                FileGet(filenog, fats(fati).sfname, , False)
                FileGet(filenog, fats(fati).sftype, , False)
                FileGet(filenog, fats(fati).sfsize)
                FileGet(filenog, fats(fati).sfpart)
                FileGet(filenog, wsf, fatblock + 32)
                wint = wsf
                If wint < 0 Then wint = wint + 65536
                fats(fati).sfblock1 = wint
                ddisp(fats(fati).sfname, fats(fati).sftype, fats(fati).sfsize)
                fatblock = fatblock + 512
            Loop While fatblock <= fatblockno + 1

            For fj = 1 To fati
                ddisp(fats(fj).sfname, "#######################################")
                If fats(fj).sftype = "TRE" And fats(fj).sfpart = 0 Then


                    fio = fats(fj).sfblock1 * blocksize + 1
                    FileGet(filenog, hl, fio)
                    ssig = "xxxxxxxxxx"
                    FileGet(filenog, ssig, , False)
                    ddisp("Treehl", CStr(hl))
                    ddisp("Tretype", ssig)

                    tren = coord3(filenog, fio + 21)
                    tree = coord3(filenog, fio + 24)
                    tres = coord3(filenog, fio + 27)
                    trew = coord3(filenog, fio + 30)

                    imaxlat = max(tren, imaxlat)
                    iminlat = min(tres, iminlat)
                    imaxlon = max(tree, imaxlon)
                    iminlon = min(trew, iminlon)

                End If
            Next

            FileClose(filenog)
        Next


    End Sub

End Module
