Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.IO.Stream
Imports System.Math

Partial Public Class ModComTCP
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Reads registers or coils over TCP and decodes them to match the runtime type of ReadValue: a
    ''' Single or Double (scalar or array), a String, an array of raw registers, or a single
    ''' register.
    ''' </summary>
    Public Function ReadPLCtcp(ByRef Address As String, ByRef ReadValue As Object, Optional ByRef ReadSize As Object = Nothing) As Short
        Dim TagId As Object
        Dim RegAddress As Integer
        Dim PLCAddress As Short
        Dim Ierr As String
        Dim acub As Short
        Dim ntime As Short
        Dim RecLen As Short
        If PLCComm.ProtectOn = -1 Then
            ' The demo limit applies only when ProtectOn is -1. DateDiff counts hour boundaries
            ' crossed since DemoTime, so the read is refused from the third boundary on.
            If DateDiff(DateInterval.Hour, CType(PLCComm.DemoTime, Date), Now) > 2 Then
                Ierr = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(Ierr)
                ReadPLCtcp = 0
                Exit Function
            End If
        End If

        If IsNothing(ReadSize) Then
            ReadSize = 1
        End If

        Dim dindex As Short
        dindex = ReadSize

        ' From here on, any runtime error moves to the next statement. A missing tag name makes
        ' the collection lookup fail, which leaves TagId as Nothing for the check below.
        On Error Resume Next

        '---- evaluate value reading from
        If IsNumeric(Address) Then
            ' A numeric address is taken as the register number. PLCAddress -1 means the station
            ' comes from PLCAdd.
            RegAddress = CInt(Address)
            PLCAddress = -1
        Else
            ' Addresses containing ";" are parsed by ParseAdd. A result of -1 means success, and
            ' any other value is returned to the caller unchanged.
            If InStr(1, Address, ";") > 0 Then
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(Address, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadPLCtcp = ntime
                    Exit Function
                End If
            Else
                ' Any other text is taken as a tag name, and its REGAB entry supplies the address.
                TagId = PLCComm.ColTagName.Item(Address)
                If IsNothing(TagId) Then
                    ReadPLCtcp = False
                    Exit Function
                End If
                Dim regab As Object
                regab = PLCComm.MESS(TagId).REGAB
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(regab, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadPLCtcp = ntime
                    Exit Function
                End If
            End If
        End If

        If PLCAddress = -1 Then
            acub = Me.PLCAdd
        Else
            acub = PLCAddress
        End If

        If Me.DataCommBusy Then   ' this is another PLC is using the comm port
            ntime = 966
        Else
            '----- examine the data type being passed, and adjust DINDEX accordingly.
            Dim S As String
            S = ReadValue.GetType().Name
            If (S = "String") Then
                ' Each register holds two characters, so the count is rounded up. For example,
                ' ReadSize 5 gives 5 \ 2 + 5 Mod 2 = 3 registers.
                dindex = ReadSize \ 2 + ReadSize Mod 2
            ElseIf (S = "Double[]" Or S = "Single[]" Or S = "Double" Or S = "Single") Then
                ' Each float spans two registers. For example, ReadSize 4 requests 8 registers.
                dindex = ReadSize * 2
            End If

            ReadModRegsTCP_rtu(acub, RegAddress, dindex)

            Dim vdread() As Byte
            ReDim vdread(500)
            Dim vd As String
            vd = tcpip.clientReadSyncMod(vdread, RecLen)

            Dim KCNT As Integer
            Dim vInputStates() As Object
            ReDim vInputStates(500)
            Dim FunctCode As Short
            Dim i As Integer
            ' Modbus TCP replies start with a 7-byte MBAP header, so the function code is at index
            ' 7, the byte count at 8, and data begins at index 9.
            FunctCode = vdread(7)
            ' An exception reply (the function code with its high bit set) carries no values.
            If FunctCode >= &H80 Then RecLen = 0
            If FunctCode > 2 And FunctCode < 5 Then
                '*********************************************  Case: 3
                Dim icnt As Short
                Dim INTI As Integer
                Dim i2 As Integer
                KCNT = 1
                icnt = 9
                For i = 1 To dindex
                    If icnt + 1 > UBound(vdread) Or KCNT > UBound(vInputStates) Then Exit For
                    INTI = vdread(icnt)
                    INTI = INTI * 256
                    i2 = vdread(icnt + 1)
                    ' Registers arrive high byte first. For example, bytes 1 and 44 give 1 * 256 +
                    ' 44 = 300. vInputStates is filled from index 1, and index 0 stays unused.
                    vInputStates(KCNT) = INTI + i2
                    KCNT = KCNT + 1
                    icnt = icnt + 2
                Next
                If ReadValue.GetType().Name = "Double[]" Or ReadValue.GetType().Name = "Single[]" Or ReadValue.GetType().Name = "Double" Or ReadValue.GetType().Name = "Single" Then
                    Dim FloatValue(30) As Single
                    Dim cmod As Short
                    If IsArray(ReadValue) Then
                        cmod = 1
                        ' Each float uses two entries, cmod and cmod + 1, and results are stored
                        ' from index 1.
                        For i = 1 To dindex / 2
                            If cmod + 1 > UBound(vInputStates) Then Exit For
                            ' The word order decides which register of the pair is the high word.
                            ' With any other setting, ReadValue(i) keeps its old value.
                            If m_ioWOrdOrder = ModComTCP.enWordOrder.HighByteFirst Then
                                '('--- for high byte first - default low byte second.
                                ReadValue(i) = LongFloatToDec(CInt(vInputStates(cmod)), CInt(vInputStates(cmod + 1)))
                            ElseIf m_ioWOrdOrder = ModComTCP.enWordOrder.LowByteFirst Then
                                '('--- assume low byte first 
                                ReadValue(i) = LongFloatToDec(CInt(vInputStates(cmod + 1)), CInt(vInputStates(cmod)))
                            End If
                            cmod = cmod + 2
                        Next i
                    Else  '('--- for single value
                        cmod = 1
                        If m_ioWOrdOrder = ModComTCP.enWordOrder.HighByteFirst Then
                            '('--- for high byte first - default low byte second.
                            ReadValue = LongFloatToDec(CInt(vInputStates(cmod)), CInt(vInputStates(cmod + 1)))
                        ElseIf m_ioWOrdOrder = ModComTCP.enWordOrder.LowByteFirst Then
                            '('--- assume low byte first 
                            ReadValue = LongFloatToDec(CInt(vInputStates(cmod + 1)), CInt(vInputStates(cmod)))
                        End If
                    End If
                ElseIf ReadValue.GetType().Name = "String" Then
                    Dim vIn(300) As Byte
                    For i = 1 To dindex
                        If i * 2 - 1 > UBound(vIn) Or i > UBound(vInputStates) Then Exit For
                        vIn(i * 2 - 2) = vInputStates(i) \ 256
                        vIn(i * 2 - 1) = vInputStates(i) Mod 256
                    Next i
                    ' The terminator sits at ReadSize, so an odd length drops the second byte of
                    ' the last register. The whole 301-byte buffer is still decoded, so the string
                    ' keeps trailing NUL characters.
                    If ReadSize >= 0 And ReadSize <= UBound(vIn) Then
                        vIn(ReadSize) = 0
                    End If
                    Dim ascEnc As New System.Text.ASCIIEncoding
                    Dim sx As String
                    sx = ascEnc.GetString(vIn)
                    ReadValue = sx
                ElseIf IsArray(ReadValue) Then
                    For i = 1 To dindex
                        If i > UBound(vInputStates) Then Exit For
                        ReadValue(i) = vInputStates(i)
                    Next i
                Else
                    ReadValue = vInputStates(1)
                End If

            ElseIf FunctCode < 3 Then
                '*********************************************  Case: 2 and 1
                Dim BitY As Short 'strip out bits
                Dim i2 As Integer
                KCNT = 1
                ' Coil and discrete-input replies pack eight points per byte. Each byte fills
                ' eight consecutive entries, taking bit index 0 through 7 in order.
                For i = 9 To Min(RecLen, UBound(vdread))
                    BitY = vdread(i) 'get the first byte
                    i2 = 0
                    Do
                        ' Exit For leaves the outer byte loop as well, so decoding stops entirely
                        ' once the buffer is full.
                        If KCNT + i2 > UBound(vInputStates) Then Exit For
                        vInputStates(KCNT + i2) = PLCComm.bit_value(BitY, i2)
                        ' For function codes 1 and 2, ReadValue must be an array indexed from 1.
                        ReadValue(KCNT + i2) = vInputStates(KCNT + i2)
                        i2 = i2 + 1
                    Loop Until i2 > 7
                    KCNT = KCNT + 8
                Next i
            End If
        End If

        ' Marks the read as finished, whatever its outcome.
        Rdone = -1
        ' The result is True (-1) only when the receive reported bytes. Otherwise it is 0,
        ' including when the port was busy.
        If RecLen > 0 Then
            ReadPLCtcp = True
        Else
            ReadPLCtcp = 0
        End If
    End Function

    ''' <summary>
    ''' Writes registers or a coil over TCP, the mirror of ReadPLCtcp. The runtime type of
    ''' WriteValue picks the registers: a String two characters to a register, a Single or Double
    ''' array two registers a value from index 1, another array one register a value from index 1,
    ''' or a single value.
    ''' </summary>
    Public Function WritePLCtcp(ByRef Address As String, ByRef WriteValue As Object, Optional ByRef WriteSize As Object = Nothing) As Short
        Dim TagId As Object
        Dim RegAddress As Integer
        Dim PLCAddress As Short
        Dim Ierr As String
        Dim acub As Short
        Dim ntime As Short
        Dim RecLen As Short
        If PLCComm.ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, CType(PLCComm.DemoTime, Date), Now) > 2 Then
                Ierr = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(Ierr)
                WritePLCtcp = 0
                Exit Function
            End If
        End If

        If IsNothing(WriteSize) Then
            WriteSize = 1
        End If

        On Error Resume Next

        '---- evaluate value writing to
        If IsNumeric(Address) Then
            RegAddress = CInt(Address)
            PLCAddress = -1
        Else
            If InStr(1, Address, ";") > 0 Then
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(Address, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    WritePLCtcp = ntime
                    Exit Function
                End If
            Else
                TagId = PLCComm.ColTagName.Item(Address)
                If IsNothing(TagId) Then
                    WritePLCtcp = False
                    Exit Function
                End If
                Dim regab As Object
                regab = PLCComm.MESS(TagId).REGAB
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(regab, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    WritePLCtcp = ntime
                    Exit Function
                End If
            End If
        End If

        If PLCAddress = -1 Then
            acub = Me.PLCAdd
        Else
            acub = PLCAddress
        End If

        If Me.DataCommBusy Then   ' this is another PLC is using the comm port
            ntime = 966
        Else
            '----- turn the value into registers, indexed from 1
            Dim S As String
            Dim dindex As Short
            Dim WriteRegs(250) As Integer
            Dim i As Integer
            S = WriteValue.GetType().Name
            If (S = "String") Then
                ' Two characters to a register, high byte first; characters past the end of the
                ' text go out as 0.
                Dim vOut(WriteSize + 1) As Byte
                Dim sIn As String
                sIn = WriteValue
                Dim ascEnc As New System.Text.ASCIIEncoding
                ascEnc.GetBytes(sIn, 0, Min(Len(sIn), CInt(WriteSize)), vOut, 0)
                dindex = WriteSize \ 2 + WriteSize Mod 2
                For i = 1 To dindex
                    WriteRegs(i) = vOut(i * 2 - 2) * 256 + vOut(i * 2 - 1)
                Next i
            ElseIf (S = "Double[]" Or S = "Single[]") Then
                ' Each float spans two registers, in the word order ReadPLCtcp decodes.
                Dim FloatValue As Single
                Dim HiWord As Integer
                Dim LoWord As Integer
                dindex = WriteSize * 2
                For i = 1 To WriteSize
                    FloatValue = WriteValue(i)
                    DecToLongFloat(FloatValue, HiWord, LoWord)
                    If m_ioWOrdOrder = ModComTCP.enWordOrder.HighByteFirst Then
                        WriteRegs(i * 2 - 1) = HiWord
                        WriteRegs(i * 2) = LoWord
                    ElseIf m_ioWOrdOrder = ModComTCP.enWordOrder.LowByteFirst Then
                        WriteRegs(i * 2 - 1) = LoWord
                        WriteRegs(i * 2) = HiWord
                    End If
                Next i
            ElseIf IsArray(WriteValue) Then
                dindex = WriteSize
                For i = 1 To dindex
                    SignedIntToLong(WriteValue(i), WriteRegs(i))
                Next i
            Else
                dindex = 1
                SignedIntToLong(WriteValue, WriteRegs(1))
            End If

            ' One register goes out as a scalar (function 5 or 6), several as an array (function 16).
            If dindex = 1 Then
                WriteModRegTCP_Rtu(acub, RegAddress, WriteRegs(1), dindex)
            Else
                WriteModRegTCP_Rtu(acub, RegAddress, WriteRegs, dindex)
            End If

            Dim vdread() As Byte
            ReDim vdread(500)
            Dim vd As String
            vd = tcpip.clientReadSyncMod(vdread, RecLen)
            ' An exception reply (the function code with its high bit set) means nothing was written.
            If vdread(7) >= &H80 Then RecLen = 0
        End If

        ' Marks the write as finished, whatever its outcome.
        Wdone = -1
        ' True (-1) only when a reply came; otherwise 0, including when the port was busy.
        If RecLen > 0 Then
            WritePLCtcp = True
        Else
            WritePLCtcp = 0
        End If
    End Function

    ''' <summary>
    ''' Serial read: resolves the address and station, then lets readmodregs_wait fill ReadValue
    ''' according to ioType. Returns the ParseAdd code, 966 when the port is busy, or the value from
    ''' readmodregs_wait.
    ''' </summary>
    Public Function ReadPLC(ByRef Address As String, ByRef ReadValue() As Double, Optional ByRef ReadSize As Object = Nothing, Optional ByRef ioType As Short = 0) As Short
        Dim k As Short
        Dim TagId As Object
        Dim RegAddress As Integer
        Dim PLCAddress As Short
        Dim ntime As Short 'use to tell the time requested for PLC to finish

        If MSComm2.IsOpen = False Then
            MsgBox("Comm port not open")

            ' ReadPLC is still 0 here, so the comparison is False and the function returns 0.
            ReadPLC = CShort(ReadPLC = 123)
            Exit Function
        End If

        If PLCComm.ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, CType(PLCComm.DemoTime, Date), Now) > 2 Then
                Dim Ierr As String
                Ierr = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(Ierr)
                ReadPLC = ntime
                Exit Function
            End If
        End If

        If IsNothing(ReadSize) Then
            ReadSize = 1
        End If

        Pub_ioType = ioType
        Dim dindex As Short
        ' ioType 2 to 4 are float reads that take two registers per value; 5 is a signed register.
        ' Pub_ioType and FloatReadWrite are shared fields, so they must be set before the read
        ' starts.
        If ioType = 2 Or ioType = 3 Or ioType = 4 Then
            FloatReadWrite = True
            dindex = ReadSize * 2
        Else
            FloatReadWrite = False
            dindex = ReadSize
        End If


        On Error Resume Next

        '---- evaluate value reading from
        If IsNumeric(Address) Then
            RegAddress = CInt(Address)
            PLCAddress = -1
        Else
            If InStr(1, Address, ";") > 0 Then
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(Address, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadPLC = ntime
                    Exit Function
                End If
            Else
                TagId = PLCComm.ColTagName.Item(Address)
                If IsNothing(TagId) Then
                    ReadPLC = False
                    Exit Function
                End If
                Dim regab As Object
                regab = PLCComm.MESS(TagId).REGAB
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(regab, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadPLC = ntime
                    Exit Function
                End If
            End If
        End If

        If PLCAddress = -1 Then
            k = PLCAdd
        Else
            k = PLCAddress
        End If

        ' 966 is returned as the busy code while another PLC holds the port.
        If Me.DataCommBusy Then   ' this is another PLC is using the comm port
            ntime = 966
        Else
            ntime = Me.readmodregs_wait(k, RegAddress, dindex, ReadValue, ioType)
        End If
        ReadPLC = ntime
    End Function

    ''' <summary>
    ''' Serial string read that always uses ioType 6. ReadSize is the number of characters.
    ''' </summary>
    Public Function ReadPLCString(ByRef Address As String, ByRef ReadValueStr As String, Optional ByRef ReadSize As Object = Nothing) As Short
        '(*********************************************************************************************************************
        '(* use this function to read any parameter from the PLC
        '(* unless it is a string the parameter will be read in array form.  Each array element will
        '(* comtain one mbaddress as strored in the vbcombus1 file
        '(* if the passing parameter in reading from PLC is a string, the string should be long enough to get all of the info from PLL
        '(* ie mbaddress of 1 containins 4 digits, 2 address would contian 8 digits then each string should be at least 8 * numsize
        '(*
        '(********************************************************************************************************************
        Dim ioType As Short
        ioType = 6
        Dim k As Short

        Dim TagId
        Dim RegAddress As Integer
        Dim PLCAddress As Short
        Dim ntime As Short 'use to tell the time requested for PLC to finish
        If MSComm2.IsOpen = False Then
            Dim s As String
            s = "Comm port not open"
            MsgBox(s)
            ReadPLCString = CShort(ReadPLCString = 123)
            Exit Function
        End If

        If PLCComm.ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, CType(PLCComm.DemoTime, Date), Now) > 2 Then
                Dim Ierr As String
                Ierr = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(Ierr)
                ReadPLCString = ntime
                Exit Function
            End If
        End If

        If IsNothing(ReadSize) Then
            ReadSize = 1
        End If

        Pub_ioType = ioType
        FloatReadWrite = False

        Dim dindex As Short
        dindex = ReadSize \ 2 + ReadSize Mod 2

        On Error Resume Next

        '---- evaluate value reading from
        If IsNumeric(Address) Then
            RegAddress = CInt(Address)
            PLCAddress = -1
        Else
            If InStr(1, Address, ";") > 0 Then
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(Address, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadPLCString = ntime
                    Exit Function
                End If
            Else
                TagId = PLCComm.ColTagName.Item(Address)
                If IsNothing(TagId) Then
                    ReadPLCString = False
                    Exit Function
                End If
                Dim regab As Object
                regab = PLCComm.MESS(TagId).REGAB
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(regab, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadPLCString = ntime
                    Exit Function
                End If
            End If
        End If

        If PLCAddress = -1 Then
            k = PLCAdd
        Else
            k = PLCAddress
        End If

        ' The registers are received into this buffer. The string is then built from it, high byte
        ' first.
        Dim ReadValue(1000) As Integer
        If Me.DataCommBusy Then   ' this is another PLC is using the comm port
            ntime = 966
        Else
            ntime = Me.readmodregs_wait(k, RegAddress, dindex, ReadValue, ioType)


        End If

        Dim ivstr(300) As Byte
        Dim index As Object
        ' Copies at most ReadSize registers, and stops at the end of either buffer.
        For index = 1 To ReadSize
            If index * 2 - 1 > UBound(ivstr) Or index > UBound(ReadValue) Then Exit For
            ivstr(index * 2 - 2) = ReadValue(index) \ 256
            ivstr(index * 2 - 1) = ReadValue(index) Mod 256
        Next index
        If ReadSize >= 0 And ReadSize <= UBound(ivstr) Then
            ivstr(ReadSize) = 0
        End If
        Dim ascEnc As New System.Text.ASCIIEncoding
        Dim sx As String
        sx = ascEnc.GetString(ivstr)
        ReadValueStr = sx
        ReadPLCString = ntime
    End Function

    ''' <summary>
    ''' Sends a request for ReadSize registers through ReadModRegs_rtu. Unlike ReadPLC, it checks
    ''' neither whether the port is open nor whether it is busy, and it does not fill ReadValue.
    ''' </summary>
    Public Function ReadPLCNW(ByRef Address As String, ByRef ReadValue() As Double, Optional ByRef ReadSize As Short = Nothing, Optional ByRef ioType As Short = Nothing) As Short
        '(*********************************************************************************************************************
        '(* use this function to read any parameter from the PLC
        '(* unless it is a string the parameter will be read in array form.  Each array element will
        '(* comtain one mbaddress as strored in the vbcombus1 file
        '(* if the passing parameter in reading from PLC is a string, the string should be long enough to get all of the info from PLL
        '(* ie mbaddress of 1 contains 4 digits, 2 address would contian 8 digits then each string should be at least 8 * numsize
        '(*
        '(********************************************************************************************************************
        Dim k As Short
        Dim clmb As Short
        Dim TagId
        Dim RegAddress As Integer
        Dim PLCAddress As Short
        Dim ntime As Short 'use to tell the time requested for PLC to finish
        If PLCComm.ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, CType(PLCComm.DemoTime, Date), Now) > 2 Then
                Dim Ierr As String
                Ierr = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(Ierr)
                ReadPLCNW = ntime
                Exit Function
            End If
        End If

        If ReadSize = 0 Then
            ReadSize = 1
        End If
   
        '---- evaluate value reading from
        On Error Resume Next
        If IsNumeric(Address) Then
            RegAddress = CInt(Address)
            PLCAddress = -1
        Else
            If InStr(1, Address, ";") > 0 Then
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(Address, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadPLCNW = ntime
                    Exit Function
                End If
            Else
                TagId = PLCComm.ColTagName.Item(Address)
                If IsNothing(TagId) Then
                    ReadPLCNW = False
                    Exit Function
                End If
                Dim regab As Object
                regab = PLCComm.MESS(TagId).REGAB
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(regab, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadPLCNW = ntime
                    Exit Function
                End If
            End If
        End If

        If PLCAddress = -1 Then
            k = PLCAdd
        Else
            k = PLCAddress
        End If

        clmb = ReadSize
        ntime = Me.ReadModRegs_rtu(k, RegAddress, clmb)

        ReadPLCNW = ntime
    End Function
    ''' <summary>
    ''' Sends the register request for the resolved station and returns the result of
    ''' ReadModRegs_rtu. It does not check DataCommBusy.
    ''' </summary>
    Function ReadDevice(ByRef Address As String, Optional ByRef ReadSize As Short = Nothing, Optional ByRef ioType As Short = 0) As Short

        Dim k As Short
        Dim TagId
        Dim RegAddress As Integer
        Dim PLCAddress As Short
        Dim ntime As Short 'use to tell the time requested for PLC to finish
        If MSComm2.IsOpen = False Then
            MsgBox("Comm port not open")

            ReadDevice = CShort(ReadDevice = 123)
            Exit Function
        End If

        If PLCComm.ProtectOn = -1 Then
            If DateDiff(DateInterval.Hour, CType(PLCComm.DemoTime, Date), Now) > 2 Then
                Dim Ierr As String
                Ierr = "DEMO TIMED OUT,  please contact Vender: "
                MsgBox(Ierr)
                ReadDevice = ntime
                Exit Function
            End If
        End If

        If ReadSize = 0 Then
            ReadSize = 1
        End If

        Pub_ioType = ioType
        Dim dindex As Short
        If ioType = 2 Or ioType = 3 Or ioType = 4 Then
            FloatReadWrite = True
            dindex = ReadSize * 2
        Else
            FloatReadWrite = False
            dindex = ReadSize
        End If

        '---- evaluate value reading from 
        On Error Resume Next
        If IsNumeric(Address) Then
            RegAddress = CInt(Address)
            PLCAddress = -1
        Else
            If InStr(1, Address, ";") > 0 Then
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(Address, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadDevice = ntime
                    Exit Function
                End If
            Else
                TagId = PLCComm.ColTagName.Item(Address)
                If IsNothing(TagId) Then
                    ReadDevice = False
                    Exit Function
                End If
                Dim regab As Object
                regab = PLCComm.MESS(TagId).REGAB
                PLCAddress = -1
                ntime = PLCComm.ParseAdd(regab, RegAddress, PLCAddress, 0, 0, 0, 0, 0)
                If ntime <> -1 Then
                    ReadDevice = ntime
                    Exit Function
                End If
            End If
        End If

        If PLCAddress = -1 Then
            k = PLCAdd
        Else
            k = PLCAddress
        End If

        ' dindex is doubled for float ioTypes, just as in ReadPLC.
        ntime = Me.ReadModRegs_rtu(k, RegAddress, dindex)

        ReadDevice = ntime
    End Function
    Public Sub mains()
    End Sub
    Private Sub start()
    End Sub
    Public Sub SizeRes(ByRef Width As Single, ByRef Height As Single)
        ' The size is fixed at 40 by 37, and the arguments are ignored.
        Me.Width = 40
        Me.Height = 37
    End Sub

    Public Sub ShowAboutBox()
        dlgAbout.ShowDialog()
        ' The dialog is closed and the reference cleared after the modal call returns.
        dlgAbout.Close()
        dlgAbout = Nothing
    End Sub

    Private Function SendChar(ByRef Channel As Object, ByRef ch As Short) As Object
        ' writes a single character to the output buffer.
        MSComm2.Write(Chr(ch))
        SendChar = 0
    End Function
    Private Sub SendString(ByRef Channel As Object, ByRef line1 As String)
        ' sends a string - null strings not allowed
        ModemData(0) = line1
        ' An RS-485 driver transmits only while its enable line is raised, so the line is raised
        ' before writing.
        If m_RS485Mode = EnRS485Mode.RTS Then   '(*enable rs485 port in RTS mode when sending
            MSComm2.RtsEnable = True
        ElseIf m_RS485Mode = EnRS485Mode.DTR Then
            MSComm2.DtrEnable = True
        End If
        MSComm2.Write(line1)
        ' The enable line is released once the output buffer has drained, so the reply can be
        ' received.
        Do While (m_RS485Mode = EnRS485Mode.RTS Or m_RS485Mode = EnRS485Mode.DTR) And MSComm2.BytesToWrite > 0
        Loop
        If m_RS485Mode = EnRS485Mode.RTS Then '(*set rs485 back to rec after data sent
            MSComm2.RtsEnable = False
        ElseIf m_RS485Mode = EnRS485Mode.DTR Then
            MSComm2.DtrEnable = False
        End If
    End Sub
    Private Sub SendBytes(ByRef Channel As Object, ByRef msgb() As Byte, ByVal bytSize As Integer)
        ' sends a byte array
        If m_TriggerSendRecMessageEvent Then
            RaiseEvent CommSendBytes(msgb, bytSize)
        End If

        If m_RS485Mode = EnRS485Mode.RTS Then 'enable rs485 port in RTS mode when sending
            MSComm2.RtsEnable = True
        ElseIf m_RS485Mode = EnRS485Mode.DTR Then
            MSComm2.DtrEnable = True
        End If
        MSComm2.Write(msgb, 0, bytSize)
        ' As in SendString, the enable line drops once the output buffer has drained.
        Do While (m_RS485Mode = EnRS485Mode.RTS Or m_RS485Mode = EnRS485Mode.DTR) And MSComm2.BytesToWrite > 0
        Loop
        If m_RS485Mode = EnRS485Mode.RTS Then 'set rs485 back to rec after data sent
            MSComm2.RtsEnable = False
        ElseIf m_RS485Mode = EnRS485Mode.DTR Then
            MSComm2.DtrEnable = False
        End If
    End Sub
End Class 'ModComTCP
