' Resolves map tiles for a zoom, x and y from the source that prefturl names, and returns them as
' FreeImage bitmaps. The source can be a web URL template, a sqlitedb, MBTiles or sqlite database,
' a local path template, or a folder of .mgm pack files next to a cache.conf. load_init must run
' first to open the database or scan the pack folders, and load_end runs afterwards to close it
' and delete unpacked tiles. source_get_tile is the entry point: it wraps x, calls load_do,
' unpacks a pack when a tile is missing, and can fall back to a public OpenTopoMap server. load_do
' fills the URL placeholders and finds the file, and load_half builds a missing tile from a
' quadrant of its parent.
Imports FreeImageAPI
Module loadtile
    ''' <summary>
    ''' Set again by every load_do and load_half call from its URL and row; when true, a 256x512
    ''' image is requested and only its top 256x256 is kept.
    ''' </summary>
    Friend tdouble As Boolean
    ''' <summary>
    ''' Root of the unpacked .mgm tile tree under LocalApplicationData\mgm; source_get_tile points
    ''' it at a zoom subfolder only while a pack is being unpacked.
    ''' </summary>
    Friend mgxpath As String
    Friend mgturl As String
    ''' <summary>
    ''' Pack folder of the current zoom; its name ends in an underscore and the zoom, and
    ''' source_get_tile swaps that number.
    ''' </summary>
    Friend mgfdir As String
    ''' <summary>
    ''' Chooses the source by prefturl's ending and returns the local tile template for pack
    ''' folders; database sources and a missing pack directory return an empty string.
    ''' </summary>
    Friend Function load_init() As String 'TYPE1
        If Right(LCase(prefturl), 8) = "sqlitedb" Then
            Call sqlstart(prefturl, True)
            Call sqlfirst()
            Call sqlscan()
        End If
        If Right(LCase(prefturl), 7) = "mbtiles" Then
            Call sqbstart(prefturl, True)
            Call sqbfirst()
            Call sqbscan()
        End If
        If Right(LCase(prefturl), 6) = "sqlite" Then Call sqostart(prefturl, True)
        ' Deleting the old tree first means tiles unpacked for an earlier map cannot be found
        ' through the template.
        If Right(LCase(prefturl), 10) = "cache.conf" Then
            mgxpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mgm"
            If IO.Directory.Exists(mgxpath) Then IO.Directory.Delete(mgxpath, True)
            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(prefturl)) Then
                MsgBox("Directory does not exist : " & IO.Path.GetDirectoryName(prefturl))
                Return ""
            End If

            ' Min starts high and max low so the first folder found sets both; levels 1 to 30
            ' start at -1 and each folder found marks its level with 1.
            sqminzoom = 30
            sqmaxzoom = 0
            Dim mgz As Integer
            Dim d As String
            For mgz = 1 To 30
                sqsxmax(mgz) = -1
            Next mgz
            Dim dirs As String() = System.IO.Directory.GetDirectories(IO.Path.GetDirectoryName(prefturl))
            For Each d In dirs
                ' The zoom is the number after the last underscore, so a folder ending in _14
                ' marks level 14.
                Dim fubits = Split(d, "_")
                mgz = Val(fubits(UBound(fubits)))
                sqsxmax(mgz) = 1
                sqmaxzoom = max(mgz, sqmaxzoom)
                sqminzoom = min(mgz, sqminzoom)
            Next d
            Dim mgsuffix As String

            ' Picks the folder ending in an underscore and preftzl; if none matches, mgfdir stays
            ' at the last folder listed.
            For Each d In System.IO.Directory.GetDirectories(IO.Path.GetDirectoryName(prefturl))
                mgfdir = d
                mgsuffix = "_" & preftzl
                If Right(d, Len(mgsuffix)) = mgsuffix Then mgfdir = d : Exit For
            Next
            mgturl = mgxpath & "\{z}\{x}\{y}.png"

            Return mgturl
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Builds a tile at zoom lzh from its parent (lzh-1, lxh\2, lyh\2), taken from the same source,
    ''' and returns the path of a PNG temp file or an empty string. It does not recurse, so only one
    ''' zoom level of upsampling is tried.
    ''' </summary>
    Friend Function load_half(ByVal lzh As Integer, ByVal lxh As Integer, ByVal lyh As Integer, ByVal turl As String, ByVal tpath As String) As String
        Dim ulurl As String
        Dim ll, ur, ul, lr As Double
        Dim wqurl As String
        Dim tnetwork As System.Net.WebClient = New System.Net.WebClient
        Dim imageBytes() As Byte
        Dim outfile As String
        Dim returnfile As String
        Dim bb As FIBITMAP
        Dim mm As FIBITMAP
        Dim nn As FIBITMAP
        Dim ntile As FIBITMAP
        Dim lzn, lxn, lyn As Integer
        lzn = lzh - 1
        lxn = lxh \ 2
        lyn = lyh \ 2

        ulurl = Trim(turl)
        ' A URL that needs {k} while no key is set shows a message and then stops the whole
        ' program with End.
        If InStr(ulurl, "{k}") <> 0 And googleapikey = "" Then _
            lmsgbox("You need a Google API Key to access Google Maps" & Chr(13) & Chr(10) & "https://developers.google.com/maps/documentation/staticmaps/#api_key") : End
        ' For {k} URLs whose row is not a multiple of 3, a double-height image is requested,
        ' centred on the tile's lower edge, and after download only its top half is kept.
        tdouble = InStr(ulurl, "{k}") <> 0 And lyn Mod 3 <> 0
        ulurl = Replace(ulurl, "{z}", lzn)
        ulurl = Replace(ulurl, "{x}", lxn)
        ulurl = Replace(ulurl, "{y}", lyn)
        ' {i} counts rows from the bottom; at zoom 3, row 1 gives 8-1-1 = 6.
        ulurl = Replace(ulurl, "{i}", 2 ^ lzn - 1 - lyn)
        ulurl = Replace(ulurl, "{q}", xyz2q(lxn, lyn, lzn))
        ' Going by how {m} projects them, the first output is a latitude and the second a
        ' longitude: ll and ul are the south edge (row +1) and the west edge, while ur and lr are
        ' the north and east edges.
        Call xyz2ll(lxn, lyn + 1, lzn, ll, ul)
        Call xyz2ll(lxn + 1, lyn, lzn, ur, lr)

        ' {b} is west, south, east, north in degrees, {v} is the same box with latitude first, and
        ' {m} is the box in spherical Mercator metres on the 6378137 m radius.
        ulurl = Replace(ulurl, "{b}", lsstr(ul) + "," + lsstr(ll) + "," + lsstr(lr) + "," + lsstr(ur))
        ulurl = Replace(ulurl, "{v}", lsstr(ll) + "," + lsstr(ul) + "," + lsstr(ur) + "," + lsstr(lr))
        ulurl = Replace(ulurl, "{m}", lsstr(ul * 6378137.0 * kdeg2rad) + "," + lsstr(lat2sph(ll) * 6378137.0) + "," + lsstr(lr * 6378137.0 * kdeg2rad) + "," + lsstr(lat2sph(ur) * 6378137.0))
        If tdouble Then
            ulurl = Replace(ulurl, "256x256", "256x512")
            ulurl = Replace(ulurl, "{g}", lsstr(ll) + "," + lsstr((lr + ul) / 2))
        Else
            ulurl = Replace(ulurl, "{g}", lsstr((ll + ur) / 2) + "," + lsstr((lr + ul) / 2))
        End If
        ulurl = Replace(ulurl, "{k}", googleapikey)
        ' Without a target path the download is cached under cachepath, with the escaped URL as
        ' its file name, so a repeated request is read from disk.
        If tpath = "" Then
            outfile = cachepath & escape(ulurl)
        Else
            outfile = tpath
        End If
        If InStr(ulurl, "http:") <> 0 Or InStr(ulurl, "https:") <> 0 Then 'DO1
            If IO.File.Exists(outfile) Then
                returnfile = outfile
            Else
                wqurl = ulurl
                Try
                    imageBytes = tnetwork.DownloadData(wqurl)
                    IO.File.WriteAllBytes(outfile, imageBytes)
                    If tdouble Then
                        Dim fff As FREE_IMAGE_FORMAT = FreeImageAPI.FreeImage.GetFileType(outfile, 0)
                        mm = FreeImageAPI.FreeImage.Load(fff, outfile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        nn = FreeImageAPI.FreeImage.Copy(mm, 0, 0, 256, 256)
                        If Not FreeImageAPI.FreeImage.Save(fff, nn, outfile, FREE_IMAGE_SAVE_FLAGS.DEFAULT) Then MsgBox("not saved")
                        Call freeimage_unload(mm)
                        Call freeimage_unload(nn)
                    End If
                    If tpath <> "" And Not regok Then 'not cache and not registered
                        Dim fff As FREE_IMAGE_FORMAT = FreeImageAPI.FreeImage.GetFileType(outfile, 0)
                        mm = FreeImageAPI.FreeImage.Load(fff, outfile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        Form1.redcross(mm, 256, 256)
                        If Not FreeImageAPI.FreeImage.Save(fff, mm, outfile, FREE_IMAGE_SAVE_FLAGS.DEFAULT) Then MsgBox("not saved")
                        Call freeimage_unload(mm)
                    End If
                    returnfile = outfile
                Catch
                    Call ldisptt("Unable to download " + ulurl)
                    returnfile = ""
                End Try
            End If 'DO1
        ElseIf Right(LCase(turl), 8) = "sqlitedb" Then 'DO1
            sqlz = lzn : sqlx = lxn : sqly = lyn
            ' Coordinates and the output path reach the database reader through module-wide
            ' variables, set just before the call.
            sqltemptile = IO.Path.GetTempPath & "sql" & logno & ".tmp"
            If sqlgettile() Then returnfile = sqltemptile Else returnfile = ""
        ElseIf Right(LCase(turl), 7) = "mbtiles" Then 'DO1
            ' MBTiles rows are flipped like {i}, while the sqlitedb and sqlite branches keep the
            ' row as given.
            sqlz = lzn : sqlx = lxn : sqly = (2 ^ lzn) - 1 - lyn
            sqltemptile = IO.Path.GetTempPath & "sql" & logno & ".tmp"
            If sqbgettile() Then
                returnfile = sqltemptile
            Else
                returnfile = ""
            End If
        ElseIf Right(LCase(turl), 6) = "sqlite" Then 'DO1
            sqlz = lzn : sqlx = lxn : sqly = lyn
            sqltemptile = IO.Path.GetTempPath & "sql" & logno & ".tmp"
            If sqogettile() Then
                returnfile = sqltemptile
            Else
                returnfile = ""
            End If
        Else
            ' Any other template is treated as a local file path; Replace already swaps every
            ' slash, so the loop body runs once.
            While InStr(ulurl, "/") <> 0
                ulurl = Replace(ulurl, "/", "\")
            End While
            returnfile = ulurl
            If Not IO.File.Exists(returnfile) Then returnfile = ""
        End If 'DO1
        If returnfile <> "" Then
            bb = FreeImage.Load(FreeImage.GetFileType(returnfile, 0), returnfile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            ' Doubling the parent to 512x512 makes each quadrant a full tile. For example, child
            ' x=5, y=6 has parent 2,3; odd x and even y select columns 256-512 and rows 0-256.
            ntile = FreeImage.Rescale(bb, 512, 512, FREE_IMAGE_FILTER.FILTER_BILINEAR)
            FreeImage.Unload(bb)
            bb = FreeImage.Copy(ntile, 256 * (lxh Mod 2), 256 + 256 * (lyh Mod 2), 256 + 256 * (lxh Mod 2), 256 * (lyh Mod 2))
            FreeImage.Unload(ntile)
            If Not bb.IsNull Then
                With New FreeImageAPI.Metadata.MDM_COMMENTS(bb)
                    .Comment = "MAPC2MAPC"
                End With
            End If
            ' The zoom is appended to the temp name so the result does not overwrite sqltemptile,
            ' which holds the parent image in the database branches.
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, bb, IO.Path.GetTempPath & "sql" & logno & lzn & ".tmp", FREE_IMAGE_SAVE_FLAGS.DEFAULT)
            returnfile = IO.Path.GetTempPath & "sql" & logno & lzn & ".tmp"
            FreeImage.Unload(bb)
        End If
        Return returnfile
    End Function

    ''' <summary>
    ''' Fetches tile lz, lx, ly from turl and returns its file path. Downloads go to tpath or to the
    ''' cache. When nothing usable is found, it returns whatever load_half makes from the parent,
    ''' which may be an empty string.
    ''' </summary>
    Friend Function load_do(ByVal lz As Integer, ByVal lx As Integer, ByVal ly As Integer, ByVal turl As String, ByVal tpath As String) As String 'TYPE1
        Dim ulurl As String
        Dim ll, ur, ul, lr As Double
        Dim wqurl As String
        Dim tnetwork As System.Net.WebClient = New System.Net.WebClient
        Dim imageBytes() As Byte
        Dim outfile As String
        Dim returnfile As String
        Dim aa, bb As FIBITMAP

        ulurl = Trim(turl)
        If InStr(ulurl, "{k}") <> 0 And googleapikey = "" Then _
            lmsgbox("You need a Google API Key to access Google Maps" & Chr(13) & Chr(10) & "https://developers.google.com/maps/documentation/staticmaps/#api_key") : End
        tdouble = InStr(ulurl, "{k}") <> 0 And ly Mod 3 <> 0

        ulurl = Replace(ulurl, "{z}", lz)
        ulurl = Replace(ulurl, "{x}", lx)
        ulurl = Replace(ulurl, "{y}", ly)
        ulurl = Replace(ulurl, "{i}", 2 ^ lz - 1 - ly)
        ulurl = Replace(ulurl, "{q}", xyz2q(lx, ly, lz))
        Call xyz2ll(lx, ly + 1, lz, ll, ul)
        Call xyz2ll(lx + 1, ly, lz, ur, lr)
        ulurl = Replace(ulurl, "{b}", lsstr(ul) + "," + lsstr(ll) + "," + lsstr(lr) + "," + lsstr(ur))
        ulurl = Replace(ulurl, "{v}", lsstr(ll) + "," + lsstr(ul) + "," + lsstr(ur) + "," + lsstr(lr))
        ulurl = Replace(ulurl, "{m}", lsstr(ul * 6378137.0 * kdeg2rad) + "," + lsstr(lat2sph(ll) * 6378137.0) + "," + lsstr(lr * 6378137.0 * kdeg2rad) + "," + lsstr(lat2sph(ur) * 6378137.0))
        If tdouble Then
            ulurl = Replace(ulurl, "256x256", "256x512")
            ulurl = Replace(ulurl, "{g}", lsstr(ll) + "," + lsstr((lr + ul) / 2))
        Else
            ulurl = Replace(ulurl, "{g}", lsstr((ll + ur) / 2) + "," + lsstr((lr + ul) / 2))
        End If
        ulurl = Replace(ulurl, "{k}", googleapikey)
        If debug Then Call ldisptt(ulurl)
        If tpath = "" Then
            outfile = cachepath & escape(ulurl)
        Else
            outfile = tpath
        End If
        If InStr(ulurl, "http:") <> 0 Or InStr(ulurl, "https:") <> 0 Then 'DO12
            If IO.File.Exists(outfile) Then
                returnfile = outfile
            Else
                wqurl = ulurl
                Try
                    imageBytes = tnetwork.DownloadData(wqurl)
                    IO.File.WriteAllBytes(outfile, imageBytes)
                    If tdouble Then
                        Dim fff As FREE_IMAGE_FORMAT = FreeImageAPI.FreeImage.GetFileType(outfile, 0)
                        aa = FreeImageAPI.FreeImage.Load(fff, outfile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        bb = FreeImageAPI.FreeImage.Copy(aa, 0, 0, 256, 256)
                        If Not FreeImageAPI.FreeImage.Save(fff, bb, outfile, FREE_IMAGE_SAVE_FLAGS.DEFAULT) Then MsgBox("not saved")
                        Call freeimage_unload(aa)
                        Call freeimage_unload(bb)
                    End If
                    If tpath <> "" And Not regok Then 'not cache and not registered
                        Dim fff As FREE_IMAGE_FORMAT = FreeImageAPI.FreeImage.GetFileType(outfile, 0)
                        aa = FreeImageAPI.FreeImage.Load(fff, outfile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        Form1.redcross(aa, 256, 256)
                        If Not FreeImageAPI.FreeImage.Save(fff, aa, outfile, FREE_IMAGE_SAVE_FLAGS.DEFAULT) Then MsgBox("not saved")
                        Call freeimage_unload(aa)
                    End If
                    returnfile = outfile
                Catch
                    Call ldisptt("Unable to download " + ulurl)
                    returnfile = ""
                End Try
            End If 'DO13
        ElseIf Right(LCase(turl), 8) = "sqlitedb" Then  'DO13
            sqlz = lz
            sqlx = lx
            sqly = ly
            sqltemptile = IO.Path.GetTempPath & "sql" & logno & ".tmp"
            If sqlgettile() Then returnfile = sqltemptile Else returnfile = ""
        ElseIf Right(LCase(turl), 7) = "mbtiles" Then 'DO13
            sqlz = lz
            sqlx = lx
            sqly = (2 ^ lz) - 1 - ly

            sqltemptile = IO.Path.GetTempPath & "sql" & logno & ".tmp"
            If sqbgettile() Then
                returnfile = sqltemptile
                ' A zero-length temp file counts as missing, so the parent tile is tried instead.
                If FileLen(sqltemptile) = 0 Then returnfile = ""
            Else
                returnfile = ""
            End If
        ElseIf Right(LCase(turl), 6) = "sqlite" Then 'DO13
            sqlz = lz
            sqlx = lx
            sqly = ly
            sqltemptile = IO.Path.GetTempPath & "sql" & logno & ".tmp"
            If sqogettile() Then
                returnfile = sqltemptile
                If FileLen(sqltemptile) = 0 Then returnfile = ""
            Else
                returnfile = ""
            End If
        Else
            While InStr(ulurl, "/") <> 0
                ulurl = Replace(ulurl, "/", "\")
            End While
            returnfile = ulurl
            If Not IO.File.Exists(returnfile) Then returnfile = ""
        End If 'DO12
        ' There is only one level of fallback, because load_half never calls back into load_do.
        If returnfile = "" Then returnfile = load_half(lz, lx, ly, turl, tpath)
        Return returnfile
    End Function

    ''' <summary>
    ''' Closes the sqlitedb and MBTiles sessions and, for pack sources, deletes the unpacked tile
    ''' tree; it rebuilds the path locally instead of reading mgxpath.
    ''' </summary>
    Friend Sub load_end()
        If Right(LCase(prefturl), 8) = "sqlitedb" Then sqlend(True)
        If Right(LCase(prefturl), 7) = "mbtiles" Then sqbend(True)
        If Right(LCase(prefturl), 10) = "cache.conf" Then
            Dim mgxpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\mgm"
            If IO.Directory.Exists(mgxpath) Then IO.Directory.Delete(mgxpath, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns the bitmap for sz, sx, sy, or a null FIBITMAP when no source has it; a non-null
    ''' result is not unloaded here, so the caller must unload it.
    ''' </summary>
    Friend Function source_get_tile(ByVal sz As Integer, ByVal sx As Integer, ByVal sy As Integer) As FIBITMAP
        Dim tnbed As FIBITMAP
        Dim mtile As String
        Dim mgin As Integer
        ' Wraps x around the world: at zoom 2, x = -1 gives -1 Mod 4 = -1 and then 3, while x = 5
        ' gives 1.
        Dim ish As Integer = sx Mod (2 ^ sz)
        If ish < 0 Then ish = ish + (2 ^ sz)
        sx = ish
        If Right(LCase(prefturl), 10) = "cache.conf" Then
            mtile = load_do(sz, sx, sy, mgturl, "")
            ' A miss means the 8x8 block holding this tile is not unpacked yet, so the text after
            ' the last underscore of mgfdir becomes sz, and block sx\8, sy\8 is unpacked before
            ' the retry; tile 100,37 lives in pack 12_4.mgm.
            If mtile = "" Then
                mgin = InStrRev(mgfdir, "_")
                mgfdir = Left(mgfdir, mgin) & sz
                ' Each zoom is unpacked into its own folder mgxpath\sz, as mgturl names it.
                Dim mgbase As String = mgxpath
                mgxpath = mgbase & "\" & sz
                ' clear_dir is False so tiles unpacked earlier for other blocks and zooms remain
                ' available.
                mgmexplode(mgfdir, sx \ 8, sy \ 8, False)
                mgxpath = mgbase
                mtile = load_do(sz, sx, sy, mgturl, "")
            End If
        Else
            mtile = load_do(sz, sx, sy, prefturl, "")
        End If
        If mtile = "" Then
            ' preffillosm fills gaps from a public OpenTopoMap server, through the same download
            ' and cache path as other web sources.
            If preffillosm = True Then
                mtile = load_do(sz, sx, sy, "http://b.tile.opentopomap.org/{z}/{x}/{y}.png", "")
                If mtile = "" Then
                    tnbed.SetNull()
                    Return tnbed
                End If
            Else
                tnbed.SetNull()
                Return tnbed
            End If
        End If
        tnbed = FreeImage.Load(FreeImage.GetFileType(mtile, 0), mtile, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        ' Palettized images, which have a non-zero colour count, are always expanded to 24 bits;
        ' other depths are converted only when prefmaptrans is off, so images with alpha keep it
        ' when it is on.
        If FreeImage.GetColorsUsed(tnbed) <> 0 Then          '8 bit => 24 bit
            Dim tnbedx As FIBITMAP
            tnbedx = FreeImage.ConvertTo24Bits(tnbed) : FreeImage.Unload(tnbed) : tnbed = tnbedx
        Else
            If FreeImage.GetBPP(tnbed) <> 24 And prefmaptrans = False Then
                Dim tnbedx As FIBITMAP
                tnbedx = FreeImage.ConvertTo24Bits(tnbed) : FreeImage.Unload(tnbed) : tnbed = tnbedx
            End If
        End If
        Return tnbed
    End Function

    ''' <summary>
    ''' Unpacks &lt;mgx&gt;_&lt;mgy&gt;.mgm, which holds up to 64 PNGs of the 8x8 block whose first
    ''' tile is mgx*8, mgy*8, into mgxpath\x\y.png. The 386-byte header has the entry count at byte
    ''' 1. From byte 2 each entry takes six bytes: column and row in the block, then the big-endian
    ''' offset where its data ends. Each tile starts where the previous one ended, and the first
    ''' starts at 386.
    ''' </summary>
    Friend Sub mgmexplode(ByVal mpath As String, ByVal mgx As Integer, ByVal mgy As Integer, ByVal clear_dir As Boolean)
        Dim mmb(385) As Byte
        Dim mgmfile As String
        Dim mint, mcnt As Integer
        Dim mmf As Integer
        Dim tbuf() As Byte
        ' The target folder is created even when the pack file does not exist.
        If clear_dir Then If IO.Directory.Exists(mgxpath) Then IO.Directory.Delete(mgxpath, True)
        If Not IO.Directory.Exists(mgxpath) Then IO.Directory.CreateDirectory(mgxpath)

        mgmfile = mpath & "\" & mgx & "_" & mgy & ".mgm"
        mmf = FreeFile()
        If IO.File.Exists(mgmfile) Then
            FileOpen(mmf, mgmfile, OpenMode.Binary, OpenAccess.Read)
            ' Reading from position 1 makes mmb(i) hold file byte i.
            FileGet(mmf, mmb, 1)
            mcnt = 386
            ' The count is capped at the 64 entries the header can hold, because (385-1)\6 = 64.
            For mint = 1 To Math.Min(CInt(mmb(1)), (UBound(mmb) - 1) \ 6) 'ufs tile iteration
                Dim wint As Integer
                Dim mgx0 As Long
                wint = mmb(((mint - 1) * 6) + 4)
                ' For example, end bytes 0, 0, 5, 106 give 5*256+106 = 1386, so a first tile of
                ' 1000 bytes fills file bytes 386 to 1385.
                mgx0 = wint * (256 ^ 3)
                wint = mmb(((mint - 1) * 6) + 5)
                mgx0 = mgx0 + (wint * 256 ^ 2)
                wint = mmb(((mint - 1) * 6) + 6)
                mgx0 = mgx0 + (wint * 256.0)
                wint = mmb(((mint - 1) * 6) + 7)
                mgx0 = mgx0 + wint
                ' An end offset before the current start or past the file length stops the
                ' unpacking; tiles already written stay on disk.
                If mgx0 < mcnt Or mgx0 > LOF(mmf) Then Exit For
                ReDim tbuf(mgx0 - mcnt - 1)
                ' FileGet positions are 1-based, so byte offset mcnt is read at mcnt + 1.
                FileGet(mmf, tbuf, mcnt + 1)
                If Not IO.Directory.Exists(mgxpath & "\" & (mgx * 8 + mmb(((mint - 1) * 6) + 2))) Then IO.Directory.CreateDirectory(mgxpath & "\" & (mgx * 8 + mmb(((mint - 1) * 6) + 2)))
                Dim mgtf As Integer = FreeFile()
                FileOpen(mgtf, mgxpath & "\" & (mgx * 8 + mmb(((mint - 1) * 6) + 2)) & "\" & (mgy * 8 + mmb(((mint - 1) * 6) + 3)) & ".png", OpenMode.Binary, OpenAccess.Write)
                FilePut(mgtf, tbuf, 1)

                FileClose(mgtf)
                mcnt = mgx0
            Next mint
            FileClose(mmf)
            Return
        End If
        Return
    End Sub

    ''' <summary>
    ''' Packs the PNGs of block mgx, mgy found under mgxpath into &lt;mgx&gt;_&lt;mgy&gt;.mgm in
    ''' mpath, in the format mgmexplode reads, replacing any existing pack.
    ''' </summary>
    Friend Sub mgmimplode(ByVal mpath As String, ByVal mgx As Integer, ByVal mgy As Integer)
        Dim mmb(385) As Byte
        Dim mgmfile As String
        Dim mgtfile As String
        Dim mgxs As Integer
        Dim mgys As Integer
        Dim mgk As Integer
        Dim mbs As Integer
        Dim mint, mcnt As Integer
        Dim mmf, mgm As Integer
        Dim tbuf() As Byte

        mgmfile = mpath & "\" & mgx & "_" & mgy & ".mgm"
        If IO.File.Exists(mgmfile) Then Kill(mgmfile)

        For mint = 0 To 385
            mmb(mint) = 0
        Next mint
        ' Data starts after the 386-byte header, which stays zeroed until every tile has been
        ' appended and is written last.
        mcnt = 386
        mmf = FreeFile()
        FileOpen(mmf, mgmfile, OpenMode.Binary, OpenAccess.ReadWrite)
        ' Tiles go in column by column, x outer, and absent tiles are skipped, so an empty block
        ' yields a header-only file with count 0.
        For mgxs = 0 To 7
            For mgys = 0 To 7
                mgtfile = mgxpath & "\" & (mgx * 8 + mgxs) & "\" & (mgy * 8 + mgys) & ".png"
                If IO.File.Exists(mgtfile) Then
                    mmb(1) = mmb(1) + 1
                    mint = mmb(1)
                    mmb(((mint - 1) * 6) + 2) = mgxs
                    mmb(((mint - 1) * 6) + 3) = mgys
                    mgm = FreeFile()
                    mbs = FileLen(mgtfile)
                    ReDim tbuf(mbs - 1)
                    FileOpen(mgm, mgtfile, OpenMode.Binary, OpenAccess.Read)
                    FileGet(mgm, tbuf)
                    FileClose(mgm)
                    FilePut(mmf, tbuf, mcnt + 1)
                    mcnt = mcnt + mbs
                    mgk = mcnt

                    ' The end offset is split into four big-endian bytes; 1386 gives 0, 0, 5, 106.
                    mmb(((mint - 1) * 6) + 4) = mgk \ (256 ^ 3)
                    mgk = mgk Mod (256 ^ 3)
                    mmb(((mint - 1) * 6) + 5) = mgk \ (256 ^ 2)
                    mgk = mgk Mod (256 ^ 2)
                    mmb(((mint - 1) * 6) + 6) = mgk \ 256.0
                    mgk = mgk Mod 256.0
                    mmb(((mint - 1) * 6) + 7) = mgk
                End If
            Next mgys
        Next mgxs
        FilePut(mmf, mmb, 1)
        FileClose(mmf)
    End Sub

End Module
