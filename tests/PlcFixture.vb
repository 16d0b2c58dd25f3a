Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' The window tests drive WinForms from the test thread, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts stubs/plc.py, the PLC's stand-in, on a free port of 127.0.0.1 and stops it afterwards.
''' Every test class that uses it gets a PLC of its own, all tables zero.
''' </summary>
Public Class PlcFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()

        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Folder, "stubs", "plc.py"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd("/"c))
        Loop
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", Path.Combine(Folder, "stubs", "plc.py") & " " & Port) With {.UseShellExecute = False})

        Dim Deadline As Date = Now.AddSeconds(20)
        Do
            Try
                Using Probe As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < Deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Shows the program's window with ModCom1 pointed at this PLC, runs the job, then closes the
    ''' link and the window.
    ''' </summary>
    Public Sub WithWindow(ByVal Connect As Boolean, ByVal Job As Action(Of ModcomNetTst1.SimpleModbusSyncReadWrite))
        Dim Window As New ModcomNetTst1.SimpleModbusSyncReadWrite
        Window.ModCom1.IPaddress = "127.0.0.1"
        Window.ModCom1.TCPport = Port
        Window.Show()
        Try
            If Connect Then Window.OpenPortBtn.PerformClick()
            Job(Window)
        Finally
            Window.ModCom1.TCPClose()
            Window.Dispose()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
        Server.Dispose()
    End Sub
End Class
