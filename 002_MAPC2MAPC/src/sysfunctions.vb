' Helpers for reading binary headers and a simple streaming XML-like text format, plus small
' formatting, hex and network utilities. The binary readers take a file handle, a 0-based position
' passed ByRef that they advance past what they read, and a byte-order marker, so successive calls
' walk a file field by field. The XML readers share a cursor (xpos) and the current line buffer:
' getxchar refills the buffer from the file, getxword and getxval build on it, and getxml ties
' them together. getxml also fills the module-level field arrays.
Imports System.Drawing.Imaging
Imports System.Math

Module sysfunctions
    ''' <summary>
    ''' xpos is the 1-based cursor into the current line and is shared by every XML reader; xok
    ''' switches tag reading to stop at the first space; xfl goes up on each Folder tag and down on
    ''' each /Folder tag.
    ''' </summary>
    Public xpos As Integer, xok As Boolean, xfl As Integer
    ''' <summary>
    ''' Field names the caller wants captured by getxml, used at indexes 1..xn; xvalue and xcount at
    ''' the same index hold the joined values and how many were found.
    ''' </summary>
    Public xfield(40) As String
    Public xvalue(40) As String
    Public xcount(40) As Integer
    ''' <summary>
    ''' Tag names getxml watches for, at indexes 1..xt; the matching xbool entry becomes True when
    ''' one is seen.
    ''' </summary>
    Public xtestword(10) As String
    Public xbool(10) As Boolean
    ''' <summary>
    ''' A tag equal to this word makes getxword set eog, ending parsing as if the file had ended.
    ''' </summary>
    Public xeofword As String = "xyz"
    Friend Function tifinfo(ByRef gfile As String) As String
        Dim i, bc2, tagn As Short, lt64 As Boolean
        Dim offb As Short, ifd, tagt, tn, ptag, isub, locpn As Long, tagc As Short
        Dim np1, ptn As Short
        Dim j, ord As String, info As String
        Dim stlen As Integer, locs As Integer, cseq As Integer, nstg As Integer, lxvx As Integer, stg As String
        info = "" : locs = -1
        bc2 = FreeFile()
        ' OpenShare.LockWrite lets other readers open the file but stops writes while the header
        ' is walked.
        FileOpen(bc2, gfile, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
        ord = "xx"
        Try
            ' The first two bytes are read into ord and returned as the byte-order marker; "II"
            ' selects little-endian in every reader below, and any other value selects big-endian.
            j = gettstr(bc2, 0, ord)
            tagn = gettint(bc2, 2, j)
            ' A value of 43 at offset 2 selects the wide layout: 8-byte offsets and counts, and
            ' 20-byte directory entries instead of 12-byte ones.
            lt64 = tagn = 43 : If lt64 Then offb = 20 Else offb = 12
            If lt64 Then
                ifd = gett64(bc2, 8, j)
            Else
                ifd = gettlong(bc2, 4, j)
            End If
            ' ifd is passed ByRef, so reading the entry count also moves ifd past it, and the
            ' entries then start exactly at ifd.
            If lt64 Then
                tagn = gett64(bc2, ifd, j)
            Else
                tagn = gettint(bc2, ifd, j)
            End If
            For i = 1 To tagn
                ' isub is recomputed for each entry; the reads below then advance it through tag,
                ' type and count to the value field of that entry.
                isub = ifd + (i - 1) * offb
                tagt = gettint(bc2, isub, j)
                tagc = gettint(bc2, isub, j)
                If lt64 Then
                    tn = gett64(bc2, isub, j)
                Else
                    tn = gettlong(bc2, isub, j)
                End If
                If tagt = &H87AF Or tagt = &H87B0 Or tagt = &H87B1 Then
                    If lt64 Then
                        ptag = gett64(bc2, isub, j)
                    Else
                        ptag = gettlong(bc2, isub, j)
                    End If
                    If tagt = &H87B0 Then
                        nstg = ptag
                    End If
                    If tagt = &H87B1 Then
                        locs = ptag
                    End If
                    If tagt = 34735 Then
                        locpn = ptag : ptn = tn
                    End If
                End If
            Next
            ' Each pass reads four 2-byte values and so advances locpn by 8 bytes; the first value
            ' is read only to skip it.
            For np1 = 1 To ptn Step 4
                gettint(bc2, locpn, j)
                lxvx = gettint(bc2, locpn, j)
                stlen = gettint(bc2, locpn, j)
                cseq = gettint(bc2, locpn, j)
                ' Only entries whose second value matches get text: stlen characters are read from
                ' the block at locs, offset by cseq, and appended to info.
                If lxvx = &H87B1 Then
                    stg = Space(stlen)
                    info &= gettstr(bc2, locs + cseq, stg)
                End If
            Next
            FileClose(bc2)
            tifinfo = info
        Catch
            FileClose(bc2)
            tifinfo = "Error retrieving data"
        End Try
    End Function
    ''' <summary>
    ''' Builds a signed 32-bit value from 4 bytes; FileGet positions are 1-based, hence fpos + 1.
    ''' For "II", bytes 01 02 03 04 give &amp;H04030201. A top byte of 128 or more is taken as
    ''' negative.
    ''' </summary>
    Friend Function gettlong(ByRef fhand As Short, ByRef fpos As Integer, ByRef worder As String) As Integer
        Dim bin As String, binv As Integer
        bin = "xxxx"
        FileGet(fhand, bin, fpos + 1, False)
        If worder = "II" Then
            binv = Asc((Mid(bin, 4, 1)))
            If binv >= 128 Then binv -= 256
            binv = binv * 256 + Asc(Mid(bin, 3, 1))
            binv = binv * 256 + Asc(Mid(bin, 2, 1))
            binv = binv * 256 + Asc(Mid(bin, 1, 1))
        Else
            binv = Asc((Mid(bin, 1, 1)))
            If binv >= 128 Then binv -= 256
            binv = binv * 256 + Asc(Mid(bin, 2, 1))
            binv = binv * 256 + Asc(Mid(bin, 3, 1))
            binv = binv * 256 + Asc(Mid(bin, 4, 1))
        End If
        gettlong = binv : fpos += 4
    End Function
    ''' <summary>
    ''' Same byte assembly as gettlong, but with no sign adjustment, and returned as Long so values
    ''' up to &amp;HFFFFFFFF stay positive.
    ''' </summary>
    Friend Function getulong(ByRef fhand As Short, ByRef fpos As Integer, ByRef worder As String) As Long
        Dim bin As String, binv As Long
        bin = "xxxx"
        FileGet(fhand, bin, fpos + 1, False)
        If worder = "II" Then
            binv = Asc((Mid(bin, 4, 1)))
            binv = binv * 256 + Asc(Mid(bin, 3, 1))
            binv = binv * 256 + Asc(Mid(bin, 2, 1))
            binv = binv * 256 + Asc(Mid(bin, 1, 1))
        Else
            binv = Asc((Mid(bin, 1, 1)))
            binv = binv * 256 + Asc(Mid(bin, 2, 1))
            binv = binv * 256 + Asc(Mid(bin, 3, 1))
            binv = binv * 256 + Asc(Mid(bin, 4, 1))
        End If
        getulong = binv : fpos += 4
    End Function
    ''' <summary>
    ''' 8-byte version of gettlong: the most significant byte carries the sign, and fpos advances by
    ''' 8.
    ''' </summary>
    Friend Function gett64(ByRef fhand As Short, ByRef fpos As Integer, ByRef worder As String) As Long
        Dim bin As String, binv As Long
        bin = "xxxxxxxx"
        FileGet(fhand, bin, fpos + 1, False)
        If worder = "II" Then
            binv = Asc((Mid(bin, 8, 1)))
            If binv >= 128 Then binv -= 256
            binv = binv * 256 + Asc(Mid(bin, 7, 1))
            binv = binv * 256 + Asc(Mid(bin, 6, 1))
            binv = binv * 256 + Asc(Mid(bin, 5, 1))
            binv = binv * 256 + Asc(Mid(bin, 4, 1))
            binv = binv * 256 + Asc(Mid(bin, 3, 1))
            binv = binv * 256 + Asc(Mid(bin, 2, 1))
            binv = binv * 256 + Asc(Mid(bin, 1, 1))
        Else
            binv = Asc((Mid(bin, 1, 1)))
            If binv >= 128 Then binv -= 256
            binv = binv * 256 + Asc(Mid(bin, 2, 1))
            binv = binv * 256 + Asc(Mid(bin, 3, 1))
            binv = binv * 256 + Asc(Mid(bin, 4, 1))
            binv = binv * 256 + Asc(Mid(bin, 5, 1))
            binv = binv * 256 + Asc(Mid(bin, 6, 1))
            binv = binv * 256 + Asc(Mid(bin, 7, 1))
            binv = binv * 256 + Asc(Mid(bin, 8, 1))
        End If
        gett64 = binv : fpos += 8
    End Function
    ''' <summary>
    ''' Unsigned 16-bit read: for "II", bytes 34 12 give &amp;H1234 = 4660. fpos advances by 2.
    ''' </summary>
    Friend Function gettint(ByRef fhand As Short, ByRef fpos As Integer, ByRef worder As String) As Integer
        Dim bin As String, binv As Integer
        bin = "xx"
        FileGet(fhand, bin, fpos + 1, False)
        If worder = "II" Then
            binv = Asc((Mid(bin, 2, 1)))
            binv = binv * 256 + Asc(Mid(bin, 1, 1))
        Else
            binv = Asc((Mid(bin, 1, 1)))
            binv = binv * 256 + Asc(Mid(bin, 2, 1))
        End If
        gettint = binv : fpos += 2
    End Function
    ''' <summary>
    ''' The length of the string passed in decides how many characters are read, and the caller's
    ''' variable is overwritten with them.
    ''' </summary>
    Friend Function gettstr(ByRef fhand As Short, ByRef fpos As Integer, ByRef wstr As String) As String
        FileGet(fhand, wstr, fpos + 1, False)
        gettstr = wstr
        fpos += Len(wstr)
    End Function
    ''' <summary>
    ''' Advances through tags until one equals xs1, xs2 or xs3, or begins with one followed by a
    ''' space. A self-closing match returns its name without the slash. Otherwise it collects xfield
    ''' values until the matching closing tag. Repeated fields are joined with "^": two name
    ''' elements holding A and B give xvalue "A^B" and xcount 2.
    ''' </summary>
    Friend Function getxml(ByRef gline As String, ByRef xs1 As String, ByRef xs2 As String, ByRef xs3 As String, ByRef xn As Short, ByRef xt As Short, ByRef eog As Boolean, filenog As Integer) As String
        Dim xvxx As String, tag As String, xj As Integer, alldone As Boolean
        tag = "" : xvxx = "" : alldone = False
        ' Results from any earlier call are cleared first, so each call reports only the element
        ' it just read.
        For xj = 1 To xn : xvalue(xj) = "" : xcount(xj) = 0 : Next
        For xj = 1 To xt : xbool(xj) = False : Next
        Do Until tag = xs1 Or Strings.Left(tag, Len(xs1) + 1) = xs1 & " " Or tag = xs2 Or Strings.Left(tag, Len(xs2) + 1) = xs2 & " " Or tag = xs3 Or Strings.Left(tag, Len(xs3) + 1) = xs3 & " " Or eog
            tag = getxword(xvxx, gline, filenog, eog)
            For xj = 1 To xt
                If tag = xtestword(xj) Then
                    xbool(xj) = True
                End If
            Next
        Loop
        If eog Then
            getxml = ""
            Exit Function
        End If
        If Strings.Right(tag, 1) = "/" Then
            getxml = Strings.Left(tag, Len(tag) - 1)
            Exit Function
        End If
        getxml = tag
        Do Until alldone Or eog
            tag = getxword(xvxx, gline, filenog, eog)
            For xj = 1 To xt
                If tag = xtestword(xj) Then
                    xbool(xj) = True
                End If
            Next
            If tag = "/" & xs1 Or tag = "/" & xs2 Or tag = "/" & xs3 Then
                alldone = True
            Else
                For xj = 1 To xn
                    If tag = xfield(xj) Then
                        xvalue(xj) = xvalue(xj) & getxval(xvxx, gline, filenog, eog) & "^"
                        xcount(xj) += 1
                    ElseIf Strings.Left(tag, Len(xfield(xj)) + 1) = xfield(xj) & " " Then
                        xvalue(xj) = xvalue(xj) & Mid(tag, Len(xfield(xj)) + 2) & "^"
                        xcount(xj) += 1
                    End If
                Next
            End If
        Loop
        For xj = 1 To xt
        Next
        ' Drops the trailing "^" left by the last appended value.
        For xj = 1 To xn
            If xvalue(xj) <> "" Then xvalue(xj) = Strings.Left(xvalue(xj), Len(xvalue(xj)) - 1)
        Next
    End Function
    ''' <summary>
    ''' Returns "" when param= does not occur. Otherwise the text after param= goes to text_parse
    ''' with two double quotes as the delimiter argument, and the result is element 2 of the array
    ''' it fills.
    ''' </summary>
    Friend Function gutxml(ByVal param As String, ByVal xmldata As String) As String
        Dim xx As Integer, bit(6) As String
        xx = InStr(xmldata, param & "=")
        If xx = 0 Then gutxml = "" : Exit Function
        text_parse(Mid(xmldata, xx + Len(param) + 1), True, Chr(34) & Chr(34), bit)
        gutxml = bit(2)
    End Function
    ''' <summary>
    ''' When xok is False and "&gt;" lies on the current line, the whole tag text is taken in one
    ''' slice and xpos jumps past "&gt;". If "&gt;" is not on the line, or xok is True, the tag is
    ''' built one character at a time across line refills. "zzz" is returned if the file ends inside
    ''' a tag.
    ''' </summary>
    Private Function getxword(ByRef inlist As String, ByRef gline As String, filenog As Integer, ByRef eog As Boolean) As String
        Dim xwd As String = "z", xword As String, p As Integer = 0
        Do Until xwd = "<" Or eog
            xwd = getxchar(inlist, gline, filenog, eog)
        Loop
        If eog Then getxword = "" : Exit Function
        If Not xok Then p = InStr(xpos + 1, gline, ">")
        If p <> 0 Then
            xword = Mid(gline, xpos, p - xpos) : xpos = p + 1
        Else
            xword = ""
            Do Until xwd = ">" Or (xok And xwd = " ")
                xwd = getxchar(inlist, gline, filenog, eog) : If eog Then getxword = "zzz" : Exit Function
                If (xok And xwd <> ">" And xwd <> " ") Then xword = xword + xwd
                If (Not xok And xwd <> ">") Then xword = xword + xwd
            Loop
        End If
        If xword = "Folder" Then xfl = xfl + 1
        If xword = "/Folder" Then xfl = xfl - 1
        getxword = xword
        If xword = xeofword Then eog = True : Exit Function
    End Function
    ''' <summary>
    ''' Leading spaces are skipped. The fast path copies up to the next "&lt;" on the line and
    ''' leaves xpos on it. The slow path reads across lines, folding runs of spaces into one. "zzz"
    ''' signals end of file.
    ''' </summary>
    Private Function getxval(ByRef inlist As String, ByRef gline As String, filenog As Integer, ByRef eog As Boolean) As String
        Dim xwd, xval, xold As String, p As Integer = 0, cd As Boolean = False
        xwd = "" : Do : xwd = getxchar(inlist, gline, filenog, eog) : Loop Until xwd <> " " Or eog
        If eog Then getxval = "zzz" : Exit Function
        xval = xwd : xold = xwd
        ' xpos - 1 is the character just read. When CDATA starts there, adding 8 puts xpos on the
        ' first content character after "<![CDATA[", and the trailing "]]" is removed afterwards.
        If Mid(gline, xpos - 1, 8) = "<![CDATA" Then xval = "" : xpos += 8 : xwd = "" : cd = True
        If Not xok Then p = InStr(xpos + 1, gline, "<")
        If p <> 0 Then
            xval += Mid(gline, xpos, p - xpos) : xpos = p : GoTo aa88
        End If
        GoTo aa77
aa66:   xwd = getxchar(inlist, gline, filenog, eog)
        If xwd <> "<" AndAlso (xwd <> " " Or xold <> " ") Then xval = xval + xwd
        xold = xwd
aa77:   If xwd <> "<" And Not eog Then GoTo aa66
        If eog Then getxval = "zzz" : Exit Function
' Any ">" left in the text is removed, which also removes the one closing a CDATA section.
aa88:   xval = Replace(xval, ">", "")
        If cd AndAlso Strings.Right(xval, 2) = "]]" Then xval = Strings.Left(xval, Len(xval) - 2)
        getxval = xval
    End Function
    ''' <summary>
    ''' Returns the next character at or above a space, skipping control characters. When the line
    ''' is used up it reads the next line, appending a space so line breaks act as word separators.
    ''' At end of file it sets eog and returns a single space.
    ''' </summary>
    Private Function getxchar(ByRef inlist As String, ByRef gline As String, filenog As Integer, ByRef eog As Boolean) As String
        Dim xstr As String
        Do
            Len(gline)
            If xpos > Len(gline) Then
                If EOF(filenog) Then
                    eog = True
                    getxchar = " "
                    Exit Function
                End If
                gline = LineInput(filenog) & " "
                inlist = gline
                xpos = 1
            End If
            xstr = Mid(gline, xpos, 1)
            xpos += 1
        Loop Until xstr >= " "
        getxchar = xstr
    End Function
    ''' <summary>
    ''' gline buffers text that may hold several LF-separated lines. Each call returns the part
    ''' before the first LF and keeps the rest. "xzxx" is returned only when the file is at end and
    ''' the buffer is empty. A Ctrl-Z character also sets eog.
    ''' </summary>
    Friend Function getline(ByRef gline As String, filenog As Integer, ByRef eog As Boolean) As String
        Dim p As Integer, xstr As String
        If EOF(filenog) AndAlso gline = "" Then
            eog = True
            getline = "xzxx"
            Exit Function
        End If
        If gline = "" Then gline = LineInput(filenog)
        p = InStr(gline, vbLf)
        If p = 0 Then
            xstr = gline : gline = ""
            If InStr(xstr, Chr(26)) <> 0 Then eog = True
            If EOF(filenog) Then eog = True
            getline = xstr : Exit Function
        End If
        xstr = Left(gline, p - 1)
        gline = Mid(gline, p + 1)
        If gline = "" Then
            If EOF(filenog) Then
                eog = True
            End If
        End If
        getline = xstr
    End Function
    ''' <summary>
    ''' Returns the first three bytes of the downloaded text as characters. Any failure, including a
    ''' reply shorter than three bytes, gives "xxx". The security protocol setting applies
    ''' process-wide to later requests as well.
    ''' </summary>
    Friend Function version() As String
        Dim webClient As New System.Net.WebClient
        System.Net.ServicePointManager.Expect100Continue = True
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim result As String
        Dim txt As Byte()
        Dim url As String = "https://www.mapupdates.example/mapping/version.txt"
        Try
            txt = webClient.DownloadData(url)
            result = Chr(txt(0)) + Chr(txt(1)) + Chr(txt(2))
        Catch
            result = "xxx"
        End Try
        version = result
    End Function
    ''' <summary>
    ''' Each digit adds its position in the digit string minus one after shifting by 16, so "1f"
    ''' gives 1*16 + 15 = 31. Case does not matter.
    ''' </summary>
    Friend Function hex2dec(ByVal h As String) As Long
        Dim n As Integer, cval As Long
        cval = 0
        For n = 1 To Len(h)
            cval = cval * 16
            cval = cval + InStr("0123456789abcdef", LCase(Mid(h, n, 1))) - 1
        Next
        hex2dec = cval
    End Function
    ''' <summary>
    ''' Returns the location in hex, then lendump bytes in hex with a space after every fourth, then
    ''' their ASCII form with "." for unprintable bytes. The file's earlier Seek position is
    ''' restored afterwards. Location 300 prints as "012C", with one byte pair per non-zero byte and
    ''' no fixed width.
    ''' </summary>
    Friend Function hexdump(ByVal loc As Integer, ByVal fileno As Integer, ByVal lendump As Integer) As String
        Dim i As Integer, j As Integer, hexloc As String, jj As String, bins As Byte, locx As Long
        If loc = 0 Then hexdump = "location zero" : Exit Function
        ' Locations within 50 bytes of the file end are refused rather than dumped.
        If loc > LOF(fileno) - 50 Then hexdump = "EOF" : Exit Function
        hexloc = "" : jj = " "
        locx = Seek(fileno)
        Seek(fileno, loc)
        Do Until loc = 0
            j = loc Mod 256
            hexloc = Mid("0123456789ABCDEF", (j \ 16) + 1, 1) + Mid("0123456789ABCDEF", (j Mod 16) + 1, 1) + hexloc
            loc = loc \ 256
        Loop
        hexloc = hexloc & "  "
        For i = 1 To lendump
            FileGet(fileno, bins)
            hexloc = hexloc + Mid("0123456789ABCDEF", (bins \ 16) + 1, 1) + Mid("0123456789ABCDEF", (bins Mod 16) + 1, 1)
            If bins >= 32 And bins <= 127 Then
                jj += Chr(bins)
            Else
                jj += "."
            End If
            If i Mod 4 = 0 Then hexloc = hexloc + " "
        Next
        Seek(fileno, locx)
        hexdump = hexloc + jj
    End Function
    ''' <summary>
    ''' True only when both latitude and longitude differ by strictly less than 0.0005.
    ''' </summary>
    Friend Function closeto(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double) As Boolean
        If Abs(lat1 - lat2) < 0.0005 And Abs(lon1 - lon2) < 0.0005 Then
            closeto = True
        Else
            closeto = False
        End If
    End Function
    ''' <summary>
    ''' Gives the decimal value followed by its hex bytes, so 300 becomes "300 (012C)" and 0 becomes
    ''' "0 ()".
    ''' </summary>
    Friend Function hexval(ByVal v As Integer) As String
        Dim j As Integer, vs As String, vv As Integer
        vv = v
        vs = ""
        Do Until vv = 0
            j = vv Mod 256
            vs = Mid("0123456789ABCDEF", (j \ 16) + 1, 1) + Mid("0123456789ABCDEF", (j Mod 16) + 1, 1) + vs
            vv = vv \ 256
        Loop
        hexval = CType(v, String) + " (" + vs + ")"
    End Function
    Friend Sub xmlprint(ByVal fileno As Integer, ByVal xmlline As String)
        Dim xm As String
        ' Each & becomes &amp; before the line is written; nothing else is altered.
        xm = Replace(xmlline, "&", "&amp;")
        PrintLine(fileno, xm)
    End Sub
    ''' <summary>
    ''' Letters, digits and "." are kept; any other character becomes "_" plus its character code,
    ''' padded to at least two digits, so "a b" becomes "a_32b". Results over 150 characters keep
    ''' the first 50 and the last 120, giving 170.
    ''' </summary>
    Friend Function escape(ByVal s As String) As String
        Dim i As Integer, es As String = ""
        For i = 1 To Len(s)
            If InStr("0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ.", Mid(s, i, 1)) = 0 _
                Then
                es = es + "_" & Format(Asc(Mid(s, i, 1)), "00")
            Else
                es += Mid(s, i, 1)
            End If
        Next
        If Len(es) > 150 Then
            es = Strings.Left(es, 50) + Strings.Right(es, 120)
        End If
        escape = es
    End Function
    Friend Sub GetIPAddress()
        Dim sHostName As String = System.Net.Dns.GetHostName()
        Dim ipe As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(sHostName)
        Dim result As String = String.Empty
        Dim tmpIpAddress As System.Net.IPAddress
        result = "Host Name: " & sHostName
        ' get first IP address
        tmpIpAddress = ipe.AddressList(0)
        result = result & "; IP Address: " & tmpIpAddress.ToString()
        System.Windows.Forms.MessageBox.Show(result)
    End Sub
End Module
