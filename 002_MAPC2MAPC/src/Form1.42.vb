' Handles registration, builds JPEG save flags, writes one finished map tile per call and picks
' the save folder. do_register gets a key through Form14 and checks it in stages. It then decodes
' the key into a name and feature letters, updates the title and menus, logs a success and saves
' the settings with putini. marley reads one tile bitmap and its position from the shared mt_*
' fields, writes it in the output layout chosen by mobat, frees the FreeImage bitmaps it used and
' finally clears mt_started. Option Compare Text makes the string comparisons and InStr calls here
' ignore case.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports FreeImageAPI
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Data.SQLite

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks run in order: fixed-value key, length, whitelist2, then decoding and feature letters.
    ''' Only the decoding and feature-letter stage can set regok to True; the first three stop or
    ''' leave before it.
    ''' </summary>
    Private Sub do_register()
        Form14.ShowDialog()
        ' A key equal to this fixed value ends the whole program right after the message, before
        ' any other check runs.
        If regkey = "0000000009" Then
            MsgBox("The automatic system has been unable to generate a valid key" + vbCrLf + _
                   "A valid one will be sent by email within 24 hours")
            End
        End If
        ' A key shorter than 12 characters is refused after the sleepy delay, but regkey is
        ' neither cleared nor saved, unlike the whitelist2 case below.
        If Len(regkey) < 12 Then
            MsgBox("Invalid registration key (1)")
            sleepy()
            Exit Sub
        End If
        ' When whitelist2 returns True the key is refused, blanked and written back with putini,
        ' and regok is forced to False.
        If whitelist2(regkey) Then
            MsgBox("Invalid registration key (2)")
            regkey = ""
            putini()
            regok = False
            Exit Sub
        End If
        Try
            dtt = dtt.AddDays(30)
            regok = regdecode(regkey, regname)
            ' The decoded name may carry feature letters after a colon, so "Name:EK" gives regname
            ' "Name" and regfeatures "EK". Text after a second colon is ignored.
            Dim ea() As String = Split(regname, ":")
            regname = ea(0)
            If UBound(ea) > 0 Then
                regfeatures = ea(1)
            Else
                regfeatures = ""
            End If
            ' One letter outside A, E, K and Q makes the whole registration invalid. An empty
            ' feature string leaves regok as regdecode returned it.
            If regfeatures <> "" Then
                For i = 1 To Len(regfeatures)
                    If InStr("AEKQ", Mid(regfeatures, i, 1)) = 0 Then regok = False
                Next
            End If
            If regok Then
                ' The Sonar Edition title needs both the sonar flag and a K feature letter; either
                ' alone gives the plain registered title.
                If sonar And InStr(regfeatures, "K") <> 0 Then
                    Me.Text = "MAPC2MAPC v" & progver & " Map Calibration and Conversion Sonar Edition registered to " & regname
                Else
                    Me.Text = "MAPC2MAPC v" & progver & " Map Calibration and Conversion registered to " & regname
                End If
            Else
                MsgBox("Invalid registration key (3)")
                sleepy()
            End If
        Catch
            ' Any exception from decoding or splitting lands here and leaves the sub early, so
            ' nothing is logged, the menus stay as they were and putini is not called.
            MsgBox("Invalid registration key (4)")
            sleepy()
            Exit Sub
        End Try
        ' Only a successful registration is logged, as name, key and program version joined by
        ' "^".
        If regok Then reglog(regname & "^" & regkey & "^" & progver)
        ' Expert mode hides the Register item once registered; in non-expert mode Label4 is shown
        ' only while unregistered.
        If expert Then RegisterToolStripMenuItem.Visible = Not (regok)
        ' regfeatures is set even when regok ends False, so the E letter can show this item
        ' without a valid registration.
        ConvertESRICacheToMobileAtlasToolStripMenuItem.Visible = InStr(regfeatures, "E") <> 0
        If Not expert Then Label4.Visible = Not (regok)
        ' Settings are saved on every path that reaches this point, including the failed "(3)"
        ' case.
        putini()
    End Sub

    ''' <summary>
    ''' Delays by counting an empty loop to two billion under a wait cursor. The UI thread is
    ''' blocked the whole time, and the delay length depends on CPU speed.
    ''' </summary>
    Private Sub sleepy()
        disptt("sleepy")
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        For omok As Long = 1 To 2000000000
        Next
        Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' The quality flag is chosen first, then a subsampling flag is ORed onto it. A prefgjq of 3, 0
    ''' or below keeps normal quality. A prefgjs outside 1 to 4 adds no subsampling flag.
    ''' </summary>
    Friend Function setjq() As FREE_IMAGE_SAVE_FLAGS
        Dim jq As FREE_IMAGE_SAVE_FLAGS = FREE_IMAGE_SAVE_FLAGS.JPEG_QUALITYNORMAL
        If prefgjq = 1 Then jq = FREE_IMAGE_SAVE_FLAGS.JPEG_QUALITYBAD
        If prefgjq = 2 Then jq = FREE_IMAGE_SAVE_FLAGS.JPEG_QUALITYAVERAGE
        If prefgjq = 4 Then jq = FREE_IMAGE_SAVE_FLAGS.JPEG_QUALITYGOOD
        If prefgjq = 5 Then jq = FREE_IMAGE_SAVE_FLAGS.JPEG_QUALITYSUPERB
        ' A value above 5 is passed as the flag itself, which FreeImage reads as an explicit JPEG
        ' quality. For example, 85 with prefgjs 2 gives 85 Or JPEG_SUBSAMPLING_420.
        If prefgjq > 5 Then jq = prefgjq
        If prefgjs = 1 Then jq = jq Or FREE_IMAGE_SAVE_FLAGS.JPEG_SUBSAMPLING_411
        If prefgjs = 2 Then jq = jq Or FREE_IMAGE_SAVE_FLAGS.JPEG_SUBSAMPLING_420
        If prefgjs = 3 Then jq = jq Or FREE_IMAGE_SAVE_FLAGS.JPEG_SUBSAMPLING_422
        If prefgjs = 4 Then jq = jq Or FREE_IMAGE_SAVE_FLAGS.JPEG_SUBSAMPLING_444
        setjq = jq
    End Function

    ''' <summary>
    ''' Every branch frees tdib2, and any quantized qdib, once it has been saved. Where qdib and
    ''' tdib2 are the same bitmap, only one of them is unloaded. The JPEG branches save with the
    ''' field jq rather than calling setjq.
    ''' </summary>
    Private Sub marley()
        Dim tdib2 As FIBITMAP
        Dim qdib As FIBITMAP
        Dim qx As Integer = mt_px
        ' With aleut the column wraps around the zoom level's width, so zl 3 and mt_px 10 give qx
        ' 2. qy is never wrapped.
        If aleut Then qx = qx Mod 2 ^ zl
        Dim qy As Integer = mt_py
        Dim spath As String = mt_spath
        tdib2 = mt_tdib
        ' mergemm is given the same path the tile is about to be saved to. PNG tiles are reduced
        ' to a 64-colour palette, and MakeTrans runs on the palette image only when form15trans is
        ' set.
        If mobat = 1 Then
            If prefwjpg Then
                mergemm(tdib2, spath & "\" & qy & ".jpg.tile")
                FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, tdib2, spath & "\" & qy & ".jpg.tile", jq)
                freeimage_unload(tdib2)
            Else
                mergemm(tdib2, spath & "\" & qy & ".png.tile")
                If prefsharp Then unsharp(tdib2)
                qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
                If form15trans Then MakeTrans(qdib, tdib2, ee)
                freeimage_unload(tdib2)
                FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, spath & "\" & qy & ".png.tile", 0)
                freeimage_unload(qdib)
            End If
        End If
        If mobat = 2 Then
            mergemm(tdib2, spath & "\" & qy & ".png.andnav")
            If prefsharp Then unsharp(tdib2)
            qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
            If form15trans Then MakeTrans(qdib, tdib2, ee)
            freeimage_unload(tdib2)
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, spath & "\" & qy & ".png.andnav", 0)
            freeimage_unload(qdib)
        End If
        If mobat = 3 Then
            If Not preftile Then
                If prefwjpg Then
                    mergemm(tdib2, spath & "\" & qy & ".jpg")
                Else
                    mergemm(tdib2, spath & "\" & qy & ".png")
                End If
            Else
                mergemm(tdib2, spath & "\" & qy & ".tile")
            End If
            If prefsharp Then unsharp(tdib2)
            If prefwjpg Then
                If preftile Then
                    FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, tdib2, spath & "\" & qy & ".tile", jq)
                Else
                    FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, tdib2, spath & "\" & qy & ".jpg", jq)
                End If
                freeimage_unload(tdib2)
            Else
                ' In the plain folder layout, 8-bit quantization is optional. Without it the
                ' full-colour bitmap is saved as is and freed through qdib.
                If pref8bit Then
                    qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
                    If form15trans Then MakeTrans(qdib, tdib2, ee)
                    freeimage_unload(tdib2)
                Else
                    qdib = tdib2
                End If
                If preftile Then
                    FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, spath & "\" & qy & ".tile", 0)
                Else
                    FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, spath & "\" & qy & ".png", 0)
                End If
                freeimage_unload(qdib)
            End If
        End If
        If mobat = 4 Then
            mergemm(tdib2, spath & "\" & qy & ".png.bcnav")
            If prefsharp Then unsharp(tdib2)
            qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
            If form15trans Then MakeTrans(qdib, tdib2, ee)
            freeimage_unload(tdib2)
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, spath & "\" & qy & ".png.bcnav", 0)
            freeimage_unload(qdib)
        End If
        If mobat = 5 Then
            mergemm(tdib2, spath & "\" & qy)
            If prefsharp Then unsharp(tdib2)
            qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
            If form15trans Then MakeTrans(qdib, tdib2, ee)
            freeimage_unload(tdib2)
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, spath & "\" & qy, 0)
            freeimage_unload(qdib)
        End If
        ' This branch skips mergemm, uses plain ColorQuantize with no colour count or
        ' transparency, and names the file from fname, zlc and the tile offsets from atilex and
        ' atiley.
        If mobat = 6 Then
            If prefsharp Then unsharp(tdib2)
            qdib = FreeImage.ColorQuantize(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT)
            freeimage_unload(tdib2)
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, qdib, spath & "\" & fname & " " & zlc & "_" & qx - atilex(zl) & "_" & qy - atiley(zl) & ".omc2", 0)
            freeimage_unload(qdib)
        End If
        ' The SQL layouts load tile coordinates into sqlz, sqlx and sqly before the put call. Here
        ' the transaction is committed and reopened when sqlcount Mod 32 is 15, which is at the
        ' 15th, 47th, 79th tile and so on.
        If mobat = 7 Then
            sqlz = zl
            sqlx = qx : sqly = qy
            mergemm(tdib2, sqltemptile)
            If prefsharp Then unsharp(tdib2)
            If Not prefwjpg Then
                qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
                If form15trans Then MakeTrans(qdib, tdib2, ee)
                freeimage_unload(tdib2)
                tdib2 = qdib
            End If
            sqlcount += 1
            If sqlcount Mod 32 = 15 Then
                sqlcommit()
                sqlbegin()
            End If
            sqlputdib(tdib2)
            freeimage_unload(tdib2)
        End If
        If mobat = 8 Then
            ' Rows are flipped for the file name: zl 2 and qy 1 give 2^2 - 1 = 3. MakeTrans runs
            ' here whatever form15trans is.
            Dim timty As Integer = 2 ^ zl - qy
            If prefsharp Then unsharp(tdib2)
            qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
            MakeTrans(qdib, tdib2, ee)
            freeimage_unload(tdib2)
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, spath & "\" & CStr(timty) & ".png", 0)
            freeimage_unload(qdib)
        End If
        ' Tiles go to mpath\zoom\row\column.png, and the row folder is created first if it is
        ' missing.
        If mobat = 9 Then
            Dim dpath = mpath & "\" & zlc & "\" & qy
            If Not Directory.Exists(dpath) Then Directory.CreateDirectory(dpath)
            mergemm(tdib2, dpath & "\" & qx & ".png")
            If prefsharp Then unsharp(tdib2)
            qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
            If form15trans Then MakeTrans(qdib, tdib2, ee)
            freeimage_unload(tdib2)
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, dpath & "\" & qx & ".png", 0)
            freeimage_unload(qdib)
        End If
        If mobat = 10 Then
            ' Tiles outside the atile and btile bounds for this zoom are only freed.
            If qx >= atilex(zl) And qx <= btilex(zl) And qy >= atiley(zl) And qy <= btiley(zl) Then
                If Not Directory.Exists(spath) Then Directory.CreateDirectory(spath)
                ' Tiles are grouped in 8x8 blocks by integer division. Moving to a new block or
                ' path first runs mgmimplode on the block that was open, then mgmexplode on the
                ' new one. An mgmpath of "$" means no block is open yet.
                If spath <> mgmpath Or mgmx <> qx \ 8 Or mgmy <> qy \ 8 Then
                    If mgmpath <> "$" Then mgmimplode(mgmpath, mgmx, mgmy)
                    mgmpath = spath
                    mgmx = qx \ 8
                    mgmy = qy \ 8
                    mgmexplode(spath, mgmx, mgmy, True)
                End If
                mergemm(tdib2, mgxpath & "\" & qx & "\" & qy & ".png")
                If prefsharp Then unsharp(tdib2)
                qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
                If qdib.IsNull Then lmsgbox("qdibnull")
                If form15trans Then MakeTrans(qdib, tdib2, ee)
                freeimage_unload(tdib2)
                If Not Directory.Exists(mgxpath & "\" & qx) Then Directory.CreateDirectory(mgxpath & "\" & qx)
                If Not FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, mgxpath & "\" & qx & "\" & qy & ".png", 0) Then lmsgbox("unable to save " + mgxpath & "\" & qx & "\" & qy & ".png")
                freeimage_unload(qdib)
            Else
                freeimage_unload(tdib2)
            End If
        End If

        ' The tile is reduced to 32 colours, with no sharpening or merge, and encoded to PNG in
        ' memory. Its bytes go to gemfBW at gjoffi, then a 12-byte big-endian index record goes at
        ' gjoffr.
        If mobat = 11 Then
            Dim mfib As FIMEMORY
            Dim memlen As Integer
            Dim dd() As Byte

            qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 32, 3, tp)
            If form15trans Then MakeTrans(qdib, tdib2, ee)
            freeimage_unload(tdib2)
            mfib = FreeImage.OpenMemory(0, 0)
            If Not FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, qdib, mfib, 0) Then
                lmsgbox("Unable to save to memory")
                End
            End If
            freeimage_unload(qdib)
            memlen = FreeImage.TellMemory(mfib)
            ReDim dd(memlen - 1)
            FreeImage.SeekMemory(mfib, 0, SeekOrigin.Begin)
            FreeImage.ReadMemory(dd, memlen, memlen, mfib)
            FreeImage.CloseMemory(mfib)
            ' gjoffi and gjoffr are one-based positions, so one is taken off for Seek.
            gemfBW.Seek(gjoffi - 1, SeekOrigin.Begin) '# Note this is zero based while FielGet is 1 based!!!
            gemfBW.Write(dd)
            ' The index record is a zero word, then the tile's data offset, then its byte length.
            ' gjoffr moves 4 per word, and gjoffi moves by the tile size ready for the next tile.
            u32 = 0
            gemfBW.Seek(gjoffr - 1, SeekOrigin.Begin) '# Note this is zero based while FielGet is 1 based!!!
            gemfBW.Write(bigend(u32))
            gjoffr += 4
            u32 = gjoffi - 1 '#File offset of idx
            gemfBW.Write(bigend(u32))
            gjoffr += 4
            u32 = memlen '#Size of idx
            gemfBW.Write(bigend(u32))
            gjoffr += 4
            gjoffi += memlen
        End If

        If mobat = 12 Then
            If prefsharp Then unsharp(tdib2)
            qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
            If form15trans Then MakeTrans(qdib, tdib2, ee)
            freeimage_unload(tdib2)
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, qdib, spath & "\" & qy & ".png", 0)
            freeimage_unload(qdib)
        End If

        If mobat = 13 Then
            sqlz = zl
            ' This layout stores x and y as offsets from the first tile of the zoom level, not as
            ' absolute numbers.
            sqlx = qx - atilex(zl) : sqly = qy - atiley(zl)
            If prefsharp Then unsharp(tdib2)
            If Not prefwjpg Then
                qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
                If form15trans Then MakeTrans(qdib, tdib2, ee)
                freeimage_unload(tdib2)
                tdib2 = qdib
            End If
            sqlcount += 1
            If sqlcount Mod 32 = 15 Then
                sqlcommit()
                sqlbegin()
            End If
            sqxputdib(tdib2)
            freeimage_unload(tdib2)
        End If

        If mobat = 14 Then
            sqlz = zl
            sqlx = qx
            ' y is flipped, so zl 2 and qy 1 store row 2.
            sqly = 2 ^ zl - 1 - qy
            mergemm(tdib2, sqltemptile)
            If prefsharp Then unsharp(tdib2)
            If Not prefwjpg Then
                qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
                If form15trans Then MakeTrans(qdib, tdib2, ee)
                freeimage_unload(tdib2)
                tdib2 = qdib
            End If
            ' Branches 14, 15 and 16 commit by position instead of a counter: x 3 and y 17 give
            ' 32, which commits.
            If (sqlx * 5 + sqly) Mod 32 = 0 Then
                sqlcommit()
                sqlbegin()
            End If
            sqbputdib(tdib2)
            freeimage_unload(tdib2)
        End If

        If mobat = 15 Then
            sqlz = zl
            sqlx = qx : sqly = qy
            mergemm(tdib2, sqltemptile)
            If prefsharp Then unsharp(tdib2)
            qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
            If form15trans Then MakeTrans(qdib, tdib2, ee)
            freeimage_unload(tdib2)
            tdib2 = qdib
            If (sqly + sqlx * 5) Mod 32 = 0 Then
                sqlcommit()
                sqlbegin()
            End If
            sqtputdib(tdib2)
            freeimage_unload(tdib2)
        End If

        ' This layout stores the merged bitmap without quantizing it, even when JPEG output is
        ' off.
        If mobat = 16 Then
            sqlz = zl
            sqlx = qx : sqly = qy
            mergemm(tdib2, sqltemptile)
            If prefsharp Then unsharp(tdib2)
            If (sqlx * 5 + sqly) Mod 32 = 0 Then
                sqlcommit()
                sqlbegin()
            End If
            sqnputdib(tdib2)
            freeimage_unload(tdib2)
        End If

        If mobat = 17 Then
            sqlz = zl
            sqlx = qx : sqly = qy
            mergemm(tdib2, sqltemptile)
            If prefsharp Then unsharp(tdib2)
            If Not prefwjpg Then
                qdib = FreeImage.ColorQuantizeEx(tdib2, FREE_IMAGE_QUANTIZE.FIQ_NNQUANT, 64, 3, tp)
                If form15trans Then MakeTrans(qdib, tdib2, ee)
                freeimage_unload(tdib2)
                tdib2 = qdib
            End If
            sqlcount += 1
            If sqlcount Mod 32 = 15 Then
                sqlcommit()
                sqlbegin()
            End If
            sqoputdib(tdib2)
            freeimage_unload(tdib2)
        End If

        If mobat = 18 Then
            nnv += 1
            ' The three parallel arrays grow together by 100 slots once nnv passes their upper
            ' bound, keeping the same index valid in each.
            If nnv > UBound(nvname) Then
                ReDim Preserve nvpng(UBound(nvname) + 100)
                ReDim Preserve nvlen(UBound(nvname) + 100)
                ReDim Preserve nvname(UBound(nvname) + 100)
            End If
            Dim mfib As FIMEMORY
            Dim memlen As Integer
            Dim dd() As Byte

            ' The tile is stored as 32-bit RGBA PNG, and a failed conversion ends the program.
            qdib = FreeImage.ConvertTo32Bits(tdib2)
            If qdib.IsNull Then
                MsgBox("Unable to convert to RGBA")
                End
            End If
            freeimage_unload(tdib2)
            mfib = FreeImage.OpenMemory(0, 0)
            If Not FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, qdib, mfib, 0) Then
                lmsgbox("Unable to save to memory")
                End
            End If
            freeimage_unload(qdib)
            memlen = FreeImage.TellMemory(mfib)
            ReDim dd(memlen - 1)
            FreeImage.SeekMemory(mfib, 0, SeekOrigin.Begin)
            FreeImage.ReadMemory(dd, memlen, memlen, mfib)
            FreeImage.CloseMemory(mfib)
            nvlen(nnv) = memlen
            ' nvptr is a zero-based running offset into ofileno, and FilePut takes one-based
            ' positions, hence the +1. Each entry keeps its offset and length for later lookup.
            nvpng(nnv) = nvptr
            FilePut(ofileno, dd, nvptr + 1)
            nvptr += memlen
            ' The stored name uses the flipped row, 2^zl - 1 - qy.
            nvname(nnv) = "\" & zl & "\" & qx & "\" & (2 ^ zl - 1 - qy)
        End If

        ' Cleared after every call, whatever branch ran or whether mobat matched a branch at all.
        mt_started = False
    End Sub

    Private Sub RegisterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RegisterToolStripMenuItem.Click
        do_register()
    End Sub

    Private Sub CopyRegistrationKeyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyRegistrationKeyToolStripMenuItem.Click
        ' Only a registered key is copied.
        If Not regok Then MsgBox("Not registered") : Exit Sub
        Clipboard.Clear()
        Clipboard.SetText(regkey)
        disptt("Registration key copied to the clipboard")
    End Sub

    ''' <summary>
    ''' The dialog opens at the last saved folder if there is one. On OK, fstem and prefsavedir get
    ''' the same path; on cancel both stay unchanged.
    ''' </summary>
    Private Sub set_directory()
        FolderBrowserDialog1.Description = "Set folder for saving maps"
        If prefsavedir <> "" Then FolderBrowserDialog1.SelectedPath = prefsavedir
        FolderBrowserDialog1.RootFolder = Environment.SpecialFolder.MyComputer
        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            fstem = FolderBrowserDialog1.SelectedPath
            prefsavedir = fstem
        End If
    End Sub

End Class
