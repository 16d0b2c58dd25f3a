' Builds and sends Modbus read requests for a control that can talk over TCP or over a serial
' port, and exposes the port, protocol and device settings as properties. Each read turns a
' register address into a Modbus function and a zero-based offset. It then frames the request as
' ASCII text or as binary, with an MBAP header for TCP or a CRC trailer for serial. Finally it
' marks the read outstanding by setting Rdone to 0 and stamping RWdoneTimer. The shared flags
' Rdone, Wdone, Wnext and Rpending describe what is in flight, and DataCommBusy reads them or
' forces them back to idle. Timer2 paces group scans through the serial read, Timer1 turns any
' request left unanswered for two seconds into a read error through CommCompleteEx, and Timer3
' runs WriteQueData while scanning is held off.
Partial Public Class ModComTCP
	Inherits System.Windows.Forms.UserControl
	
	''' <summary>
	''' Returns -1 once a request has been sent. Returns 0 when Wnext is -1; then nothing is sent,
	''' and the only state changed is ModemInitMode. slave, add and NumOfRegs are ByRef but never
	''' assigned. add may be a number or text: its trimmed length chooses the address layout, and
	''' its numeric value is the start address.
	''' </summary>
	Private Function ReadModRegsTCP_rtu(ByRef slave As Short, ByRef add As Object, ByRef NumOfRegs As Short) As Short
		Dim SlaveID As Short
        Dim RtuStr As String
        Dim adCheck As Object
        Dim RtuLen As Short
        Dim StartAdd As Integer
        Dim ilen As Short
        Dim RegHLen As Short
        Dim ReqBytes(125) As Byte
        Dim ReqLen As Short
        Dim tmr1 As Date
        Dim templen As Short


        ModemInitMode = False

        ilen = 1


        StartAdd = add
        adCheck = LTrim(add)
        SlaveID = slave
        ' SlaveID is the slave number made positive. Only the binary frame uses it, as its unit ID;
        ' the ASCII frame formats slave directly.
        If (SlaveID) < 0 Then
            SlaveID = SlaveID * -1
        End If

        ReadModRegsTCP_rtu = 0

        ' A Wnext of -1 refuses the read. Timer2 also leaves its scan loop on that same value.
        If Not Wnext = -1 Then

            tmr1 = Now

            ' If a write is still marked outstanding, waiting events get one pass. The write is
            ' given up (Wdone = -1) only if that pass took more than two seconds.
            If Wdone = 0 Then
                Application.DoEvents()
                If DateDiff(Microsoft.VisualBasic.DateInterval.Second, tmr1, Now) > 2 Then
                    Wdone = -1
                End If
            End If

            tmr1 = Now

            ' A read still outstanding is handled the same way. A read given up here also adds to
            ' RWdoneCnts, which wraps to 0 above 999; Timer1 reports a read error once the count
            ' exceeds 4.
            If Rdone = 0 Then
                Application.DoEvents()
                If DateDiff(Microsoft.VisualBasic.DateInterval.Second, tmr1, Now) > 2 Then
                    RWdoneCnts = RWdoneCnts + 1
                    Rdone = -1
                    If RWdoneCnts > 999 Then
                        RWdoneCnts = 0
                    End If
                End If
            End If


            templen = 7
            reply = ""

            ' The class comes from the leading digit: a six-character address is divided by
            ' 100000, any other by 10000. "40010" gives ModAdd = 4, Offset = 9 and function 3, and
            ' "400010" gives the same result through the six-digit branch. Classes 0, 1, 3 and 4
            ' map to functions 1, 2, 4 and 3.
            If m_PLCType = EnPLCType.EnModbusTCP Then
                If Len(adCheck) = 6 Then
                    ModAdd = StartAdd \ 100000
                    ModExAddMode = True
                Else
                    ModAdd = StartAdd \ 10000
                    ModExAddMode = False
                End If
                Select Case ModAdd
                    Case 0
                        If Len(adCheck) = 6 Then
                            Offset = StartAdd - 1
                        Else
                            Offset = StartAdd - 1
                        End If
                        ' For bit reads, RegHLen is the reply's data byte count, with the bits
                        ' rounded up to whole bytes. RtuLen adds 5 for the slave, function, byte
                        ' count and two check bytes. For example, 10 coils give (9 \ 8) + 1 = 2
                        ' bytes and RtuLen = 7.
                        RegHLen = (NumOfRegs - 1) \ 8 + 1
                        RtuLen = RegHLen * ilen + 5
                        NumOfPtsToRead = NumOfRegs
                        MOD_FUNC = 1
                    Case 1
                        If Len(adCheck) = 6 Then
                            Offset = StartAdd - 100001
                        Else
                            Offset = StartAdd - 10001
                        End If
                        RegHLen = (NumOfRegs - 1) \ 8 + 1
                        RtuLen = RegHLen * ilen + 5
                        NumOfPtsToRead = NumOfRegs
                        MOD_FUNC = 2
                    Case 3
                        If Len(adCheck) = 6 Then
                            Offset = StartAdd - 300001
                        Else
                            Offset = StartAdd - 30001
                        End If
                        ' Word reads take two bytes per register, so 10 registers give RtuLen = 10
                        ' * 2 + 5 = 25.
                        RtuLen = NumOfRegs * 2 + 5
                        MOD_FUNC = 4
                    Case 4
                        If Len(adCheck) = 6 Then
                            Offset = StartAdd - 400001
                        Else
                            Offset = StartAdd - 40001
                        End If
                        RtuLen = NumOfRegs * 2 + 5
                        MOD_FUNC = 3
                End Select
            End If

            ' Type-2 addresses use thousands as the class: 5010 gives ModAdd = 5, and the offset
            ' stays 5010. Classes 3, 5 and 7 all send function 3; ModFuncEx keeps which class was
            ' asked for, and classes 5 and 7 expect four bytes per item. NumOfPtsToRead is not set
            ' on this path.
            If (m_PLCType = EnPLCType.EnType2) Then
                ModAdd = StartAdd \ 1000
                Select Case ModAdd
                    ' Class 0 holds the coils from 1, as the writes number them.
                    Case 0
                        Offset = StartAdd - 1
                        RegHLen = (NumOfRegs - 1) \ 8 + 1
                        RtuLen = RegHLen * ilen + 5
                        MOD_FUNC = 1
                        ModFuncEx = 1
                    Case 1
                        ' Class 1 keeps the address itself as the offset, unlike class 0, which
                        ' subtracts 1.
                        Offset = StartAdd
                        RegHLen = (NumOfRegs - 1) \ 8 + 1
                        RtuLen = RegHLen * ilen + 5
                        MOD_FUNC = 1
                        ModFuncEx = 1
                    Case 3
                        Offset = StartAdd
                        RtuLen = NumOfRegs * 2 + 5
                        MOD_FUNC = 3
                        ModFuncEx = 3

                    Case 5
                        Offset = StartAdd
                        RtuLen = NumOfRegs * 4 + 5
                        MOD_FUNC = 3
                        ModFuncEx = 5
                    Case 7
                        Offset = StartAdd
                        RtuLen = NumOfRegs * 4 + 5
                        MOD_FUNC = 3
                        ModFuncEx = 7
                End Select

            End If

            ' ModBusModePub = EnModBusMode.SlaveAscii is also treated as ASCII, whatever m_ModBusMode holds.
            If m_ModBusMode = EnModBusMode.Ascii Or ModBusModePub = EnModBusMode.SlaveAscii Then
                ' The ASCII frame is ':' followed by the slave, function, offset and count as 2,
                ' 2, 4 and 4 upper-case hex digits, then the LRC that MakeLRC computes over the
                ' text so far, then CR LF. Slave 1, function 3, offset 9 and count 2 give
                ' ":010300090002" before the LRC.
                RtuStr = ":" & Microsoft.VisualBasic.Right("00" & Hex(slave), 2) & Microsoft.VisualBasic.Right("00" & Hex(MOD_FUNC), 2) & Microsoft.VisualBasic.Right("0000" & Hex(Offset), 4) & Microsoft.VisualBasic.Right("0000" & Hex(NumOfRegs), 4)
                RtuStr = RtuStr & MakeLRC(RtuStr)
                RtuStr = RtuStr & vbCrLf
                ' The expected reply length in characters is two hex digits per byte plus the
                ' colon, so 7 bytes become 15.
                RtuLen = RtuLen * 2 + 1

            Else
                ' xactionID persists between calls and counts from 1 to 65000, then wraps, so
                ' 65000 is followed by 1.
                If xactionID < 65000 Then
                    xactionID = xactionID + 1
                Else
                    xactionID = 1
                End If

                ' The ID is sent high byte first, so ID 258 goes out as bytes 1 and 2.
                ReqBytes(0) = xactionID >> 8
                ReqBytes(1) = xactionID And &HFF

                ReqBytes(2) = 0
                ReqBytes(3) = 0

                ReqBytes(4) = 0
                ' Bytes 0-5 are the Modbus TCP header: transaction ID, protocol ID 0, and a length
                ' of 6 that counts the unit ID plus the five PDU bytes after it. With ReqLen =
                ' 6 the send below puts out 12 bytes.
                ReqBytes(5) = 6

                ReqBytes(6) = SlaveID
                ReqBytes(7) = MOD_FUNC
                ' Offset and count are also sent high byte first. Offset 9 gives bytes 0 and 9,
                ' and a count of 300 gives 1 and 44.
                ReqBytes(8) = Offset \ &H100S
                ReqBytes(9) = Offset Mod &H100S
                ReqBytes(10) = NumOfRegs \ &H100S
                ReqBytes(11) = NumOfRegs Mod &H100S
                ReqLen = 6
            End If


            ' The read is marked outstanding, and the two-second deadline that Timer1 checks is
            ' started, before the send so the deadline covers the whole exchange.
            Rdone = 0

            RWdoneTimer = Now

            If m_ModBusMode = EnModBusMode.Ascii Or ModBusModePub = EnModBusMode.SlaveAscii Then
                tcpip.clientSendData(System.Text.Encoding.ASCII.GetBytes(RtuStr), Len(RtuStr))
            Else
                tcpip.clientSendData(ReqBytes, ReqLen + 6)
            End If

            RWTimer = Now
            ' Timer1 reports ReadLastDevice and ReadLastAddress when this read times out.
            ReadLastDevice = slave
            ReadLastAddress = add
            ReadModRegsTCP_rtu = -1


        End If


    End Function
	
	''' <summary>
	''' Serial counterpart of ReadModRegsTCP_rtu, with the same waits, address classes and ASCII
	''' framing. Its standard-Modbus branch is keyed on EnStdModbus rather than EnModbusTCP. Binary
	''' requests become RTU frames with a CRC instead of an MBAP header. MSComm2 is primed to signal
	''' when the whole expected reply has arrived. Returns -1 after sending and 0 when Wnext is -1;
	''' Timer2 calls it for each due scan group.
	''' </summary>
	Private Function ReadModRegs_rtu(ByRef slave As Short, ByRef add As Object, ByRef NumOfRegs As Short) As Short
		Dim SlaveID As Short
        Dim RtuStr As String
        Dim adCheck As Object
        Dim RtuLen As Short
        Dim StartAdd As Integer
        Dim ilen As Short
        Dim RegHLen As Short
        Dim Lthreshold As Short
        Dim ReqBytes(125) As Byte
        Dim ReqLen As Short
        Dim tmr1 As Date
        Dim A As Byte, B As Byte
        Dim HexString As String
        Dim CRCvalue As Integer

        ModemInitMode = False

        ilen = 1


        StartAdd = add
        adCheck = LTrim(add)
        SlaveID = slave
        If (SlaveID) < 0 Then
            SlaveID = SlaveID * -1
        End If

        ReadModRegs_rtu = 0

        If Not Wnext = -1 Then

            tmr1 = Now

            If Wdone = 0 Then
                Application.DoEvents()
                If DateDiff(Microsoft.VisualBasic.DateInterval.Second, tmr1, Now) > 2 Then
                    Wdone = -1
                End If
            End If


            tmr1 = Now

            If Rdone = 0 Then
                Application.DoEvents()
                If DateDiff(Microsoft.VisualBasic.DateInterval.Second, tmr1, Now) > 2 Then
                    RWdoneCnts = RWdoneCnts + 1
                    Rdone = -1
                    If RWdoneCnts > 999 Then
                        RWdoneCnts = 0
                    End If
                End If
            End If

            ReqLen = 7
            reply = ""
            If m_PLCType = EnPLCType.EnStdModbus Then
                If Len(adCheck) = 6 Then
                    ModAdd = StartAdd \ 100000
                    ModExAddMode = True
                Else
                    ModAdd = StartAdd \ 10000
                    ModExAddMode = False
                End If
                Select Case ModAdd
                    Case 0
                        If Len(adCheck) = 6 Then
                            Offset = StartAdd - 1
                        Else
                            Offset = StartAdd - 1
                        End If
                        RegHLen = (NumOfRegs - 1) \ 8 + 1
                        RtuLen = RegHLen * ilen + 5
                        NumOfPtsToRead = NumOfRegs
                        MOD_FUNC = 1
                    Case 1
                        If Len(adCheck) = 6 Then
                            Offset = StartAdd - 100001
                        Else
                            Offset = StartAdd - 10001
                        End If
                        RegHLen = (NumOfRegs - 1) \ 8 + 1
                        RtuLen = RegHLen * ilen + 5
                        NumOfPtsToRead = NumOfRegs
                        MOD_FUNC = 2
                    Case 3
                        If Len(adCheck) = 6 Then
                            Offset = StartAdd - 300001
                        Else
                            Offset = StartAdd - 30001
                        End If
                        RtuLen = NumOfRegs * 2 + 5
                        MOD_FUNC = 4
                    Case 4
                        If Len(adCheck) = 6 Then
                            Offset = StartAdd - 400001
                        Else
                            Offset = StartAdd - 40001
                        End If
                        RtuLen = NumOfRegs * 2 + 5
                        MOD_FUNC = 3
                End Select
            End If

            If (m_PLCType = EnPLCType.EnType2) Then
                ModAdd = StartAdd \ 1000
                Select Case ModAdd
                    Case 0
                        Offset = StartAdd - 1
                        RegHLen = (NumOfRegs - 1) \ 8 + 1
                        RtuLen = RegHLen * ilen + 5
                        MOD_FUNC = 1
                        ModFuncEx = 1
                    Case 1
                        Offset = StartAdd
                        RegHLen = (NumOfRegs - 1) \ 8 + 1
                        RtuLen = RegHLen * ilen + 5
                        MOD_FUNC = 1
                        ModFuncEx = 1
                    Case 3
                        Offset = StartAdd
                        RtuLen = NumOfRegs * 2 + 5
                        MOD_FUNC = 3
                        ModFuncEx = 3

                    Case 5
                        Offset = StartAdd
                        RtuLen = NumOfRegs * 4 + 5
                        MOD_FUNC = 3
                        ModFuncEx = 5
                    Case 7
                        Offset = StartAdd
                        RtuLen = NumOfRegs * 4 + 5
                        MOD_FUNC = 3
                        ModFuncEx = 7
                End Select

            End If

            If m_ModBusMode = EnModBusMode.Ascii Or ModBusModePub = EnModBusMode.SlaveAscii Then
                RtuStr = ":" & Microsoft.VisualBasic.Right("00" & Hex(slave), 2) & Microsoft.VisualBasic.Right("00" & Hex(MOD_FUNC), 2) & Microsoft.VisualBasic.Right("0000" & Hex(Offset), 4) & Microsoft.VisualBasic.Right("0000" & Hex(NumOfRegs), 4)
                RtuStr = RtuStr & MakeLRC(RtuStr)
                RtuStr = RtuStr & vbCrLf
                RtuLen = RtuLen * 2 + 1

            Else
                ' The RTU frame is the slave, function, offset and count (each 16-bit value high
                ' byte first), followed by two check bytes: eight bytes in all.
                ReqBytes(0) = SlaveID
                ReqBytes(1) = MOD_FUNC
                ReqBytes(2) = Offset \ &H100S
                ReqBytes(3) = Offset Mod &H100S
                ReqBytes(4) = NumOfRegs \ &H100S
                ReqBytes(5) = NumOfRegs Mod &H100S
                Lthreshold = 6
                ' crc_verVb works over the first Lthreshold = 6 bytes and returns the two check
                ' bytes through A and B, which are then placed in that order after the request.
                CRCvalue = crc.crc_verVb(ReqBytes, Lthreshold, A, B)
                HexString = Chr(A) & Chr(B)
                ReqBytes(6) = A
                ReqBytes(7) = B
            End If

            ' Stale input is dropped before the request goes out, so the received-byte count below
            ' is counted from this reply alone.
            MSComm2.DiscardInBuffer()

            ' SerialPort raises DataReceived once RtuLen bytes are waiting. An RTU read of 10
            ' registers waits for 25 bytes; in ASCII mode it waits for the character count
            ' computed above.
            MSComm2.ReceivedBytesThreshold = RtuLen

            Rdone = 0
            RWdoneTimer = Now


            If m_ModBusMode = EnModBusMode.Ascii Or ModBusModePub = EnModBusMode.SlaveAscii Then
                SendString(ilen, RtuStr)
            Else
                ' Eight bytes are sent: six request bytes and two check bytes.
                SendBytes(ilen, ReqBytes, 8)
            End If

            RWTimer = Now
            ReadLastDevice = slave
            ReadLastAddress = add

            ReadModRegs_rtu = -1

        End If


    End Function

    ''' <summary>
    ''' Reports busy unless all four flags show idle: Rpending 0, Rdone and Wdone -1, and Wnext 0.
    ''' The getter also stores its answer in ReadLockOut. Setting False forces those flags to idle,
    ''' so the next get returns False. Setting True changes only ReadLockOut, which the next get
    ''' recomputes. Timer2 uses the setter to end a two-second wait.
    ''' </summary>
    Public Property DataCommBusy() As Boolean
        Get
            If Rpending = 0 And Rdone = -1 And Wdone = -1 And Wnext = 0 Then
                ReadLockOut = False
            Else
                ReadLockOut = True
            End If
            DataCommBusy = ReadLockOut
        End Get
        Set(ByVal Value As Boolean)
            ReadLockOut = Value
            If Value = False Then
                Rpending = 0
                Rdone = -1
                Wdone = -1
                Wnext = 0
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Editor(GetType(SelectedEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.Category("Settings for Comm Port")> _
    <System.ComponentModel.Description("Comm port name ")> _
    Property CommPort() As String
        Get

            CommPort = m_CommPort

        End Get
        Set(ByVal Value As String)
            ' CommPortChange is raised before PortName is updated. SerialPort refuses a new
            ' PortName while the port is open, so the port has to be closed before this is set.
            m_CommPort = Value
            RaiseEvent CommPortChange()
            MSComm2.PortName = m_CommPort
        End Set
    End Property

	<System.ComponentModel.Category("IO")> _
	<System.ComponentModel.Description("Word order of floats ")> Property FloatWordOrder() As enWordOrder
		Get
			FloatWordOrder = m_ioWOrdOrder
		End Get
        Set(ByVal Value As ModComTCP.enWordOrder)
            m_ioWOrdOrder = Value

        End Set
	End Property
	
    Property PLCType() As EnPLCType
        Get
            PLCType = m_PLCType
        End Get
        Set(ByVal Value As EnPLCType)
            ' PubPLCType is kept in step with m_PLCType on every set.
            m_PLCType = Value
            PubPLCType = m_PLCType
        End Set
    End Property

    <System.ComponentModel.Category("TCPip")> _
    <System.ComponentModel.Description("IP address ")> _
	Property IPaddress() As String
		Get
			IPaddress = m_IPaddress
		End Get
		Set(ByVal Value As String)
			m_IPaddress = Value
		End Set
	End Property

	<System.ComponentModel.Category("TCPip")> _
	<System.ComponentModel.Description("TCP IP Port ")> Property TCPport() As Integer
		Get
			TCPport = m_TCPport
		End Get
		Set(ByVal Value As Integer)
			m_TCPport = Value
		End Set
	End Property
	
    <System.ComponentModel.Browsable(False)> Property PortOpen() As Boolean
        Get
            ' The getter reports the port's real state, not m_PortOpen.
            PortOpen = MSComm2.IsOpen
        End Get
        Set(ByVal Value As Boolean)
            ' m_PortOpen records the requested state even when the port is left unchanged.
            m_PortOpen = Value
            ' A port already in the state asked for is left as it is; opening it twice throws.
            If m_PortOpen = MSComm2.IsOpen Then Exit Property
            If m_PortOpen = True Then MSComm2.Open() Else MSComm2.Close()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> Property NumOfReadRetries() As Short
		Get
			NumOfReadRetries = m_NumOfReadRetries
		End Get
		Set(ByVal Value As Short)
			m_NumOfReadRetries = Value
			RaiseEvent NumOfReadRetriesChange()
			' vNumOfReadRetries is updated only after NumOfReadRetriesChange is raised, so
			' handlers of that event still see the old copy there.
			vNumOfReadRetries = m_NumOfReadRetries
		End Set
	End Property
	
    <System.ComponentModel.Browsable(False)> Property NumOfWriteRetries() As Short
		Get
			NumOfWriteRetries = m_NumOfWriteRetries
		End Get
		Set(ByVal Value As Short)
			m_NumOfWriteRetries = Value
			RaiseEvent NumOfWriteRetriesChange()
			' Same order as the read retries: the event is raised first, then vNumOfWriteRetries
			' is updated.
			vNumOfWriteRetries = m_NumOfWriteRetries
		End Set
	End Property
	
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Editor(GetType(SelectedEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.Category("Settings for Comm Port")> _
    <System.ComponentModel.Description("Comm Baudrate ")> Property CommBaudRate() As Integer
        Get
            CommBaudRate = MSComm2.BaudRate
        End Get
        Set(ByVal Value As Integer)
            ' Comm settings are written straight to MSComm2, so the getters always report the
            ' port's own values. SettingsChange is raised after each value is applied.
            MSComm2.BaudRate = Value
            RaiseEvent SettingsChange()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Category("Settings for Comm Port")> _
    <System.ComponentModel.Description("Comm StopBits ")> Property CommStopBits() As System.IO.Ports.StopBits
        Get
            CommStopBits = MSComm2.StopBits
        End Get
        Set(ByVal Value As System.IO.Ports.StopBits)
            MSComm2.StopBits = Value
            RaiseEvent SettingsChange()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Category("Settings for Comm Port")> _
    <System.ComponentModel.Description("Comm Parity ")> Property CommParity() As System.IO.Ports.Parity
        Get
            CommParity = MSComm2.Parity
        End Get
        Set(ByVal Value As System.IO.Ports.Parity)
            MSComm2.Parity = Value
            RaiseEvent SettingsChange()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Editor(GetType(SelectedEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.Category("Settings for Comm Port")> _
    <System.ComponentModel.Description("Comm DataBits ")> Property CommDataBits() As Integer
        Get
            CommDataBits = MSComm2.DataBits
        End Get
        Set(ByVal Value As Integer)
            MSComm2.DataBits = Value
            RaiseEvent SettingsChange()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> Property CommDTREnable() As Boolean
        Get
            CommDTREnable = MSComm2.DtrEnable
        End Get
        Set(ByVal Value As Boolean)
            MSComm2.DtrEnable = Value
            RaiseEvent DTREnableChange()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Editor(GetType(SelectedEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.Category("Settings for Comm Port")> _
    <System.ComponentModel.Description("Comm port Settings ")> Property CommSettings() As String
        Get
            CommSettings = m_Settings
        End Get
        Set(ByVal Value As String)
            ' The settings text is only stored; it is not applied to MSComm2 here.
            m_Settings = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> Property CommRTSEnable() As Boolean
		Get
			CommRTSEnable = MSComm2.RtsEnable
		End Get
        Set(ByVal Value As Boolean)
            MSComm2.RtsEnable = Value
            RaiseEvent RTSEnableChange()
        End Set
    End Property

    Public Property TriggerSendRecMessageEvent() As Boolean
        Get
            TriggerSendRecMessageEvent = m_TriggerSendRecMessageEvent
        End Get
        Set(ByVal Value As Boolean)
            m_TriggerSendRecMessageEvent = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Category("Settings for Comm Port")> _
    <System.ComponentModel.Description("Comm HandshakingType ")> Property CommHandshaking() As System.IO.Ports.Handshake
        Get
            CommHandshaking = MSComm2.Handshake
        End Get
        Set(ByVal Value As System.IO.Ports.Handshake)
            MSComm2.Handshake = Value
            RaiseEvent ComHandshakingChange()
        End Set
    End Property

    Property Address() As Integer
        Get
            Address = m_Address
        End Get
        Set(ByVal Value As Integer)
            m_Address = Value
            RaiseEvent AddressChange()
            ' PLCAdd is the device that Timer2 reads for groups whose DeviceAddress is -1. It is
            ' updated after AddressChange is raised.
            PLCAdd = m_Address
        End Set
    End Property

    Property ModBusMode() As EnModBusMode
        Get
            ModBusMode = m_ModBusMode
        End Get
        Set(ByVal Value As EnModBusMode)
            m_ModBusMode = Value
            ' ModBusModePub mirrors the mode. Both read methods check it for SlaveAscii alongside
            ' m_ModBusMode.
            ModBusModePub = m_ModBusMode
            RaiseEvent ModBusModeChange()
            ' The two slave modes get a 50001-element ModData, and the others get 6 elements. ReDim
            ' without Preserve clears existing data on every mode change.
            If ModBusModePub = EnModBusMode.SlaveRtu Or ModBusModePub = EnModBusMode.SlaveAscii Then
                ReDim ModData(50000)
            Else
                ReDim ModData(5)
            End If

        End Set
    End Property

    <System.ComponentModel.Browsable(False)> Property RS485Mode() As EnRS485Mode
        Get
            RS485Mode = m_RS485Mode
        End Get
        Set(ByVal Value As EnRS485Mode)
            m_RS485Mode = Value
            RaiseEvent RS485ModeChange()
        End Set
    End Property

	''' <summary>
	''' Watchdog for outstanding requests. Once more than four timeouts have been counted, it
	''' reports a read error and clears the count. Then, if a read or write has been outstanding for
	''' two seconds or more since RWdoneTimer, it counts another timeout, returns every flag to
	''' idle, drops unread serial input and reports the last device and address.
	''' </summary>
	Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
		Dim ErrByte As Object
		Dim LByte As Object
		Dim ErrStr As String
        Dim tempData() As Integer
        Dim templen As Integer
        Dim tmr1 As Date
        Dim tlength As Short, slave As Short
        Dim tempList(10) As Object
        ReDim tempData(155)

        If Not Me.DesignMode Then

            ErrByte = 66
            LByte = 76
            ErrStr = "Read error"
            slave = 0

            ' This check comes before the idle exit, so a count above 4 is reported even on a tick
            ' when nothing is outstanding.
            If RWdoneCnts > 4 Then
                RWdoneCnts = 0
                ErrStr = "Read error"
                ErrorStr = "Read error"
                ' CommCompleteEx receives the device in tempList(1), the address as templen, then
                ' 1, the error text and slave 0.
                tempList(1) = ReadLastDevice
                templen = ReadLastAddress
                RaiseEvent CommCompleteEx(tempList, templen, 1, ErrStr, slave)
            End If

            tmr1 = Now
            ' With neither a read nor a write outstanding there is no deadline to check.
            If Rdone = -1 And Wdone = -1 Then Exit Sub

            If DateDiff(Microsoft.VisualBasic.DateInterval.Second, RWdoneTimer, tmr1) >= 2 Then
                ReadDeviceError = ReadLastDevice
                RWdoneCnts = RWdoneCnts + 1
                Rdone = -1
                Wdone = -1
                Rpending = 0
                Rnext = 0
                RWdoneTimer = Now
                tlength = MSComm2.BytesToRead
                ' Late bytes of the failed reply are dropped here, so they cannot be taken as the
                ' start of the next one.
                MSComm2.DiscardInBuffer()

                tempList(1) = ReadLastDevice
                templen = ReadLastAddress
                ErrStr = "Read error"
                ErrorStr = "Read error"
                RaiseEvent CommCompleteEx(tempList, templen, 1, ErrStr, slave)


            End If

        End If
	End Sub

    ''' <summary>
    ''' Drives group scans. Each tick adds Timer2.Interval to a per-group counter in the static
    ''' array v. A group whose counter reaches its Rate is read through ReadModRegs_rtu and its
    ''' counter reset; with Interval 100 and Rate 500, the group is read every fifth tick. Nothing
    ''' runs while StopScan is set, in design mode, with scanning disabled, with NoCTscanIOMdbFile
    ''' set, or with the serial port closed.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer2.Tick
        Dim j As Short
        Dim DiffTime As Short
        Dim DeviceNum As Short
        Dim RegName As Object
        Dim RegValue() As Single
        Dim RegLen As Short
        Dim i As Integer
        Dim ReadChk As Short
        Dim tempData(200) As Integer
        ReDim RegValue(200)
        Static v(1000) As Integer

        If StopScan Then Exit Sub
        If Not Me.DesignMode Then
            If m_ScanReadEnable Then

                If NoCTscanIOMdbFile Then Exit Sub
                If MSComm2.IsOpen Then
                    i = 0

                    RWTimerT = Now

                    DeviceNum = PLCAdd


                    Dim tmr2 As Date = Now


                    ' A tick that finds a request in flight returns here, so no group counters
                    ' advance on that tick.
                    If DataCommBusy Then Exit Sub

                    For j = 1 To Scan_list_cnt
                        If Wnext = -1 Then Exit For
                        If Scan_Rate(j).GroupScanOn Then

                            v(j) = v(j) + Timer2.Interval

                            If v(j) >= Scan_Rate(j).Rate Then

                                RegName = Scan_Rate(j).REGS

                                RegLen = Scan_Rate(j).quantity

                                Dim tmr1 As Date
                                tmr1 = Now

                                ' A second due group in the same tick waits here for the previous
                                ' read to finish, yielding to events meanwhile. After two seconds
                                ' it counts a timeout and forces the flags idle through
                                ' DataCommBusy = False.
                                Do While DataCommBusy
                                    If DateDiff(Microsoft.VisualBasic.DateInterval.Second, tmr1, Now) >= 2 Then
                                        ReadDeviceError = ReadLastDevice
                                        RWdoneCnts = RWdoneCnts + 1
                                        DataCommBusy = False
                                        Exit Do
                                    End If
                                    Application.DoEvents()
                                Loop

                                ' A write queued during the wait ends this tick's scan before the
                                ' read is sent.
                                If Wnext = -1 Then Exit For

                                ' Only groups with FloatType 0 are read, and a DeviceAddress of -1
                                ' falls back to PLCAdd.
                                If Scan_Rate(j).FloatType = 0 Then
                                    DeviceNum = Scan_Rate(j).DeviceAddress
                                    If DeviceNum = -1 Then DeviceNum = PLCAdd
                                    ReadScanLast = True
                                    ReadChk = ReadModRegs_rtu(DeviceNum, RegName, RegLen)
                                End If

                                DiffTime = 0
                                ' The counter is cleared even when FloatType is not 0 and nothing
                                ' was read.
                                v(j) = 0

                            End If

                        End If
                    Next

                    RespTimerT = Now
                    ' OADate values are in days, so this difference is a fraction of a day, not a
                    ' number of seconds.
                    RespDiffTimeT = RespTimerT.ToOADate - RWTimerT.ToOADate

                End If
            End If
        End If

	End Sub
	
	Private Sub Timer3_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer3.Tick
		' With StopScan set, any Timer2 tick that runs during WriteQueData returns at once. The
		' flag is cleared again afterwards.
		StopScan = True
		WriteQueData()
		StopScan = False
	End Sub


	Private Sub ModCom_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Enter

	End Sub
	
	Private Sub ModCom_GotFocus(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.GotFocus

	End Sub

    ''' <summary>
    ''' Puts the control in its idle state: timers off, read and write both marked done (-1), and
    ''' PLCAdd copied from m_Address. The control is held at 40 by 37 pixels here, and the Paint and
    ''' Resize handlers hold it at that size.
    ''' </summary>
    Private Sub UserControl_Initialize()
        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False
        Me.Width = 40
        Me.Height = 37
        Rdone = -1
        Wdone = -1
        ClrFlt = 0
        PLCAdd = m_Address

    End Sub

    Private Sub UserControl_InitProperties()
    End Sub

    ''' <summary>
    ''' The size is pinned on every paint and every resize, so the control keeps 40 by 37 whatever a
    ''' form sets.
    ''' </summary>
    Private Sub ModCom_Paint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Me.Width = 40
        Me.Height = 37


    End Sub

    Private Sub UserControl_ReadProperties(ByRef PropBag As Object)

    End Sub

	Private Sub ModCom_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
		Me.Width = 40
		Me.Height = 37
	End Sub
	
	Private Sub UserControl_Show()
		Timer1.Enabled = False
		Timer2.Enabled = False
		Timer3.Enabled = False

	End Sub

    Private Sub UserControl_WriteProperties(ByRef PropBag As Object)

    End Sub

End Class
