' Keeps a running XOR checksum over values written to an RMP file. Successive bytes are folded
' alternately into the high byte and the low byte, so the bytes 0x12 then 0x34 give 0x1234. Call
' checksum_clear before the first write.
Imports System
Imports System.IO

Module rmpcheck
    Private evenbyte As Boolean
    'checks the rmp file against a checksum
    Friend checksum As Integer
    Friend Sub checksum_clear()
        checksum = 0
        evenbyte = True
    End Sub
    Friend Sub checksum_write_int(fileno As Integer, i As Integer, ByRef pos As Integer)
        If evenbyte Then
            ' Only the low byte of the integer enters the checksum, and the parity flips once,
            ' even though FilePut writes four bytes.
            checksum = checksum Xor ((i Mod 256) * 256)
        Else
            checksum = checksum Xor (i Mod 256)
        End If
        evenbyte = Not evenbyte
        FilePut(fileno, i, pos)
        pos += 4
    End Sub

    Friend Sub checksum_write_bytes(fileno As Integer, b() As Byte, ByRef pos As Integer)
        For i = 0 To UBound(b)
            If evenbyte Then
                checksum = checksum Xor ((b(i) Mod 256) * 256)
            Else
                checksum = checksum Xor (b(i) Mod 256)
            End If
            evenbyte = Not evenbyte

        Next
        FilePut(fileno, b, pos)
        pos += UBound(b) + 1
    End Sub
    ''' <summary>
    ''' Updates the checksum without writing, sharing the same parity state.
    ''' </summary>
    Friend Sub checksum_calc_bytes(b() As Byte)
        For i = 0 To UBound(b)
            If evenbyte Then
                checksum = checksum Xor ((b(i) Mod 256) * 256)
            Else
                checksum = checksum Xor (b(i) Mod 256)
            End If
            evenbyte = Not evenbyte

        Next
    End Sub
End Module
