' Acts as a Modbus slave on the serial port MSComm2 and also holds numeric conversions for
' register data. ReadModSlvResp waits for a request and reads it in full. It checks the LRC or CRC
' and the slave address, and copies written coils or registers into ModData. It then calls
' RespModSlv_rtu, which builds the reply and sends it in RTU or ASCII form. ModData is indexed by
' one-based references such as 40001, and ModDataRangeValid checks those ranges. The flags Rdone,
' Wdone and RespModErr and the timer RWTimer pass state between the routines, and the closing
' events report each frame, including ones that fail checks.
Partial Public Class ModComTCP
    Inherits System.Windows.Forms.UserControl

    ' *******************COMMENT****************************
    'TOP TO BOTTOM IS A PROCESS.
    ' EACH TOP TO BOTTOM DEFINES A DIFFERENT SECTION OF ALGO.
    'FUNCTINOAL BLOCKS CAN BE VERY WELL MADE IN SUBROUTINES.
    '****************************************************

    'Modbuscom TCP members

    '**************PRIVATE VARIABLES

    'Maintenance var

#Region "RespModSlv Function for Slave"

    '*****Subroutine read data from Msgbuffers sent by PLC at Modbus

    ''''''************************************POLL RESP MASTER

    Private Sub ReadModSlvResp()
        ' Handles one incoming request from start to finish. A failed checksum or a BadFrame check
        ' sets RespModErr and ends in Rejected's error branch. A good frame for this slave is
        ' answered and then reaches the success branch. A frame for another address jumps to
        ' Rejected with no reply. Type2 devices take the RejectedT2 path instead.
        Dim TimeToExit As Long
        Dim ModFun As Short
        Dim StartAdd As Integer

        Dim k As Short
        Dim RegCnt As Short
        Dim CopyIdx As Short
        Dim tempi As Short
        Dim tempj As Short
        Dim tempI2 As Integer
        Dim tempI3 As Integer
        Dim tempHi As Integer
        Dim tempLo As Integer
        Dim RcvSz As Short

        Dim NumOfRegs As Short
        Dim X1 As Short
        Dim crcout1 As Byte
        Dim crcout2 As Byte

        Dim RcvLrc As Integer
        Dim Lrc As Integer

        Dim DataMod As Integer

        Dim WriteType As Boolean

        Dim LRCTimer As DateTime
        Dim i As Short

        Dim I_reg As Integer
        Dim CModRcv() As Integer
        Dim ModRcvSize As Short

        Dim Wchar(200) As Byte
        Dim Wchar_final(155) As Byte
        Dim Messages(4) As Byte
        Dim RcvBuff() As Byte
        Dim MsgUB As Short
        Dim MantissaHigh As Integer
        Dim MantissaLow As Integer
        Dim ModPLCAdd As Short
        Dim BrdAdd As Integer
        Dim BrdType As Short
        Dim CModDataFMTR() As Object
        Dim RespSrcPLCAdd As Short
        Dim RespSrcAddK As Object
        Dim CurAdd As Integer
        Dim DemoMsg As String
        Dim Message_Type As Integer
        Dim Resp_DecDbl As Double

        ' Cleared first, because the Rejected block chooses its event branch from this flag alone.
        RespModErr = False

        '----------------For Demo Checking----------------

        If PLCComm.ProtectOnSlv = -1 Then
            ' When ProtectOnSlv is -1, a request that arrives more than two hours after DemoTime
            ' shows a message box and is left unread in the port.
            If DateDiff(DateInterval.Hour, CDate(PLCComm.DemoTime), Now()) > 2 Then
                DemoMsg = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(DemoMsg, MsgBoxStyle.OkOnly)
                Exit Sub
            End If
        End If


        ' ModBusModePub = EnModBusMode.SlaveAscii is handled as ASCII, the same as EnModBusMode.Ascii.
        If ModBusModePub = EnModBusMode.SlaveAscii Then
            ' ASCII requests wait for more than 16 characters and pump Windows messages while
            ' waiting. TimeToExit counts whole seconds from LRCTimer, so the wait gives up only
            ' when it reaches 2.
            LRCTimer = Now
            Do Until (MSComm2.BytesToRead > 16) Or (TimeToExit > 1)
                TimeToExit = DateDiff(DateInterval.Second, LRCTimer, Now)
                System.Windows.Forms.Application.DoEvents()
            Loop
        Else
            ' Binary frames wait for more than 7 bytes, which the shortest 8-byte request fills.
            ' This loop does not pump messages.
            LRCTimer = Now
            Do Until (MSComm2.BytesToRead > 7) Or (TimeToExit > 1)
                TimeToExit = DateDiff(DateInterval.Second, LRCTimer, Now)
            Loop

        End If


        ' On this timeout no error is recorded and no event is raised, and RespModErr stays False.
        If TimeToExit > 1 Then Exit Sub


        ' Reads at most the 201 bytes that Wchar holds, and RcvSz counts the bytes held so far.
        tempI3 = Math.Min(MSComm2.BytesToRead, Wchar.Length)
        RcvSz = tempI3

        MSComm2.Read(Wchar, 0, tempI3)
        '**************************************

        ' An ASCII request is read whole, up to its closing CR LF: functions 15 and 16 run past the
        ' first 17 characters.
        If (m_ModBusMode = EnModBusMode.Ascii) Or (ModBusModePub = EnModBusMode.SlaveAscii) Then
            LRCTimer = Now
            ' Stops at the line feed, when Wchar is full, or at the same seconds limit. Each read
            ' is capped by the space left, so RcvSz cannot pass 201.
            Do Until (Wchar(RcvSz - 1) = 10) Or (RcvSz = Wchar.Length) Or (TimeToExit > 1)
                If MSComm2.BytesToRead > 0 Then RcvSz += MSComm2.Read(Wchar, RcvSz, Math.Min(MSComm2.BytesToRead, Wchar.Length - RcvSz))
                TimeToExit = DateDiff(DateInterval.Second, LRCTimer, Now)
            Loop
        End If

        ' In a binary frame, byte 1 is the function code. Only functions 15 and 16 carry a byte
        ' count in byte 6 that fixes how long the frame must be.
        ModFun = Wchar(1)
        If (ModFun = 15) Or (ModFun = 16) Then
            tempHi = Wchar(4)
            tempHi *= 256
            tempLo = Wchar(5)
            ' Bounds the frame against the 201-byte buffer before anything is indexed by it. The
            ' frame is 9 header and checksum bytes plus the byte count in byte 6, so 10 registers
            ' need 29 bytes and 10 coils 11.
            If Wchar(6) + 9 > Wchar.Length Then GoTo BadFrame
            NumOfRegs = tempHi + tempLo

            ' tempj is the full frame length implied by the byte count. tempI2 is one less than
            ' the missing bytes, so the wait ends once all of them are waiting.
            tempj = 9 + Wchar(6)
            If RcvSz < tempj Then
                tempI2 = (tempj - RcvSz) - 1
                LRCTimer = Now
                Do Until (MSComm2.BytesToRead > tempI2) Or (TimeToExit > 1)
                    TimeToExit = DateDiff(DateInterval.Second, LRCTimer, Now)
                Loop

                ' The rest goes after the bytes already read.
                tempI3 = Math.Min(MSComm2.BytesToRead, tempj - RcvSz)
                ' After the copy, RcvSz is set to tempj, so the checksum step below treats the
                ' frame as complete.
                ReDim RcvBuff(tempI3 - 1)
                MSComm2.Read(RcvBuff, 0, tempI3)

                MsgUB = UBound(RcvBuff)
                For CopyIdx = 0 To MsgUB
                    Wchar(RcvSz + CopyIdx) = RcvBuff(CopyIdx)
                Next
                RcvSz = tempj
            End If
        End If
        ''****************
        tempi = 7
        If (m_ModBusMode = EnModBusMode.Ascii) Or (ModBusModePub = EnModBusMode.SlaveAscii) Then
            ' In ASCII, RcvSz - 3 leaves out the colon and the CR LF. A 17-character read request
            ' therefore gives tempi 14 hex characters, which is 7 bytes.
            tempi = RcvSz - 3
            PLCComm.CAscToBinary(Wchar, tempi)
            Lrc = MakeLRCBytes(Wchar, tempi)

            ' After PLCComm.CAscToBinary, the received LRC is taken from index 14 / 2 - 1 = 6 in
            ' that example. tempi then becomes that index, which is the byte count without the
            ' LRC.
            RcvLrc = Wchar(CInt((tempi / 2) - 1))
            tempi = (tempi / 2) - 1
            If RcvLrc <> Lrc Then
                ' Error 245 marks a checksum mismatch. Rdone and Wdone are set True, and ModDone
                ' then leads to the error branch at Rejected.
                PLCComm.recorderror(245)
                Rdone = True
                Wdone = True
                RespModErr = True
                GoTo ModDone
            End If

        Else
            ' In RTU the last two bytes are the CRC, compared with crcout1 and crcout2 in that
            ' order. tempi stays as the byte count without the CRC, which Rejected uses later.
            tempi = RcvSz - 2
            Lrc = Crc.crc_verVb(Wchar, tempi, crcout1, crcout2)
            If (crcout1 <> Wchar(tempi)) Or (crcout2 <> Wchar(tempi + 1)) Then
                PLCComm.recorderror(245)
                Rdone = True
                Wdone = True
                RespModErr = True
                GoTo ModDone
            End If
        End If


        ' Type2 devices skip the address check. Any other type answers only frames whose byte 0
        ' equals PLCAdd, and other addresses go to Rejected without a reply.
        If m_PLCType = EnPLCType.EnType2 Then GoTo RejectedT2
        If PLCAdd <> Wchar(0) Then GoTo Rejected '--------------

        ModFun = Wchar(1)
        tempHi = Wchar(2)
        tempHi *= 256
        tempLo = Wchar(3)
        StartAdd = tempHi + tempLo


        ' Turns the zero-based address in the frame into the one-based reference that indexes
        ' ModData. Coils start at 1, inputs at 10001, input registers at 30001 and holding
        ' registers at 40001, so a function 3 request for address 0 uses ModData(40001). Other
        ' function codes leave StartAdd as read and match none of the blocks below.
        Select Case ModFun
            Case 1
                WriteType = False
                StartAdd = StartAdd + 0 + 1


            Case 2
                WriteType = False
                StartAdd = StartAdd + 10000 + 1


            Case 4
                WriteType = False
                StartAdd = StartAdd + 30000 + 1


            Case 3
                WriteType = False
                StartAdd = StartAdd + 40000 + 1


            Case 5
                WriteType = True
                StartAdd = StartAdd + 0 + 1


            Case 6
                WriteType = True
                StartAdd = StartAdd + 40000 + 1


            Case 15
                WriteType = True
                StartAdd = StartAdd + 0 + 1

            Case 16
                WriteType = True
                StartAdd = StartAdd + 40000 + 1

        End Select


        If (ModFun > 0) And (ModFun < 5) Then
            tempHi = Wchar(4)
            tempHi *= 256
            tempLo = Wchar(5)
            ' A count above Short.MaxValue would not fit NumOfRegs, so it is rejected as a bad
            ' frame.
            If tempHi + tempLo > Short.MaxValue Then GoTo BadFrame
            NumOfRegs = tempHi + tempLo
            ' For coil and input reads, a count of 0 is range-checked as 8 entries, because the
            ' reply still packs one full byte of 8 coils for it.
            If Not ModDataRangeValid(StartAdd, If((NumOfRegs = 0) And (ModFun < 3), 8, NumOfRegs)) Then GoTo BadFrame
            'DataMod is used in RespModslv routine.
            RespModSlv_rtu(StartAdd, NumOfRegs, DataMod, WriteType, ModFun)

        End If

        If (ModFun = 5) Or (ModFun = 6) Then
            If Not ModDataRangeValid(StartAdd, 1) Then GoTo BadFrame
            tempHi = Wchar(4)
            tempHi *= 256
            tempLo = Wchar(5)
            DataMod = tempHi + tempLo

            ' Function 5 stores 1 only for FF00 and 0 for any other word. DataMod is then restored
            ' to the raw word, so the reply echoes the request. Function 6 stores the word as
            ' sent.
            If ModFun = 5 Then
                tempI2 = DataMod
                If DataMod = 65280 Then 'FF00 hexa.
                    DataMod = 1
                Else
                    DataMod = 0
                End If
                ModData(StartAdd) = DataMod
                DataMod = tempI2

            Else
                ModData(StartAdd) = DataMod

            End If
            'DataMod is used in RespModslv routine.
            RespModSlv_rtu(StartAdd, NumOfRegs, DataMod, WriteType, ModFun)

        End If
        '**************
        If (ModFun = 15) Or (ModFun = 16) Then

            RegCnt = 0

            tempHi = Wchar(4)
            tempHi *= 256
            tempLo = Wchar(5)
            NumOfRegs = CShort(tempHi + tempLo)
            X1 = Wchar(6)
            ' The data starts at byte 7. Function 16 takes one big-endian word per register, so a
            ' count of 2 writes the words from bytes 7-8 and 9-10. Function 15 stores coil k as 1
            ' or 0 from bit k Mod 8 of data byte k \ 8.
            If Not ModDataRangeValid(StartAdd, NumOfRegs) Then GoTo BadFrame

            ' bit_value gets the data byte and the bit position. For example, coil 10 reads bit 2
            ' of Wchar(8).
            If ModFun = 15 Then
                For k = 0 To NumOfRegs - 1
                    ModData(StartAdd + k) = bit_value(Wchar(7 + k \ 8), k Mod 8)
                Next
            Else
                ' k steps through byte offsets 0, 2, 4 and so on, while RegCnt counts registers.
                ' DataMod ends holding the last register's value.
                For k = 0 To (NumOfRegs * 2) - 1 Step 2

                    tempHi = Wchar(7 + k)
                    tempHi *= 256
                    tempLo = Wchar(k + 8)
                    DataMod = tempHi + tempLo

                    ModData(StartAdd + RegCnt) = DataMod
                    RegCnt += 1
                Next
            End If

            RespModSlv_rtu(StartAdd, NumOfRegs, DataMod, WriteType, ModFun)

        End If
        '******
ModDone:
        ' Common end for answered frames and for errors. Rpending is cleared, and RespDiffTime
        ' becomes the whole seconds between RWTimer, set after the last reply was sent, and now.
        Rdone = True
        Rpending = 0

        RespTimer = Now()
        RespDiffTime = DateDiff(DateInterval.Second, RWTimer, RespTimer)

        GoTo Rejected '----------

BadFrame:
        ' Malformed or out-of-range frames get the same error 245 as checksum failures, and no
        ' reply is sent.
        PLCComm.recorderror(245)
        Rdone = True
        Wdone = True
        RespModErr = True
        GoTo ModDone

RejectedT2:

        '***************************************************
        ' THE PROGRAM WILL REACH THIS POINT WHEN PLCTYPE=WEIGHER
        ' NEW FMTR ROUTINES
        ReDim CModDataFMTR(400)

        ' There is no address check here: every frame is decoded and passed, with its own slave
        ' address ModPLCAdd, to RespModSlv_rtuFMTR. StartAdd stays zero-based, because this path
        ' adds no reference offset.
        ModPLCAdd = Wchar(0)

        ModFun = Wchar(1)

        tempHi = Wchar(2)
        tempHi *= 256
        tempLo = Wchar(3)
        StartAdd = tempHi + tempLo
        RespSrcAddK = ModPLCAdd & ";" & StartAdd

        Select Case ModFun
            Case 1
                WriteType = False


            Case 2
                WriteType = False

            Case 4
                WriteType = False

            Case 3
                WriteType = False


            Case 5
                WriteType = True

            Case 6
                WriteType = True

            Case 15
                WriteType = True


            Case 16
                WriteType = True


        End Select

        ' The thousands digit of the start address picks the data kind. A digit of 1, 3, 5 or 7
        ' sets BrdType to that digit, and any other digit, 0 included, leaves it 0. For example,
        ' StartAdd 5002 gives BrdAdd 5 and BrdType 5.
        BrdAdd = StartAdd \ 1000
        Select Case BrdAdd
            Case 0

            Case 1
                BrdType = 1
            Case 3
                BrdType = 3
            Case 5
                BrdType = 5
            Case 7
                BrdType = 7
        End Select


        If (ModFun > 0 And ModFun < 5) Then
            'Get   no. of words from msg

            tempHi = Wchar(4)
            tempHi *= 256
            tempLo = Wchar(5)
            ' Read requests here get only the count check, with no ModData range check.
            If tempHi + tempLo > Short.MaxValue Then GoTo BadFrame
            NumOfRegs = CShort(tempHi + tempLo)

            'DataMod is used in RespModslv routine.
            RespModSlv_rtuFMTR(ModPLCAdd, StartAdd, NumOfRegs, DataMod, WriteType, ModFun, BrdType)

        End If

        If (ModFun = 5) Or (ModFun = 6) Then
            NumOfRegs = 1
            If Not ModDataRangeValid(StartAdd, 1) Then GoTo BadFrame

            tempHi = Wchar(4)
            tempHi *= 256
            tempLo = Wchar(5)
            DataMod = tempHi + tempLo


            ' The coil and register values are handled as in the standard path, with the value
            ' also placed in CModDataFMTR(1). ModData is indexed by the raw StartAdd.
            If ModFun = 5 Then

                tempI2 = DataMod
                If DataMod = 65280 Then 'FF00 HEXA for Forcing 0N Coil.
                    DataMod = 1
                Else
                    DataMod = 0
                End If
                CModDataFMTR(1) = DataMod

                ModData(StartAdd) = DataMod
                DataMod = tempI2

            Else
                'Write Reg.

                ModData(StartAdd) = DataMod
                CModDataFMTR(1) = DataMod

            End If
            'DataMod is used in RespModslv routine.
            RespModSlv_rtuFMTR(ModPLCAdd, StartAdd, NumOfRegs, DataMod, WriteType, ModFun, BrdType)

        End If
        '**************
        If (ModFun = 15) Or (ModFun = 16) Then

            tempHi = Wchar(4)
            tempHi *= 256
            tempLo = Wchar(5)
            NumOfRegs = CShort(tempHi + tempLo)
            X1 = Wchar(6)

            RegCnt = 0


            ' Walks the data in steps of 4 bytes, but each step overwrites CModDataFMTR(1), so
            ' only the last value decoded remains. BrdType 5 reads four big-endian bytes as a
            ' signed 32-bit value. BrdType 7 passes two big-endian words to LongFloatToDec. Other
            ' types store nothing.
            For k = 0 To NumOfRegs - 1 Step 4
                DataMod = tempHi + tempLo

                If BrdType = 5 Then 'SHORT TWO REAL..

                    Messages(0) = Wchar(k + 7)
                    Messages(1) = Wchar(k + 8)
                    Messages(2) = Wchar(k + 9)
                    Messages(3) = Wchar(k + 10)
                    I_reg = ByteToLong(Messages, Resp_DecDbl)
                    CModDataFMTR(1) = I_reg
                ElseIf BrdType = 7 Then 'LONGFLOAT.

                    tempHi = Wchar(7 + k)
                    tempHi *= 256
                    tempLo = Wchar(8 + k)
                    MantissaHigh = tempHi + tempLo

                    tempHi = Wchar(9 + k)
                    tempHi *= 256
                    tempLo = Wchar(10 + k)
                    MantissaLow = tempHi + tempLo


                    CModDataFMTR(1) = LongFloatToDec(MantissaHigh, MantissaLow)

                End If

                RegCnt += 1
            Next
            'DataMod is used in RespModslv routine.
            RespModSlv_rtuFMTR(ModPLCAdd, StartAdd, NumOfRegs, DataMod, WriteType, ModFun, BrdType)

        End If
        '*******
        Rdone = True
        Rpending = 0

        RespTimer = Now()
        RespDiffTime = DateDiff(DateInterval.Second, RWTimer, RespTimer)

        '''''***********************************************************
Rejected: 'Rejected message
        CurAdd = StartAdd

        ' CModRcv has 156 slots, and the raw frame copied into it is capped at that size.
        ReDim CModRcv(155)


        If RespModErr = False Then

            ModCommComplete = True

            ' NumOfRegs is recomputed from tempi as (tempi - 3) / 2. For example, an 8-byte RTU
            ' frame leaves tempi at 6, and CShort(1.5) rounds to 2.
            NumOfRegs = CShort((tempi - 3) / 2)

            RespSrcPLCAdd = Wchar(0)
            RespSrcAddK = RespSrcPLCAdd & ";" & CurAdd

            Message_Type = ModFun

            RaiseEvent CommCompleteEx(CModData, CurAdd, NumOfRegs, ErrorStr, RespStatus)


            ''''''******************* New Part for defining CmodRcv.

            ModRcvSize = CShort(tempi + 2)
            ' ModRcvSize is tempi + 2, which in RTU equals the received length including the CRC.
            ' It is capped at 156.
            If ModRcvSize > CModRcv.Length Then ModRcvSize = CModRcv.Length
            For i = 0 To ModRcvSize - 1

                CModRcv(i) = Wchar(i)
            Next

            ' CommRecBytes is raised only when m_TriggerSendRecMessageEvent is True.
            If (m_TriggerSendRecMessageEvent = True) Then

                RaiseEvent CommRecBytes(CModRcv, ModRcvSize)
            End If

        Else
            'To send received bytes, even when not completed succ.

            ModRcvSize = CShort(tempi + 2)
            If ModRcvSize > CModRcv.Length Then ModRcvSize = CModRcv.Length
            For i = 0 To ModRcvSize - 1

                CModRcv(i) = Wchar(i)
            Next

            If (m_TriggerSendRecMessageEvent = True) Then

                RaiseEvent CommRecBytes(CModRcv, ModRcvSize)
            End If


            ' The error branch reports the raw bytes first and then raises CommCompleteEx with the
            ' same arguments as the success branch. ModCommComplete is not set here.
            Message_Type = -2
            RaiseEvent CommCompleteEx(CModData, CurAdd, NumOfRegs, ErrorStr, RespStatus)

        End If
        '**************

    End Sub

    ''' <summary>
    ''' Checks that Count entries starting at FirstAdd lie inside ModData. The sum is taken as Long,
    ''' so a large count cannot overflow. With ModData of length 40011 and FirstAdd 40001, a Count
    ''' of 10 passes and 11 fails. A missing ModData fails every check.
    ''' </summary>
    Private Function ModDataRangeValid(ByVal FirstAdd As Integer, ByVal Count As Integer) As Boolean
        If ModData Is Nothing Then Return False
        Return (FirstAdd >= 0) AndAlso (Count >= 0) AndAlso (CLng(FirstAdd) + Count <= ModData.Length)
    End Function

#End Region

#Region "Emulated DL240 PLC,"

    '****************************************RESPMODSLAVE

    ' THIS ROUTINE WILL EXECUTE THE RESPONSE TO MODBUS FUNCTIONS
    '

    '****************************************RESPMODSLAVE


    Private Sub RespModSlv_rtu(ByRef Address As Integer, ByRef NumOfRegs As Short, ByRef DataMod As Integer, ByRef WriteType As Boolean, ByRef WModFunc As Short)


        ' Builds and sends the reply to a request already applied to ModData. Address is the
        ' one-based reference from ReadModSlvResp, and its ten-thousands digit sets Offset back to
        ' the zero-based address and sets the shared MOD_FUNC field. Read replies carry the data,
        ' write replies echo the address and the value or count, and the frame goes out as ASCII
        ' or RTU with its checksum.
        Dim k As Short
        Dim LSB As Short
        Dim BaseAdd As Short
        Dim ByteVal As Short
        Dim BitVal As Integer
        Dim BitPos As Short
        Dim NumOfbytes As Short
        Dim tempj As Short

        Dim temp_SendbuffVB As String
        Dim CrcVal As Integer

        Dim temp As String
        Dim TempByte1 As Byte
        Dim TempByte2 As Byte

        Dim tempi As Short
        Dim tempI3 As Short
        Dim tempAsc As Short
        Dim tempS1 As Short

        Dim TempSendBuff(125) As Byte

        ModemInitMode = False       'already executing Slave directly.


        ' The slave address in the reply is PLCAdd made positive.
        LSB = PLCAdd
        If LSB < 0 Then LSB *= -1


        ' No reply is sent while Wnext is True.
        If Wnext = True Then Exit Sub


        Dim RWtimeT As DateTime

        RWtimeT = Now

        If Wdone = False Then
            System.Windows.Forms.Application.DoEvents()
            If DateDiff(DateInterval.Second, RWtimeT, Now()) > 2 Then
                Wdone = True
            End If

        End If

        RWtimeT = Now
        If Rdone = False Then
            System.Windows.Forms.Application.DoEvents()
            If DateDiff(DateInterval.Second, RWtimeT, Now()) > 2 Then
                RWdoneCnts += 1
                Rdone = True
                If RWdoneCnts > 999 Then RWdoneCnts = 0
            End If
        End If


        ''FIRST ASSEMBLE MODBUS MESSAGE
        ''ADDRESS
        tempj = 7
        'RESPONSE STRING

        reply = ""
        ' For example, Address 40005 gives ModAdd 4, Offset 4 and MOD_FUNC 3. ByteVal is the
        ' number of bytes needed for NumOfRegs bits, so 10 coils need 2.
        ModAdd = CShort(Address \ 10000)

        Select Case ModAdd

            Case 0      ' 0-9999 00000 COILS 01 and 05
                Offset = Address - 1
                ByteVal = ((NumOfRegs - 1) \ 8) + 1
                tempj = (ByteVal * 1) + 5
                MOD_FUNC = 1


            Case 1      ' 1-0000 10000 INPUT STATUS 02
                Offset = Address - 10001
                ByteVal = ((NumOfRegs - 1) \ 8) + 1
                tempj = (ByteVal * 1) + 5
                MOD_FUNC = 2


            Case 3      ' 3-0000 30000 INPUT REGISTERS 04
                Offset = Address - 30001
                tempj = (NumOfRegs * 2) + 5
                MOD_FUNC = 4


            Case 4      ' 4-0000 40000 HOLDING REGISTERS 03 and 06
                Offset = Address - 40001
                tempj = (NumOfRegs * 2) + 5
                MOD_FUNC = 3


        End Select


        If WriteType = False Then
            TempSendBuff(0) = LSB
            TempSendBuff(1) = WModFunc


            If (WModFunc = 1) Or (WModFunc = 2) Then


                'GET THE NUMBER OF BYTES INVOLVED
                NumOfbytes = ByteVal
                ' A reply that would not fit the 126-byte buffer, counting 5 bytes of header and
                ' checksum, is dropped without an answer. For registers this means a count above
                ' 60.
                If NumOfbytes + 5 > TempSendBuff.Length Then Exit Sub

                TempSendBuff(2) = CByte(NumOfbytes)

                'STORE THE DATA TO BE SENT
                BaseAdd = Address
                ' Packs coils least significant bit first: ModData(Address) goes to bit 0 of byte
                ' 3, the next coil to bit 1, and so on. BitVal counts packed coils across bytes
                ' and ends both loops at NumOfRegs. TempSendBuff starts zeroed, so only set bits
                ' need to be Or'ed in.
                For k = 3 To (NumOfbytes + 2)
                    For BitPos = 0 To 7
                        If ModData(BaseAdd + BitPos) = 1 Then
                            TempSendBuff(k) = TempSendBuff(k) Or CLng(2 ^ BitPos)

                        End If
                        BitVal += 1
                        If BitVal = NumOfRegs Then Exit For

                    Next

                    If BitVal = NumOfRegs Then Exit For
                    BaseAdd += 8
                Next

                tempj = 2

                For tempi = 1 To NumOfbytes

                Next


                ' tempI3 is the reply length before the checksum: 3 header bytes plus the data.
                tempI3 = 3 + NumOfbytes
            Else

                If (NumOfRegs * 2) + 5 > TempSendBuff.Length Then Exit Sub
                NumOfbytes = NumOfRegs * 2
                TempSendBuff(2) = CByte(NumOfbytes)

                tempj = 3

                ' Each register goes out high byte first, so the CByte conversions need values
                ' from 0 to 65535.
                For tempi = 0 To NumOfRegs - 1
                    TempSendBuff(tempj) = CByte(ModData(Address + tempi) \ 256)
                    TempSendBuff(tempj + 1) = CByte(ModData(Address + tempi) Mod 256)
                    tempj += 2
                Next
                tempI3 = 3 + (NumOfRegs * 2)
            End If

        Else 'WRITE TYPE IS = TRUE
            ' Write replies echo the zero-based address. Functions 5 and 6 echo the raw value, so
            ' a coil written with FF00 comes back as FF00. Functions 15 and 16 echo the count.
            ' Every write reply is 6 bytes before the checksum.
            TempSendBuff(0) = LSB
            TempSendBuff(1) = WModFunc
            TempSendBuff(2) = CByte(Offset \ 256)
            TempSendBuff(3) = CByte(Offset Mod 256)
            If (WModFunc = 5) Or (WModFunc = 6) Then
                TempSendBuff(4) = CByte(DataMod \ 256)
                TempSendBuff(5) = CByte(DataMod Mod 256)
            End If

            If (WModFunc = 15) Or (WModFunc = 16) Then
                TempSendBuff(4) = CByte(NumOfRegs \ 256)
                TempSendBuff(5) = CByte(NumOfRegs Mod 256)

            End If

            tempI3 = 6
        End If

        If (m_ModBusMode = EnModBusMode.Ascii) Or (ModBusModePub = EnModBusMode.SlaveAscii) Then

            ' An ASCII reply is a colon, then two upper-case hex digits per byte, then MakeLRC
            ' over that text, then CR LF.
            temp_SendbuffVB = ":"
            For tempAsc = 0 To tempI3 - 1

                temp_SendbuffVB = temp_SendbuffVB & Strings.Right("00" & Hex(TempSendBuff(tempAsc)), 2)
            Next

            temp_SendbuffVB = temp_SendbuffVB & MakeLRC(temp_SendbuffVB)
            temp_SendbuffVB = temp_SendbuffVB & vbCrLf

        Else
            ' In RTU the two CRC bytes are placed at tempI3 and tempI3 + 1, so the frame sent is
            ' tempI3 + 2 bytes long.
            CrcVal = Crc.crc_verVb(TempSendBuff, tempI3, TempByte1, TempByte2)

            temp = (Chr(TempByte1) & Chr(TempByte2))

            TempSendBuff(tempI3) = TempByte1
            TempSendBuff(tempI3 + 1) = TempByte2

        End If


        ' RWdoneTimer marks when the send starts and RWTimer when it ends. ReadModSlvResp measures
        ' RespDiffTime from RWTimer.
        RWdoneTimer = Now()

        If (m_ModBusMode = EnModBusMode.Ascii) Or (ModBusModePub = EnModBusMode.SlaveAscii) Then
            SendString(tempS1, temp_SendbuffVB)
        Else
            SendBytes(tempS1, TempSendBuff, (tempI3 + 2))
        End If

        RWTimer = Now()

    End Sub

    ''' <summary>
    ''' Copies NumOfReg entries from ModData, starting at reference Address, into MData(1) onward,
    ''' and a count of 0 copies one entry. MData needs NumOfReg + 1 slots, because index 0 is
    ''' unused.
    ''' </summary>
    Public Function ReadModData(ByRef Address As Object, ByRef MData As Object, Optional ByRef [NumOfReg] As Short = 0) As Object


        Dim tempi As Integer
        Dim i As Short


        tempi = CInt(Address)
        If (IsNothing(NumOfReg) = True) Then NumOfReg = 1
        If (NumOfReg = 0) Then NumOfReg = 1

        For i = 1 To NumOfReg
            MData(i) = ModData(tempi + i - 1)

        Next

    End Function

    ''' <summary>
    ''' Stores one value, converted with CInt, in ModData at reference Address.
    ''' </summary>
    Public Function SetModData(ByRef Address As Object, ByRef MData As Object) As Object
        Dim tempi As Integer


        tempi = CInt(Address)

        ModData(tempi) = CInt(MData)
    End Function


    ''' <summary>
    ''' DataArr is filled from index 1, as the decoder fills CModData.
    ''' </summary>
    Public Sub IOData(ByRef DataArr As Object(), ByRef Size_Renamed As Short)

        ' DataArr needs Size_Renamed + 1 slots, because index 0 is skipped.
        Dim i As Short

        For i = 1 To Size_Renamed
            DataArr(i) = CModData(i)
        Next

    End Sub

    ''' <summary>
    ''' Splits a Single into the two 16-bit words of a 32-bit float layout. The high word holds the
    ''' sign in bit 15, the exponent plus 127 in bits 7 to 14, and the top 7 mantissa bits below
    ''' that. The low word holds the 16 lower mantissa bits. Zero gives two zero words.
    ''' </summary>
    Public Function DecToLongFloat(ByRef Dec As Single, ByRef dlong1 As Integer, ByRef dlong2 As Integer) As Short


        'REPRESENTATION IN LONG FLOAT FORMAT OF THE FME (101.datafiles)
        'baseindex is converted to its decinal equivalent and displayed

        Dim Exp8 As Double
        Dim exp16 As Short
        Dim exp16H As Integer
        Dim mantissaR As Object
        Dim Mantb As Short
        Dim MA As Integer
        Dim MAS As Object
        Dim MTotal As Integer
        Dim expn As Short
        Dim MH As Integer
        Dim ML1 As Integer
        Dim Mantbin As Short

        Dim ML2 As Integer

        If Dec = 0 Then
            dlong1 = 0
            dlong2 = 0
            Exit Function
        Else
            mantissaR = System.Math.Abs(CDec(Dec))

            ' expn is the floor of log2 |Dec|. The loop then makes 23 - expn fraction bits, so MA
            ' shifted by that count plus MH is a 24-bit mantissa with its leading 1 in bit 23. For
            ' 1.0: exp16H is 127 * 128 = &H3F80 and MTotal is &H800000. Masking off the leading 1
            ' gives dlong1 &H3F80 and dlong2 0, while 2.5 gives &H4020 and 0.
            Exp8 = System.Math.Log(mantissaR) / System.Math.Log(2)


            expn = Int(Exp8)
            exp16 = expn + 127
            exp16H = exp16 * 128

            MA = Int(CDbl(mantissaR))
            mantissaR = mantissaR - MA        'finds out the  only fractional part.
            For Mantb = 1 To 23 - expn
                Mantbin += 1
                mantissaR = (mantissaR * 2.0)

                MH = (MH * 2) + Int(CDbl(mantissaR))
                mantissaR = mantissaR - Int(CDbl(mantissaR))

            Next
            MAS = MA * (2 ^ Mantbin)
            MTotal = MAS + (MH)
            ML1 = MTotal And 16711680 '&hFF0000, extracts the parts of 3 byte
            ML1 = ML1 \ 65536
            ML2 = MTotal And 65535

            ML1 = ML1 And &H7F
            dlong1 = exp16H Or ML1
            dlong2 = ML2
            ' The sign bit is set for negatives only after the magnitude has been encoded.
            If (Dec < 0) Then dlong1 = dlong1 Or &H8000
        End If
    End Function

    ''' <summary>
    ''' Reads ByteArr(0) to (3) as a big-endian 32-bit value. UnsignedLong gets the value in the
    ''' range 0 to 4294967295, and the return value is its two's-complement signed form. For
    ''' example, FF FF FF FE gives 4294967294 and -2.
    ''' </summary>
    Public Function ByteToLong(ByRef ByteArr() As Byte, ByRef UnsignedLong As Double) As Integer

        ' This function takes a 4 byte array and returns a signed
        ' and unsigned value
        Dim bit0 As Double = 2 ^ 8
        Dim bit1 As Double = 2 ^ 16
        Dim bit2 As Double = 2 ^ 24
        Dim bit31 As Double = 2147483647
        Dim bit32 As Double = 2 ^ 32

        Dim totalUnsigned As Double
        Dim totalSigned As Double
        Dim Temp1 As Double
        Dim Temp2 As Double
        Dim Temp3 As Double


        Temp3 = ByteArr(2) * bit0
        Temp2 = ByteArr(1) * bit1
        Temp1 = ByteArr(0) * bit2
        totalUnsigned = Temp1 + Temp2 + Temp3 + ByteArr(3)

        ' Check bit number 31 is 1 if it is then subtract 2^32
        If (ByteArr(0) And 128) <> 0 Then
            totalSigned = totalUnsigned - bit32
        Else
            totalSigned = totalUnsigned
        End If

        UnsignedLong = totalUnsigned
        ByteToLong = CInt(totalSigned)


    End Function



    ''' <summary>
    ''' Writes a 32-bit value as two big-endian words, low word first. For example, &amp;H12345678
    ''' fills StartByteIndex + 0 to + 3 with &amp;H56, &amp;H78, &amp;H12 and &amp;H34. Negatives
    ''' are first raised by 2^32 to their unsigned form. This byte order differs from the one
    ''' ByteToLong reads.
    ''' </summary>
    Public Sub LongToByte(ByRef LongVar As Integer, ByRef ByteArr() As Byte, ByRef StartByteIndex As Short)


        'Int value for 32 bits serves different purpose
        'Here it is used to defin integer
        Dim bit0 As Double = 2 ^ 8
        Dim bit1 As Double = 2 ^ 16
        Dim bit2 As Double = 2 ^ 24
        Dim bit31 As Double = 2147483647
        Dim bit32 As Double = 2 ^ 32

        Dim Temp As Double

        Dim result As Double
        Dim quotient As Double

        result = CDbl(LongVar)

        'CDBL CONVERTS ANY NUMBER TO DOUBLE
        If (result < 0) Then
            Temp = result + bit32
        Else
            Temp = result
        End If


        quotient = Temp / bit2
        quotient = Fix(quotient)
        ByteArr(StartByteIndex + 2) = CByte(quotient)
        Temp -= (quotient * bit2)



        quotient = Temp / bit1
        quotient = Fix(quotient)
        ByteArr(StartByteIndex + 3) = CByte(quotient)
        Temp -= (quotient * bit1)

        quotient = Temp / bit0
        quotient = Fix(quotient)
        ByteArr(StartByteIndex + 0) = CByte(quotient)
        Temp -= (quotient * bit0)

        ByteArr(StartByteIndex + 1) = CByte(Temp)
    End Sub

    ''' <summary>
    ''' Splits a 32-bit value into two unsigned 16-bit words, with the high word at StartByteIndex
    ''' and the low word at the next index. For example, -1 gives 65535 and 65535.
    ''' </summary>
    Public Sub LongToUInteger(ByRef LongVar As Integer, ByRef UIntegerArr() As Integer, ByRef StartByteIndex As Short)


        'Int value for 32 bits serves different purpose
        'Here it is used to defin integer
        Dim bit0 As Double = 2 ^ 8
        Dim bit1 As Double = 2 ^ 16
        Dim bit2 As Double = 2 ^ 24
        Dim bit31 As Double = 2147483647
        Dim bit32 As Double = 2 ^ 32

        Dim Temp As Double

        Dim result As Double
        Dim quotient As Double

        result = CDbl(LongVar)

        'CDBL CONVERTS ANY NUMBER TO DOUBLE
        If result < 0 Then
            Temp = result + bit32
        Else
            Temp = result
        End If


        quotient = Temp / bit1
        quotient = Fix(quotient)
        Temp -= (quotient * bit1)

        UIntegerArr(StartByteIndex) = CInt(quotient)
        UIntegerArr(StartByteIndex + 1) = CInt(Temp)
    End Sub

    ''' <summary>
    ''' Maps a signed 16-bit value to its unsigned form by adding 65536 to negatives, so -2 gives
    ''' 65534. Values from 0 to 32767 pass through unchanged.
    ''' </summary>
    Public Sub SignedIntToLong(ByRef SgnIntr As Object, ByRef Lng1 As Integer)


        'Int value for 32 bits serves different purpose
        'Here it is used to defin integer
        If SgnIntr < 0 Then
            Lng1 = 65536 + SgnIntr

        Else
            Lng1 = CInt(SgnIntr)
        End If

    End Sub

    ''' <summary>
    ''' Reverses SignedIntToLong: values from 32768 to 65535 become negative by subtracting 65536,
    ''' so 65534 gives -2.
    ''' </summary>
    Public Sub LongToSIgnedInt(ByRef Lng1 As Object, ByRef SgnIntr As Integer)
        If Lng1 > 32767 Then
            SgnIntr = CInt(Lng1 - 65536)
        Else
            SgnIntr = CInt(Lng1)
        End If

    End Sub


#End Region


End Class
