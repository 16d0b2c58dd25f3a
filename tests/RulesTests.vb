Imports ModComTCP

''' <summary>
''' The control's jobs off the TCP path, and the rules of the serial frames that run without a port.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub SlaveDataTableGivesBackWhatWasSet()
        ' A bare control with no window and no link: none of these jobs needs a connection.
        Dim Control As New ModComTCP.ModComTCP
        Dim Values(3) As Integer
        ' In SlaveRtu mode, SetModData fills the control's data table and ReadModData copies Count
        ' values from it into Values, starting at index 1.
        Control.ModBusMode = ModComTCP.ModComTCP.EnModBusMode.SlaveRtu
        Control.SetModData(40001, 11)
        Control.SetModData(40002, 22)
        Control.SetModData(40003, 33)
        Control.ReadModData(40001, Values, 3)
        Assert.Equal({11, 22, 33}, {Values(1), Values(2), Values(3)})
    End Sub

    <Fact>
    Public Sub TagIsFoundByNameAndByAddress()
        Dim Control As New ModComTCP.ModComTCP
        ' These shared collections keep the entry after the test ends. Their keys are the name and
        ' the address text, and their values are the tag's 1-based index in MESS.
        PLCComm.MESS.Add(New PLCComm.Tags With {.name = "Pressure", .REGAB = "1;40010"})
        PLCComm.ColTagName.Add(PLCComm.MESS.Count, "Pressure")
        PLCComm.ColTagAddress.Add(PLCComm.MESS.Count, "1;40010")
        Assert.Equal("1;40010", Control.TagAddressFromName("Pressure"))
        Assert.Equal("Pressure", Control.TagNameFromAddress("1;40010"))
        ' An unknown name gives Nothing rather than an error.
        Assert.Null(Control.TagAddressFromName("NoSuchTag"))
    End Sub

    <Fact>
    Public Sub ShowAboutBoxReturnsOnceTheDialogIsClosed()
        Dim Control As New ModComTCP.ModComTCP
        Dim Shown As Form = Nothing
        ' ShowAboutBox blocks until the dialog closes, so a timer on the same thread finds the
        ' open dlgAbout and clicks its AcceptButton. The timer stops itself first so that it acts
        ' only once.
        Using Closer As New Timer With {.Interval = 200}
            AddHandler Closer.Tick, Sub()
                                        Shown = Application.OpenForms.OfType(Of dlgAbout)().FirstOrDefault()
                                        If Shown Is Nothing Then Exit Sub
                                        Closer.Stop()
                                        Shown.AcceptButton.PerformClick()
                                    End Sub
            Closer.Start()
            Control.ShowAboutBox()
        End Using
        ' The caption holds the library's title, which shows that dlgAbout takes its title from
        ' its own assembly.
        Assert.Equal("About ModComTCP", Shown.Text)
    End Sub

    <Fact>
    Public Sub CrcOfARequestComesLowByteFirst()
        Dim Request() As Byte = {1, 3, 0, 0, 0, 10}
        Dim First, Second As Byte
        crc.crc_verVb(Request, 6, First, Second)
        Assert.Equal({&HC5, &HCD}, {CInt(First), CInt(Second)})
    End Sub

    <Fact>
    Public Sub AsciiFrameChecksAgainstItsLrc()
        Dim Control As New ModComTCP.ModComTCP
        ' The frame is slave 1, function 3, start 0, count 1. The bytes sum to 5, and its two's
        ' complement is 0xFB, the LRC that MakeLRC appends.
        Dim Frame As String = ":010300000001"
        Frame = Frame & Control.MakeLRC(Frame) & vbCrLf
        Dim Bytes() As Byte = Text.Encoding.ASCII.GetBytes(Frame)
        ' The 17 characters less the ':' and the CR LF leave 14 hex characters, which CAscToBinary
        ' packs into 7 bytes.
        Dim HexCount As Short = CShort(Frame.Length - 3)
        PLCComm.CAscToBinary(Bytes, HexCount)
        Assert.Equal(New Byte() {1, 3, 0, 0, 0, 1, &HFB}, Bytes.Take(7).ToArray())
        ' MakeLRCBytes is private, so the test reaches it by reflection. Given the packed bytes
        ' and HexCount, it must return the LRC byte that was packed last.
        Dim MakeLRCBytes = GetType(ModComTCP.ModComTCP).GetMethod("MakeLRCBytes", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal(CInt(Bytes(6)), MakeLRCBytes.Invoke(Control, New Object() {Bytes, HexCount}))
    End Sub

    <Fact>
    Public Sub NumberConversionsRoundTrip()
        Dim Control As New ModComTCP.ModComTCP
        Dim HiWord, LoWord, Converted As Integer
        Dim Unsigned As Double
        ' 12.5 and -0.75 are exact in binary, so splitting each into two words and joining them
        ' again must give the same Single, sign included.
        For Each Value As Single In {12.5F, -0.75F}
            Control.DecToLongFloat(Value, HiWord, LoWord)
            Assert.Equal(Value, Control.LongFloatToDec(HiWord, LoWord))
        Next
        ' A signed 16-bit -1 becomes 65535, while 40000 is already unsigned and stays as it is.
        Control.SignedIntToLong(-1, Converted)
        Assert.Equal(65535, Converted)
        Control.SignedIntToLong(40000, Converted)
        Assert.Equal(40000, Converted)
        Control.LongToSIgnedInt(65535, Converted)
        Assert.Equal(-1, Converted)
        ' 40000 is above 32767, so it becomes 40000 - 65536 = -25536.
        Control.LongToSIgnedInt(40000, Converted)
        Assert.Equal(-25536, Converted)
        ' FF FF FF FE, most significant byte first, is -2 as a signed 32-bit value. Unsigned
        ' receives 2^32 - 2 = 4294967294.
        Assert.Equal(-2, Control.ByteToLong(New Byte() {&HFF, &HFF, &HFF, &HFE}, Unsigned))
        Assert.Equal(4294967294.0, Unsigned)
    End Sub

    <Fact>
    Public Sub ParseAddSplitsStationAndAddress()
        Dim Address As Integer
        Dim Station As Short
        Assert.Equal(-1S, PLCComm.ParseAdd("2;40010", Address, Station, 0, 0, 0, 0, 0))
        Assert.Equal({2, 40010}, {CInt(Station), Address})
        ' Text that is not numeric makes ParseAdd return 0, and the assert after it checks that
        ' Station and Address keep their earlier values.
        Assert.Equal(0S, PLCComm.ParseAdd("x;y", Address, Station, 0, 0, 0, 0, 0))
        Assert.Equal({2, 40010}, {CInt(Station), Address})
    End Sub
End Class
