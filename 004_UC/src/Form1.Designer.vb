<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Mode = New System.Windows.Forms.GroupBox()
        Me.chkEventModeKeepAliveYesNo = New System.Windows.Forms.CheckBox()
        Me.EventMode = New System.Windows.Forms.RadioButton()
        Me.PollingMode = New System.Windows.Forms.RadioButton()
        Me.lblBaud = New System.Windows.Forms.Label()
        Me.txtModem = New System.Windows.Forms.TextBox()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.txtTimeout = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.COM = New System.Windows.Forms.RadioButton()
        Me.txtBaud = New System.Windows.Forms.TextBox()
        Me.TxtPhone = New System.Windows.Forms.TextBox()
        Me.txtPollingDelay = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.btnSetSerialConfig = New System.Windows.Forms.Button()
        Me.CtrldID = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ListBox2 = New System.Windows.Forms.ListBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtBus = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.RadioButton4 = New System.Windows.Forms.RadioButton()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.txtPass1 = New System.Windows.Forms.TextBox()
        Me.txtPass2 = New System.Windows.Forms.TextBox()
        Me.txtPass3 = New System.Windows.Forms.TextBox()
        Me.txtPass4 = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.Button13 = New System.Windows.Forms.Button()
        Me.cbTPLWriteDone = New System.Windows.Forms.CheckBox()
        Me.cbDebugInfo = New System.Windows.Forms.CheckBox()
        Me.cbTPLChanged = New System.Windows.Forms.CheckBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.CBWantDebug = New System.Windows.Forms.CheckBox()
        Me.DBCOM1 = New System.Windows.Forms.CheckBox()
        Me.DBCOM2 = New System.Windows.Forms.CheckBox()
        Me.DBCOM4 = New System.Windows.Forms.CheckBox()
        Me.DBCOM8 = New System.Windows.Forms.CheckBox()
        Me.cmd79 = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.lblMSGCounter = New System.Windows.Forms.Label()
        Me.btnDebugLevel = New System.Windows.Forms.Button()
        Me.txtDebugLevel = New System.Windows.Forms.TextBox()
        Me.UcModbus1 = New UCModbusNet()
        Me.txtMaxRetry = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.Mode.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(12, 101)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(214, 24)
        Me.Button4.TabIndex = 15
        Me.Button4.Text = "Button4"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(12, 43)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(214, 23)
        Me.Button3.TabIndex = 14
        Me.Button3.Text = "Send Relay - WriteOnce"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(137, 12)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(89, 27)
        Me.Button2.TabIndex = 13
        Me.Button2.Text = "deconnect"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(12, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(94, 25)
        Me.Button1.TabIndex = 12
        Me.Button1.Text = "Connect"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(13, 164)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(113, 24)
        Me.Button5.TabIndex = 17
        Me.Button5.Text = "Start Polling"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(-2, 501)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(809, 312)
        Me.TextBox1.TabIndex = 18
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(132, 194)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(93, 20)
        Me.Button6.TabIndex = 19
        Me.Button6.Text = "Clear Log"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(132, 165)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(94, 23)
        Me.Button7.TabIndex = 20
        Me.Button7.Text = "Stop polling"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(12, 74)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(213, 21)
        Me.Button8.TabIndex = 21
        Me.Button8.Text = "Send Relay - WriteSync"
        Me.Button8.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Mode)
        Me.GroupBox1.Controls.Add(Me.lblBaud)
        Me.GroupBox1.Controls.Add(Me.txtModem)
        Me.GroupBox1.Controls.Add(Me.RadioButton2)
        Me.GroupBox1.Controls.Add(Me.txtTimeout)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.ListBox1)
        Me.GroupBox1.Controls.Add(Me.TextBox3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.TextBox2)
        Me.GroupBox1.Controls.Add(Me.RadioButton1)
        Me.GroupBox1.Controls.Add(Me.COM)
        Me.GroupBox1.Controls.Add(Me.txtBaud)
        Me.GroupBox1.Controls.Add(Me.TxtPhone)
        Me.GroupBox1.Location = New System.Drawing.Point(277, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(320, 239)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Connect"
        '
        'Mode
        '
        Me.Mode.Controls.Add(Me.chkEventModeKeepAliveYesNo)
        Me.Mode.Controls.Add(Me.EventMode)
        Me.Mode.Controls.Add(Me.PollingMode)
        Me.Mode.Location = New System.Drawing.Point(20, 151)
        Me.Mode.Name = "Mode"
        Me.Mode.Size = New System.Drawing.Size(294, 75)
        Me.Mode.TabIndex = 14
        Me.Mode.TabStop = False
        Me.Mode.Text = "Mode"
        '
        'chkEventModeKeepAliveYesNo
        '
        Me.chkEventModeKeepAliveYesNo.AutoSize = True
        Me.chkEventModeKeepAliveYesNo.Location = New System.Drawing.Point(91, 44)
        Me.chkEventModeKeepAliveYesNo.Name = "chkEventModeKeepAliveYesNo"
        Me.chkEventModeKeepAliveYesNo.Size = New System.Drawing.Size(161, 17)
        Me.chkEventModeKeepAliveYesNo.TabIndex = 2
        Me.chkEventModeKeepAliveYesNo.Text = "EventModeKeepAliveYesNo"
        Me.chkEventModeKeepAliveYesNo.UseVisualStyleBackColor = True
        Me.chkEventModeKeepAliveYesNo.Visible = False
        '
        'EventMode
        '
        Me.EventMode.AutoSize = True
        Me.EventMode.Location = New System.Drawing.Point(18, 43)
        Me.EventMode.Name = "EventMode"
        Me.EventMode.Size = New System.Drawing.Size(53, 17)
        Me.EventMode.TabIndex = 1
        Me.EventMode.Text = "Event"
        Me.EventMode.UseVisualStyleBackColor = True
        '
        'PollingMode
        '
        Me.PollingMode.AutoSize = True
        Me.PollingMode.Checked = True
        Me.PollingMode.Location = New System.Drawing.Point(18, 19)
        Me.PollingMode.Name = "PollingMode"
        Me.PollingMode.Size = New System.Drawing.Size(56, 17)
        Me.PollingMode.TabIndex = 0
        Me.PollingMode.TabStop = True
        Me.PollingMode.Text = "Polling"
        Me.PollingMode.UseVisualStyleBackColor = True
        '
        'lblBaud
        '
        Me.lblBaud.AutoSize = True
        Me.lblBaud.Location = New System.Drawing.Point(108, 61)
        Me.lblBaud.Name = "lblBaud"
        Me.lblBaud.Size = New System.Drawing.Size(53, 13)
        Me.lblBaud.TabIndex = 12
        Me.lblBaud.Text = "Baud rate"
        '
        'txtModem
        '
        Me.txtModem.Location = New System.Drawing.Point(171, 120)
        Me.txtModem.Name = "txtModem"
        Me.txtModem.Size = New System.Drawing.Size(143, 20)
        Me.txtModem.TabIndex = 10
        Me.txtModem.Text = "Intel(R) 536EP Modem"
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(22, 112)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(60, 17)
        Me.RadioButton2.TabIndex = 9
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "Modem"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'txtTimeout
        '
        Me.txtTimeout.Location = New System.Drawing.Point(172, 88)
        Me.txtTimeout.Name = "txtTimeout"
        Me.txtTimeout.Size = New System.Drawing.Size(93, 20)
        Me.txtTimeout.TabIndex = 8
        Me.txtTimeout.Text = "1000"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(106, 89)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(45, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Timeout"
        '
        'ListBox1
        '
        Me.ListBox1.AllowDrop = True
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Items.AddRange(New Object() {"COM1", "COM2", "COM3", "COM4"})
        Me.ListBox1.Location = New System.Drawing.Point(173, 31)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(94, 17)
        Me.ListBox1.TabIndex = 6
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(170, 59)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(59, 20)
        Me.TextBox3.TabIndex = 5
        Me.TextBox3.Text = "1001"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(106, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Port"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(106, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(45, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Address"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(170, 31)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(97, 20)
        Me.TextBox2.TabIndex = 2
        Me.TextBox2.Text = "203.0.113.73"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Location = New System.Drawing.Point(22, 45)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(46, 17)
        Me.RadioButton1.TabIndex = 1
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "TCP"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'COM
        '
        Me.COM.AutoSize = True
        Me.COM.Location = New System.Drawing.Point(22, 21)
        Me.COM.Name = "COM"
        Me.COM.Size = New System.Drawing.Size(49, 17)
        Me.COM.TabIndex = 0
        Me.COM.Text = "COM"
        Me.COM.UseVisualStyleBackColor = True
        '
        'txtBaud
        '
        Me.txtBaud.Location = New System.Drawing.Point(167, 59)
        Me.txtBaud.Name = "txtBaud"
        Me.txtBaud.Size = New System.Drawing.Size(100, 20)
        Me.txtBaud.TabIndex = 13
        Me.txtBaud.Text = "38400"
        '
        'TxtPhone
        '
        Me.TxtPhone.Location = New System.Drawing.Point(170, 31)
        Me.TxtPhone.Name = "TxtPhone"
        Me.TxtPhone.Size = New System.Drawing.Size(97, 20)
        Me.TxtPhone.TabIndex = 11
        Me.TxtPhone.Text = "212"
        '
        'txtPollingDelay
        '
        Me.txtPollingDelay.Location = New System.Drawing.Point(372, 257)
        Me.txtPollingDelay.Name = "txtPollingDelay"
        Me.txtPollingDelay.Size = New System.Drawing.Size(72, 20)
        Me.txtPollingDelay.TabIndex = 23
        Me.txtPollingDelay.Text = "50"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(283, 259)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(68, 13)
        Me.Label4.TabIndex = 24
        Me.Label4.Text = "Polling Delay"
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(390, 167)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(57, 20)
        Me.TextBox4.TabIndex = 23
        Me.TextBox4.Text = "50"
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(13, 133)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(212, 23)
        Me.Button9.TabIndex = 25
        Me.Button9.Text = "ReadSync"
        Me.Button9.UseVisualStyleBackColor = True
        '
        'Button10
        '
        Me.Button10.Location = New System.Drawing.Point(13, 194)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(112, 21)
        Me.Button10.TabIndex = 26
        Me.Button10.Text = "Pause"
        Me.Button10.UseVisualStyleBackColor = True
        '
        'btnSetSerialConfig
        '
        Me.btnSetSerialConfig.Location = New System.Drawing.Point(680, 25)
        Me.btnSetSerialConfig.Name = "btnSetSerialConfig"
        Me.btnSetSerialConfig.Size = New System.Drawing.Size(99, 21)
        Me.btnSetSerialConfig.TabIndex = 27
        Me.btnSetSerialConfig.Text = "SetSerialConfig"
        Me.btnSetSerialConfig.UseVisualStyleBackColor = True
        '
        'CtrldID
        '
        Me.CtrldID.Location = New System.Drawing.Point(374, 291)
        Me.CtrldID.Name = "CtrldID"
        Me.CtrldID.Size = New System.Drawing.Size(70, 20)
        Me.CtrldID.TabIndex = 28
        Me.CtrldID.Text = "1"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(283, 291)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(62, 13)
        Me.Label5.TabIndex = 29
        Me.Label5.Text = "ControllerID"
        '
        'ListBox2
        '
        Me.ListBox2.FormattingEnabled = True
        Me.ListBox2.Items.AddRange(New Object() {"Network1", "Network2"})
        Me.ListBox2.Location = New System.Drawing.Point(472, 259)
        Me.ListBox2.Name = "ListBox2"
        Me.ListBox2.Size = New System.Drawing.Size(147, 30)
        Me.ListBox2.TabIndex = 31
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(685, 165)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(97, 13)
        Me.Label6.TabIndex = 32
        Me.Label6.Text = "Connection Status:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(695, 193)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(19, 13)
        Me.Label7.TabIndex = 33
        Me.Label7.Text = "tttt"
        '
        'txtBus
        '
        Me.txtBus.Location = New System.Drawing.Point(374, 317)
        Me.txtBus.Name = "txtBus"
        Me.txtBus.Size = New System.Drawing.Size(69, 20)
        Me.txtBus.TabIndex = 34
        Me.txtBus.Text = "0"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(286, 321)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(25, 13)
        Me.Label8.TabIndex = 35
        Me.Label8.Text = "Bus"
        '
        'RadioButton4
        '
        Me.RadioButton4.AutoSize = True
        Me.RadioButton4.Location = New System.Drawing.Point(18, 43)
        Me.RadioButton4.Name = "RadioButton4"
        Me.RadioButton4.Size = New System.Drawing.Size(53, 17)
        Me.RadioButton4.TabIndex = 1
        Me.RadioButton4.Text = "Event"
        Me.RadioButton4.UseVisualStyleBackColor = True
        '
        'Button11
        '
        Me.Button11.Location = New System.Drawing.Point(13, 268)
        Me.Button11.Name = "Button11"
        Me.Button11.Size = New System.Drawing.Size(157, 21)
        Me.Button11.TabIndex = 36
        Me.Button11.Text = "Reset UC Instance"
        Me.Button11.UseVisualStyleBackColor = True
        '
        'txtPass1
        '
        Me.txtPass1.Location = New System.Drawing.Point(546, 314)
        Me.txtPass1.MaxLength = 2
        Me.txtPass1.Name = "txtPass1"
        Me.txtPass1.Size = New System.Drawing.Size(30, 20)
        Me.txtPass1.TabIndex = 37
        Me.txtPass1.Text = "01"
        '
        'txtPass2
        '
        Me.txtPass2.Location = New System.Drawing.Point(582, 314)
        Me.txtPass2.MaxLength = 2
        Me.txtPass2.Name = "txtPass2"
        Me.txtPass2.Size = New System.Drawing.Size(26, 20)
        Me.txtPass2.TabIndex = 38
        Me.txtPass2.Text = "00"
        '
        'txtPass3
        '
        Me.txtPass3.Location = New System.Drawing.Point(614, 314)
        Me.txtPass3.MaxLength = 2
        Me.txtPass3.Name = "txtPass3"
        Me.txtPass3.Size = New System.Drawing.Size(35, 20)
        Me.txtPass3.TabIndex = 39
        Me.txtPass3.Text = "00"
        '
        'txtPass4
        '
        Me.txtPass4.Location = New System.Drawing.Point(655, 314)
        Me.txtPass4.MaxLength = 2
        Me.txtPass4.Name = "txtPass4"
        Me.txtPass4.Size = New System.Drawing.Size(36, 20)
        Me.txtPass4.TabIndex = 40
        Me.txtPass4.Text = "00"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(474, 317)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(53, 13)
        Me.Label9.TabIndex = 41
        Me.Label9.Text = "Password"
        '
        'Button12
        '
        Me.Button12.Location = New System.Drawing.Point(546, 340)
        Me.Button12.Name = "Button12"
        Me.Button12.Size = New System.Drawing.Size(93, 25)
        Me.Button12.TabIndex = 42
        Me.Button12.Text = "Set Password"
        Me.Button12.UseVisualStyleBackColor = True
        '
        'Button13
        '
        Me.Button13.Location = New System.Drawing.Point(645, 342)
        Me.Button13.Name = "Button13"
        Me.Button13.Size = New System.Drawing.Size(100, 23)
        Me.Button13.TabIndex = 43
        Me.Button13.Text = "Reset Password"
        Me.Button13.UseVisualStyleBackColor = True
        '
        'cbTPLWriteDone
        '
        Me.cbTPLWriteDone.AutoSize = True
        Me.cbTPLWriteDone.Checked = True
        Me.cbTPLWriteDone.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbTPLWriteDone.Location = New System.Drawing.Point(28, 321)
        Me.cbTPLWriteDone.Name = "cbTPLWriteDone"
        Me.cbTPLWriteDone.Size = New System.Drawing.Size(97, 17)
        Me.cbTPLWriteDone.TabIndex = 44
        Me.cbTPLWriteDone.Text = "TPLWriteDone"
        Me.cbTPLWriteDone.UseVisualStyleBackColor = True
        '
        'cbDebugInfo
        '
        Me.cbDebugInfo.AutoSize = True
        Me.cbDebugInfo.Location = New System.Drawing.Point(28, 342)
        Me.cbDebugInfo.Name = "cbDebugInfo"
        Me.cbDebugInfo.Size = New System.Drawing.Size(76, 17)
        Me.cbDebugInfo.TabIndex = 45
        Me.cbDebugInfo.Text = "DebugInfo"
        Me.cbDebugInfo.UseVisualStyleBackColor = True
        '
        'cbTPLChanged
        '
        Me.cbTPLChanged.AutoSize = True
        Me.cbTPLChanged.Checked = True
        Me.cbTPLChanged.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbTPLChanged.Location = New System.Drawing.Point(28, 361)
        Me.cbTPLChanged.Name = "cbTPLChanged"
        Me.cbTPLChanged.Size = New System.Drawing.Size(89, 17)
        Me.cbTPLChanged.TabIndex = 46
        Me.cbTPLChanged.Text = "TPLChanged"
        Me.cbTPLChanged.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(149, 321)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(76, 17)
        Me.CheckBox1.TabIndex = 47
        Me.CheckBox1.Text = "DebugInfo"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'CBWantDebug
        '
        Me.CBWantDebug.AutoSize = True
        Me.CBWantDebug.Location = New System.Drawing.Point(149, 344)
        Me.CBWantDebug.Name = "CBWantDebug"
        Me.CBWantDebug.Size = New System.Drawing.Size(84, 17)
        Me.CBWantDebug.TabIndex = 48
        Me.CBWantDebug.Text = "WantDebug"
        Me.CBWantDebug.UseVisualStyleBackColor = True
        '
        'DBCOM1
        '
        Me.DBCOM1.AutoSize = True
        Me.DBCOM1.Location = New System.Drawing.Point(28, 380)
        Me.DBCOM1.Name = "DBCOM1"
        Me.DBCOM1.Size = New System.Drawing.Size(71, 17)
        Me.DBCOM1.TabIndex = 49
        Me.DBCOM1.Text = "DBCOM1"
        Me.DBCOM1.UseVisualStyleBackColor = True
        '
        'DBCOM2
        '
        Me.DBCOM2.AutoSize = True
        Me.DBCOM2.Location = New System.Drawing.Point(28, 398)
        Me.DBCOM2.Name = "DBCOM2"
        Me.DBCOM2.Size = New System.Drawing.Size(71, 17)
        Me.DBCOM2.TabIndex = 50
        Me.DBCOM2.Text = "DBCOM2"
        Me.DBCOM2.UseVisualStyleBackColor = True
        '
        'DBCOM4
        '
        Me.DBCOM4.AutoSize = True
        Me.DBCOM4.Location = New System.Drawing.Point(149, 380)
        Me.DBCOM4.Name = "DBCOM4"
        Me.DBCOM4.Size = New System.Drawing.Size(71, 17)
        Me.DBCOM4.TabIndex = 51
        Me.DBCOM4.Text = "DBCOM4"
        Me.DBCOM4.UseVisualStyleBackColor = True
        '
        'DBCOM8
        '
        Me.DBCOM8.AutoSize = True
        Me.DBCOM8.Location = New System.Drawing.Point(149, 398)
        Me.DBCOM8.Name = "DBCOM8"
        Me.DBCOM8.Size = New System.Drawing.Size(71, 17)
        Me.DBCOM8.TabIndex = 52
        Me.DBCOM8.Text = "DBCOM8"
        Me.DBCOM8.UseVisualStyleBackColor = True
        '
        'cmd79
        '
        Me.cmd79.Location = New System.Drawing.Point(13, 221)
        Me.cmd79.Name = "cmd79"
        Me.cmd79.Size = New System.Drawing.Size(113, 23)
        Me.cmd79.TabIndex = 53
        Me.cmd79.Text = "Send CMD 79"
        Me.cmd79.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(313, 380)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(139, 13)
        Me.Label10.TabIndex = 54
        Me.Label10.Text = "MessageCollection Counter:"
        '
        'lblMSGCounter
        '
        Me.lblMSGCounter.AutoSize = True
        Me.lblMSGCounter.Location = New System.Drawing.Point(458, 380)
        Me.lblMSGCounter.Name = "lblMSGCounter"
        Me.lblMSGCounter.Size = New System.Drawing.Size(13, 13)
        Me.lblMSGCounter.TabIndex = 55
        Me.lblMSGCounter.Text = "0"
        '
        'btnDebugLevel
        '
        Me.btnDebugLevel.Location = New System.Drawing.Point(277, 350)
        Me.btnDebugLevel.Name = "btnDebugLevel"
        Me.btnDebugLevel.Size = New System.Drawing.Size(98, 27)
        Me.btnDebugLevel.TabIndex = 56
        Me.btnDebugLevel.Text = "SetDebugLevel:"
        Me.btnDebugLevel.UseVisualStyleBackColor = True
        '
        'txtDebugLevel
        '
        Me.txtDebugLevel.Location = New System.Drawing.Point(392, 351)
        Me.txtDebugLevel.Name = "txtDebugLevel"
        Me.txtDebugLevel.Size = New System.Drawing.Size(51, 20)
        Me.txtDebugLevel.TabIndex = 57
        Me.txtDebugLevel.Text = "1"
        '
        'UcModbus1
        '
        Me.UcModbus1.Activated = 0
        Me.UcModbus1.BackColor = System.Drawing.Color.Red
        Me.UcModbus1.DebugLevel = UCModbusNet.DebugLevelType.None
        Me.UcModbus1.Delay = 500
        Me.UcModbus1.EventModeKeepAlive = 0
        Me.UcModbus1.EventModeKeepAliveYesNo = False
        Me.UcModbus1.isDBCom1 = False
        Me.UcModbus1.isDBCom2 = False
        Me.UcModbus1.isDBCom4 = False
        Me.UcModbus1.isDBCom8 = False
        Me.UcModbus1.Location = New System.Drawing.Point(688, 72)
        Me.UcModbus1.lPassword = 0
        Me.UcModbus1.minSecondError = 0
        Me.UcModbus1.Name = "UcModbus1"
        Me.UcModbus1.NetID = 0
        Me.UcModbus1.PingTimeout = 0
        Me.UcModbus1.PollingTimeout = 0
        Me.UcModbus1.Protocol = 0
        Me.UcModbus1.ResetTibbo = False
        Me.UcModbus1.RetryDelay = 50
        Me.UcModbus1.ShouldPause = False
        Me.UcModbus1.Size = New System.Drawing.Size(53, 59)
        Me.UcModbus1.TabIndex = 16
        Me.UcModbus1.WaitNextPing = 0
        Me.UcModbus1.wantDebug = False
        '
        'txtMaxRetry
        '
        Me.txtMaxRetry.Location = New System.Drawing.Point(381, 424)
        Me.txtMaxRetry.Name = "txtMaxRetry"
        Me.txtMaxRetry.Size = New System.Drawing.Size(28, 20)
        Me.txtMaxRetry.TabIndex = 58
        Me.txtMaxRetry.Text = "3"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(286, 431)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(55, 13)
        Me.Label11.TabIndex = 59
        Me.Label11.Text = "Max Retry"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(829, 745)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.txtMaxRetry)
        Me.Controls.Add(Me.txtDebugLevel)
        Me.Controls.Add(Me.btnDebugLevel)
        Me.Controls.Add(Me.lblMSGCounter)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.cmd79)
        Me.Controls.Add(Me.DBCOM8)
        Me.Controls.Add(Me.DBCOM4)
        Me.Controls.Add(Me.DBCOM2)
        Me.Controls.Add(Me.DBCOM1)
        Me.Controls.Add(Me.CBWantDebug)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.cbTPLChanged)
        Me.Controls.Add(Me.cbDebugInfo)
        Me.Controls.Add(Me.cbTPLWriteDone)
        Me.Controls.Add(Me.Button13)
        Me.Controls.Add(Me.Button12)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtPass4)
        Me.Controls.Add(Me.txtPass3)
        Me.Controls.Add(Me.txtPass2)
        Me.Controls.Add(Me.txtPass1)
        Me.Controls.Add(Me.Button11)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtBus)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.ListBox2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.CtrldID)
        Me.Controls.Add(Me.btnSetSerialConfig)
        Me.Controls.Add(Me.Button10)
        Me.Controls.Add(Me.Button9)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtPollingDelay)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.UcModbus1)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Name = "Form1"
        Me.Text = "b"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.Mode.ResumeLayout(False)
        Me.Mode.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents UcModbus1 As UCModbusNet
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents COM As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents txtTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPollingDelay As System.Windows.Forms.TextBox
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents btnSetSerialConfig As System.Windows.Forms.Button
    Friend WithEvents CtrldID As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ListBox2 As System.Windows.Forms.ListBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents txtModem As System.Windows.Forms.TextBox
    Friend WithEvents TxtPhone As System.Windows.Forms.TextBox
    Friend WithEvents txtBus As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtBaud As System.Windows.Forms.TextBox
    Friend WithEvents lblBaud As System.Windows.Forms.Label
    Friend WithEvents Mode As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents PollingMode As System.Windows.Forms.RadioButton
    Friend WithEvents EventMode As System.Windows.Forms.RadioButton
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents chkEventModeKeepAliveYesNo As System.Windows.Forms.CheckBox
    Friend WithEvents txtPass1 As System.Windows.Forms.TextBox
    Friend WithEvents txtPass2 As System.Windows.Forms.TextBox
    Friend WithEvents txtPass3 As System.Windows.Forms.TextBox
    Friend WithEvents txtPass4 As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents cbTPLWriteDone As System.Windows.Forms.CheckBox
    Friend WithEvents cbDebugInfo As System.Windows.Forms.CheckBox
    Friend WithEvents cbTPLChanged As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CBWantDebug As System.Windows.Forms.CheckBox
    Friend WithEvents DBCOM1 As System.Windows.Forms.CheckBox
    Friend WithEvents DBCOM2 As System.Windows.Forms.CheckBox
    Friend WithEvents DBCOM4 As System.Windows.Forms.CheckBox
    Friend WithEvents DBCOM8 As System.Windows.Forms.CheckBox
    Friend WithEvents cmd79 As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lblMSGCounter As System.Windows.Forms.Label
    Friend WithEvents btnDebugLevel As System.Windows.Forms.Button
    Friend WithEvents txtDebugLevel As System.Windows.Forms.TextBox
    Friend WithEvents txtMaxRetry As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label

End Class
