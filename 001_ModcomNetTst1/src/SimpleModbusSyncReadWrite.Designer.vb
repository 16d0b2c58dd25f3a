<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SimpleModbusSyncReadWrite
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SimpleModbusSyncReadWrite))
        Me.Frame3 = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.TextBox7 = New System.Windows.Forms.TextBox()
        Me.WriteStrbtn = New System.Windows.Forms.Button()
        Me.WriteFloatbtn = New System.Windows.Forms.Button()
        Me.Text1 = New System.Windows.Forms.TextBox()
        Me.WritePLCbtn = New System.Windows.Forms.Button()
        Me.Text4 = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ReadFloatbtn = New System.Windows.Forms.Button()
        Me.ReadStrBtn = New System.Windows.Forms.Button()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.ReadPLCbtn = New System.Windows.Forms.Button()
        Me.OpenPortBtn = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.ModCom1 = New ModComTCP.ModComTCP()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Frame3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Frame3
        '
        Me.Frame3.BackColor = System.Drawing.SystemColors.Control
        Me.Frame3.Controls.Add(Me.Label14)
        Me.Frame3.Controls.Add(Me.TextBox7)
        Me.Frame3.Controls.Add(Me.WriteStrbtn)
        Me.Frame3.Controls.Add(Me.WriteFloatbtn)
        Me.Frame3.Controls.Add(Me.Text1)
        Me.Frame3.Controls.Add(Me.WritePLCbtn)
        Me.Frame3.Controls.Add(Me.Text4)
        Me.Frame3.Controls.Add(Me.Label8)
        Me.Frame3.Controls.Add(Me.Label7)
        Me.Frame3.Controls.Add(Me.Label4)
        Me.Frame3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame3.ForeColor = System.Drawing.Color.DarkBlue
        Me.Frame3.Location = New System.Drawing.Point(329, 50)
        Me.Frame3.Name = "Frame3"
        Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame3.Size = New System.Drawing.Size(165, 343)
        Me.Frame3.TabIndex = 30
        Me.Frame3.TabStop = False
        Me.Frame3.Text = "Write to PLC"
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.SystemColors.Control
        Me.Label14.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label14.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label14.Location = New System.Drawing.Point(6, 300)
        Me.Label14.Name = "Label14"
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.Size = New System.Drawing.Size(97, 30)
        Me.Label14.TabIndex = 50
        Me.Label14.Text = "Number of registers to write"
        '
        'TextBox7
        '
        Me.TextBox7.Location = New System.Drawing.Point(110, 302)
        Me.TextBox7.Name = "TextBox7"
        Me.TextBox7.Size = New System.Drawing.Size(50, 21)
        Me.TextBox7.TabIndex = 47
        Me.TextBox7.Text = "1"
        '
        'WriteStrbtn
        '
        Me.WriteStrbtn.BackColor = System.Drawing.Color.Yellow
        Me.WriteStrbtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.WriteStrbtn.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WriteStrbtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.WriteStrbtn.Location = New System.Drawing.Point(83, 241)
        Me.WriteStrbtn.Name = "WriteStrbtn"
        Me.WriteStrbtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.WriteStrbtn.Size = New System.Drawing.Size(74, 41)
        Me.WriteStrbtn.TabIndex = 45
        Me.WriteStrbtn.Text = "Write String"
        Me.WriteStrbtn.UseVisualStyleBackColor = False
        '
        'WriteFloatbtn
        '
        Me.WriteFloatbtn.BackColor = System.Drawing.Color.Yellow
        Me.WriteFloatbtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.WriteFloatbtn.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WriteFloatbtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.WriteFloatbtn.Location = New System.Drawing.Point(8, 241)
        Me.WriteFloatbtn.Name = "WriteFloatbtn"
        Me.WriteFloatbtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.WriteFloatbtn.Size = New System.Drawing.Size(66, 41)
        Me.WriteFloatbtn.TabIndex = 44
        Me.WriteFloatbtn.Text = "Write float"
        Me.WriteFloatbtn.UseVisualStyleBackColor = False
        '
        'Text1
        '
        Me.Text1.AcceptsReturn = True
        Me.Text1.BackColor = System.Drawing.SystemColors.Window
        Me.Text1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.Text1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Text1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Text1.Location = New System.Drawing.Point(73, 100)
        Me.Text1.MaxLength = 0
        Me.Text1.Name = "Text1"
        Me.Text1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text1.Size = New System.Drawing.Size(84, 20)
        Me.Text1.TabIndex = 27
        Me.Text1.Text = "404098"
        '
        'WritePLCbtn
        '
        Me.WritePLCbtn.BackColor = System.Drawing.Color.Yellow
        Me.WritePLCbtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.WritePLCbtn.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WritePLCbtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.WritePLCbtn.Location = New System.Drawing.Point(56, 33)
        Me.WritePLCbtn.Name = "WritePLCbtn"
        Me.WritePLCbtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.WritePLCbtn.Size = New System.Drawing.Size(82, 50)
        Me.WritePLCbtn.TabIndex = 25
        Me.WritePLCbtn.Text = "Write"
        Me.WritePLCbtn.UseVisualStyleBackColor = False
        '
        'Text4
        '
        Me.Text4.AcceptsReturn = True
        Me.Text4.BackColor = System.Drawing.SystemColors.Window
        Me.Text4.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.Text4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Text4.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Text4.Location = New System.Drawing.Point(77, 141)
        Me.Text4.MaxLength = 0
        Me.Text4.Name = "Text4"
        Me.Text4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text4.Size = New System.Drawing.Size(61, 20)
        Me.Text4.TabIndex = 24
        Me.Text4.Text = "12"
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(10, 102)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(57, 23)
        Me.Label8.TabIndex = 28
        Me.Label8.Text = "Address"
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(14, 138)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(38, 44)
        Me.Label7.TabIndex = 26
        Me.Label7.Text = "Value to write"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(34, 193)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(98, 25)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Label4"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.ReadFloatbtn)
        Me.GroupBox1.Controls.Add(Me.ReadStrBtn)
        Me.GroupBox1.Controls.Add(Me.TextBox6)
        Me.GroupBox1.Controls.Add(Me.TextBox5)
        Me.GroupBox1.Controls.Add(Me.TextBox4)
        Me.GroupBox1.Controls.Add(Me.TextBox3)
        Me.GroupBox1.Controls.Add(Me.TextBox2)
        Me.GroupBox1.Controls.Add(Me.TextBox1)
        Me.GroupBox1.Controls.Add(Me.ReadPLCbtn)
        Me.GroupBox1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.ForeColor = System.Drawing.Color.DarkBlue
        Me.GroupBox1.Location = New System.Drawing.Point(15, 52)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(203, 315)
        Me.GroupBox1.TabIndex = 31
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Read PLC"
        '
        'Label13
        '
        Me.Label13.BackColor = System.Drawing.SystemColors.Control
        Me.Label13.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label13.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label13.Location = New System.Drawing.Point(14, 211)
        Me.Label13.Name = "Label13"
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.Size = New System.Drawing.Size(81, 19)
        Me.Label13.TabIndex = 53
        Me.Label13.Text = "Read Value 4"
        '
        'Label12
        '
        Me.Label12.BackColor = System.Drawing.SystemColors.Control
        Me.Label12.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label12.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label12.Location = New System.Drawing.Point(14, 187)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.Size = New System.Drawing.Size(81, 19)
        Me.Label12.TabIndex = 52
        Me.Label12.Text = "Read Value 3"
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(14, 164)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(81, 19)
        Me.Label10.TabIndex = 51
        Me.Label10.Text = "Read Value 2"
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(14, 141)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(81, 19)
        Me.Label9.TabIndex = 50
        Me.Label9.Text = "Read Value 1"
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(100, 79)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(89, 30)
        Me.Label6.TabIndex = 49
        Me.Label6.Text = "Number of registers to read"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(9, 81)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(53, 29)
        Me.Label5.TabIndex = 48
        Me.Label5.Text = "Register Address"
        '
        'ReadFloatbtn
        '
        Me.ReadFloatbtn.Location = New System.Drawing.Point(16, 267)
        Me.ReadFloatbtn.Name = "ReadFloatbtn"
        Me.ReadFloatbtn.Size = New System.Drawing.Size(66, 38)
        Me.ReadFloatbtn.TabIndex = 47
        Me.ReadFloatbtn.Text = "Read Float"
        Me.ReadFloatbtn.UseVisualStyleBackColor = True
        '
        'ReadStrBtn
        '
        Me.ReadStrBtn.Location = New System.Drawing.Point(91, 267)
        Me.ReadStrBtn.Name = "ReadStrBtn"
        Me.ReadStrBtn.Size = New System.Drawing.Size(66, 38)
        Me.ReadStrBtn.TabIndex = 46
        Me.ReadStrBtn.Text = "Read String"
        Me.ReadStrBtn.UseVisualStyleBackColor = True
        '
        'TextBox6
        '
        Me.TextBox6.Location = New System.Drawing.Point(98, 113)
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New System.Drawing.Size(50, 21)
        Me.TextBox6.TabIndex = 14
        Me.TextBox6.Text = "1"
        '
        'TextBox5
        '
        Me.TextBox5.Location = New System.Drawing.Point(1, 113)
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(87, 21)
        Me.TextBox5.TabIndex = 13
        Me.TextBox5.Text = "404098"
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(104, 211)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(87, 21)
        Me.TextBox4.TabIndex = 12
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(104, 188)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(87, 21)
        Me.TextBox3.TabIndex = 11
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(104, 166)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(87, 21)
        Me.TextBox2.TabIndex = 10
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(104, 139)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(87, 21)
        Me.TextBox1.TabIndex = 9
        '
        'ReadPLCbtn
        '
        Me.ReadPLCbtn.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReadPLCbtn.Location = New System.Drawing.Point(11, 22)
        Me.ReadPLCbtn.Name = "ReadPLCbtn"
        Me.ReadPLCbtn.Size = New System.Drawing.Size(82, 50)
        Me.ReadPLCbtn.TabIndex = 3
        Me.ReadPLCbtn.Text = "Read"
        Me.ReadPLCbtn.UseVisualStyleBackColor = True
        '
        'OpenPortBtn
        '
        Me.OpenPortBtn.BackColor = System.Drawing.Color.DarkSalmon
        Me.OpenPortBtn.Location = New System.Drawing.Point(244, 17)
        Me.OpenPortBtn.Name = "OpenPortBtn"
        Me.OpenPortBtn.Size = New System.Drawing.Size(66, 44)
        Me.OpenPortBtn.TabIndex = 32
        Me.OpenPortBtn.Text = "Connect TCP"
        Me.OpenPortBtn.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(270, 179)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 38
        Me.Label1.Text = "Label1"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(270, 270)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(39, 13)
        Me.Label3.TabIndex = 37
        Me.Label3.Text = "Label3"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(270, 247)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(39, 13)
        Me.Label2.TabIndex = 36
        Me.Label2.Text = "Label2"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(270, 210)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(39, 13)
        Me.Label11.TabIndex = 35
        Me.Label11.Text = "Label1"
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.SystemColors.Control
        Me.Label15.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label15.Font = New System.Drawing.Font("Arial", 8.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.Maroon
        Me.Label15.Location = New System.Drawing.Point(6, 372)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(280, 143)
        Me.Label15.TabIndex = 41
        Me.Label15.Text = resources.GetString("Label15.Text")
        '
        'ModCom1
        '
        Me.ModCom1.Address = CType(1, Short)
        Me.ModCom1.BackgroundImage = CType(resources.GetObject("ModCom1.BackgroundImage"), System.Drawing.Image)
        Me.ModCom1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ModCom1.CommBaudRate = 9600
        Me.ModCom1.CommDataBits = 8
        Me.ModCom1.CommDTREnable = True
        Me.ModCom1.CommHandshaking = System.IO.Ports.Handshake.None
        Me.ModCom1.CommParity = System.IO.Ports.Parity.Even
        Me.ModCom1.CommPort = "COM1"
        Me.ModCom1.CommRTSEnable = True
        Me.ModCom1.CommSettings = Nothing
        Me.ModCom1.CommStopBits = System.IO.Ports.StopBits.One
        Me.ModCom1.DataCommBusy = False
        Me.ModCom1.FloatWordOrder = ModComTCP.ModComTCP.enWordOrder.HighByteFirst
        Me.ModCom1.IPaddress = "192.168.0.113"
        Me.ModCom1.Location = New System.Drawing.Point(515, 358)
        Me.ModCom1.ModBusMode = ModComTCP.ModComTCP.EnModBusMode.ModBusTCP
        Me.ModCom1.Name = "ModCom1"
        Me.ModCom1.NumOfReadRetries = CType(2, Short)
        Me.ModCom1.NumOfWriteRetries = CType(2, Short)
        Me.ModCom1.PLCType = ModComTCP.ModComTCP.EnPLCType.EnModbusTCP
        Me.ModCom1.PortOpen = False
        Me.ModCom1.RS485Mode = ModComTCP.ModComTCP.EnRS485Mode.OFF
        Me.ModCom1.Size = New System.Drawing.Size(40, 37)
        Me.ModCom1.TabIndex = 42
        Me.ModCom1.TCPport = 502
        Me.ModCom1.TriggerSendRecMessageEvent = False
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.SystemColors.Control
        Me.Label16.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label16.Font = New System.Drawing.Font("Arial", 8.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.Maroon
        Me.Label16.Location = New System.Drawing.Point(294, 427)
        Me.Label16.Name = "Label16"
        Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label16.Size = New System.Drawing.Size(286, 93)
        Me.Label16.TabIndex = 43
        Me.Label16.Text = resources.GetString("Label16.Text")
        '
        'SimpleModbusSyncReadWrite
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(583, 519)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.ModCom1)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.OpenPortBtn)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Frame3)
        Me.Name = "SimpleModbusSyncReadWrite"
        Me.Text = "Simple Modbus TCP Sync Read/Write"
        Me.Frame3.ResumeLayout(False)
        Me.Frame3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents Frame3 As System.Windows.Forms.GroupBox
    Public WithEvents Text1 As System.Windows.Forms.TextBox
    Public WithEvents WritePLCbtn As System.Windows.Forms.Button
    Public WithEvents Text4 As System.Windows.Forms.TextBox
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OpenPortBtn As System.Windows.Forms.Button
    Friend WithEvents ReadPLCbtn As System.Windows.Forms.Button
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Public WithEvents WriteFloatbtn As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents ReadStrBtn As System.Windows.Forms.Button
    Friend WithEvents ReadFloatbtn As System.Windows.Forms.Button
    Public WithEvents WriteStrbtn As System.Windows.Forms.Button
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents Label13 As System.Windows.Forms.Label
    Public WithEvents Label12 As System.Windows.Forms.Label
    Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents ModCom1 As ModComTCP.ModComTCP
    Public WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Public WithEvents Label16 As System.Windows.Forms.Label
End Class
