Imports ModComTCP

''' <summary>
''' The branches of ReadPLCtcp and WritePLCtcp that the window's jobs rest on, through the
''' window's own ModCom1.
''' </summary>
Public Class ControlTests
    Implements IClassFixture(Of PlcFixture)

    ''' <summary>
    ''' xUnit shares this one fixture across the class's tests, so they all talk to a single PLC and
    ''' see each other's writes. Each test writes only to addresses of its own.
    ''' </summary>
    Private ReadOnly Plc As PlcFixture

    Public Sub New(ByVal Plc As PlcFixture)
        Me.Plc = Plc
    End Sub

    <Fact>
    Public Sub CoilIsWrittenOnAndReadBackIntoAnArray()
        Plc.WithWindow(True, Sub(Window)
                                 ' The asserts read results from index 1, which is where the reads
                                 ' fill here; index 0 is never checked.
                                 Dim Coils(10) As Integer
                                 ' A result of -1 means success and 0 means failure, as with
                                 ' ParseAdd. In the six-digit form the leading digit picks the
                                 ' table: 0 for coils here, 4 for holding registers below.
                                 Assert.Equal(-1S, Window.ModCom1.WritePLCtcp("000017", 1))
                                 Assert.Equal(-1S, Window.ModCom1.ReadPLCtcp("000017", Coils, 1))
                                 Assert.Equal(1, Coils(1))
                             End Sub)
    End Sub

    <Fact>
    Public Sub RegisterIsReadByNumberStationAndTagName()
        ' MESS and ColTagName are module-wide and nothing here empties them, so this tag outlives
        ' the test.
        PLCComm.MESS.Add(New PLCComm.Tags With {.name = "LineSpeed", .REGAB = "1;404120"})
        ' Straight after the Add, MESS.Count is the new tag's 1-based index, and ColTagName stores
        ' it under the name as key.
        PLCComm.ColTagName.Add(PLCComm.MESS.Count, "LineSpeed")
        Plc.WithWindow(True, Sub(Window)
                                 Dim Regs(10) As Integer
                                 ' The register is written by its bare address. The loop then
                                 ' reads it back both as "slave;address" text and by tag name, and
                                 ' each read must reach the same register.
                                 Assert.Equal(-1S, Window.ModCom1.WritePLCtcp("404120", 77))
                                 For Each Address As String In {"1;404120", "LineSpeed"}
                                     ' Clearing the slot before each read makes each pass prove
                                     ' its own read rather than reuse the last value.
                                     Regs(1) = 0
                                     Assert.Equal(-1S, Window.ModCom1.ReadPLCtcp(Address, Regs, 1))
                                     Assert.Equal(77, Regs(1))
                                 Next
                                 ' Text that is neither a known tag name nor an address makes the
                                 ' read fail with 0.
                                 Assert.Equal(0S, Window.ModCom1.ReadPLCtcp("NoSuchTag", Regs, 1))
                             End Sub)
    End Sub

    <Fact>
    Public Sub FloatWordOrderSwapsTheRegisters()
        Plc.WithWindow(True, Sub(Window)
                                 ' Element 0 is filler: with a count of 1, only Floats(1) is
                                 ' written, and it takes two registers.
                                 Dim Floats() As Single = {0, 12.5}
                                 Dim HighFirst(10) As Integer
                                 Dim LowFirst(10) As Integer
                                 Dim Back(10) As Single
                                 Window.ModCom1.FloatWordOrder = ModComTCP.ModComTCP.enWordOrder.HighByteFirst
                                 Window.ModCom1.WritePLCtcp("404130", Floats, 1)
                                 Window.ModCom1.ReadPLCtcp("404130", HighFirst, 2)
                                 Window.ModCom1.FloatWordOrder = ModComTCP.ModComTCP.enWordOrder.LowByteFirst
                                 Assert.Equal(-1S, Window.ModCom1.WritePLCtcp("404140", Floats, 1))
                                 Window.ModCom1.ReadPLCtcp("404140", LowFirst, 2)
                                 ' 12.5 is 0x41480000 as an IEEE single. HighByteFirst puts 0x4148
                                 ' in the first register and 0 in the second, and LowByteFirst
                                 ' stores the same halves swapped.
                                 Assert.Equal({&H4148, 0}, {HighFirst(1), HighFirst(2)})
                                 Assert.Equal({0, &H4148}, {LowFirst(1), LowFirst(2)})
                                 ' This read runs under the same LowByteFirst order that wrote
                                 ' 404140, so the two words join back into 12.5.
                                 Assert.Equal(-1S, Window.ModCom1.ReadPLCtcp("404140", Back, 1))
                                 Assert.Equal(12.5F, Back(1))
                                 Dim One As Single
                                 Assert.Equal(-1S, Window.ModCom1.WritePLCtcp("404150", New Single() {0, 100.25F}, 1))
                                 ' The overload that takes one Single and no count reads a single
                                 ' float into it.
                                 Assert.Equal(-1S, Window.ModCom1.ReadPLCtcp("404150", One))
                                 Assert.Equal(100.25F, One)
                             End Sub)
    End Sub

    <Fact>
    Public Sub SecondPLCTypeWritesCoilsAndRegistersByRawAddress()
        Plc.WithWindow(True, Sub(Window)
                                 Dim Coils(10) As Integer
                                 Dim Regs(10) As Integer
                                 ' Under EnType2 the addresses carry no table digit. The asserts
                                 ' below, back in Modbus TCP mode, expect raw 1020 to be coil
                                 ' 001021 and raw 4010 to be register 404011, one higher than the
                                 ' raw number.
                                 Window.ModCom1.PLCType = ModComTCP.ModComTCP.EnPLCType.EnType2
                                 Assert.Equal(-1S, Window.ModCom1.WritePLCtcp("18", 1))
                                 Assert.Equal(-1S, Window.ModCom1.WritePLCtcp("1020", 1))
                                 Assert.Equal(-1S, Window.ModCom1.WritePLCtcp("4010", 55))
                                 Assert.Equal(-1S, Window.ModCom1.ReadPLCtcp("18", Coils, 1))
                                 Assert.Equal(1, Coils(1))
                                 Window.ModCom1.PLCType = ModComTCP.ModComTCP.EnPLCType.EnModbusTCP
                                 ' The return value is not checked here; only the value read back
                                 ' counts.
                                 Window.ModCom1.ReadPLCtcp("001021", Coils, 1)
                                 Assert.Equal(1, Coils(1))
                                 Window.ModCom1.ReadPLCtcp("404011", Regs, 1)
                                 Assert.Equal(55, Regs(1))
                             End Sub)
    End Sub

    <Fact>
    Public Sub ExceptionReplyPastTheLastRegisterIsABadResponse()
        Plc.WithWindow(True, Sub(Window)
                                 Dim Regs(10) As Integer
                                 ' Two registers starting at 465536 run past the end of the
                                 ' register range. The PLC answers with an exception reply, so
                                 ' both the write and the read must return 0.
                                 Assert.Equal(0S, Window.ModCom1.WritePLCtcp("465536", Regs, 2))
                                 Assert.Equal(0S, Window.ModCom1.ReadPLCtcp("465536", Regs, 2))
                             End Sub)
    End Sub

    <Fact>
    Public Sub ReadAfterTCPCloseReturnsZero()
        Plc.WithWindow(True, Sub(Window)
                                 Dim Regs(10) As Integer
                                 ' Closing the link first leaves the read with nothing to send on.
                                 ' It must return 0, since an exception would fail the test.
                                 Window.ModCom1.TCPClose()
                                 Assert.Equal(0S, Window.ModCom1.ReadPLCtcp("404098", Regs, 1))
                             End Sub)
    End Sub
End Class
