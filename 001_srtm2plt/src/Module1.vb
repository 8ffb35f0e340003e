Imports System.Math
Imports System.IO

Module Module1

    Dim i As Short

    Dim ubnd As Long
    Dim Path As Boolean
    Dim slat, slon, savlat, dlat, elat, elon, dlon, savlon As Double
    Dim did As Long
    Dim sorted As Boolean = False
    Dim blen, kdeg2rad, alen, qlen As Double
    Dim l, ele As Integer
    Dim nop As Short
    Dim pfile As String
    Dim filenop As Short

    Private xfield(10), xvalue(10), xtestword(10) As String
    Private xbool(10) As Boolean

    Private nlat(8000000), nlon(8000000) As Single
    Private nid(8000000), np(8000000) As Long
    Private olen As Double
    Private ii, m, n, jj As Integer
    Private done As Boolean
    Private wid(400000) As Long
    Private tk(20), tv(20) As String
    Private gfile, inlist As String
    Private plt As Short
    Private filenog As Short
    Private state As Short
    Private dalt As Short
    Private xpos As Short
    Private ovdatn As String
    Private ovdati As Short
    Private eog As Boolean
    Dim gline As String
    Private b As Byte
    Private xitem As String
    Dim p, tt, q As Short

    Dim heapsize As Long
    Dim heaplgst As Long
    Dim heapl As Long
    Dim heapr As Long
    Dim heapi As Long

Sub Main()


        Dim CLA As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

        If CLA.Count = 0 Then
            ' No command line args.
        Else
            gfile = CLA(0)
            filenog = FreeFile()
            FileOpen(filenog, gfile, OpenMode.Input, OpenAccess.Read)
            inlist = ""
            xpos = 100
            ' Replaces the last three characters, so "area.osm" becomes "area.plt". The input name
            ' needs a three-letter extension.
            pfile = Mid(gfile, 1, Len(gfile) - 3) & "plt"
            Console.WriteLine("Writing to " & pfile)
            filenop = FreeFile()
            FileOpen(filenop, pfile, OpenMode.Output)
            PrintLine(filenop, "OziExplorer Track Point File Version 2.1")
            PrintLine(filenop, "WGS 84")
            PrintLine(filenop, "Altitude is in Feet")
            PrintLine(filenop, "Reserved 3")
            PrintLine(filenop, "0,2,1991830,contours,0,0,2,1991830")
            PrintLine(filenop, "100")

            l = 0
            m = 0
            ubnd = UBound(nlat)
            inlist = ""
            gline = ""
            eog = False
            state = 0
            xpos = 1

            Do While Not eog
                xitem = getxmlitem()
                If Left(xitem, 5) = "node " Then
                    xfield(1) = "id"
                    xfield(2) = "lat"
                    xfield(3) = "lon"
                    parsexmlitem(3)

                    dlat = Val(xvalue(2))
                    dlon = Val(xvalue(3))
                    ' Ids longer than 12 characters keep only their last 11 digits, e.g.
                    ' "1234567890123" becomes "34567890123". nd refs are cut the same way, so the
                    ' keys still match.
                    If Len(xvalue(1)) > 12 Then
                        did = Val(Right(xvalue(1), 11))
                    Else
                        did = Val(xvalue(1))
                    End If
                    l = l + 1
                    ' The arrays grow 10000 slots at a time once the initial 8000000 are used. If
                    ' memory runs out, the program ends.
                    If l > ubnd Then
                        ubnd = ubnd + 10000
                        Try
                            ReDim Preserve nlat(ubnd), nlon(ubnd), nid(ubnd), np(ubnd)
                            Console.WriteLine("Expanded nodes to " & ubnd)
                        Catch ex As Exception
                            MsgBox("Unable to allocate memory for nodes")
                            End
                        End Try
                    End If
                    nlat(l) = dlat
                    nlon(l) = dlon
                    nid(l) = did
                    np(l) = l
                End If
                If Left(xitem, 4) = "way " Then
                    n = 0
                    tt = 0
                    ele = 0
                    done = False
                    Do While Not done
                        xitem = getxmlitem()
                        If xitem = " " Then done = True
                        If Left(xitem, 3) = "nd " Then
                            xfield(1) = "ref"
                            parsexmlitem(1)
                            n = n + 1
                            If Len(xvalue(1)) > 12 Then
                                wid(n) = Val(Right(xvalue(1), 11))
                            Else
                                wid(n) = Val(xvalue(1))
                            End If
                        End If
                        If Left(xitem, 4) = "tag " Then
                            xfield(1) = "k"
                            xfield(2) = "v"
                            parsexmlitem(2)
                            tt = tt + 1
                            tk(tt) = xvalue(1)
                            tv(tt) = xvalue(2)
                        End If
                        ' The whole way is read before its tags are checked, so tag order relative
                        ' to the nd refs does not matter.
                        If Left(xitem, 4) = "/way" And n > 1 Then
                            ' Check if path is to be output.
                            Path = False
                            For p = 1 To tt
                                If tk(p) = "contour" And tv(p) = "elevation" Then Path = True
                                ' Val reads only the leading number, and the result is stored as
                                ' an Integer.
                                If tk(p) = "ele" Then ele = Val(tv(p))
                            Next
                            If Path Then
                                ' This is a path to be output.
                                m = m + 1
                                For ii = 1 To n ' For each node in the path.
                                    ' A 1 in the third field starts a new track, so each contour
                                    ' way becomes its own track.
                                    If ii = 1 Then plt = 1 Else plt = 0
                                    setjj()
                                    ' Format and the text conversion of Single follow the current
                                    ' culture, so commas are changed to points. The altitude is
                                    ' metres converted to feet, so ele = 100 gives "0328.10".
                                    PrintLine(filenop, Replace(Format(nlat(np(jj)), "0.0######"), ",", ".") & "," & Replace(Format(nlon(np(jj)), "0.0######"), ",", ".") & "," & plt & "," & Replace(Format(ele * 3.281, "0000.00"), ",", ".") & ",40255.89436,18/03/10,21:27:52")
                                Next
                            End If
                            done = True
                        End If
                    Loop
                End If

            Loop
            FileClose(filenop)
            FileClose(filenog)
            Console.WriteLine(" " & l & " input nodes, " & m & " output tracks with " & n & " vertices")
        End If
    End Sub


Private Function getxmlitem() As String
    ' Looks for a potential xml element.
    Dim xc As String = "*"

    Do While Not (xc = "<" Or eog)
        xc = getxchar()
    Loop
    Dim xn As String
    ' An element has been found - returns contents.
    xn = ""
    ' At end of file a single space is returned, and the way loop stops on it.
    If eog Then Return " "

    Do While Not (xc = ">")
        xc = getxchar()

            xn = xn & xc
    Loop
    ' The loop keeps the closing '>', which is cut here. A trailing '/' is also cut, so '<nd
    ' ref="5"/>' gives 'nd ref="5"'.
    xn = Left(xn, Len(xn) - 1)
    If Right(xn, 1) = "/" Then
        Return Left(xn, Len(xn) - 1)
    End If

    Return xn
End Function


Private Sub parsexmlitem(ByRef xn As Short)
    ' A recognised element has been discovered and the field values are extracted.
    Dim p, q, r As Short
    Dim t As String
    For p = 1 To xn
        xvalue(p) = ""
        ' Only double-quoted values preceded by a space are found. A missing field leaves its
        ' value empty.
        q = InStr(xitem, " " & xfield(p) & "=")
        If q Then
            t = ""
            ' Skips the space, the field name, the equals sign and the opening quote. For '
            ' lat="51.5"' found at q, with Len("lat") = 3, the value starts at q + 6.
            r = q + Len(xfield(p)) + 3
            q = InStr(r, xitem, """")
            xvalue(p) = Mid(xitem, r, q - r)
        End If
    Next
End Sub

''' <summary>
''' Scans words until xs, flagging any xtestword among them, then fills xvalue for each xfield met
''' before "/" &amp; xs.
''' </summary>
Private Sub getxml(ByRef xs As String, ByRef xn As Short, ByRef xt As Short)
    ' Returns the values of any fields in an xml field (<xs>.... </xs>). These fields have an associated value. If any fields in the teatword array (of length xt) are found, then the associated xbool(p) will be set to true.
    Dim p, q, r, t As Short
    Dim c As String

    For p = 1 To xn
        xvalue(p) = ""
    Next
    For p = 1 To xt
        xbool(p) = False
    Next

    Do While Not (c = xs Or eog) ' Skip until while the string xs is not reached. Could remove if stating is guaranteed.
        c = getxword()
        For p = 1 To xt
            If c = xtestword(p) Then xbool(p) = True
        Next
    Loop

    If eog Then Exit Sub ' <xs>..</xs> not found.

    Dim done As Boolean = False

    Do While Not done ' Reads through the following fields untile </xs> is reached.

        c = getxword()
        For p = 1 To xt
            If c = xtestword(p) Then xbool(p) = True
        Next
        If c = "/" & xs Then
            done = True
        Else
            For p = 1 To xn
                If c = xfield(p) Then xvalue(p) = getxval() ' If the field itself is found, then the associated value is returned.
            Next
        End If
    Loop

End Sub

Private Function getxword() As String
    ' Returns the next word in the string delimited by < .. >
    Dim xc As String

    Do While Not (xc = "<" Or eog) ' Goes until a < is found or eog (end of loop) is reached.
        xc = getxchar()
    Loop
    If eog Then Return "" ' Return null string.

    getxword = ""

    Do While Not (xc = ">") ' Read while from < upto >
        xc = getxchar()
        If Not (xc = ">") Then getxword = getxword & xc
    Loop
    Return getxword
End Function


Private Function getxval() As String
    ' Returns the text up to the following <.
    Dim xc As String

    Do While xc = " "
        xc = getxchar()
    Loop
    getxval = xc

    Do While Not (xc = "<") ' Goes until a < is found.
        xc = getxchar()
        If Not (xc = "<") Then getxval = getxval & xc
    Loop

    Return getxval
End Function


Private Function getxchar() As String
    ' Reads (returns) each character of <gfile> one by one.
    If xpos > Len(inlist) Then
        If EOF(filenog) Then
            eog = True
        Else
            inlist = LineInput(filenog)
        End If
        xpos = 1
    End If
    getxchar = Mid(inlist, xpos, 1)
    xpos = xpos + 1
End Function


Public Function getline() As String
    ' Returns the next line of gline, reading from the file when needed.
    Dim cpos As Short
    If gline = "" Then gline = LineInput(filenog)
    cpos = InStr(gline, vbLf) ' Look for end of string.
    If cpos = 0 Then  ' next line not found.
        getline = gline
        gline = ""
        eog = EOF(filenog)
    Else  ' next line found.
        getline = Left(gline, cpos - 1)
        gline = Mid(gline, cpos + 1)
        If gline = "" Then eog = EOF(filenog)
    End If
End Function

''' <summary>
''' Binary search over nid(1 To l), which must already be sorted for the result to hold.
''' </summary>
Private Sub setjj()
    ' Sets jj to the index of nid() which matches wid(ii).
    Dim ok As Boolean
    Dim ut As Long

    ' sort nodes by increasing node id.
    If Not sorted Then ' only done if not sorted.
        ' heapsort sorts nid and np together by node id. np keeps each node's original slot, so
        ' nlat(np(jj)) and nlon(np(jj)) still find the coordinates, which are never moved.
        heapsort(nid, np, l)
        Console.WriteLine(l & " nodes sorted")
        sorted = True
    End If

    ' Look for node wid() in nlat(), nlon(). Use binary search. jj is the index to nlat(),nlon().
    jj = 0
    ok = False
    Dim ln, un As Long
    ln = 1
    un = l
    Do While Not ok
        ' With two candidates left, both ends are tested, because the midpoint would equal ln and
        ' the span would stop shrinking.
        If ln + 1 = un Then ' Search span closing in.
            ok = True
            If wid(ii) = nid(ln) Then
                jj = ln
            ElseIf wid(ii) = nid(un) Then
                jj = un
            End If
        Else
            ut = (un + ln) \ 2
            If wid(ii) = nid(ut) Then
                jj = ut
                ok = True
            ElseIf wid(ii) > nid(ut) Then
                ln = ut
                If ln = un Then ok = True
            Else
                un = ut
                If ln = un Then ok = True
            End If
        End If
    Loop
End Sub

    ''' <summary>
    ''' Sifts heapkey(heapi) down a max-heap of heapsize items, moving heapdata in step. The
    ''' children of i are 2i and 2i+1. It works through the module fields heapi and heapsize, so
    ''' only one sort can run at a time.
    ''' </summary>
    Private Sub heapify(ByVal heapkey() As Long, ByVal heapdata() As Long)
        ' Called from buildheap and heapsort.
        Dim t As Long
        Do While heapi <> 0 ' heapi is reset to 0 at end of heapify.
            heapl = 2 * heapi
            heapr = 2 * heapi + 1
            heaplgst = heapi

            If heapl <= heapsize Then
                If heapkey(heapl) > heapkey(heapi) Then heaplgst = heapl
            End If
            If heapr <= heapsize Then
                If heapkey(heapr) > heapkey(heaplgst) Then heaplgst = heapr
            End If
            If heaplgst <> heapi Then ' heaplgst reassigned so interchange heaplgst and heapi.

                t = heapkey(heapi) ' Swap heapkey(heapi) with heapkey(heaplgst)
                heapkey(heapi) = heapkey(heaplgst)
                heapkey(heaplgst) = t

                t = heapdata(heapi) ' Swap heapdata(heapi) with heapdata(heaplgst)
                heapdata(heapi) = heapdata(heaplgst)
                heapdata(heaplgst) = t

                heapi = heaplgst
            Else
                heapi = 0
            End If
        Loop
    End Sub


    Private Sub buildheap(ByVal heapkey() As Long, ByVal heapdata() As Long, ByVal heapno As Long)
        ' Called from heapsort.
        Dim t As Long

        heapsize = heapno
        ' Items past heapno \ 2 are leaves. For heapno = 7, sifting starts at 3.
        For t = heapno \ 2 To 1 Step -1
            heapi = t
            heapify(heapkey, heapdata)
        Next ' t
    End Sub


    ''' <summary>
    ''' Arrays are reference types, so even though they are passed ByVal, the element swaps reach
    ''' the caller's arrays. Keys and data use slots 1 to heapno, and slot 0 is ignored.
    ''' </summary>
    Public Sub heapsort(ByVal heapkey() As Long, ByVal heapdata() As Long, ByVal heapno As Long)
        Dim t As Long
        Dim n As Long

        buildheap(heapkey, heapdata, heapno)

        ' Each pass moves the largest remaining key to slot t, which leaves the keys in ascending
        ' order as the search in setjj needs.
        For t = heapno To 2 Step -1
            ' Swap heapkey(t) with heapkey(1)
            n = heapkey(t)
            heapkey(t) = heapkey(1)
            heapkey(1) = n

            ' Swap heapdata(t) with heapdata(1)
            n = heapdata(t)
            heapdata(t) = heapdata(1)
            heapdata(1) = n

            heapsize = heapsize - 1
            heapi = 1
            heapify(heapkey, heapdata)
        Next ' t
    End Sub

End Module
