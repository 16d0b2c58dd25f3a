Option Strict Off
Option Explicit On

Imports System.IO.Ports

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Drawing.ToolboxBitmap(GetType(ModComTCP), "ModBusSE.bmp")> Partial Public Class ModComTCP
	Inherits System.Windows.Forms.UserControl
	
    Friend WithEvents MSComm2 As System.IO.Ports.SerialPort
	Friend WithEvents Timer1 As System.Windows.Forms.Timer
	Friend WithEvents Timer2 As System.Windows.Forms.Timer
	Friend WithEvents Timer3 As System.Windows.Forms.Timer
	#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		'Add any initialization after the InitializeComponent() call    
	End Sub
	
	'UserControl overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		Try
			If Disposing Then
				' MSComm2 and the three timers are created inside this container, so disposing it
				' also disposes the port and the timers.
				If Not components Is Nothing Then
					components.Dispose()
				End If
			End If
		Finally
			' Because this is in Finally, the base class is disposed even if disposing the
			' container throws.
			MyBase.Dispose(Disposing)
		End Try
	End Sub
	
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Me.MSComm2 = New System.IO.Ports.SerialPort(Me.components)
    Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
    Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
    Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
    Me.SuspendLayout()
    '
    'MSComm2
    '
    Me.MSComm2.DtrEnable = True
    Me.MSComm2.Parity = System.IO.Ports.Parity.Even
    Me.MSComm2.RtsEnable = True
    '
    'ModCom
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackgroundImage = My.Resources.Resources.ModBus
    Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
    Me.Name = "ModCom"
    Me.Size = New System.Drawing.Size(233, 102)
    Me.ResumeLayout(False)

  End Sub
#End Region 
	
	Public Event RS485ModeChange As RS485ModeChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,RS485Mode
	Public Event ComHandshakingChange As ComHandshakingChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,Handshaking
	Public Event SettingsChange As SettingsChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,Settings
	Public Event EnabledChange As EnabledChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,Enabled
	Public Event RTSEnableChange As RTSEnableChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,RTSEnable
	Public Event DTREnableChange As DTREnableChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,DTREnable
	Public Event CommPortChange As CommPortChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,CommPort
	Public Event ModBusModeChange As ModBusModeChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,ModBusMode
	Public Event AddressChange As AddressChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,Address
	Public Event PLCTypeChange As PLCTypeChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,PLCType
	Public Event PortOpenChange As PortOpenChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,PortOpen
	Public Event NumOfReadRetriesChange As NumOfReadRetriesChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,NumOfReadRetries
	Public Event NumOfWriteRetriesChange As NumOfWriteRetriesChangeEventHandler 'MappingInfo=MSComm1,MSComm1,-1,NumOfWriteRetries
	Public Event CommComplete As CommCompleteEventHandler 'MappingInfo=MSComm1,MSComm1,-1,CommComplete
	Public Event CommCompleteEx As CommCompleteExEventHandler 'MappingInfo=MSComm1,MSComm1,-1,CommCompleteEx
	Public Event CommEventModem As CommEventModemEventHandler 'MappingInfo=MSComm1,MSComm1,-1,CommEventModem
	Public Event CommSendBytes As CommSendBytesEventHandler 'MappingInfo=MSComm1,MSComm1,-1,CommSendBytes
	Public Event CommRecBytes As CommRecBytesEventHandler 'MappingInfo=MSComm1,MSComm1,-1,CommRecBytes
	Public Event DblClick As DblClickEventHandler 'MappingInfo=MSComm1,MSComm1,-1,DblClick
	
	
	
	''' <summary>
	''' WordOrder is empty until the Load handler fills it, so code that reads it before the control
	''' loads sees all zeros.
	''' </summary>
	Public WordOrder As WordOrderStruct
	Private vNumOfReadRetries As Short
	Private vNumOfWriteRetries As Short
	Private xactionID As Integer
	
	'Support the ScanRead and ScanWrite methods
	Private m_ScanReadEnable As Boolean
	Private m_ScanWriteEnable As Boolean


    Private m_ioWOrdOrder As enWordOrder = enWordOrder.LowByteFirst

    Private m_TriggerSendRecMessageEvent As Boolean = False

    Private m_IPaddress As String = "0.0.0.0"
    ''' <summary>
    ''' Option Strict is Off, so the string "502" becomes the Integer 502 at run time; 502 is the
    ''' registered Modbus TCP port.
    ''' </summary>
    Private m_TCPport As Integer = "502"
    Private m_ModBusMode As EnModBusMode = EnModBusMode.Rtu
    Private m_RS485Mode As EnRS485Mode = EnRS485Mode.OFF
    Private m_PLCType As EnPLCType = EnPLCType.EnModbusTCP
    Private m_Address As Integer = 1
    Private m_NumOfReadRetries As Short = 2
    Private m_NumOfWriteRetries As Short = 2
    Private m_PortOpen As Boolean = False
    Private m_Settings As String
    Private m_CommPort As String = "COM1"
	Private m_Appearance As Short
	Private m_BackColor As Integer
	Private m_ForeColor As Integer
	Private m_Enabled As Boolean
	Private m_Font As System.Drawing.Font
	Private m_BackStyle As Short
	Private m_BorderStyle As Short

    Public Event InitProperties As InitPropertiesEventHandler
    Private ErrorStr As String
    Private RespStatus As Short
    Private RespExpectedRetQuan As Short
    Private ModBusModePub As Short
    Private g(10) As PLCComm.Tags
	
	''' <summary>
	''' VB array bounds are upper bounds, so this holds 501 elements; resp and BuffValue below hold
	''' 101 and 51.
	''' </summary>
	Private CModData(500) As Object
	Private ModData() As Integer
	Private PubPLCType As Short
	
	Private FloatReadWrite As Boolean = False
	
	Private FuncName As String 'value for the function to be tested
	Private MainProgramName As String
	Dim reply As String
	Dim Rdone As Short
	Dim Wdone As Short
	Dim Wnext As Short
	Dim RWdoneTimer As Date
	Dim WriteWaitTimer As Date
	Dim Rpending As Short
	Dim Rnext As Short
	Dim gl As Short
	Dim debug1 As Object
	Dim Pub_ioType As Short
	Dim Offset As Integer
	Dim MOD_FUNC As Short
	Dim ModExAddMode As Boolean
	Dim ModFuncEx As Short
	Dim ModAdr As Short
	Dim ModAdd As Short
	Private resp(100) As Integer
	
	
	Dim NumOfPtsToRead As Short
	Dim PLCAdd As Short
	Dim BuffAddress(50) As Object
	Private BuffValue(50) As Integer
	Dim BuffIncr As Short
	Dim BuffPtr As Short
	Dim GES As Object
	Dim Current_Part_Num As Object
	Dim Fault As Short
	
	
	Dim ClrFlt As Short
	Dim FAULT_PART As Short
	Dim failure_reason As Object
	Dim NumOfWrites As Integer
	Dim NumOfWResps As Integer
	Dim NumOfRResps As Integer
	Dim NumOfReads As Integer
	Dim loop_knt As Short
	Dim RWdoneCnts As Short
	Dim ModbusPlus As Short
	Dim PLC_Type As Short
	Dim RWTimer As Date
	Dim RespTimer As Date
	Dim RespDiffTime As Double
	
	'End of variables needed for TimeTesting
	Dim RWTimerT As Date
	Dim RespTimerT As Date
	Dim RespDiffTimeT As Double
    
    Dim dumtsts As Short
    Dim dumtstr As Short
	Dim StopScan As Boolean
	Dim LogEnabled As Short
	Dim ModCommComplete As Boolean
	Dim ReadLockOut As Boolean
    Dim RespModErr As Short
    Dim gsctmr As Single
    Dim ReadScanLast As Boolean
	Dim ReadLastDevice As Short
    Dim ReadLastAddress As Object
    Dim ReadDeviceError As Object
    Dim ModemConnectedStatus As Boolean
	Dim ModemCarrierDetectStatus As Boolean
    Dim ModemData(20) As Object
	Dim ModemInitMode As Boolean
    Dim StartTme As Double

	
	Private Sub ModCom_InitProperties(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles Me.InitProperties
	End Sub
	
	Private Sub ModCom_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'Set the default WordOrder for all PLCs
        WordOrder.ioWord = 0
        WordOrder.ioFloatLowByteFirst = 3
        WordOrder.ioFloatHighByteFirst = 2
        WordOrder.ioDFloatLowByteFirst = 5
        WordOrder.ioDFloatHighByteFirst = 4
		WordOrder.ioString = 6
		
		' This is a copy taken at load, so later changes to m_PLCType do not reach PubPLCType
		' unless it is copied again.
		PubPLCType = CShort(m_PLCType)
		PLCAdd = CShort(m_Address) 'PLC Address
		
		'set up mailbox variables
		Rdone = -1

		' ModBusModePub must be set before the ModData sizing and timer checks below, because both
		' read it and not m_ModBusMode.
		ModBusModePub = CShort(m_ModBusMode)
		
		PLCComm.dpath = ""
        PLCComm.SystemPath = PLCComm.SystemDirectory
        PLCComm.CheckKeycodes()
        PLCComm.DemoTime = Now
		
		UserControl_Initialize()
		' These timeouts are in milliseconds, so a blocking read or write on the port gives up
		' with a TimeoutException after half a second.
		MSComm2.ReadTimeout = 500
		MSComm2.WriteTimeout = 500
		
		' The two slave modes get ModData with upper bound 50000 (50001 elements, index 0 to 50000).
		' Every other mode gets upper bound 5 (6 elements).
		If ModBusModePub = EnModBusMode.SlaveRtu Or ModBusModePub = EnModBusMode.SlaveAscii Then
			ReDim ModData(50000)
		Else
			ReDim ModData(5)
		End If
		
		' At design time all three timers are always switched off. At run time only the two slave modes
		' switch them off, and other modes keep whatever state they had after
		' UserControl_Initialize.
		If Not Me.DesignMode Then
			' At run time the control is always hidden, so only the designer ever shows its
			' bitmap.
			Me.Visible = False
			If ModBusModePub = EnModBusMode.SlaveRtu Or ModBusModePub = EnModBusMode.SlaveAscii Then
				Timer1.Enabled = False 'disable timer if in Ethernet mode
				Timer2.Enabled = False 'disable timer if in Ethernet mode
				Timer3.Enabled = False 'disable timer if in Ethernet mode
			End If
		Else
			Timer1.Enabled = False
			Timer2.Enabled = False
			Timer3.Enabled = False
		End If
		
		' Wdone is set to -1 along with Rdone, so both hold the same value when loading ends.
		Rdone = -1
		Wdone = -1
		'make sure that the ClrFlt boolean is well defined
		ClrFlt = 0
		tcpip.Select()
	End Sub
	
   
End Class
