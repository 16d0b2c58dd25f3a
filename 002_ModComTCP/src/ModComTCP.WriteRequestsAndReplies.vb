' Frames and sends Modbus writes and decodes serial replies. WriteModReg_Rtu (function 5 or 6) and
' WriteModMulReg_Rtu (function 16) use ASCII or RTU framing on MSComm2, while WriteModRegTCP_Rtu
' builds a Modbus TCP frame for the tcpip form. Each writer spins with DoEvents until the flags it
' watches (Rdone, Wdone) turn nonzero or one to two seconds pass, then clears Wdone. The serial
' writers also set ReceivedBytesThreshold to the expected reply length. ReadMRegResp waits for
' that many bytes and checks CRC or LRC. While Wdone is 0 it treats the reply as a write echo;
' otherwise it unpacks it into CModData using the Offset, ModFuncEx and ModExAddMode the request
' left.
Imports System.Text
Imports System.Threading

Imports System.IO.Ports

Partial Public Class ModComTCP

    Inherits System.Windows.Forms.UserControl

    '-----------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------

    ' declare some variables



    Private Function WriteModReg_Rtu(ByRef slave As Short, ByRef Add As Object, ByRef value As Integer) As Short
        Dim CRChi, CRClo As Byte 'high and low bytes of the CRC
        Dim TX As String
        Dim TX_array(125) As Byte
        Dim Num_of_ch As Integer
        Dim mytext As String
        Dim AddInt As Integer
        Dim BytesRecCount As Short
        Dim ModTimer As Date
        Dim CrcRespLen As Short
        Dim tDiffTime As Long
        Dim AddTrim As Object

        ' Sends one coil (function 5) or register (function 6) write and returns without reading
        ' the reply, which ReadMRegResp handles. value is ByRef, so for coil writes the caller's
        ' variable is overwritten with 65280 or 0.
        ModemInitMode = False
        BytesRecCount = 1
        AddTrim = LTrim(CStr(Add))
        AddInt = Add

        ' Wait for the previous read to finish. DateDiff counts whole second boundaries, so the
        ' loop gives up after one to two seconds and forces Rdone to -1. DoEvents keeps messages
        ' flowing so a pending reply can still be processed meanwhile.
        ModTimer = Now
        While Rdone = 0
            System.Windows.Forms.Application.DoEvents()
            tDiffTime = DateDiff(DateInterval.Second, ModTimer, Now)
            If tDiffTime > 1 Then
                Rdone = -1
            End If
        End While
        'writes to the bit commands
        ' 05 function
        ' 1  slave
        ' 1  function 5

        Dim BytesToRecHi As Short
        Dim BytesToRead As Short
        Dim BytesToRead2 As Short


        BytesToRecHi = 1
        reply = ""
        BytesToRead2 = 8
        If m_PLCType = EnPLCType.EnStdModbus Then
            ' Only the digit count of the trimmed address picks the form. Six digits (400010)
            ' divide by 100000 and set ModExAddMode; shorter ones (40010) divide by 10000. Both
            ' give ModAdd 4 and, below, offset 9.
            If Len(AddTrim) = 6 Then
                ModAdd = AddInt \ 100000
                ModExAddMode = True
            Else
                ModAdd = AddInt \ 10000
                ModExAddMode = False
            End If

            Select Case ModAdd
                Case 0 ' discrete outputs
                    ' Coil addresses are 1-based, so 00017 goes out as offset 16.
                    Offset = AddInt - 1
                    ' A function 5 or 6 reply echoes the request: 1*2+6 = 8 bytes in RTU.
                    BytesToRead = BytesToRecHi * 2 + 6

                    If value <> 0 Then
                        ' 65280 is &HFF00, the Modbus value that turns a coil on; any nonzero
                        ' input maps to it and zero stays 0.
                        value = 65280
                    Else
                        value = 0

                    End If

                    MOD_FUNC = &H5S
                Case 4 ' holding registers
                    If Len(AddTrim) = 6 Then
                        Offset = AddInt - 400001
                    Else
                        Offset = AddInt - 40001
                    End If
                    BytesToRead = BytesToRecHi * 2 + 6
                    MOD_FUNC = 6
                Case 1, 2, 3
            End Select
        ElseIf m_PLCType = EnPLCType.EnType2 Then
            ' In this PLC type the thousands digit picks the range and the offset is the address
            ' itself (4005 gives ModAdd 4 and Offset 4005); only coils subtract 1. ModFuncEx keeps
            ' the range for ReadMRegResp.
            ModAdd = AddInt \ 1000
            Select Case ModAdd
                Case 0 ' discrete outputs
                    Offset = AddInt - 1
                    BytesToRead = BytesToRecHi * 2 + 6

                    If value <> 0 Then
                        value = 65280
                    Else
                        value = 0

                    End If

                    MOD_FUNC = &H5S
                    ModFuncEx = 1
                Case 1 ' discrete inputs
                    Offset = AddInt
                    BytesToRead = BytesToRecHi * 2 + 6

                    If value <> 0 Then
                        value = 65280
                    Else
                        value = 0

                    End If

                    MOD_FUNC = &H5S
                    ModFuncEx = 1

                Case 3 ' input registers
                    Offset = AddInt
                    BytesToRead = BytesToRecHi * 2 + 6
                    MOD_FUNC = 6
                    ModFuncEx = 3
                Case 4 ' holding registers
                    Offset = AddInt
                    BytesToRead = BytesToRecHi * 2 + 6
                    MOD_FUNC = 6
                    ModFuncEx = 4
            End Select
        End If

        If m_ModBusMode = ModComTCP.EnModBusMode.Ascii Then
            ' Each field is zero-padded hex. Slave 1, function 6, offset 9 and value 100 give
            ' ":01060009" followed by "0064", then the LRC and CR LF.
            TX = ":" & Microsoft.VisualBasic.Strings.Right("00" & Hex(slave), 2) & Microsoft.VisualBasic.Strings.Right("00" & Hex(MOD_FUNC), 2) & Microsoft.VisualBasic.Strings.Right("0000" & Hex(Offset), 4) & Microsoft.VisualBasic.Strings.Right("0000" & Hex(value), 4)
            TX += MakeLRC(TX)
            TX += vbCrLf
            ' The ASCII echo is the colon, two hex characters per byte and CR LF, so 8 becomes
            ' 8*2+1 = 17 characters, the count ReadMRegResp waits for.
            BytesToRead = BytesToRead * 2 + 1
        Else
            TX_array(0) = CByte(slave)
            TX_array(1) = MOD_FUNC
            TX_array(2) = Offset \ 256
            TX_array(3) = Offset Mod 256
            TX_array(4) = value \ 256
            TX_array(5) = value Mod 256
            CrcRespLen = 6
            ' CRC over the six header bytes, appended at indexes 6 and 7 in the order crc_verVb
            ' returns them; ReadMRegResp compares received bytes in the same order.
            Num_of_ch = crc_verVb(TX_array, CrcRespLen, CRChi, CRClo)
            mytext = Chr(CRChi) & Chr(CRClo)
            TX += mytext
            TX_array(6) = CRChi
            TX_array(7) = CRClo
        End If
        ModTimer = Now
        ' Wait for the previous write's echo, with the same one-to-two-second limit.
        While Wdone = 0
            System.Windows.Forms.Application.DoEvents()
            tDiffTime = DateDiff(DateInterval.Second, ModTimer, Now)
            If tDiffTime > 1 Then
                Wdone = -1
            End If
        End While
        ' Stale bytes are dropped so the threshold counts only this reply. ReadMRegResp also
        ' derives its CRC length from ReceivedBytesThreshold, so it must equal the expected reply
        ' length.
        MSComm2.DiscardInBuffer()
        MSComm2.ReceivedBytesThreshold = BytesToRead
        ' Wdone 0 marks a write in flight. ReadMRegResp then treats the next reply as its echo and
        ' sets Wdone back to -1.
        Wdone = 0
        RWdoneTimer = Now
        If m_ModBusMode = ModComTCP.EnModBusMode.Ascii Or ModBusModePub = ModComTCP.EnModBusMode.SlaveAscii Then
            SendString(BytesRecCount, TX)
        Else
            SendBytes(BytesRecCount, TX_array, 8)
        End If

        ' The result is -1 whether or not the slave answers; errors surface only through
        ' ReadMRegResp.
        WriteModReg_Rtu = -1
    End Function
    ''' <summary>
    ''' Builds one Modbus function 16 write of NumOfRegs holding registers, values taken from index
    ''' 1, in ASCII or RTU framing and sends it on MSComm2. Like WriteModReg_Rtu it returns -1
    ''' straight after sending.
    ''' </summary>
    Private Function WriteModMulReg_Rtu(ByRef slave As Short, ByRef Add As Object, ByRef values As Object, ByRef NumOfRegs As Short) As Short
        Dim CRCFirst, CRCSecond As Byte 'the CRC bytes in the order they are sent
        Dim TX As String
        Dim TX_array(255) As Byte
        Dim TxLen As Short
        Dim BytesToRead As Short
        Dim i As Short
        Dim ModTimer As Date
        Dim tDiffTime As Long

        ModemInitMode = False
        ' Holding registers only: 40010 and 400010 are both offset 9.
        If Len(LTrim(CStr(Add))) = 6 Then
            Offset = Add - 400001
        Else
            Offset = Add - 40001
        End If
        ' Function 16 body: offset, register count, byte count, then two bytes per register, high
        ' byte first.
        MOD_FUNC = 16
        TX_array(0) = CByte(slave)
        TX_array(1) = MOD_FUNC
        TX_array(2) = Offset \ 256
        TX_array(3) = Offset Mod 256
        TX_array(4) = NumOfRegs \ 256
        TX_array(5) = NumOfRegs Mod 256
        ' Byte count is two per register: 3 registers give 6, so 13 bytes precede the CRC.
        TX_array(6) = NumOfRegs * 2
        TxLen = 7
        ' values is read from index 1. TX_array ends at index 255 and the frame needs 7 + 2n bytes
        ' plus 2 CRC bytes, so at most 123 registers fit.
        For i = 1 To NumOfRegs
            TX_array(TxLen) = values(i) \ 256
            TX_array(TxLen + 1) = values(i) Mod 256
            TxLen = TxLen + 2
        Next
        ' The reply echoes slave, function, offset and count: 8 bytes with the CRC, 17 characters
        ' in ASCII.
        BytesToRead = 8
        If m_ModBusMode = ModComTCP.EnModBusMode.Ascii Or ModBusModePub = ModComTCP.EnModBusMode.SlaveAscii Then
            TX = ":"
            ' Every binary byte becomes two hex characters: 2 registers make 11 bytes, so the
            ' colon is followed by 22 characters before the LRC.
            For i = 0 To TxLen - 1
                TX = TX & Microsoft.VisualBasic.Strings.Right("00" & Hex(TX_array(i)), 2)
            Next
            TX += MakeLRC(TX)
            TX += vbCrLf
            BytesToRead = BytesToRead * 2 + 1
        Else
            ' RTU adds the CRC right after the data, which is why TxLen + 2 bytes are sent.
            crc_verVb(TX_array, TxLen, CRCFirst, CRCSecond)
            TX_array(TxLen) = CRCFirst
            TX_array(TxLen + 1) = CRCSecond
        End If
        ModTimer = Now
        ' Only Wdone is awaited here; this writer does not wait on Rdone.
        While Wdone = 0
            System.Windows.Forms.Application.DoEvents()
            tDiffTime = DateDiff(DateInterval.Second, ModTimer, Now)
            If tDiffTime > 1 Then
                Wdone = -1
            End If
        End While
        MSComm2.DiscardInBuffer()
        MSComm2.ReceivedBytesThreshold = BytesToRead
        Wdone = 0
        RWdoneTimer = Now
        If m_ModBusMode = ModComTCP.EnModBusMode.Ascii Or ModBusModePub = ModComTCP.EnModBusMode.SlaveAscii Then
            SendString(1, TX)
        Else
            SendBytes(1, TX_array, TxLen + 2)
        End If

        WriteModMulReg_Rtu = -1
    End Function
    ''' <summary>
    ''' Builds a Modbus TCP request (function 5, 6 or 16) behind the MBAP header, hands it to
    ''' My.Forms.tcpip.clientSendData and returns -1 without waiting for a reply. values is ByRef:
    ''' coil writes overwrite the caller's value with 65280 or 0.
    ''' </summary>
    Private Function WriteModRegTCP_Rtu(ByRef slave As Short, ByRef Add As Object, ByRef values As Object, ByRef NumOfRegs As Short) As Short
        Dim AddInt As Integer
        Dim BytesRecCount As Short
        Dim BytesToRead As Short
        Dim RxLen As Short
        Dim NoOfBytes As Short
        Dim Dcounter As Short
        Dim TX_array(125) As Byte
        Dim ModTimer As Date
        Dim tDiffTime As Long
        Dim AddTrim As Object

        ModemInitMode = False
        BytesRecCount = 1
        AddTrim = LTrim(CStr(Add))
        AddInt = Add
        ' Same one-to-two-second wait on Rdone as the serial single write.
        ModTimer = Now
        While Rdone = 0
            System.Windows.Forms.Application.DoEvents()
            tDiffTime = DateDiff(DateInterval.Second, ModTimer, Now)
            If tDiffTime > 1 Then
                Rdone = -1
            End If
        End While

        'writes to the bit commands
        ' 05 function
        ' 1  slave
        ' 1  function 5
        Dim BytesToRead2 As Short
        reply = ""
        BytesToRead2 = 8
        If m_PLCType = EnPLCType.EnModbusTCP Then
            If Len(AddTrim) = 6 Then
                ModAdd = AddInt \ 100000
                ModExAddMode = True
            Else
                ModAdd = AddInt \ 10000
                ModExAddMode = False
            End If

            Select Case ModAdd
                Case 0 ' discrete outputs
                    Offset = AddInt - 1
                    BytesToRead = NumOfRegs * 2 + 6
                    If values <> 0 Then
                        ' Coil ON is sent as &HFF00 (65280), OFF as 0.
                        values = 65280
                    Else
                        values = 0
                    End If
                    MOD_FUNC = &H5S
                Case 4 ' holding registers
                    If Len(AddTrim) = 6 Then
                        Offset = AddInt - 400001
                    Else
                        Offset = AddInt - 40001
                    End If
                    BytesToRead = NumOfRegs * 2 + 6
                    MOD_FUNC = 6
                    ' More than one register switches to function 16; the other ranges stay single
                    ' writes.
                    If NumOfRegs > 1 Then MOD_FUNC = 16
                Case 1, 2, 3
            End Select
        ElseIf m_PLCType = EnPLCType.EnType2 Then
            ModAdd = AddInt \ 1000
            Select Case ModAdd
                Case 0 ' discrete outputs
                    Offset = AddInt - 1
                    BytesToRead = NumOfRegs * 2 + 6
                    If values <> 0 Then
                        values = 65280
                    Else
                        values = 0
                    End If
                    MOD_FUNC = &H5S
                    ModFuncEx = 1
                Case 1 ' discrete inputs
                    Offset = AddInt
                    BytesToRead = NumOfRegs * 2 + 6
                    If values <> 0 Then
                        values = 65280
                    Else
                        values = 0
                    End If
                    MOD_FUNC = &H5S
                    ModFuncEx = 1

                Case 3 ' input registers
                    Offset = AddInt
                    BytesToRead = NumOfRegs * 2 + 6
                    MOD_FUNC = 6
                    ModFuncEx = 3
                Case 4 ' holding registers
                    Offset = AddInt
                    BytesToRead = NumOfRegs * 2 + 6
                    MOD_FUNC = 6
                    ModFuncEx = 4
            End Select
        End If

        If m_ModBusMode <> ModComTCP.EnModBusMode.Ascii Then
            ' The length byte is 7 + 2 per register for function 16: 2 registers gives 11, and 17
            ' bytes are sent (bytes 0 to 16). A single write has length 6 and is 12 bytes long.
            RxLen = 6
            If NumOfRegs > 1 Then RxLen = 7 + NumOfRegs * 2
            'make the transaction id
            If xactionID < 65000 Then
                ' Transaction IDs climb to 65000 and then restart at 1.
                xactionID = xactionID + 1
            Else
                xactionID = 1
            End If
            'puts the transaction ID
            TX_array(0) = xactionID >> 8
            ' The transaction ID is sent big-endian, high byte at index 0.
            TX_array(1) = xactionID And &HFF
            'set protocol =0
            TX_array(2) = 0
            ' Protocol identifier 0 denotes Modbus. The length high byte written next is fixed at
            ' 0, so RxLen must stay below 256.
            TX_array(3) = 0
            'length, high byte
            TX_array(4) = 0
            'puts length
            'low reolay length
            TX_array(5) = RxLen
            'unit identifier
            TX_array(6) = slave
            'function code
            TX_array(7) = MOD_FUNC
            'offset
            TX_array(8) = Offset \ 256
            TX_array(9) = Offset Mod 256
            'DATA
            If NumOfRegs > 1 And IsArray(values) Then
                ' Function 16 data: quantity (high byte 0), byte count, then values from index 1.
                ' TX_array ends at index 125 and the last data byte lands at 12 + 2n, so at most
                ' 56 registers fit.
                TX_array(10) = 0
                TX_array(11) = NumOfRegs
                NoOfBytes = NumOfRegs * 2
                TX_array((12)) = NoOfBytes
                Dcounter = 13

                For iCounter As Integer = 1 To NumOfRegs
                    TX_array((Dcounter)) = values(iCounter) \ 256
                    TX_array((Dcounter + 1)) = values(iCounter) Mod 256

                    Dcounter = Dcounter + 2
                Next
            Else
                ' A single write carries one 16-bit value, either a register value or the coil
                ' code set above.
                TX_array(10) = values \ 256
                TX_array(11) = values Mod 256
            End If
        End If
        ModTimer = Now
        While Wdone = 0
            System.Windows.Forms.Application.DoEvents()
            tDiffTime = DateDiff(DateInterval.Second, ModTimer, Now)
            If tDiffTime > 1 Then
                Wdone = -1
            End If
        End While
        ' RxLen counts the bytes after the length field, so the six bytes up to and including it
        ' are added.
        Call My.Forms.tcpip.clientSendData(TX_array, RxLen + 6)
        ' Here Wdone is cleared after the send, marking the write pending for the next caller's
        ' wait loop.
        Wdone = 0
        RWdoneTimer = Now

        WriteModRegTCP_Rtu = -1
    End Function
    '---------------------------------------------
    ' converts 2 longs to fload

    Function LongFloatToDec(ByRef dlong1 As Integer, ByRef dlong2 As Integer) As Single
        ' Rebuilds an IEEE 754 single from two 16-bit words. dlong1 holds sign, exponent and top
        ' seven mantissa bits; dlong2 holds the low 16. The value is summed one power of two per
        ' set mantissa bit instead of reinterpreting the bits.
        Dim long1 As Integer
        Dim i_count As Short
        Dim DecValue As Double
        Dim IEEEExp As Short
        Dim j_count As Short
        Dim IEEE_sign As Short
        Dim IEEEMant As Integer
        Dim LongFloat1 As Single
        Dim ExpLoop As Short

        ' function converts ieee long float to decimal
        If dlong1 = 0 And dlong2 = 0 Then
            ' Returning early matters: with exponent 0 the loops would still add 2^-127 for the
            ' implicit leading bit.
            LongFloatToDec = 0
            Exit Function
        Else
            LongFloat1 = 0
        End If
        If (dlong1 And &H8000) > 0 Then
            IEEE_sign = -1
        Else
            IEEE_sign = 1
        End If
        ' Exponent sits in bits 14 to 7; &H3FC0 masks to &H3F80, and \128 gives 127.
        IEEEExp = (dlong1 And &H7F80S) \ 128
        IEEEMant = dlong1 And &H7FS
        ' Restores the implicit leading 1 as bit 7.
        IEEEMant = IEEEMant Or 128
        ExpLoop = IEEEExp - 127
        ' Bit 7 - j of the mantissa is worth 2^(exponent-127-j). For &H3FC0 and 0, bits 7 and 6
        ' add 1 and 0.5, giving 1.5.
        For j_count = 0 To 7
            i_count = ExpLoop - j_count
            long1 = (IEEEMant And (2 ^ (7 - j_count)))
            If long1 > 0 Then
                DecValue = 2 ^ i_count
                LongFloat1 = LongFloat1 + DecValue
            End If
        Next
        ' The low word continues eight places lower, so the 24 mantissa bits run from 2^(e-127)
        ' down to 2^(e-150).
        For j_count = 0 To 15
            i_count = ExpLoop - (j_count + 8)
            long1 = (dlong2 And (2 ^ (15 - j_count)))
            If long1 > 0 Then
                DecValue = 2 ^ i_count
                LongFloat1 = LongFloat1 + DecValue
            End If
        Next
        ' Sign is applied last, from bit 15 of the high word.
        LongFloat1 = LongFloat1 * IEEE_sign
        LongFloatToDec = LongFloat1
    End Function

    Private Function ReadFloatPLC(ByRef addr As Object, ByRef ReadValue As Object, Optional ByRef ReadSize As Object = Nothing) As Short
        Dim MsgPLC(10) As Object ' data to send
        If IsNothing(ReadSize) Then
            ReadSize = 1

        End If

    End Function
    ''' <summary>
    ''' Reads one reply from MSComm2 and checks its CRC or LRC. A write echo raises CommComplete and
    ''' returns. A read reply is unpacked into CModData (1-based), its address is rebuilt, then it
    ''' sets Rdone and raises CommCompleteEx.
    ''' </summary>
    Private Sub ReadMRegResp()
        Dim elapsedtime As Long
        Dim Data(4) As Byte
        Dim ReadData As Short
        Dim DecData As Single
        Dim Val1 As Integer

        Dim bytes(155) As Byte
        Dim TmpBytes(200) As Byte
        Dim DateTimers As Date
        Dim MTimer As Date 'mod timer to detarmint hte time out
        Dim CRCLen As Short
        Dim ByteRec As Integer
        Dim CRCHex As Integer
        Dim LrcRec As Integer
        Dim CrcRtpRespHi As Byte
        Dim CrcRtpRespLo As Byte
        Dim Q As Short
        Dim DataPntr As Short
        Dim tmpInt1 As Integer
        Dim RespFunctionType As Short
        Dim HiData As Integer
        Dim LowData As Integer
        Dim HiData1 As Integer
        Dim LowData1 As Integer
        Dim ReadAdd As Integer
        Dim j_count As Integer
        Dim DataCounter As Short
        Dim TmpFloatData As Double
        Dim TempIntData As Integer
        Dim ResponseStr As Object
        Dim RespAddr As Integer
        Dim Res As Short
        Dim RC As Short
        Dim HFData As Double
        Dim Rey As Short
        Dim LenMsg As Short

        'reset these two flags
        RespModErr = 0
        ' &HFFFFS is a Short literal, so RespStatus starts at -1 until a CRC error sets 245.
        RespStatus = &HFFFFS
        ' Wait until at least ReceivedBytesThreshold bytes are buffered, or one to two seconds
        ' pass. On timeout the sub returns without touching Rdone or Wdone, so the next writer's
        ' wait loop times out on them instead.
        MTimer = Now
        While Not (MSComm2.BytesToRead > MSComm2.ReceivedBytesThreshold - 1 Or elapsedtime > 1)
            DateTimers = Now()
            elapsedtime = DateDiff(DateInterval.Second, MTimer, DateTimers)
            System.Windows.Forms.Application.DoEvents()
        End While
        If elapsedtime > 1 Then
            Exit Sub
        End If
        ' TmpBytes has 201 slots, so longer input is cut there.
        ByteRec = Math.Min(MSComm2.BytesToRead, TmpBytes.Length)
        MSComm2.Read(TmpBytes, 0, ByteRec)


        If m_ModBusMode = ModComTCP.EnModBusMode.Ascii Then
            ' ASCII: threshold minus 3. For the 17-character echo that leaves 14 characters; the
            ' LRC is read from TmpBytes(6) and CRCLen becomes 6.
            If MSComm2.ReceivedBytesThreshold > 2 Then
                CRCLen = MSComm2.ReceivedBytesThreshold - 3
            Else
                CRCLen = 0
            End If
            CAscToBinary(TmpBytes, CRCLen)
            CRCHex = MakeLRCBytes(TmpBytes, CRCLen)
            LrcRec = TmpBytes((CRCLen / 2) - 1)
            CRCLen = CRCLen / 2 - 1
            If LrcRec <> CRCHex Then
                recorderror(245S)
                ErrorStr = "CRC error"
                RespStatus = 245
                Rdone = -1
                Wdone = -1
                RespModErr = -1

                GoTo wendcrcerror
            End If

        Else
            'calculate thee CRC
            If MSComm2.ReceivedBytesThreshold > 1 Then
                ' RTU: threshold minus the two CRC bytes. An 8-byte echo gives 6, so the CRC of
                ' bytes 0 to 5 is checked against bytes 6 and 7.
                CRCLen = MSComm2.ReceivedBytesThreshold - 2
            Else
                CRCLen = 0
            End If

            CRCHex = crc_verVb(TmpBytes, CRCLen, CrcRtpRespHi, CrcRtpRespLo)
            'if it is a crc error then send back an errror message
            If CrcRtpRespHi <> TmpBytes(CRCLen) Or CrcRtpRespLo <> TmpBytes(CRCLen + 1) Then

                ErrorStr = "CRC error"
                RespStatus = 245
                recorderror(245S)
                ' Both done flags are set so waiting writers go on at once; the jump skips
                ' decoding and reports the error below.
                Rdone = -1
                Wdone = -1
                RespModErr = -1

                GoTo wendcrcerror
            End If
        End If 'ascii check-------------------------------------------------------------

wend1:
        Dim tmpResp(155) As Integer

        ' Wdone 0 means this reply answers a write, so it is only forwarded, not decoded.
        If Wdone = 0 Then
            ' CRCLen + 2 covers the whole RTU frame: 8 bytes for a write echo.
            LenMsg = CRCLen + 2
            For Rey = 0 To LenMsg - 1
                tmpResp(Rey) = TmpBytes(Rey)
            Next


            If m_TriggerSendRecMessageEvent Then
                RaiseEvent CommComplete(tmpResp, RespAddr, LenMsg)


            End If
            ' A write echo ends here; Rdone, Process_IO and CommCompleteEx are not reached.
            Wdone = -1
            Exit Sub
        End If
        RespFunctionType = TmpBytes(1)
        ' Q is the next 1-based slot in CModData.
        Q = 1

        If m_PLCType = EnPLCType.EnStdModbus Then
            ReadAdd = Offset + 1
            If RespFunctionType > 2 And RespFunctionType < 5 Then
                ' Register data starts at byte 3, after slave, function and byte count. Two
                ' registers make a 9-byte frame, CRCLen 7, and DataCounter 4 and 6 read bytes 3-4
                ' and 5-6.
                For DataCounter = 4 To (CRCLen) Step 2
                    'do analog and Longs
                    HiData = TmpBytes(DataCounter - 1)
                    HiData = HiData * 256
                    LowData = TmpBytes(DataCounter)
                    CModData(Q) = HiData + LowData
                    Select Case RespFunctionType
                        Case 4
                            If ModExAddMode Then
                                ' The reference is rebuilt from the request's Offset: offset 9
                                ' with function 3 gives 40010, or 400010 in extended mode.
                                RespAddr = Offset + 1 + 300000
                            Else
                                RespAddr = Offset + 1 + 30000

                            End If
                        Case 3
                            If ModExAddMode Then
                                RespAddr = Offset + 1 + 400000
                            Else
                                RespAddr = Offset + 1 + 40000
                            End If
                    End Select

                    Q = Q + 1
                    ReadAdd = ReadAdd + 1
                Next

            End If
        ElseIf m_PLCType = EnPLCType.EnType2 Then

            ' In this PLC type Offset already is the address, so no range base is added.
            ReadAdd = Offset
            RespAddr = Offset
            If ModFuncEx > 2 And ModFuncEx < 8 Then
                Select Case ModFuncEx
                    Case 3 'words
                        For j_count = 4 To CRCLen Step 2
                            'do analog and Longs
                            HiData = TmpBytes(j_count - 1)
                            HiData = HiData * 256
                            LowData = TmpBytes(j_count)
                            CModData(Q) = HiData + LowData
                            RespAddr = Offset
                            Q = Q + 1
                            ReadAdd = ReadAdd + 1

                        Next
                    Case 5  'long floats
                        ' Each value takes four bytes, passed to ByteToLong; the returned Integer
                        ' is stored.
                        For j_count = 4 To CRCLen Step 4

                            Data(0) = TmpBytes(j_count - 1)
                            Data(1) = TmpBytes(j_count)
                            Data(2) = TmpBytes(j_count + 1)
                            Data(3) = TmpBytes(j_count + 2)
                            tmpInt1 = ByteToLong(Data, TmpFloatData)
                            CModData(Q) = tmpInt1

                            Q = Q + 1 '
                            ReadAdd = ReadAdd + 1
                        Next
                        'end of the data type
                    Case 7 'deci floats
                        ' Each value is two words, the first taken as the high word, combined by
                        ' LongFloatToDec.
                        For j_count = 4 To CRCLen Step 4
                            'HIword
                            HiData = TmpBytes(j_count - 1)
                            HiData = HiData * 256
                            LowData = TmpBytes(j_count)
                            HiData1 = HiData + LowData
                            'low word
                            HiData = TmpBytes(j_count + 1)
                            HiData = HiData * 256
                            LowData = TmpBytes(j_count + 2)
                            LowData1 = HiData + LowData
                            DecData = LongFloatToDec(HiData1, LowData1)
                            CModData(Q) = DecData

                            Q = Q + 1 '
                            ReadAdd = ReadAdd + 1
                        Next


                End Select

            End If
        End If
        Dim Cnt As Short


        If RespFunctionType < 3 Then

            ' Bit replies: each data byte from index 3 fills eight slots via bit_value. 10 coils
            ' give 2 data bytes, CRCLen 5 and CModData(1) to (16).
            For Cnt = 4 To CRCLen Step 1

                ReadData = TmpBytes(Cnt - 1)
                For Cnt1 As Short = 0 To 7

                    CModData(Q + Cnt1) = bit_value(ReadData, Cnt1)
                    Select RespFunctionType

                        Case Is = 1

                        Case Is = 2

                    End Select
                Next
                Q = Q + 8
                ReadAdd = ReadAdd + 8
            Next
        End If


wendcrcerror:
        ' Reached after a read reply or a CRC error; setting Rdone releases writers waiting on it.
        Rdone = -1
        Rpending = 0
        RespTimer = Now()
        ' RespDiffTime is the whole seconds between RWTimer and this reply.
        RespDiffTime = DateDiff(DateInterval.Second, RWTimer, RespTimer)
        '-----------------------------------------------------------------------


        If RespModErr = 0 Then
            Process_IO()
            ModCommComplete = True
            ' Data bytes are CRCLen - 3, two per register: CRCLen 7 gives 2. Type2 long and deci
            ' floats use two registers per value, so the count is halved.
            Res = CShort((CRCLen - 3) / 2)
            If m_PLCType = EnPLCType.EnType2 And (ModFuncEx = 5 Or ModFuncEx = 7) Then
                Res = CShort(Res / 2)
            End If
            Select Case RespFunctionType
                Case 1
                    RespAddr = Offset + 1
                    ' Bit replies pad to whole bytes, so the count comes from NumOfPtsToRead
                    ' rather than from the byte count.
                    Res = NumOfPtsToRead
                Case 2
                    If ModExAddMode Then
                        RespAddr = Offset + 1 + 100000
                    Else
                        RespAddr = Offset + 1 + 10000

                    End If
                    Res = NumOfPtsToRead
            End Select



            'add the unit iD to the address to return
            Val1 = TmpBytes(0)
            ResponseStr = CStr(Val1) & ";" & RespAddr
            ' Pub_ioType 5 passes each value through LongToSIgnedInt. Types 2 and 3 merge pairs,
            ' and the other types leave CModData as decoded.
            If Pub_ioType <> 2 And Pub_ioType <> 3 Then
                For RC = 1 To Res
                    If Pub_ioType = 5 Then 'option 5
                        LongToSIgnedInt(CModData(RC), TempIntData)
                        CModData(RC) = TempIntData
                    End If
                Next
            Else 'half floats
                ' Each pair becomes one value: the second is divided by 10000 and added to the
                ' first, so 12 and 3456 give 12 + 0.3456. Results stay at odd indexes 1, 3, 5 and
                ' Res is halved.
                DataPntr = 1
                For RC = 1 To Res / 2
                    HFData = CDbl(CModData(DataPntr + 1)) / 10000
                    CModData(DataPntr) = CModData(DataPntr) + HFData
                    DataPntr = DataPntr + 2
                Next
                Res = Res / 2
            End If


            ' When ReadScanLast is set, this reply raises no events, and the flag is reset below.
            If Not ReadScanLast Then
                LenMsg = CRCLen + 2
                For Rey = 0 To LenMsg - 1
                    tmpResp(Rey) = TmpBytes(Rey)
                Next
                If m_TriggerSendRecMessageEvent Then
                    RaiseEvent CommRecBytes(tmpResp, LenMsg)
                End If
                RaiseEvent CommCompleteEx(CModData, RespAddr, Res, ErrorStr, RespStatus)
            End If

            ReadScanLast = False
            ErrorStr = ""
            ReadScanLast = False
        Else
            ' Only a CRC error leads here. Nothing was decoded, so Res and RespAddr are still 0,
            ' and handlers get ErrorStr "CRC error" with RespStatus 245.
            If m_TriggerSendRecMessageEvent Then
                RaiseEvent CommRecBytes(tmpResp, LenMsg)
            End If
            RaiseEvent CommCompleteEx(CModData, RespAddr, Res, ErrorStr, RespStatus)
        End If

    End Sub



    Private Sub ReadMRegRespmbp()
    End Sub

    ''' <summary>
    ''' Called once a reply is decoded. The values already wait in CModData for ReadData, IOData
    ''' and CommCompleteEx, so nothing more is done here.
    ''' </summary>
    Private Sub Process_IO()
    End Sub


End Class
