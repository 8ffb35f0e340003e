' Reads the capture time and GPS position of a JPEG from its Exif block by walking the TIFF
' directories directly in the file. gpsexif opens the file and asks scanjpeg for the first APP1
' segment. It then reads each 12-byte directory entry with gettint, gettlong and getcstr, which
' advance a shared position by reference, so consecutive calls walk consecutive fields. It makes
' two passes: the first follows the main directory chain and then the Exif sub-directory for the
' date, and the second re-reads the chain and then the GPS sub-directory for the coordinates.
' Parser state lives in module-level fields, so two calls must not run at once.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms

Imports System.Data.SQLite

Imports BitMiracle.LibTiff.Classic
Imports FreeImageAPI

Module jpg2gps


    ''' <summary>
    ''' gpsptr and exifptr hold the GPS and Exif sub-directory offsets, relative to the TIFF header,
    ''' found in the current pass; each is cleared once it is followed, so it is entered only once.
    ''' </summary>
    Dim gpsptr As Integer
    Dim exifptr As Integer
    Dim fileno2 As Integer
    Dim z As Integer
    Dim zz As Integer
    Dim zb As Integer
    Dim jj As Integer
    Dim i As Integer
    Dim gcode As String
    Dim ingps As Boolean
    Dim inexif As Boolean
    ''' <summary>
    ''' NS and EW carry the latitude and longitude reference letters from their own tag to the value
    ''' tag they sign, and keep their last value across calls.
    ''' </summary>
    Dim NS As String
    Dim EW As String
    Dim latd As Double
    Dim lond As Double
    Dim latm As Double
    Dim lonm As Double
    Dim lats As Double
    Dim lons As Double

    ''' <summary>
    ''' lat and lon are reset to 0 and stay 0 when no GPS data or a zero degree denominator is
    ''' found. dt is left as passed in unless a date tag is found, and DateTimeOriginal (36867)
    ''' overrides DateTime (306) because the Exif directory is read after the main one.
    ''' </summary>
    Friend Sub gpsexif(ByVal gfile As String, ByRef lat As Double, ByRef lon As Double, ByRef dt As String)

        Dim j As Integer
        Dim cnt As Integer
        Dim ty As Integer
        Dim tn As Integer
        Dim tv As Integer
        Dim tp As Integer
        Dim ff As Integer
        Dim nd As Double
        Dim dn As Double

        gpsptr = 0
        exifptr = 0
        lat = 0.0#
        lon = 0.0#
        fileno2 = FreeFile()
        FileOpen(fileno2, gfile, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        Try

        ' Pass 1 ends in the Exif sub-directory and pass 2 in the GPS one; the branch taken at the
        ' end of the directory chain depends on j.
        For j = 1 To 2

            ingps = False
            inexif = False
            z = scanjpeg(fileno2)
            ' With no APP1 segment or a failed scan, the file is closed and lat and lon stay 0.
            If z = -1 Then
                FileClose(fileno2)
                Exit Sub
            End If

            gcode = "xx"
            ' z pointed at the APP1 length field; skipping the 2 length bytes and the 6-byte Exif
            ' header lands on the TIFF header, whose offset zb is the base that every TIFF offset
            ' is added to.
            z = z + 8
            zb = z

            ' The TIFF header starts with II (little-endian) or MM (big-endian), and gcode is
            ' passed to every integer read; the first directory offset follows at zb+4.
            FileGet(fileno2, gcode, z + 1)
            z = gettlong(fileno2, zb + 4, gcode)

            Do

                cnt = gettint(fileno2, z + zb, gcode)

                For i As Integer = 1 To cnt

                    ' Entry i starts 2 bytes past the count. The four reads advance tp through
                    ' tag, type, count and value field, leaving tp just after the entry, so tp-4
                    ' addresses the value field itself.
                    tp = z + (i - 1) * 12 + zb + 2
                    tn = gettint(fileno2, tp, gcode)
                    ty = gettint(fileno2, tp, gcode)
                    tv = gettlong(fileno2, tp, gcode)
                    ff = gettlong(fileno2, tp, gcode)

                    If tn = 306 And ty = 2 And j = 1 Then
                        ' ASCII values of up to 4 bytes are stored inside the value field; longer
                        ' ones sit at offset ff from the TIFF header.
                        If tv <= 4 Then
                            tp = tp - 4
                        Else
                            tp = ff + zb
                        End If
                        dt = getcstr(fileno2, tp)
                    End If

                    If tn = 36867 And ty = 2 Then
                        If tv <= 4 Then
                            tp = tp - 4
                        Else
                            tp = ff + zb
                        End If
                        dt = getcstr(fileno2, tp)

                    End If

                    ' Tags 34853 and 34665 point to the GPS and Exif sub-directories; they are
                    ' recorded on every pass but followed only in the pass that needs them.
                    If tn = 34853 Then gpsptr = ff
                    If tn = 34665 Then exifptr = ff


                    If ingps = True Then

                        ' GPS tag 1 is the latitude reference, a short string held inline, such as
                        ' N or S.
                        If tn = 1 Then NS = getcstr(fileno2, tp - 4)

                        If tn = 2 Then

                            ' Latitude is three rationals (degrees, minutes, seconds) at ff. Each
                            ' numerator read advances tp to its denominator because the left
                            ' operand is evaluated first. Example: 40/1, 26/1 and 4614/100 give 40
                            ' + 26/60 + 46.14/3600 = 40.4462.
                            tp = ff + zb
                            nd = gettlong(fileno2, tp, gcode)
                            dn = gettlong(fileno2, tp, gcode)
                            If dn <> 0.0# Then
                                latd = nd / dn
                                latm = gettlong(fileno2, tp, gcode) / gettlong(fileno2, tp, gcode)
                                lats = gettlong(fileno2, tp, gcode) / gettlong(fileno2, tp, gcode)
                                lat = latd + latm / 60 + lats / 3600
                                If LCase(NS) = "s" Then lat = -lat
                            Else
                                lat = 0.0#
                            End If

                        End If

                        If tn = 3 Then EW = getcstr(fileno2, tp - 4)

                        If tn = 4 Then

                            tp = ff + zb
                            ' Longitude is decoded the same way as latitude and is negated for W.
                            nd = gettlong(fileno2, tp, gcode)
                            dn = gettlong(fileno2, tp, gcode)

                            If dn <> 0.0# Then
                                lond = nd / dn
                                lonm = gettlong(fileno2, tp, gcode) / gettlong(fileno2, tp, gcode)
                                lons = gettlong(fileno2, tp, gcode) / gettlong(fileno2, tp, gcode)

                                lon = lond + lonm / 60 + lons / 3600
                                If LCase(EW) = "w" Then lon = -lon
                            Else
                                lon = 0.0#
                            End If

                        End If
                    End If
                Next
                ' The 4 bytes after the last entry hold the next directory offset, which is 0 at
                ' the end of the chain.
                tp = z + cnt * 12 + zb + 2
                jj = gettlong(fileno2, tp, gcode)
                If jj <> 0 Then
                    z = jj
                Else
                    ' At the chain end, pass 1 jumps into the Exif directory and pass 2 into the
                    ' GPS directory; clearing the pointer stops a second visit, and with nothing
                    ' left to follow the pass ends.
                    If exifptr <> 0 And j = 1 Then
                        z = exifptr
                        inexif = True
                        exifptr = 0
                        GoTo topfile2
                    End If
                    If gpsptr <> 0 And j = 2 Then
                        z = gpsptr
                        ingps = True
                        gpsptr = 0
                        GoTo topfile2
                    End If
                    GoTo xit2
                End If
topfile2:
            Loop

xit2:
        Next
        Catch
            FileClose(fileno2)
            Throw
        End Try

        FileClose(fileno2)

    End Sub
    ''' <summary>
    ''' Returns the zero-based offset just past the first APP1 marker, which is that segment's
    ''' length field. It returns -1 when the file does not start with SOI, when EOI comes first, or
    ''' when any read fails. Other segments are skipped by their big-endian length, which counts its
    ''' own two bytes: a marker at offset 2 with length 16 moves z from 4 to 20, where the next
    ''' marker sits.
    ''' </summary>
    Friend Function scanjpeg(ByVal f As Integer) As Integer
        Dim z As Integer
        Dim ch As String
        Dim fw1 As Integer
        Dim fw2 As Integer

        z = 0

        On Error GoTo returnx

topscan:

        ch = StrDup(2, " ")
        FileGet(f, ch, z + 1)
        z = z + 2

        If ch = Chr(255) & Chr(216) Then

            While 1 = 1

                ch = StrDup(2, " ")

                FileGet(f, ch, z + 1)
                z = z + 2

                If ch = Chr(255) & Chr(225) Then

                    Return (z)

                ElseIf ch = Chr(255) & Chr(217) Then

                    Exit While

                ElseIf ch = Chr(255) & Chr(221) Then

                    ' DRI is skipped as its 2-byte length plus its 2-byte restart interval.
                    z = z + 4

                ElseIf ch >= Chr(255) & Chr(208) And ch <= Chr(255) & Chr(215) Then

                    ' Restart markers FFD0 to FFD7 carry no payload, so nothing is skipped.
                    z = z

                Else

                    ch = StrDup(2, " ")
                    ' This read has no position, so it continues right after the marker just read.
                    FileGet(f, ch)
                    fw1 = Asc(Mid(ch, 1, 1))
                    fw2 = Asc(Mid(ch, 2, 1))

                    zz = CInt(fw1) * 256 + CInt(fw2)
                    z = z + zz

                End If

            End While

        End If

returnx:
        Return (-1)

    End Function

    ''' <summary>
    ''' Reads a 4-byte integer at zero-based fpos in the given byte order and advances fpos by 4. II
    ''' is little-endian with the top byte sign-extended. Otherwise the value is big-endian with the
    ''' top bit of the first byte dropped, so it is never negative. Bytes 08 00 00 00 give 8 under
    ''' II.
    ''' </summary>
    Private Function gettlong(ByRef fhand As Short, ByRef fpos As Integer, ByRef worder As String) As Integer


        Dim fdata As String
        Dim fv As Integer

        Dim fp As Integer
        fdata = "xxxx"
        FileGet(fhand, fdata, fpos + 1)

        If worder = "II" Then
            fp = Asc(Mid(fdata, 4, 1))
            If fp >= 128 Then fp = fp - 256
            fp = fp * 256 + Asc(Mid(fdata, 3, 1))
            fp = fp * 256 + Asc(Mid(fdata, 2, 1))
            fp = fp * 256 + Asc(Mid(fdata, 1, 1))
        Else
            fp = Asc(Mid(fdata, 1, 1)) Mod 128
            fp = fp * 256 + Asc(Mid(fdata, 2, 1))
            fp = fp * 256 + Asc(Mid(fdata, 3, 1))
            fp = fp * 256 + Asc(Mid(fdata, 4, 1))
        End If

        fv = fp
        fpos = fpos + 4

        Return (fv)
    End Function

    ''' <summary>
    ''' Reads an unsigned 2-byte value (0 to 65535) at fpos in the given byte order and advances
    ''' fpos by 2.
    ''' </summary>
    Private Function gettint(ByRef fhand As Short, ByRef fpos As Integer, ByRef worder As String) As Integer

        Dim fdata As String
        Dim fv As Integer
        Dim fp As Integer

        fdata = "xx"
        FileGet(fhand, fdata, fpos + 1)

        If worder = "II" Then
            fp = Asc(Mid(fdata, 2, 1))
            fp = fp * 256 + Asc(Mid(fdata, 1, 1))
        Else
            fp = Asc(Mid(fdata, 1, 1))
            fp = fp * 256 + Asc(Mid(fdata, 2, 1))
        End If
        fv = fp
        fpos = fpos + 2


        Return (fv)

    End Function

    ''' <summary>
    ''' Collects characters from fpos up to a NUL byte and leaves fpos just past the NUL; a NUL at
    ''' fpos gives an empty string.
    ''' </summary>
    Private Function getcstr(ByRef fhand As Short, ByRef fpos As Integer) As String

        Dim fv As String
        Dim fdata As String
        Dim ret As String

        ret = ""
        fdata = "x"
        FileGet(fhand, fdata, fpos + 1)
        fpos = fpos + 1

        While fdata <> Chr(0)
            ret = ret & fdata
            FileGet(fhand, fdata, fpos + 1)
            fpos = fpos + 1
        End While

        fv = ret

        Return (fv)

    End Function

End Module
