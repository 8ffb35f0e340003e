' Keeps an in-memory list of image overlays in parallel module-level arrays indexed 1 to nov. The
' overlays are loaded either from PNG files in a folder or from a database read through
' sqvstart/sqvgetdib, and they are written back through sqvputdib. Each image carries a comment of
' eight "^"-separated fields whose first three are latitude, longitude and label. Loading converts
' that lat/lon centre to screen x/y with ll2xy and stores the top-left corner, and saving reverses
' this with xy2ll so moved overlays get updated coordinates. ovredim must run after nov is
' incremented and before the new slot is written.
Imports System.Data.SQLite
Imports System.IO
Imports System.IO.File
Imports System.Runtime.InteropServices
Imports Ionic.Zip
Imports FreeImageAPI
Imports FreeImageAPI.Metadata
Imports BitMiracle.LibTiff
Imports BitMiracle.LibTiff.Classic

Module Module5
    ''' <summary>
    ''' Slot 0 of each parallel array is unused; overlays occupy 1 to nov, and the arrays start with
    ''' room for ten before ovredim grows them.
    ''' </summary>
    Public ovname(10) As String
    Public ovw(10) As Int16
    Public ovh(10) As Int16
    Public ovx(10) As Integer
    Public ovy(10) As Integer
    Public ovlat(10) As Single
    Public ovlon(10) As Single
    Public nov As Integer = 0
    Public ovdibs(10) As FIBITMAP
    Public ovsel, ovdel As Integer
    Public ovtext(10) As String 'text label
    Public ovalt As Boolean = False 'has been altered
    ''' <summary>
    ''' ss holds the split image comment and xs, ys receive the centre from ll2xy; both are scratch
    ''' values shared by the load routines.
    ''' </summary>
    Public ss() As String
    Public xs, ys As Single

    Public f51ok As Boolean 'okay to launch
    Public f51mode As Integer  '0 static, 1 =movement
    Public f51x, f51y As Integer

    'loads existing overlays
    Public Sub ovload(mpath As String)
        nov = 0
        ovsel = 0
        ovdel = 0
        Dim ovfiles = Directory.GetFiles(mpath)
        For Each ovfile In ovfiles
            If Path.GetExtension(LCase(ovfile)) = ".png" Then
                nov += 1 'increment nov
                ovredim()
                ovname(nov) = ovfile 'save name
                ovdibs(nov) = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, ovfile)
                ovw(nov) = FreeImage.GetWidth(ovdibs(nov))
                ovh(nov) = FreeImage.GetHeight(ovdibs(nov))
                ss = Split(New MDM_COMMENTS(ovdibs(nov)).Comment, "^")
                ' A valid comment has exactly eight fields (UBound 7); otherwise the image is
                ' freed and nov is decremented, so the next PNG reuses the slot.
                If UBound(ss) <> 7 Then
                    Form1.disptt(ovfile + "skipped")
                    FreeImage.Unload(ovdibs(nov))
                    nov -= 1
                Else
                    ovlat(nov) = Val(ss(0))
                    ovlon(nov) = Val(ss(1))
                    ovtext(nov) = ss(2)
                    ll2xy(ovlat(nov), ovlon(nov), xs, ys, p2p)
                    ' The stored position is the top-left corner: a 40×30 image centred at (100,
                    ' 60) gets ovx 80 and ovy 45.
                    ovx(nov) = xs - ovw(nov) / 2
                    ovy(nov) = ys - ovh(nov) / 2
                End If
            End If
        Next
        Form1.disptt(nov & "overlays loaded")
    End Sub

    Public Sub ovloadtov(mpath As String)
        sqvstart(mpath, True)
        nov = 0
        ovsel = 0
        ovdel = 0
        Dim dib32, dib8 As FIBITMAP
        Do
            ' sqlx selects the record to fetch; records are read as 1, 2, 3… until sqvgetdib
            ' returns a null bitmap.
            sqlx = nov + 1
            dib8 = sqvgetdib()
            If dib8.IsNull Then Exit Do
            ' The fetched bitmap is converted to 32 bits and the original is freed, so the overlay
            ' list holds only the converted copy.
            dib32 = FreeImage.ConvertTo32Bits(dib8)
            FreeImage.Unload(dib8)
            nov += 1 'increment nov
            FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib32, "D:\mtest\fod\" & nov & ".png")
            ovredim()
            ovname(nov) = mpath & " " & sqlx
            ovdibs(nov) = dib32
            ovw(nov) = FreeImage.GetWidth(ovdibs(nov))
            ovh(nov) = FreeImage.GetHeight(ovdibs(nov))
            ss = Split(New MDM_COMMENTS(ovdibs(nov)).Comment, "^")
            ovlat(nov) = Val(ss(0))
            ovlon(nov) = Val(ss(1))
            ovtext(nov) = ss(2)
            ll2xy(ovlat(nov), ovlon(nov), xs, ys, p2p)
            ovx(nov) = xs - ovw(nov) / 2
            ovy(nov) = ys - ovh(nov) / 2
        Loop
        Form1.disptt(nov & "overlays loaded")
        sqvend(True)
        ovalt = False 'since it overwrites whatever it is
    End Sub


    Public Sub ovredim()
        ' ovname is resized last because its upper bound is the base for every other array;
        ' resizing it first would give the later arrays 1000 more slots. Example: from 0–10,
        ' reaching nov 11 grows every array to 0–1010.
        If nov > UBound(ovname) Then
            ReDim Preserve ovw(UBound(ovname) + 1000)
            ReDim Preserve ovh(UBound(ovname) + 1000)
            ReDim Preserve ovx(UBound(ovname) + 1000)
            ReDim Preserve ovy(UBound(ovname) + 1000)
            ReDim Preserve ovlat(UBound(ovname) + 1000)
            ReDim Preserve ovlon(UBound(ovname) + 1000)
            ReDim Preserve ovdibs(UBound(ovname) + 1000)
            ReDim Preserve ovtext(UBound(ovname) + 1000)
            ReDim Preserve ovname(UBound(ovname) + 1000)
        End If
    End Sub

    Public Sub saveoverlays(spath As String)
        Form1.disptt("Saving overlays")
        ' The output database is deleted first so it holds only the overlays written now.
        If File.Exists(spath) Then Kill(spath)
        sqvstart(spath, False)
        sqlbegin()
        Dim olat As Double = 0
        Dim olon As Double = 0
        Dim cnt As Double = 0
        For i = 1 To nov
            ' Overlays with zero height are not written, and the kept ones are renumbered 1, 2, 3…
            ' through cnt, so the saved records have no gaps.
            If ovh(i) > 0 Then
                cnt += 1
                ' Writes are committed in batches: the condition holds at cnt 2, 52, 102… The
                ' final commit after the loop flushes the rest.
                If cnt Mod 50 = 2 Then
                    sqlcommit()
                    sqlbegin()
                End If
                ' The centre is converted back to lat/lon from the current position, so an overlay
                ' dragged on screen is saved at its new location.
                xy2ll(ovx(i) + ovw(i) / 2, ovy(i) + ovh(i) / 2, olat, olon, p2p)
                Dim mdmc = New MDM_COMMENTS(ovdibs(i))
                Dim s() As String = Split(mdmc.Comment, "^")
                'alter the comment
                mdmc.Comment = olat & "^" & olon & "^" & ovtext(i) & "^" & s(3) & "^" & s(4) & "^" & s(5) & "^" & s(6) & "^" & s(7)
                sqlx = cnt
                sqvputdib(ovdibs(i))
            End If
        Next
        Form1.disptt(cnt & " overlays saved to " & spath)
        sqlcommit()
        sqvend(False)
        ovalt = False
    End Sub

End Module
