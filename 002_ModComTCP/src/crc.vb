Option Strict Off
Option Explicit On

Module crc

    ''' <summary>
    ''' The Modbus RTU CRC-16 of bytes 0 to ByteCount - 1. CRCFirst is the byte sent first (the
    ''' CRC's low byte) and CRCSecond the high byte: 01 03 00 00 00 0A gives C5 then CD.
    ''' </summary>
    Public Function crc_verVb(ByRef Message() As Byte, ByRef ByteCount As Short, ByRef CRCFirst As Byte, ByRef CRCSecond As Byte) As Integer
        Dim CRC As Integer
        Dim i As Short
        Dim BitCnt As Short

        CRC = &HFFFF
        For i = 0 To ByteCount - 1
            CRC = CRC Xor Message(i)
            For BitCnt = 1 To 8
                If (CRC And 1) = 1 Then
                    CRC = (CRC >> 1) Xor &HA001
                Else
                    CRC = CRC >> 1
                End If
            Next
        Next
        CRCFirst = CRC And &HFF
        CRCSecond = CRC >> 8
        crc_verVb = CRC
    End Function

End Module
