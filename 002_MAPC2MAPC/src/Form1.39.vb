' Calibrates, crops and masks the loaded map image, checks a registration key, and routes menu
' commands to the writers. The calibration routines share form-level state: the point arrays (pix,
' piy, lat, lon, plat, plon), the point count jpts, the transforms p2ll and p2p, and the flags
' form45OK, mapchanged and calchanged. Each one first guards unsaved work with dont_load, then
' gets coordinates from a dialog, fills the pixel positions, and runs calccal and putmap. Each
' crop entry point sets cropstate and the crop vertices before calling do_crop. do_crop copies the
' bounding rectangle, refits the calibration and, for cropstate 3, has polycrop mask everything
' outside the polygon.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports Ionic.Zip
Imports FreeImageAPI

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

''' <summary>
''' The corner names in form45title must match the pixel positions set below: 1 is NW at (0,0), 2 is
''' NE at (iwide-1,0), 3 is SE at (iwide-1,ihigh-1) and 4 is SW at (0,ihigh-1).
''' </summary>
Private Function calibrate_fourpoints() As Boolean
If dont_load() Then Return False
load_image()
If Not choose_cal() Then Return False
mapsource = 0
p2ll.Initialize()
p2p.Initialize()
jpts = 0
' The dialog's corners are read back starting at index j45; source_twopoints sets 18 and reads
' lat(18) and lat(19).
j45 = 1
form45title = {"North west corner", "North east corner", "South east corner", "South west corner"}
If caltype = 1 Then
    Form5.ShowDialog()
Else
    Form4.ShowDialog()
End If
If Not form45OK Then Return False
pix(1) = 0
piy(1) = 0
pix(2) = iwide - 1
piy(2) = 0
pix(3) = iwide - 1
piy(3) = ihigh - 1
pix(4) = 0
piy(4) = ihigh - 1
jpts = 4
' calccal runs only after all four pixel and coordinate pairs are filled and jpts is 4.
calccal(True)
' putmap runs with prefwarnor forced to True, and the user's setting is put back afterwards.
sprefwarnor = prefwarnor
prefwarnor = True
putmap("")
prefwarnor = sprefwarnor
calchanged = True
calibrate_fourpoints = True
End Function

Private Function calibrate_twopoints() As Boolean
If dont_load() Then Return False
load_image()
If Not choose_cal() Then Return False
mapsource = 0
p2ll.Initialize()
p2p.Initialize()
jpts = 0
j45 = 1
form45title = {"North west corner", "South east corner"}
If caltype = 1 Then
    Form5.ShowDialog()
Else
    Form4.ShowDialog()
End If
If Not form45OK Then Return False
' Only NW and SE are entered, so a north-up rectangle is assumed. Point 2 is the SE pixel, and
' points 3 (top right) and 4 (bottom left) are built by swapping the two corners' longitudes.
jpts = 4
pix(1) = 0
piy(1) = 0
pix(2) = iwide - 1
piy(2) = ihigh - 1
pix(3) = iwide - 1
piy(3) = 0
' For example, NW at 52,-1 and SE at 51,0 give point 3 at 52,0 and point 4 at 51,-1. Both new
' points take lld and lln from point 1.
lat(3) = lat(1)
lon(3) = lon(2)
plat(3) = plat(1)
plon(3) = plon(2)
lld(3) = lld(1)
lln(3) = lln(1)
pix(4) = 0
piy(4) = ihigh - 1
lat(4) = lat(2)
lon(4) = lon(1)
plat(4) = plat(2)
plon(4) = plon(1)
lld(4) = lld(1)
lln(4) = lln(1)
calccal(True)
sprefwarnor = prefwarnor
prefwarnor = True
putmap("")
prefwarnor = sprefwarnor
calchanged = True
calibrate_twopoints = True
End Function

Private Function calibrate_frommap(ByVal mapload As Boolean) As Boolean
' When mapload is False, the image already in memory is reused and the unsaved-changes prompt is
' skipped.
If mapload Then
  If dont_load() Then Return False
  load_image()
End If
mapsource = 0
p2ll.Initialize()
p2p.Initialize()
If Not choose_cal() Then Return False
jpts = 0
' In form2mode 2, form2 collects the calibration points and advances jpts; at least two are
' needed.
form2mode = 2
form2.ShowDialog()
If jpts < 2 Then
  disptt("Insufficient points to proceed")
  Return False
End If
If jpts >= 2 Then
  Dim s As String
  ' Setting inext to "xxx" keeps the later "kap"/"qct" branches in polycrop from matching this
  ' map.
  inext = "xxx"
  ' For grid codes -1 and -5, the datum is looked up by name into p2p.datum before calccal uses
  ' it.
  If p2p.grid = -1 Then
     s = "Ord srvy grt britn"
     finddatum(s, p2p.datum)
  End If
  If p2p.grid = -5 Then
     s = "CH-1903"
     finddatum(s, p2p.datum)
  End If
  calccal(True)
  calchanged = True
  sprefwarnor = prefwarnor
  prefwarnor = True
  names_from_image()
  putmap("")
  prefwarnor = sprefwarnor
End If
calibrate_frommap = True
End Function

Private Function source_twopoints() As Boolean
If dont_load() Then Return False
If Not choose_cal() Then Return False
mapsource = 0
p2ll.Initialize()
p2p.Initialize()
jpts = 0
' The two corners go into slots 18 and 19, and only their lat/lon bounding box is kept. No image
' is loaded and no calibration is computed. The order of the two points does not matter, because
' min and max are taken.
j45 = 18
form45title = {"North west corner", "South east corner"}
If caltype = 1 Then
    Form5.ShowDialog()
Else
    Form4.ShowDialog()
End If
If Not form45OK Then Return False
minlata = min(lat(18), lat(19))
maxlata = max(lat(18), lat(19))
minlona = min(lon(18), lon(19))
maxlona = max(lon(18), lon(19))
source_twopoints = True
End Function

Private Sub crop_map()
form2mode = 5
' cropstate starts at 1. do_crop derives the rectangle from vertices only if cropstate is 3 when
' form2 returns.
cropstate = 1
docr = False
form2.ShowDialog()
If Not docr Then Exit Sub
do_crop()
' The calibration is rewritten after a crop only when prefeditsave is set.
If prefeditsave Then write_cals()
End Sub

Private Sub crop_nsew()
Dim nx As Single
Dim ny As Single
caltype = 1
' The entered NW and SE corners land in slots jpts+1 and jpts+2. The four lat/lon combinations are
' projected to pixels in the order NW, NE, SE, SW to form a crop polygon.
j45 = jpts + 1
form45title = {"North west corner", "South east corner"}
Form5.ShowDialog() 'prompts for nw,se corners
If Not form45OK Then Exit Sub
ll2xy(lat(jpts + 1), lon(jpts + 1), nx, ny, p2p)
' Each projected corner is clamped to 0..iwide-1 and 0..ihigh-1, so a corner beyond the map lands
' on its edge.
nx = min(nx, iwide - 1)
nx = max(nx, 0)
ny = min(ny, ihigh - 1)
ny = max(ny, 0)
cvertx(1) = nx
cverty(1) = ny
ll2xy(lat(jpts + 1), lon(jpts + 2), nx, ny, p2p)
nx = min(nx, iwide - 1)
nx = max(nx, 0)
ny = min(ny, ihigh - 1)
ny = max(ny, 0)
cvertx(2) = nx
cverty(2) = ny
ll2xy(lat(jpts + 2), lon(jpts + 2), nx, ny, p2p)
nx = min(nx, iwide - 1)
nx = max(nx, 0)
ny = min(ny, ihigh - 1)
ny = max(ny, 0)
cvertx(3) = nx
cverty(3) = ny
ll2xy(lat(jpts + 2), lon(jpts + 1), nx, ny, p2p)
nx = min(nx, iwide - 1)
nx = max(nx, 0)
ny = min(ny, ihigh - 1)
ny = max(ny, 0)
cvertx(4) = nx
cverty(4) = ny
cropstate = 3
ncvert = 4
do_crop()
End Sub

Private Sub crop_pixels()
' Form28 supplies the crop rectangle; nothing is cropped unless form28ok is set.
Form28.ShowDialog()
If form28ok Then
    cropstate = 1
    do_crop()
End If
End Sub

Private Sub crop_reproj()
Dim t1 As Integer
Dim t2 As Integer
Dim t3 As Integer
Dim t4 As Integer
Dim q As RGBQUAD
Dim j As Integer
Dim p As Integer
' This scan and the three after it measure the transparent border of the image. The bottom row is
' scanned from the left (t1), the top row from the left (t2), and the left (t3) and right (t4)
' columns from the bottom up. Each scan stops at the first pixel that differs from preftransrgb,
' with alpha forced to 255 before comparing.
j = iwide - 1
For t1 = 0 To j
    pixel_colour(fidib, t1, ihigh - 1, q)
    q.rgbReserved = 255
    If q <> preftransrgb Then Exit For
Next
' A row or column that is transparent throughout leaves its counter one past the end. It is pulled
' back to the far edge for t1 and t3 and to 0 for t2 and t4.
If t1 = iwide Then t1 = iwide - 1
p = iwide - 1
For t2 = 0 To p
    pixel_colour(fidib, t2, 0, q)
    q.rgbReserved = 255
    If q <> preftransrgb Then Exit For
Next
If t2 = iwide Then t2 = 0
j = ihigh - 1
For t3 = 0 To j
    pixel_colour(fidib, 0, ihigh - 1 - t3, q)
    q.rgbReserved = 255
    If q <> preftransrgb Then Exit For
Next
If t3 = ihigh Then t3 = ihigh - 1
p = ihigh - 1
For t4 = 0 To p
    pixel_colour(fidib, iwide - 1, ihigh - 1 - t4, q)
    q.rgbReserved = 255
    If q <> preftransrgb Then Exit For
Next
If t4 = ihigh Then t4 = 0
' The rectangle spans the min to the max of each pair of scans; for example, t1=10 and t2=30 give
' x from 10 to 30.
cvertx(1) = min(t1, t2)
cverty(1) = min(t3, t4)
cvertx(2) = max(t1, t2)
cverty(2) = min(t3, t4)
cvertx(3) = max(t1, t2)
cverty(3) = max(t3, t4)
cvertx(4) = min(t1, t2)
cverty(4) = max(t3, t4)
cropstate = 3
ncvert = 4
do_crop()
End Sub

Private Sub do_crop()
Dim j As Integer
Dim k As Integer
Dim p As Integer
Dim ld1 As Double
Dim ld2 As Double
Dim q As RGBQUAD
q = preftransrgb
q.rgbReserved = 0
s_jscale = 0
disptt("Cropping")
save_undo("Undo crop")
' When fidib is the VMImage bitmap, undodib is pointed at it, because the copy below reads from
' undodib.
If fidib.Equals(VMImage.FIDIBVM) Then undodib = fidib
' For polygon crops, the rectangle is the vertices' bounding box clamped to the image. The
' vertices are then shifted to be relative to its top-left corner, which polycrop relies on.
If cropstate = 3 Then
  crx1 = cvertx(1)
  crx2 = cvertx(1)
  cry1 = cverty(1)
  cry2 = cverty(1)
  For j = 1 To ncvert
     crx1 = min(crx1, cvertx(j))
     crx2 = max(crx2, cvertx(j))
     cry1 = min(cry1, cverty(j))
     cry2 = max(cry2, cverty(j))
  Next
  crx1 = max(crx1, 0)
  cry1 = max(cry1, 0)
  crx2 = min(crx2, iwide - 1)
  cry2 = min(cry2, ihigh - 1)
  For j = 1 To ncvert
     cvertx(j) = cvertx(j) - crx1
     cverty(j) = cverty(j) - cry1
  Next
End If

Cursor.Current = Cursors.WaitCursor
fidib = VMImage.Image_copy(undodib, crx1, cry1, crx2, cry2)
Cursor.Current = Cursors.Default
If fidib.IsNull Then
  ' If the copy fails during a rectangular crop of the VM bitmap, the map stays in the old bitmap
  ' with offsets in cropoffx/cropoffy. In every other case the crop is abandoned.
  If cropstate = 1 And undodib = VMImage.FIDIBVM Then 'attempt to put cropped map in old bitmap
    cropoffx = crx1
    cropoffy = cry1 - ihigh + cry2 - cry1
    disptt("Map cropped within old image")
    fidib = VMImage.FIDIBVM
  Else
    lmsgbox("Unable to allocate memory for cropped map " & crx1 & " " & cry1 & " " & crx2 & " " & cry2)
    Exit Sub
  End If
End If
' Grids -6 and -7 are refitted from sample points across the crop. Steps of a half (or a third) of
' the width and height give, for example, samples at 0, 450 and 900 for a width of 900. Pixel
' positions are stored relative to the new origin, with projected coordinates taken from p2pn and
' p2pe as left by xy2ll.
If p2p.grid = -6 Then
  p = 0
  For j = crx1 To crx2 Step (crx2 - crx1) \ 2
   For k = cry1 To cry2 Step (cry2 - cry1) \ 2
     xy2ll(j, k, ld1, ld2, p2p)
     p = p + 1
     pix(p) = j - crx1
     piy(p) = k - cry1
     plat(p) = p2pn
     plon(p) = p2pe
   Next
 Next
 jpts = p
 fit(plat, plon, pix, piy, p2p, "Q", jpts)
End If
If p2p.grid = -7 Then
  p = 0
  For j = crx1 To crx2 Step (crx2 - crx1) \ 3
   For k = cry1 To cry2 Step (cry2 - cry1) \ 3
     xy2ll(j, k, ld1, ld2, p2p)
     p = p + 1
     pix(p) = j - crx1
     piy(p) = k - cry1
     plat(p) = p2pn
     plon(p) = p2pe
   Next
 Next
 jpts = p
 fit(plat, plon, pix, piy, p2p, "C", jpts)
End If
' The new top-left pixel supplies the projected offset for p2p (except on grid -6) and the lat/lon
' offset for p2ll.
xy2ll(crx1, cry1, d1, d2, p2p)
If p2p.grid <> -6 Then
    p2p.x0 = p2pe
    p2p.y0 = p2pn
End If
p2ll.x0 = d2
p2ll.y0 = d1
mapchanged = True
calchanged = True
If Not vcdib.IsNull Then freeimage_unload(vcdib)
iwide = crx2 - crx1
ihigh = cry2 - cry1
disptt(crx1 & " crxy " & cry1)
disptt("New image is " & iwide & " by " & ihigh)
' fipath is cleared, so the cropped image is no longer tied to its source file.
fipath = ""
If cropstate = 3 Then polycrop()
ncvert = 0
ldisptt("Crop " & Grid_description(p2p) & " " & p2p.x0 & " " & p2p.y0 & " " & p2p.tf1 & " " & p2p.tf4)
p = 0
' A step of iwide-1 (and of ihigh-1) visits only the edges. The four corners become the new points
' in the order (0,0), (0,ihigh-1), (iwide-1,0), (iwide-1,ihigh-1).
For j = 0 To iwide - 1 Step iwide - 1
   For k = 0 To ihigh - 1 Step ihigh - 1
     xy2ll(j, k, ld1, ld2, p2p)
     p = p + 1
     pix(p) = j
     piy(p) = k
     lat(p) = ld1
     lon(p) = ld2
     plat(p) = p2pn
     plon(p) = p2pe
   Next
Next
icons_xy()
jpts = p
disptt("Cropped")
End Sub

Private Sub polycrop()
Dim cl As Long
Dim ch As Long
Dim cvi1 As Integer
Dim cvi2 As Integer
Dim z2 As RGBQUAD, num As Integer
Dim c1 As RGBQUAD
Dim qfi As FIBITMAP

' Palettised images, except kap/qct, are converted to 24 bits first so the transparent colour can
' be written. kap/qct stay indexed, and their outside pixels get index 254.
If FreeImage.GetColorsUsed(fidib) <> 0 And inext <> "kap" And inext <> "qct" Then
 qfi = FreeImage.ConvertTo24Bits(fidib)
 If qfi.IsNull Then
  lmsgbox("Unable to convert map to 24 bits")
  Exit Sub
 End If
 freeimage_unload(fidib)
 fidib = qfi
End If
c1 = preftransrgb
c1.rgbReserved = 0
croptrans = True
ProgressBar1.Visible = True
ProgressBar1.Minimum = 0
ProgressBar1.Maximum = iwide
cvertx(ncvert + 1) = cvertx(1) 'repeat first point to close polygon
cverty(ncvert + 1) = cverty(1)
For cl = 0 To iwide - 1
   ProgressBar1.Value = cl
   If GetInputState() Then System.Windows.Forms.Application.DoEvents()
   ' Scanline ch runs from 1 to ihigh and writes row ihigh-ch, which turns top-down vertex y
   ' values into FreeImage's bottom-up rows.
   For ch = 1 To ihigh
     num = 0
     ' Even-odd test: this counts the polygon edges that cross scanline ch to the right of cl, and
     ' an even count means outside. For a square from 0 to 10 with cl=5 and ch=5, only the edge at
     ' x=10 counts, so num is 1 and the pixel is inside.
     For cvi1 = 1 To ncvert
       cvi2 = cvi1 + 1
       If (cverty(cvi1) > ch) <> (cverty(cvi2) > ch) _
          AndAlso _
          cl < ((cvertx(cvi2) - cvertx(cvi1)) * (ch - cverty(cvi1)) _
          / (cverty(cvi2) - cverty(cvi1))) + cvertx(cvi1) Then
             num += 1
       End If
     Next
     If inext = "kap" Or inext = "qct" Then
       If num Mod 2 = 0 Then
         FreeImage.SetPixelIndex(fidib, CUInt(cl), CUInt(ihigh - ch), 254)
       End If
     ElseIf num Mod 2 = 0 Then
         If Not Set_Pixel_Colour(fidib, cl, ihigh - ch, c1) Then lmsgbox("Crop set pixel 1")
     ElseIf Not prefmaptrans Then
         If Not FreeImage.GetPixelColor(fidib, CUInt(cl), CUInt(ihigh - ch), z2) Then lmsgbox("Crop get pixel 1")
         If (CUInt(z2) And &HFFFFFF) = tp0 Then
             If Not FreeImage.SetPixelColor(fidib, CUInt(cl), CUInt(ihigh - ch), tp(1)) Then lmsgbox("Crop set pixel 2")
         End If
     End If
   Next
Next
disptt("Polycropped")
ncvert = 0
cropstate = 0
ProgressBar1.Visible = False
End Sub

Private Function dont_load() As Boolean
' Returns True (stop) only when there are unsaved map or calibration changes and the user picks
' Cancel.
If Not mapchanged And Not calchanged Then Return False
If MsgBox("Not saved - OK to continue or Cancel", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then Return False
Return True
End Function

Private Function dont_edit(ByVal vs As Boolean) As Boolean
' With vs True the VM bitmap is also refused; mapsource 1 is always refused.
If fidib.IsNull Or (vs And fidib = VMImage.FIDIBVM) Or mapsource = 1 Then
    MsgBox("No map loaded - or operation not possible on this map")
    Return True
End If
dont_edit = False
End Function

Private Function unhex(ByVal s As String) As Integer
Const h = "0123456789ABCDEF"
' Turns two hex digits into 0..255 without regard to case; for example, "4F" gives 4*16+15=79.
unhex = (InStr(h, Mid(s, 1, 1), CompareMethod.Text) - 1) * 16 + InStr(h, Mid(s, 2, 1), CompareMethod.Text) - 1
End Function

Private Function regdecode(ByVal k As String, ByRef s As String) As Boolean
' Takes a key of 6n+4 uppercase hex digits. Each middle group of 6 digits gives 24 bits, decoded
' into four 6-bit characters offset by 32. The decoded text must pass the character and repetition
' checks, and a checksum from regmod must match the key's first and last bytes. A whitelisted key
' clears regkey and ends the program.
If Len(k) Mod 6 <> 4 Then Return False
If UCase(k) <> k Then Return False
If whitelist(k) Then
  MsgBox("Invalid registration code (w)")
  regkey = ""
  putini()
  End
End If
s = ""
Dim j As Integer
Dim ck As Integer = 0
Dim ta As Integer
Dim u As Integer
Dim u1 As Integer
Dim u2 As Integer
Dim u3 As Integer
For j = 3 To Len(k) - 2 Step 6
    ta = unhex(Mid(k, j, 2))
    ta = ta * 256 + unhex(Mid(k, j + 2, 2))
    ta = ta * 256 + unhex(Mid(k, j + 4, 2))
    ck += ta Mod 1000
    u = ta \ (64 * 64 * 64)
    s = s & Chr(u + 32)
    ta = ta - u * 64 * 64 * 64
    u = ta \ (64 * 64)
    s = s & Chr(u + 32)
    ta = ta - u * 64 * 64
    u = ta \ 64
    s = s & Chr(u + 32)
    u = ta Mod 64
    s = s & Chr(u + 32)
Next
s = Trim(s)
u1 = 0
u2 = 0
If Len(s) < 8 Then Return False
For j = 1 To Len(s)
    If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ :-'.", Mid(s, j, 1), CompareMethod.Text) = 0 Then
        Return False
    End If
    If Mid(s, j, 1) = ":" Then u2 += 1
    If u2 > 1 Then Return False
    If u2 = 0 Then If InStr("AEIOU", Mid(s, j, 1)) <> 0 Then u1 += 1
Next
For j = 1 To Len(s) - 2
If Mid(s, j, 1) = Mid(s, j + 1, 1) AndAlso Mid(s, j, 1) = Mid(s, j + 2, 1) Then
    If Mid(s, j, 1) <> " " Then Return False
End If
If Mid(s, j, 1) = Mid(s, j + 1, 1) Then
    If InStr(":-'.", Mid(s, j, 1)) <> 0 Then Return False
End If
Next
If u1 = 0 Then Return False
If ck = 0 Then Return False
u = regmod \ ck Mod 256
u3 = regmod Mod ck Mod 256
Return u = unhex(Mid(k, 1, 2)) And u3 = unhex(Microsoft.VisualBasic.Right(k, 2))
End Function


Private Sub WriteMobileAtlasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteMobileAtlasToolStripMenuItem.Click
' Each writer below is skipped when query_icons returns True.
If query_icons() Then Exit Sub
disptt("---------- Write Mobile Atlas")
write_mobile_atlas()
End Sub

Private Sub WriteCalibrationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteCalibrationsToolStripMenuItem.Click
If query_icons() Then Exit Sub
disptt("---------- Write Calibrations")
write_cals()
End Sub


Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
Me.Close()
End Sub

Private Sub WriteGarminCustomMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteGarminCustomMapToolStripMenuItem.Click
If query_icons() Then Exit Sub
disptt("---------- Write Garmin Custom Map")
putGtiles()
End Sub

Private Sub OpenCalibrationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenCalibrationToolStripMenuItem.Click
open_calibration()
End Sub

Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click

End Sub

Private Sub FroemAFileOfPointsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FroemAFileOfPointsToolStripMenuItem.Click
calibrate_fileofpoints(True)
End Sub

Private Sub FromMapCoordinatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FromMapCoordinatesToolStripMenuItem.Click
calibrate_frommap(True)
End Sub

Private Sub FourCornersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FourCornersToolStripMenuItem.Click
calibrate_fourpoints()
End Sub

Private Sub NorthSoutEastWestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NorthSoutEastWestToolStripMenuItem.Click
calibrate_twopoints()
End Sub

Private Sub FromAnotherTIFFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FromAnotherTIFFileToolStripMenuItem.Click
If dont_load() Then Exit Sub
calibrate_from_TIF()
End Sub

Private Sub WriteANDROZICMAPOZF2ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteANDROZICMAPOZF2ToolStripMenuItem.Click
If query_icons() Then Exit Sub
disptt("---------- Write Androzic/OZI MAP+OZF2")
putandrozic()
End Sub

Private Sub WriteNavikey7wrToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteNavikey7wrToolStripMenuItem.Click
If query_icons() Then Exit Sub
disptt("---------- Write Navikey 7 Ways")
write_navikey()
End Sub

Private Sub LatitudeLongitudeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LatitudeLongitudeToolStripMenuItem.Click
' GeoTIFF export also needs a map that dont_edit accepts. The argument 3, 4 or 5 picks the
' projection named in the log line.
If dont_edit(False) Then Exit Sub
If query_icons() Then Exit Sub
disptt("---------- Write GEOTIFF Latitude/Longitude")
putgeotiff(3)
End Sub

Private Sub MercatorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MercatorToolStripMenuItem.Click
If dont_edit(False) Then Exit Sub
If query_icons() Then Exit Sub
disptt("---------- Write GEOTIFF Mercator")
putgeotiff(4)
End Sub

Private Sub WebMercatorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WebMercatorToolStripMenuItem.Click
If dont_edit(False) Then Exit Sub
If query_icons() Then Exit Sub
disptt("---------- Write GEOTIFF Web Mercator")
putgeotiff(5)
End Sub

Private Sub WriteOpendataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WriteOpendataToolStripMenuItem.Click
If query_icons() Then Exit Sub
disptt("---------- Write Opendata")
write_opendata_atlas()
End Sub
End Class
