Option Strict Off
Option Explicit On

Imports System.Net.Sockets

''' <summary>
''' The TCP link of the control, used through its My.Forms default instance: one connection to
''' the PLC, sending requests and reading whole Modbus TCP replies.
''' </summary>
Public Class tcpip
    Inherits System.Windows.Forms.Form

    Private client As TcpClient

    Public Sub clientConnect(ByVal IPaddress As String, ByVal TCPport As Integer)
        clientClose()
        client = New TcpClient(IPaddress, TCPport)
        ' A reply that does not come within 2 seconds is given up, as the read routines do.
        client.ReceiveTimeout = 2000
    End Sub

    Public Sub clientClose()
        If Not client Is Nothing Then client.Close()
        client = Nothing
    End Sub

    Public Sub clientSendData(ByRef SendBytes() As Byte, ByVal ByteCount As Integer)
        client.GetStream().Write(SendBytes, 0, ByteCount)
    End Sub

    ''' <summary>
    ''' Reads one reply into RecBytes from index 0: the 6-byte header, then as many bytes as its
    ''' length field says. RecLen is the reply's length, 0 when none came; the result is empty, or
    ''' the error's message.
    ''' </summary>
    Public Function clientReadSyncMod(ByRef RecBytes() As Byte, ByRef RecLen As Short) As String
        Dim Count As Integer
        Dim Total As Integer
        Dim n As Integer

        RecLen = 0
        Total = 6
        Try
            Do While Count < Total
                n = client.GetStream().Read(RecBytes, Count, Total - Count)
                If n = 0 Then Return "Connection closed"
                Count = Count + n
                If Count = 6 Then Total = Math.Min(6 + RecBytes(4) * 256 + RecBytes(5), RecBytes.Length)
            Loop
        Catch ex As Exception
            Return ex.Message
        End Try
        RecLen = Count
        Return ""
    End Function

End Class
