' Windows Forms user control that declares the public enumerations for data types, word order,
' serial ports, handshaking, RS-485, Modbus modes and PLC types, along with the delegate
' signatures for its events, and holds the Modbus slave reply builder, data readers, TCP wrappers
' and the serial receive handler. Incoming serial data enters through MSComm2_DataReceived, which
' sends it to the slave or master response reader according to ModBusModePub, or raises
' CommEventModem while ModemInitMode is set. RespModSlv_rtuFMTR reads the shared ModData table,
' builds a reply frame and sends it as ASCII (hex with LRC) or binary (with CRC) through
' SendString. ReadData and ReadErrors expose the CModData table and the ErrorStr text.
Partial Public Class ModComTCP
    Inherits System.Windows.Forms.UserControl

    Private n As Integer
    Private r As Object

    ''' <summary>
    ''' Holds one Short for each of the seven base data types, named after the first seven
    ''' enIODataType members.
    ''' </summary>
    Public Structure WordOrderStruct
        Dim ioWord As Short
        Dim ioDWord As Short
        Dim ioFloatHighByteFirst As Short
        Dim ioFloatLowByteFirst As Short
        Dim ioDFloatHighByteFirst As Short
        Dim ioDFloatLowByteFirst As Short
        Dim ioString As Short
    End Structure


    ''' <summary>
    ''' Base types are numbered 0 to 6. The scaled variants start at 20 and have no separate
    ''' high-first and low-first float forms, so 22 and 23 are not base value plus 20.
    ''' </summary>
    Public Enum enIODataType As Integer
        ioWord = 0
        ioDWord = 1
        ioFloatHighByteFirst = 2
        ioFloatLowByteFirst = 3
        ioDFloatHighByteFirst = 4
        ioDFloatLowByteFirst = 5
        ioString = 6
        ioScaledWord = 20
        ioScaledDWord = 21
        ioScaledFloat = 22
        ioScaledDFloat = 23
        ioScaledString = 24
    End Enum

    ''' <summary>
    ''' The values 2 and 3 match ioFloatHighByteFirst and ioFloatLowByteFirst in enIODataType.
    ''' </summary>
    Public Enum enWordOrder As Integer
        HighByteFirst = 2
        LowByteFirst = 3
    End Enum

    ''' <summary>
    ''' Port values are zero-based, so the COM number is the value plus one; for example COM3 is 2.
    ''' </summary>
    Public Enum EnCommPorts As Integer
        COM1 = 0
        COM2 = 1
        COM3 = 2
        COM4 = 3
        COM5 = 4
        COM6 = 5
        COM7 = 6
        COM8 = 7
    End Enum

    Public Enum EnHandshake As Integer
        comNone = 0
        comXOnXoff = 1
        comRTS = 2
        comRTSXOnXOff = 3
    End Enum



    Public Enum EnRS485Mode As Integer
        OFF = 0
        RTS = 1
        DTR = 2
        Mode3 = 3
        Mode4 = 4
    End Enum

    ''' <summary>
    ''' SlaveRtu and SlaveAscii send received data to the slave reader in DataReceived, and Ascii or
    ''' SlaveAscii select ASCII framing when a slave reply is built.
    ''' </summary>
    Public Enum EnModBusMode As Integer
        Rtu = 1
        Ascii = 2
        SlaveRtu = 3
        SlaveAscii = 4
        ModBusTCP = 5
    End Enum

    ''' <summary>
    ''' EnStdModbus (1) and EnModbusTCP (5) share their numbers with EnModBusMode.Rtu and
    ''' EnModBusMode.ModBusTCP.
    ''' </summary>
    Public Enum EnPLCType As Integer
        EnStdModbus = 1
        EnModbusTCP = 5
        EnType2 = 2
        EnType3 = 3
        EnType4 = 4
        EnType6 = 6
        EnType7 = 7
        EnType8 = 8
        EnType9 = 9
        EnType10 = 10
    End Enum

    Public Delegate Sub AddressChangeEventHandler()
    Public Delegate Sub ComHandshakingChangeEventHandler()
    Public Delegate Sub CommCompleteEventHandler(ByVal MdataMess As Object, ByVal ModNumType As Integer, ByVal MessQuan As Short)
    ''' <summary>
    ''' Extends CommComplete with the error text and a response status for the exchange.
    ''' </summary>
    Public Delegate Sub CommCompleteExEventHandler(ByVal CModData As Object, ByVal ModNumType As Integer, ByVal RegQuan As Short, ByVal ErrorStr As String, ByVal RespStatus As Short)
    ''' <summary>
    ''' Raised by DataReceived in modem mode with the text "DataReceived", the ModemData array and
    ''' the carrier-detect state.
    ''' </summary>
    Public Delegate Sub CommEventModemEventHandler(ByVal Eventstr As String, ByVal ModemData As Object, ByVal ModemDataStatus As Boolean)
    Public Delegate Sub CommPortChangeEventHandler()
    Public Delegate Sub CommRecBytesEventHandler(ByVal MdataMess As Object, ByVal MessQuan As Short)
    Public Delegate Sub CommSendBytesEventHandler(ByVal MdataMess As Object, ByVal MessQuan As Short)
    Public Delegate Sub DTREnableChangeEventHandler()
    Public Delegate Sub DblClickEventHandler(ByVal Sender As Object, ByVal e As System.EventArgs)
    Public Delegate Sub EnabledChangeEventHandler()
    Public Delegate Sub InitPropertiesEventHandler(ByVal Sender As Object, ByVal e As System.EventArgs)
    Public Delegate Sub ModBusModeChangeEventHandler()
    Public Delegate Sub NumOfReadRetriesChangeEventHandler()
    Public Delegate Sub NumOfWriteRetriesChangeEventHandler()
    Public Delegate Sub PLCTypeChangeEventHandler()
    Public Delegate Sub PortOpenChangeEventHandler()
    Public Delegate Sub RS485ModeChangeEventHandler()
    Public Delegate Sub RTSEnableChangeEventHandler()
    Public Delegate Sub SettingsChangeEventHandler()

    ''''''''''''''''''''''''''''''''''''''''''''' Responce Routines Slave mode '''''''''''''''''''''''''''''''''''''''''''''''''
    'RespModSlv_rtuFMTR(DeviceAddress,Address,NumOfRegs,DataMod,WriteType,WModFunc,LclModFuncEx)
    Private Sub RespModSlv_rtuFMTR(ByRef DeviceAddress As Short, ByRef Address As Integer, ByRef NumOfRegs As Short, ByRef DataMod As Integer, ByRef WriteType As Boolean, ByRef WModFunc As Short, ByRef LclModFuncEx As Short)
        ' Builds one slave reply and sends it. When WriteType is False it answers a read with the
        ' data from ModData. When WriteType is True it sends the six-byte write acknowledgement.
        ' ReplyFrame, built as characters, and ModByte, built as bytes, are filled side by side so
        ' that ModByte can feed the CRC or the ASCII hex step.
        Dim CRCLo As Byte, bytecnt As Short
        Dim M As Short, ModRegCnt As Integer, ModLong As Integer
        Dim ModByte(255) As Byte, ModFloat As Single, CRCHi As Byte
        Dim crc As Integer, crcString As String
        Dim ModMessLen As Short, ModIndexLoc As Short
        Dim RegIndex As Short
        ModemInitMode = False ' make sure string reading off of waitReceive and not modemEvent
        Dim ModMessLenEx As Short, MdataPar(400) As Object
        ' A Wnext of -1 (True) returns before anything is built or sent.
        If Wnext = -1 Then Exit Sub
        Dim RespAddress As Object, Time1 As Date
        Dim MmodArrayOffset As Short, ReplyFrame As String
        Dim NumOfRegs1 As Short

        Time1 = Now

        ' Pumps pending window messages once while the write-done flag is clear, then sets Wdone
        ' if more than two seconds have passed since Time1.
        If Wdone = False Then
            System.Windows.Forms.Application.DoEvents()
            If DateDiff(DateInterval.Second, Time1, Now) > 2 Then : Wdone = -1 : End If
        End If


        Time1 = Now
        ' Same check for the read-done flag, also counting each timeout in RWdoneCnts, which goes
        ' back to 0 once it exceeds 999.
        If Rdone = False Then
            System.Windows.Forms.Application.DoEvents()
            If DateDiff(DateInterval.Second, Time1, Now) > 2 Then
                RWdoneCnts = RWdoneCnts + 1
                Rdone = -1 : If RWdoneCnts > 999 Then : RWdoneCnts = 0
                End If
            End If
        End If
        ' Joins the device and the address with a semicolon; for example 17 and 40001 give
        ' "17;40001".
        RespAddress = CStr(DeviceAddress) & ";" & CStr(Address)
        RegIndex = 7
        ' The ten-thousands digit picks the reference range: 0 for coils, 1 for discrete inputs, 3
        ' for input registers and 4 for holding registers. For example 40010 gives ModAdd 4,
        ' Offset 9 and MOD_FUNC 3. Any other digit leaves Offset, ModMessLenEx and MOD_FUNC
        ' unchanged.
        reply = "" : ModAdd = (Address \ 10000)
        Select Case ModAdd
            Case 0
                Offset = Address - 1
                ' Bit counts are rounded up to whole bytes; for example 10 coils give (9 \ 8) + 1
                ' = 2 bytes and an expected length of 7.
                NumOfRegs1 = ((NumOfRegs - 1) \ 8) + 1
                ModMessLenEx = NumOfRegs1 * 1 + 5   ' length of reply message
                MOD_FUNC = 1
            Case 1
                Offset = Address - 10001
                NumOfRegs1 = ((NumOfRegs - 1) \ 8) + 1
                ModMessLenEx = NumOfRegs1 * 1 + 5   ' length of reply message
                MOD_FUNC = 2
            Case 3
                Offset = Address - 30001
                ' Each register takes two bytes, so 3 registers give 3 * 2 + 5 = 11.
                ModMessLenEx = NumOfRegs * 2 + 5   ' length of reply message
                MOD_FUNC = 4
            Case 4
                Offset = Address - 40001
                ModMessLenEx = NumOfRegs * 2 + 5   ' length of reply message
                MOD_FUNC = 3
        End Select
        Dim j1, k, KK As Short
        Dim MData(400) As Integer, M1Lo, M1Hi As Integer

        If WriteType = False Then   ''''  Response Message Responce Routine ''''''''''''''''''''

            ReplyFrame = Chr(DeviceAddress) & Chr(WModFunc)

            ModByte(0) = DeviceAddress
            ModByte(1) = WModFunc
            ' Register values come from the data table from the raw start address, one entry a value.
            If LclModFuncEx > 1 Then
                For KK = 1 To NumOfRegs
                    MdataPar(KK) = ModData(Address + KK - 1)
                Next KK
            End If

            ' LclModFuncEx chooses the packing: 1 packs bits, 3 sends one word per register, 5
            ' splits long values into two words and 7 splits single floats into two words.
            Select Case LclModFuncEx
                Case 1
                    bytecnt = (NumOfRegs - 1) \ 8 + 1
                    ModByte(2) = bytecnt
                    ReplyFrame = ReplyFrame & Chr(bytecnt)
                    ModIndexLoc = Address
                    ' Packs the coils least significant bit first. An entry equal to 1 sets bit K,
                    ' and any other value leaves it clear. Both loops stop when ModRegCnt reaches
                    ' NumOfRegs, so the unused high bits of the last byte stay 0. For example,
                    ' entries 1,0,1 give a first byte of 5.
                    For KK = 3 To bytecnt + 2
                        For K = 0 To 7
                            If ModData(ModIndexLoc + K) = 1 Then
                                ModByte(KK) = ModByte(KK) Or (2 ^ K)
                            End If
                            ModRegCnt = ModRegCnt + 1
                            If ModRegCnt = NumOfRegs Then Exit For
                        Next K
                        If ModRegCnt = NumOfRegs Then Exit For
                        ModIndexLoc = ModIndexLoc + 8
                    Next KK
                    ' With RegIndex at 2, the copy loop takes ModByte(3) through ModByte(bytecnt +
                    ' 2), which are the packed data bytes.
                    RegIndex = 2
                    For KK = 1 To bytecnt
                        ReplyFrame = ReplyFrame & Chr(ModByte(RegIndex + KK))
                    Next KK
                    ' The length counts the address, the function code, the byte count and the
                    ' data, but not the check field that is added later.
                    ModMessLen = 3 + bytecnt
                Case 3
                    bytecnt = NumOfRegs * 2
                    ModByte(2) = bytecnt
                    ReplyFrame = ReplyFrame & Chr(bytecnt)
                    RegIndex = 3
                    For KK = 0 To NumOfRegs - 1
                        ' Each register goes out high byte first; for example 1000 becomes bytes 3
                        ' and 232, because 3 * 256 + 232 = 1000.
                        ReplyFrame = ReplyFrame & Chr(MdataPar(KK + 1) \ 256) & Chr(MdataPar(KK + 1) Mod 256)
                        ModByte(RegIndex) = MdataPar(KK + 1) \ 256
                        ModByte(RegIndex + 1) = MdataPar(KK + 1) Mod 256
                        RegIndex = RegIndex + 2
                    Next KK
                    ModMessLen = 3 + NumOfRegs * 2
                Case 5
                    bytecnt = NumOfRegs * 2
                    ModByte(2) = bytecnt
                    ReplyFrame = ReplyFrame & Chr(bytecnt)
                    MmodArrayOffset = 0
                    ' Each value fills two registers, so only the first NumOfRegs / 2 entries of
                    ' MdataPar are read; for example 4 registers come from MdataPar(1) and
                    ' MdataPar(2).
                    For KK = 1 To NumOfRegs / 2
                        ModLong = MdataPar(KK)
                        ' The offset moves on by two for each value, so every long takes two
                        ' consecutive MData words, which the next loop sends as registers.
                        LongToUInteger(ModLong, MData, MmodArrayOffset)
                        MmodArrayOffset = MmodArrayOffset + 2
                    Next KK
                    RegIndex = 3
                    For KK = 1 To NumOfRegs
                        ' MdataPar is overwritten with the word values so that the same high/low
                        ' byte split as in case 3 applies.
                        MdataPar(KK) = MData(KK - 1)
                        ReplyFrame = ReplyFrame & Chr(MdataPar(KK) \ 256) & Chr(MdataPar(KK) Mod 256)
                        ModByte(RegIndex) = MdataPar(KK) \ 256
                        ModByte(RegIndex + 1) = MdataPar(KK) Mod 256
                        RegIndex = RegIndex + 2
                    Next KK
                    ModMessLen = 3 + NumOfRegs * 2
                Case 7
                    bytecnt = NumOfRegs * 2
                    ModByte(2) = bytecnt
                    ReplyFrame = ReplyFrame & Chr(bytecnt)
                    MmodArrayOffset = 0
                    For KK = 1 To NumOfRegs / 2
                        ModFloat = MdataPar(KK)
                        ' The high word M1Hi is stored before the low word M1Lo, so each float
                        ' goes out as two registers with its high word first.
                        M = DecToLongFloat(ModFloat, M1Hi, M1Lo)
                        MData(MmodArrayOffset) = M1Hi
                        MData(MmodArrayOffset + 1) = M1Lo
                        MmodArrayOffset = MmodArrayOffset + 2
                    Next KK
                    RegIndex = 3
                    For KK = 1 To NumOfRegs
                        MdataPar(KK) = MData(KK - 1)
                        ReplyFrame = ReplyFrame & Chr(MdataPar(KK) \ 256) & Chr(MdataPar(KK) Mod 256)
                        ModByte(RegIndex) = MdataPar(KK) \ 256
                        ModByte(RegIndex + 1) = MdataPar(KK) Mod 256
                        RegIndex = RegIndex + 2
                    Next KK
                    ModMessLen = 3 + NumOfRegs * 2
            End Select
        Else  '''  Request message Routine  ''''''''''''''''''''''''''''''''''''''''''
            ' The acknowledgement starts with the address, the function code and Offset split
            ' high/low. Offset comes from the earlier range Select, so 40010 gives bytes 0 and 9.
            ReplyFrame = Chr(DeviceAddress) & Chr(WModFunc) & Chr(Offset \ 256) & Chr(Offset Mod 256)
            ModByte(0) = DeviceAddress
            ModByte(1) = WModFunc
            ModByte(2) = Offset \ 256
            ModByte(3) = Offset Mod 256

            ' Single writes (5, 6) echo the written value DataMod, and multiple writes (15, 16)
            ' echo the quantity. Any other function code leaves bytes 4 and 5 at 0, but six bytes
            ' are still sent.
            If WModFunc = 5 Or WModFunc = 6 Then
                ReplyFrame = ReplyFrame & Chr(DataMod \ 256) & Chr(DataMod Mod 256)
                ModByte(4) = DataMod \ 256
                ModByte(5) = DataMod Mod 256
            End If

            If WModFunc = 15 Or WModFunc = 16 Then
                ReplyFrame = ReplyFrame & Chr(NumOfRegs \ 256) & Chr(NumOfRegs Mod 256)
                ModByte(4) = NumOfRegs \ 256
                ModByte(5) = NumOfRegs Mod 256
            End If
            ModMessLen = 6
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''' ASCII Message Format Routine ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If m_ModBusMode = EnModBusMode.Ascii Or ModBusModePub = EnModBusMode.SlaveAscii Then ' modbus slave ascii mode
            ReplyFrame = ":"
            For k = 0 To ModMessLen - 1
                ReplyFrame = ReplyFrame & Strings.Right("00" & Hex(ModByte(k)), 2)  'Convert frame to Asci
            Next k
            ReplyFrame = ReplyFrame & MakeLRC(ReplyFrame)
            ReplyFrame = ReplyFrame & vbCr & vbLf
        Else ' modbus slave binary mode
            ' The CRC covers the first ModMessLen bytes of ModByte and is appended low byte first,
            ' as Modbus RTU requires.
            crc = crc_verVb(ModByte, ModMessLen, CRCLo, CRCHi)
            crcString = Chr(CRCLo) & Chr(CRCHi) 'Convert CRC frame to ASCII
            ReplyFrame = ReplyFrame & crcString
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


        RWdoneTimer = Now

        ' RWdoneTimer and RWTimer record the time just before and just after the frame is sent.
        SendString(j1, ReplyFrame)

        RWTimer = Now
        Exit Sub

    End Sub
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' End of Responce Routine ''''''''''''''''''''''''''''''''
    Private Function GetByte(ByRef CByteVal As Byte(), ByRef NumOfBytes As Short) As Short
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the CModData entry at idx as a Double.
    ''' </summary>
    Public Function ReadData(ByRef idx As Short) As Double
        ReadData = CModData(idx)
    End Function
    Public Function ReadErrors() As String   ''''''public routine readErrors

        ReadErrors = ErrorStr

    End Function

    ''' <summary>
    ''' Opens a client connection to m_IPaddress and m_TCPport through the tcpip object; TCPClose
    ''' ends it.
    ''' </summary>
    Public Sub TCPconnect()
        tcpip.clientConnect(m_IPaddress, m_TCPport)
    End Sub

    Public Sub TCPClose()
        tcpip.clientClose()
    End Sub

    ' now define events
    Private Sub MSComm2_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles MSComm2.DataReceived
        Dim n As Integer
        Dim response As String
        ' SerialPort raises DataReceived on a secondary thread. Outside modem mode, the slave
        ' modes go to the slave reader and every other mode goes to the master register reader.
        If Not ModemInitMode Then ' on read event
            If ModBusModePub = EnModBusMode.SlaveRtu Or ModBusModePub = EnModBusMode.SlaveAscii Then
                ReadModSlvResp()
            Else
                ReadMRegResp()
            End If
        Else ' modem Init done
            ' In modem mode, the handler reads all waiting text into ModemData(0) and samples
            ' carrier detect. It then raises CommEventModem and clears the input buffer, so bytes
            ' that arrive while the event runs are dropped.
            n = MSComm2.BytesToRead
            If n > 0 Then
                response = MSComm2.ReadExisting

                ModemData(0) = response
                ModemCarrierDetectStatus = MSComm2.CDHolding
                RaiseEvent CommEventModem("DataReceived", ModemData, ModemCarrierDetectStatus)
                MSComm2.DiscardInBuffer()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Pin changes reach this handler but trigger no action.
    ''' </summary>
    Private Sub MSComm2_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles MSComm2.PinChanged

    End Sub
End Class
