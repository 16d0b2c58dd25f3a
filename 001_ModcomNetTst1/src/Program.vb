Module Program

    ''' <summary>
    ''' Opens the window. A first argument, when given, is the IP address of the PLC.
    ''' </summary>
    <STAThread()> _
    Sub Main(ByVal Args() As String)
        Dim MainForm As New SimpleModbusSyncReadWrite
        If Args.Length > 0 Then MainForm.ModCom1.IPaddress = Args(0)
        Application.Run(MainForm)
    End Sub

End Module
