' Computes the standard reflected CRC-32 of all bytes a stream yields from its current position.
' The constructor builds a 256-entry lookup table once per instance. GetCrc32 then reads in blocks
' until Read returns 0, folding each byte through that table.
Option Explicit On
Option Strict Off
Imports System.IO

Public Class CRC32

    Private crc32Table() As Integer
    Private Const BUFFER_SIZE As Integer = 1024

    Public Function GetCrc32(ByRef stream As Stream) As Integer
        ' &HFFFFFFFF is the Integer -1, the all-ones preset. The final Not undoes it, so an empty
        ' stream skips the loop and returns Not(-1) = 0.
        Dim crc32Result As Integer = &HFFFFFFFF
        Dim buffer(BUFFER_SIZE) As Byte
        Dim readSize As Integer = BUFFER_SIZE
        Dim count As Integer = stream.Read(buffer, 0, readSize)
        Dim i As Integer
        Dim iLookup As Integer
        Do While (count > 0)
            For i = 0 To count - 1
                iLookup = (crc32Result And &HFF) Xor buffer(i)
                ' Clearing the low byte makes the division exact, and the mask drops the copied
                ' sign bits, so together they act as an unsigned right shift by 8.
                crc32Result = ((crc32Result And &HFFFFFF00) \ &H100) And &HFFFFFF
                ' nasty shr 8 with vb :/
                crc32Result = crc32Result Xor crc32Table(iLookup)
            Next i
            count = stream.Read(buffer, 0, readSize)
        Loop
        Return Not (crc32Result)
    End Function

    Public Sub New()
        ' The well-known reflected CRC-32 polynomial.
        Dim dwPolynomial As Integer = &HEDB88320
        Dim i, j As Integer
        Dim dwCrc As Integer

        ReDim crc32Table(256)
        For i = 0 To 255
            dwCrc = i
            For j = 8 To 1 Step -1
                If (dwCrc And 1) Then
                    ' Clearing bit 0 makes the division by 2 exact, and masking off bit 31 removes
                    ' the propagated sign, giving an unsigned shift right by one.
                    dwCrc = ((dwCrc And &HFFFFFFFE) \ 2) And &H7FFFFFFF
                    dwCrc = dwCrc Xor dwPolynomial
                Else
                    dwCrc = ((dwCrc And &HFFFFFFFE) \ 2) And &H7FFFFFFF
                End If
            Next j
            crc32Table(i) = dwCrc
        Next i
    End Sub

End Class
