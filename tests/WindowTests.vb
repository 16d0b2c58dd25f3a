Imports ModcomNetTst1

''' <summary>
''' The first job, on a PLC that nothing has written to.
''' </summary>
Public Class StartTests
    Implements IClassFixture(Of PlcFixture)

    ''' <summary>
    ''' StartTests has a fixture of its own, separate from WindowJobTests, so the register it reads
    ''' has never been written.
    ''' </summary>
    Private ReadOnly Plc As PlcFixture

    Public Sub New(ByVal Plc As PlcFixture)
        Me.Plc = Plc
    End Sub

    <Fact>
    Public Sub ConnectThenReadShowsTheRegister()
        Plc.WithWindow(True, Sub(Window)
                                 ' The click uses the window's default fields. Label11 reports the
                                 ' outcome and TextBox1 the value read, 0 on an unwritten PLC.
                                 Window.ReadPLCbtn.PerformClick()
                                 Assert.Equal("Good resp", Window.Label11.Text)
                                 Assert.Equal("0", Window.TextBox1.Text)
                             End Sub)
    End Sub
End Class

''' <summary>
''' The window's write jobs, each read back through the window.
''' </summary>
Public Class WindowJobTests
    Implements IClassFixture(Of PlcFixture)

    Private ReadOnly Plc As PlcFixture

    Public Sub New(ByVal Plc As PlcFixture)
        Me.Plc = Plc
    End Sub

    ''' <summary>
    ''' Writes Value at Address with WriteButton, then reads Count back from there with ReadButton;
    ''' both answer "Good resp".
    ''' </summary>
    Private Shared Sub WriteThenReadBack(ByVal Window As SimpleModbusSyncReadWrite, ByVal Address As String, ByVal Value As String, ByVal WriteButton As Button, ByVal Count As String, ByVal ReadButton As Button)
        ' Text1 and Text4 feed the write buttons, and TextBox5 and TextBox6 feed the read buttons.
        ' Each click overwrites Label11, so it is checked after each one.
        Window.Text1.Text = Address
        Window.Text4.Text = Value
        WriteButton.PerformClick()
        Assert.Equal("Good resp", Window.Label11.Text)
        Window.TextBox5.Text = Address
        Window.TextBox6.Text = Count
        ReadButton.PerformClick()
        Assert.Equal("Good resp", Window.Label11.Text)
    End Sub

    <Fact>
    Public Sub WriteThenReadShowsTheValue()
        Plc.WithWindow(True, Sub(Window)
                                 WriteThenReadBack(Window, "404098", "12", Window.WritePLCbtn, "1", Window.ReadPLCbtn)
                                 Assert.Equal("12", Window.TextBox1.Text)
                             End Sub)
    End Sub

    <Fact>
    Public Sub WriteFloatThenReadFloatShowsTheValue()
        Plc.WithWindow(True, Sub(Window)
                                 Window.TextBox7.Text = "1"
                                 ' 12.5 is exact as a Single, so the text comes back as 12.5
                                 ' unchanged.
                                 WriteThenReadBack(Window, "404200", "12.5", Window.WriteFloatbtn, "1", Window.ReadFloatbtn)
                                 Assert.Equal("12.5", Window.TextBox1.Text)
                             End Sub)
    End Sub

    <Fact>
    Public Sub WriteStringThenReadStringShowsTheText()
        Plc.WithWindow(True, Sub(Window)
                                 ' The read asks for two registers, so TextBox1 may hold more than
                                 ' the written text; only its start is checked.
                                 WriteThenReadBack(Window, "404300", "AB", Window.WriteStrbtn, "2", Window.ReadStrBtn)
                                 Assert.StartsWith("AB", Window.TextBox1.Text)
                             End Sub)
    End Sub

    <Fact>
    Public Sub ReadBeforeConnectIsABadResponse()
        ' Passing False skips the Open Port click, so there is no link and the read must report
        ' Bad resp.
        Plc.WithWindow(False, Sub(Window)
                                  Window.ReadPLCbtn.PerformClick()
                                  Assert.Equal("Bad resp", Window.Label11.Text)
                              End Sub)
    End Sub
End Class
