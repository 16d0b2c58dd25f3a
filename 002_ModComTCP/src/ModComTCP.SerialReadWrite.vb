' Carries out blocking Modbus register reads and writes for the control, coordinating with reply
' handling through shared flags where -1 means true: Wnext and Rnext mark a write or read in
' progress, and Wdone, Rdone and Rpending show whether the bus is idle. readmodregs_wait and
' writemodreg_wait each wait for the bus and send a request through the RTU helpers. They then
' poll with Application.DoEvents for about two seconds before reading RespModErr and CModData.
' WritePLC_Mod resolves numbers, strings containing ';' or tag names into a slave and register,
' and converts the values before writing. The remaining members compute LRC checksums, drive the
' serial port directly and map between tag names and addresses.
Option Strict Off
Option Explicit On

Partial Public Class ModComTCP
    Inherits System.Windows.Forms.UserControl

    ' Modbus status

    Private d As Integer

    ''' <summary>
    ''' Returns -1 when registers were read and decoded into ResponseValue. Returns 0 on a timeout,
    ''' a failed send, a nonzero RespModErr, or when a write already holds the bus (Wnext = -1).
    ''' Once Rnext is set to -1 to tell writemodreg_wait that a read is underway, every exit path
    ''' sets it back to 0.
    ''' </summary>
    Private Function readmodregs_wait(ByRef slave As Short, ByRef Address As Object, ByRef NumOfRegs As Short, ByRef ResponseValue As Object, Optional ByRef ioType As Short = 0) As Short

        ' A runtime error skips only the failing statement, so decoding continues with the next
        ' register.
        On Error Resume Next

        Dim rVal As Integer
        Dim i As Short
        Dim TimeDif As Double
        Dim TimeDif1 As Double
        Dim d As Integer
        Dim Ok As Short
        Dim CurrTime As Date

        If Wnext = -1 Then
            Exit Function
        End If

        Rnext = -1

        If debug1 = True Then d = d + 1
        Dim CycleStart As Date = Now
Waitinit:
        ' The first wait, about two seconds at most, lets a write that is running or claimed
        ' (Wdone = 0 or Wnext = -1) finish. DoEvents keeps form and port events running while
        ' polling.
        TimeDif = DateDiff(DateInterval.Second, CycleStart, Now)

        Application.DoEvents()
        If (Wdone = 0 Or Wnext = -1) And TimeDif < 2 Then GoTo Waitinit
Waitstart:

        'Wait for port to be ready
        CycleStart = Now
        ' The second wait lasts until writes and reads are done and no reply is pending.
        Do
            TimeDif1 = DateDiff(DateInterval.Second, CycleStart, Now)
            If Wdone = -1 And Rdone = -1 And Rpending = 0 Then Exit Do

            Application.DoEvents()
        Loop While TimeDif1 < 2

        ' If either wait timed out, the flags are treated as stale and forced idle so that this
        ' read can still be sent.
        If TimeDif1 >= 2 Or TimeDif >= 2 Then
            Wdone = -1
            Rdone = -1
            Rpending = 0
            Rnext = 0
        End If

        ' After a successful send, the loop below waits for the flags to return to idle before
        ' CModData and RespModErr are read.
        Ok = ReadModRegs_rtu(slave, Address, NumOfRegs)
        ' A request that could not be sent leaves Ok at 0, and the read fails.
        If Ok <> -1 Then Rnext = 0 : Exit Function

Waitloop:

        Do

            If Rpending = 0 And Rdone = -1 And Wdone = -1 Then Exit Do

            CurrTime = Now

            Application.DoEvents()
            ' The limit is measured from RWdoneTimer rather than from this call. These functions
            ' read that timer but never set it.
            If DateDiff(DateInterval.Second, RWdoneTimer, CurrTime) > 2 Then
                Exit Do
            End If

        Loop While DateDiff(DateInterval.Second, RWdoneTimer, CurrTime) < 2
        ' A reply still outstanding at the limit counts as a failed read, and nothing is copied
        ' into ResponseValue.
        If DateDiff(DateInterval.Second, RWdoneTimer, CurrTime) >= 2 Then
            readmodregs_wait = 0
            Rnext = 0
            Exit Function

        ElseIf RespModErr = 0 Then

            ' ioType 6 copies the raw register words with no sign or float handling.
            If ioType = 6 Then
                For i = 1 To NumOfRegs
                    ResponseValue(i) = CModData(i)
                Next
            Else
                If NumOfRegs > 1 Then
                    If FloatReadWrite = False Then
                        ' In integer mode, ioType 5 passes each word through LongToSIgnedInt,
                        ' while other types copy the word as read.
                        For i = 1 To NumOfRegs
                            If ioType = 5 Then
                                LongToSIgnedInt(CModData(i), rVal)
                                ResponseValue(i) = rVal
                            Else
                                ResponseValue(i) = CModData(i)
                            End If
                        Next
                    Else
                        Dim j As Short
                        If IsArray(ResponseValue) Then
                            j = 1
                            ' Float mode joins consecutive words, so NumOfRegs = 4 builds
                            ' ResponseValue(1) from CModData(1) and (2), and ResponseValue(2) from
                            ' (3) and (4). ioType 3 swaps the word order within each pair, and
                            ' other ioTypes leave the element unchanged.
                            For i = 1 To NumOfRegs / 2
                                If ioType = 2 Then
                                    ResponseValue(i) = LongFloatToDec(CModData(j), CModData(j + 1))
                                ElseIf ioType = 3 Then
                                    ResponseValue(i) = LongFloatToDec(CModData(j + 1), CModData(j))
                                End If
                                j = j + 2
                            Next i
                        Else
                            ' A scalar target receives only the value built from the first pair.
                            If ioType = 2 Then
                                ResponseValue = LongFloatToDec(CModData(1), CModData(2))
                            ElseIf ioType = 3 Then
                                ResponseValue = LongFloatToDec(CModData(2), CModData(1))
                            End If
                        End If
                    End If
                Else
                    ' For a single register, an array target gets element 1 and a scalar target
                    ' gets the value itself.
                    If IsArray(ResponseValue) Then
                        If ioType = 5 Then
                            LongToSIgnedInt(CModData(1), rVal)
                            ResponseValue(1) = rVal
                        Else
                            ResponseValue(1) = CModData(1)
                        End If
                    Else
                        If ioType = 5 Then
                            LongToSIgnedInt(CModData(1), rVal)
                            ResponseValue = rVal
                        Else
                            ResponseValue = CModData(1)
                        End If
                    End If
                End If
            End If
            readmodregs_wait = -1
        Else
            readmodregs_wait = 0
        End If
        Rnext = 0

    End Function

    ''' <summary>
    ''' Writes one value or a block of values and waits for the reply, returning -1 on success and 0
    ''' on a timeout or a nonzero RespModErr. Wnext stays -1 for the whole call so that
    ''' readmodregs_wait stands off, and it is reset to 0 at the end.
    ''' </summary>
    Private Function writemodreg_wait(ByRef slave As Short, ByRef Address As Object, ByRef value As Object, ByRef ReadSize As Short) As Short

        Dim x As Short
        Dim i As Short
        Dim TimeDif As Double
        Dim RemIx As Integer
        Dim RegVal As Integer

        ' Holds the values for a multi-register write, filled from index 1 up to ReadSize.
        Dim VarReg(200) As Object

        WriteWaitTimer = Now
        Wnext = -1
        ' The wait also covers a read that has claimed the bus with Rnext = -1.
        If Rpending = -1 Or Rdone = 0 Or Wdone = 0 Then

            Dim CycleStart As Date = Now
WriteWaitStart:
            Do
                TimeDif = DateDiff(DateInterval.Second, CycleStart, Now)
                Application.DoEvents()
            Loop While (Rdone = 0 Or Wdone = 0 Or Rnext = -1 Or Rpending = -1) And TimeDif < 2
        End If

        ' TimeDif stays 0 when no wait was needed, so the flags are reset only after a real
        ' timeout.
        If TimeDif >= 2 Then

            Rdone = -1
            Wdone = -1
            Rpending = 0
            Rnext = 0
        End If

        'Here check if only one value is sent to the plc
        'then assign it to VarReg(1), all other VarReg are fixed
        'by the ReadSize numbers independently of value passed by pVal
        If IsArray(value) Then
            For i = 1 To ReadSize
                VarReg(i) = value(i)
            Next
        Else
            VarReg(1) = value
        End If


        ' For EnType2, an address whose thousands part is 5, 6 or 7 takes two registers per value.
        ' For example, Address 5010 gives RemIx 5, and a ReadSize of 1 becomes 2; because ReadSize
        ' is ByRef, the caller sees the new count.
        If m_PLCType = EnPLCType.EnType2 Then
            RemIx = Address \ 1000
            If RemIx > 4 And RemIx < 8 Then ReadSize = ReadSize * 2
        End If

        ' A single register goes through WriteModReg_Rtu as a CInt value, taking the first element
        ' when an array is passed.
        If ReadSize = 1 Then
            If IsArray(value) Then
                RegVal = CInt(value(1))
            Else
                RegVal = CInt(value)
            End If
            x = WriteModReg_Rtu(slave, Address, RegVal)
        Else
            ' For those EnType2 addresses, the block is capped at two registers.
            If m_PLCType = EnPLCType.EnType2 Then
                RemIx = Address \ 1000
                If RemIx > 4 And RemIx < 8 Then
                    If ReadSize > 2 Then ReadSize = 2
                End If
            End If
            x = WriteModMulReg_Rtu(slave, Address, VarReg, ReadSize)

        End If

        Dim CurrTime As Date = Now

        ' This is the same completion wait as in readmodregs_wait, timed from RWdoneTimer.
        Do

            If Rpending = 0 And Rdone = -1 And Wdone = -1 Then Exit Do
            CurrTime = Now
            Application.DoEvents()
        Loop While DateDiff(DateInterval.Second, RWdoneTimer, CurrTime) < 2

        ' On a timeout the flags are forced idle, so the next read or write is not blocked by a
        ' reply that never came.
        If DateDiff(DateInterval.Second, RWdoneTimer, CurrTime) >= 2 Then
            writemodreg_wait = 0
            Rdone = -1
            Wdone = -1
            Rpending = 0
            Rnext = 0
        ElseIf RespModErr = 0 Then
            writemodreg_wait = -1
        Else
            writemodreg_wait = 0
        End If

        Wnext = 0


    End Function
    ''' <summary>
    ''' Resolves Address to a slave and register, converts w_data according to ioType and writes it.
    ''' A number is used as a register directly, a string containing ';' is split by
    ''' PLCComm.ParseAdd, and any other string is looked up as a tag name. Returns -1 on success, 0
    ''' on a failed write or unknown tag, or the ParseAdd result whenever that result is not -1.
    ''' </summary>
    Private Function WritePLC_Mod(ByRef Address As Object, ByRef w_data As Object, Optional ByRef ReadSize As Short = 0, Optional ByRef ioType As Short = 0) As Short

        On Error Resume Next

        ' ReadSize 0 means one register, and because the parameter is ByRef, the caller's variable
        ' becomes 1.
        If ReadSize = 0 Then ReadSize = 1

        Dim VarReg(400) As Integer

        Dim res As Short
        Dim AppDoevents As Short

        Dim ModAdd As Integer
        Dim x1 As Single
        Dim Var1 As Integer
        Dim Var2 As Integer
        Dim j As Short
        Dim xPos As Short

        Dim slave As Short
        Dim slave1 As Short
        Dim RemTag As Object
        Dim DefRet As Short
        Dim regbk As Object
LInit:
        If IsNumeric(Address) Then
            ModAdd = Address
            slave = -1
            GoTo LNoName
        End If

        Dim a As Integer
        'Case: indirect reference to specific tag for send message
        If InStr(1, CStr(Address), ";", vbBinaryCompare) > 0 Then 'Plc slave and its Tag address are provided by the client user
            slave = -1
            a = PLCComm.ParseAdd(Address, ModAdd, slave, 0, 0, 0, 0, 0)
        Else
            ' ColTagName maps a tag name to an index, and the MESS entry at that index holds the
            ' address string that ParseAdd then splits.
            RemTag = PLCComm.ColTagName.Item(Address)
            If IsNothing(RemTag) Then WritePLC_Mod = 0 : Exit Function

            regbk = PLCComm.MESS.Item(CInt(RemTag)).REGAB

            slave = -1
            a = PLCComm.ParseAdd(regbk, ModAdd, slave, 0, 0, 0, 0, 0)
        End If

        If a <> -1 Then
            WritePLC_Mod = a
            Exit Function
        End If

LNoName:

        ' A slave still at -1 after parsing falls back to PLCAdd.
        If slave = -1 Then
            slave1 = PLCAdd
        Else
            slave1 = slave
        End If
        'Define the vector to be sent------------------------------------------
        ReDim VarReg(ReadSize * 8)
        ' ioTypes 2, 3 and 4 send w_data(1) as a float in two words at consecutive registers.
        ' ioType 2 keeps the order of DecToLongFloat's outputs, while 3 and 4 swap which output
        ' goes to ModAdd.
        If ioType = 2 Or ioType = 3 Or ioType = 4 Then
            res = 1
            xPos = 0
NewConversion:
            x1 = w_data(1)
            If ioType = 2 Then
                AppDoevents = DecToLongFloat(x1, Var1, Var2)
                VarReg(xPos) = Var1
                VarReg(xPos + 1) = Var2
            Else
                AppDoevents = DecToLongFloat(x1, Var2, Var1)
                VarReg(xPos) = Var2
                VarReg(xPos + 1) = Var1
            End If
            xPos = xPos + 2
            Dim V1 As Integer
            Dim V2 As Integer
            V1 = Var1
            V2 = Var2

            ' Each word is written by its own call, at ModAdd and then ModAdd + 1, with the same
            ' ReadSize.
            DefRet = writemodreg_wait(slave1, ModAdd, V1, ReadSize)
            ModAdd = ModAdd + 1
            ' DefRet stays -1 only when both words were written.
            DefRet = DefRet And writemodreg_wait(slave1, ModAdd, V2, ReadSize)
        Else
            ' ioType 5 converts the values in place through SignedIntToLong, so the caller's ByRef
            ' w_data is changed before sending.
            If ioType = 5 Then
                Dim V1 As Integer
                If ReadSize > 1 Then
                    For j = 1 To ReadSize
                        SignedIntToLong(w_data(j), V1)
                        w_data(j) = V1
                    Next
                ElseIf IsArray(w_data) Then
                    SignedIntToLong(w_data(1), V1)
                    w_data(1) = V1
                Else
                    SignedIntToLong(w_data, V1)
                    w_data = V1
                End If
            End If
            DefRet = writemodreg_wait(slave1, ModAdd, w_data, ReadSize)

        End If
LExit:
        WritePLC_Mod = DefRet
    End Function

    ''' <summary>
    ''' Computes the LRC used by Modbus ASCII. Hex byte pairs are read from position 2, skipping the
    ''' first character, summed, and the low byte of the negated sum is returned as two hex digits.
    ''' For example, ':0103' sums 01 + 03 = 4, and -4 And &amp;HFF = &amp;HFC gives 'FC'.
    ''' </summary>
    Public Function MakeLRC(ByRef msg As String) As String
        Dim LRC As Integer
        Dim i As Short

        For i = 2 To Len(msg) Step 2
            LRC = LRC + PLCComm.ValHex(Mid(msg, i, 2))
        Next
        ' The '00' prefix keeps a leading zero, so a result of &HB becomes '0B'.
        MakeLRC = Strings.Right("00" & Hex(LRC * -1 And &HFF), 2)
    End Function

    Private Function WriteFloatPLC(ByRef pstr As String, ByRef ABValue As Object, Optional ByRef ReadSize As Object = Nothing) As Short
        Dim VarReg(10) As Object
        If IsNothing(ReadSize) Then ReadSize = 1

        Dim res As Short
        WriteFloatPLC = res
    End Function
    Public Sub EventComComplete()
    End Sub

    Public Function ReadPLCValue(ByRef Address As String, ByRef ResponseValue() As Double, Optional ByRef NumOfRegs As Short = 0, Optional ByRef ioType As Short = 0, Optional ByRef IOIdx As Integer = 0) As Short
        Dim PlcValue As Object
        ReadPLCValue = PlcValue
    End Function
    ''' <summary>
    ''' Sets ModemInitMode and a receive threshold of one byte, so any incoming data raises the
    ''' port's receive event, then writes the text as given.
    ''' </summary>
    Public Sub SendToComm(ByRef line1 As String)

        ModemInitMode = True
        MSComm2.ReceivedBytesThreshold = 1
        MSComm2.Write(line1)

    End Sub
    ''' <summary>
    ''' Drops any unread input and any unsent output on the port.
    ''' </summary>
    Public Sub ClearCommPort()
        MSComm2.DiscardInBuffer()
        MSComm2.DiscardOutBuffer()
    End Sub

    ''' <summary>
    ''' This is the byte-array form of the same check, summing num(0) to num(quan / 2 - 2). With
    ''' quan = 10 it sums num(0) to num(3) and returns the low byte of the negated sum.
    ''' </summary>
    Private Function MakeLRCBytes(ByRef num() As Byte, ByRef quan As Short) As Integer
        Dim LRC As Integer
        Dim i As Short

        For i = 0 To quan / 2 - 2
            LRC = LRC + CInt(num(i))
        Next
        MakeLRCBytes = (LRC * -1) And 255
    End Function
    ''' <summary>
    ''' Reads one byte from the port, waiting for data if none is buffered, and returns it as an
    ''' Object.
    ''' </summary>
    Public Function ReceiveComm() As Object
        Dim rep As Object
        rep = MSComm2.ReadByte
        ReceiveComm = rep
    End Function

    Public Sub ForceModData(ByRef Add As Object, ByRef value As Integer)
    End Sub

    Private Sub WriteQuePLC(ByRef qBuffAddress As Object, ByRef qBuffValue As Integer)
    End Sub
    ''' <summary>
    ''' ColTagName gives the MESS index for a name, and that entry's REGAB is returned.
    ''' </summary>
    Public Function TagAddressFromName(ByRef name_Renamed As Object) As Object
        On Error Resume Next

        Dim TagNum As Object

        TagNum = PLCComm.ColTagName.Item(name_Renamed)
        TagAddressFromName = PLCComm.MESS.Item(CInt(TagNum)).REGAB

    End Function


    ''' <summary>
    ''' ColTagAddress maps an address to a MESS index, and that entry's name is returned.
    ''' </summary>
    Public Function TagNameFromAddress(ByRef Address As Object) As Object

        On Error Resume Next

        Dim TName As Object
        TName = PLCComm.ColTagAddress.Item(Address)
        TagNameFromAddress = PLCComm.MESS.Item(CInt(TName)).name


    End Function


    Public Sub WriteQueData()


        Dim a As Short


        If a = -1 Then
            StopScan = True
            Wnext = -1
            StopScan = False : Wnext = 0
        End If
    End Sub
End Class
