Option Strict Off
Option Explicit On

''' <summary>
''' Shared state of the control: the tag table, the demo limit and the scan groups, with the
''' address and frame helpers that ModComTCP calls.
''' </summary>
Public Module PLCComm

    ''' <summary>
    ''' One entry of MESS: the tag's name and its address text, such as "1;404098".
    ''' </summary>
    Public Structure Tags
        Dim name As String
        Dim REGAB As String
    End Structure

    ''' <summary>
    ''' One scan group read by Timer2.
    ''' </summary>
    Public Structure ScanRateGroup
        Dim GroupScanOn As Boolean
        Dim Rate As Integer
        Dim REGS As Object
        Dim quantity As Short
        Dim FloatType As Short
        Dim DeviceAddress As Short
    End Structure

    ' The tag table. ColTagName maps a tag name, and ColTagAddress an address text, to the tag's
    ' index in MESS.
    Public MESS As New Collection
    Public ColTagName As New Collection
    Public ColTagAddress As New Collection

    ' -1 puts reads and answers under the demo limit, which counts from DemoTime.
    Public ProtectOn As Short
    Public ProtectOnSlv As Short
    Public DemoTime As Date
    Public dpath As String
    Public SystemPath As String

    Public Scan_Rate() As ScanRateGroup
    Public Scan_list_cnt As Short
    Public NoCTscanIOMdbFile As Boolean

    Public Function SystemDirectory() As String
        SystemDirectory = Environment.SystemDirectory
    End Function

    ''' <summary>
    ''' No key is held, so both masters and slaves stay in demo mode.
    ''' </summary>
    Public Sub CheckKeycodes()
        ProtectOn = -1
        ProtectOnSlv = -1
    End Sub

    ''' <summary>
    ''' Splits "slave;address" into PLCAddress and RegAddress and returns -1. When either part is
    ''' not a number it returns 0 and sets neither.
    ''' </summary>
    Public Function ParseAdd(ByVal Address As String, ByRef RegAddress As Integer, ByRef PLCAddress As Short, ByVal Unused1 As Short, ByVal Unused2 As Short, ByVal Unused3 As Short, ByVal Unused4 As Short, ByVal Unused5 As Short) As Short
        Dim Parts() As String

        ParseAdd = 0
        Parts = Split(Address, ";")
        If UBound(Parts) <> 1 Then Exit Function
        If Not (IsNumeric(Parts(0)) And IsNumeric(Parts(1))) Then Exit Function
        PLCAddress = CShort(Parts(0))
        RegAddress = CInt(Parts(1))
        ParseAdd = -1
    End Function

    ''' <summary>
    ''' Returns 1 when bit n of value is set, else 0.
    ''' </summary>
    Public Function bit_value(ByVal value As Integer, ByVal n As Integer) As Short
        bit_value = (value >> n) And 1
    End Function

    Public Function ValHex(ByVal HexText As String) As Integer
        ValHex = Convert.ToInt32(HexText, 16)
    End Function

    ''' <summary>
    ''' Turns the AscLen hex characters after the leading ':' of an ASCII frame into AscLen \ 2
    ''' bytes, written over the frame from index 0.
    ''' </summary>
    Public Sub CAscToBinary(ByRef AscBytes() As Byte, ByRef AscLen As Short)
        Dim i As Short

        For i = 0 To AscLen \ 2 - 1
            AscBytes(i) = ValHex(Chr(AscBytes(i * 2 + 1)) & Chr(AscBytes(i * 2 + 2)))
        Next
    End Sub

    Public Sub recorderror(ByVal ErrorCode As Short)
        System.Diagnostics.Trace.WriteLine("ModComTCP error " & ErrorCode)
    End Sub

End Module
