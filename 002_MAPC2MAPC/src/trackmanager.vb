' Keeps track points in shared parallel ts arrays as singly linked chains, where tspoint(i) is the
' next index and 0 ends a chain. tlpoint(t) heads track t's chain for t from 1 to tln. tlpoint(0)
' heads the free list, which tsadd takes from and tsdel returns whole chains to. tsinit must run
' first.
Imports FreeImageAPI
Module trackmanager
    Public tln As Integer = 0
    Friend tlname(1000) As String
    Friend tlpath(1000) As String
    Friend tlpoint(1000) As Integer
    Friend tlcolour(0 To 1000) As RGBQUAD
    Friend tlmod(1000) As Boolean
    Friend tledit(1000) As Boolean
    Friend tlwide(1000) As Byte
    Friend tldash(1000) As Byte

    Friend tspoint(1000) As Integer
    Friend tslat(1000) As Double
    Friend tslon(1000) As Double
    Friend tsx(1000) As Integer
    Friend tsy(1000) As Integer
    Friend tsnewt(1000) As Boolean
    Friend tstime(1000) As String
    Friend tssecs(1000) As Long

    Friend jpn As Integer
    Friend jpi As Integer
    Friend jpfiles(100) As String
    Friend jplat(100) As Double
    Friend jplon(100) As Double
    Friend jpsecs(100) As Long
    Friend jpdib(100) As FIBITMAP
    Friend btrack As String

    ''' <summary>
    ''' Links indices 1 to 1000 as the free list; index 0 links onward but is never on it, so 0 can
    ''' mark chain ends.
    ''' </summary>
    Sub tsinit()
        Dim i As Integer
        For i = 0 To UBound(tspoint)
            tspoint(i) = i + 1
        Next
        tspoint(UBound(tspoint)) = 0
        tlpoint(0) = 1
    End Sub
    ''' <summary>
    ''' Grows every ts array by 1000 and links the new slots. E.g. at bound 1000 the arrays reach
    ''' 2000, slot 1000 links to 1001, 2000 ends the list and the head becomes 1001; the tl arrays
    ''' keep 1001 entries.
    ''' </summary>
    Sub tsmore()
        Dim t As Integer
        Dim u As Integer
        t = UBound(tspoint) + 1000
        ReDim Preserve tspoint(0 To t)
        ReDim Preserve tslat(0 To t)
        ReDim Preserve tslon(0 To t)
        ReDim Preserve tsx(0 To t)
        ReDim Preserve tsy(0 To t)
        ReDim Preserve tstime(0 To t)
        ReDim Preserve tsnewt(0 To t)
        ReDim Preserve tssecs(0 To t)
        For u = t - 1000 To t
            tspoint(u) = u + 1
        Next
        tspoint(UBound(tspoint)) = 0
        tlpoint(0) = t - 999
    End Sub
    Function tsadd() As Integer
        Dim tmpoint As Integer
        tmpoint = tlpoint(0) : tlpoint(0) = tspoint(tmpoint)
        ' The list is grown as soon as its last entry is taken, while that entry is not yet linked
        ' by the caller, so tsmore relinks only it.
        If tlpoint(0) = 0 Then tsmore()
        Return tmpoint
    End Function
    ''' <summary>
    ''' Sums UTM distances between consecutive points, skipping the step into any point flagged
    ''' tsnewt; the chain must be non-empty because the loop body runs before its test.
    ''' </summary>
    Function tslen(ByVal t As Integer) As Single
        Dim ea, no, x, y As Double, zs As Integer
        Dim tim, cur As Integer

        zs = 999
        tim = tlpoint(t)
        Do
            cur = tspoint(tim)
            ll2utm(tslat(tim), tslon(tim), zs, no, ea)
            If Not tsnewt(tim) Then tslen = tslen + Math.Sqrt((x - ea) ^ 2 + ((y - no) ^ 2))
            x = ea
            y = no
            tim = cur
        Loop Until cur = 0
    End Function
    ''' <summary>
    ''' Splices track t's whole chain onto the front of the free list, then shifts later track
    ''' entries down one place; the old last slot keeps a stale copy.
    ''' </summary>
    Sub tsdel(ByVal t As Integer)
        Dim tm As Integer, dc As Integer
        Dim tn As Integer, tmpoint As Integer
        tmpoint = tlpoint(t)
        Do
            dc = tmpoint : tmpoint = tspoint(tmpoint)
        Loop Until (tmpoint = 0)
        tn = tlpoint(0) : tlpoint(0) = tlpoint(t)
        tspoint(dc) = tn
        dc = 0
        For tm = 1 To tln
            If tm <> t Then dc = dc + 1 : tlname(dc) = tlname(tm) : tlpath(dc) = tlpath(tm) : tlpoint(dc) = tlpoint(tm) : tlcolour(dc) = tlcolour(tm) : tlmod(dc) = tlmod(tm) : tledit(dc) = tledit(tm) : tlwide(dc) = tlwide(tm) : tldash(dc) = tldash(tm)
        Next
        tln = tln - 1
    End Sub
End Module
