''' <summary>
''' Provides a Windows Forms test console for two UCModbusNet instances, UcModbus1 and UcModbus2,
''' and ListBox2 picks which one the buttons drive through the field k. Connection settings are read
''' from the form and passed to Connect, ConnectTCP or ConnectModem. After that, buttons issue
''' synchronous reads and writes, queued WriteOnce writes, polling loops and password writes. Each
''' queued write gets an id that is stored in MessageCollection before sending and removed when a
''' TPLWriteDone event reports it, with the count shown in lblMSGCounter. Events from both instances
''' are logged into TextBox1 through SendText, which moves the call onto the UI thread when needed.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Holds whichever instance ListBox2_SelectedIndexChanged last picked. It stays Nothing until
    ''' that handler runs, which is why most handlers test it before use.
    ''' </summary>
    Dim k As UCModbusNet

    ''' <summary>
    ''' Matches SendText's signature so SendText can re-invoke itself on the UI thread.
    ''' </summary>
    Public Delegate Sub SetTextCallback(ByVal [text] As String)

    ''' <summary>
    ''' Pending write ids, stored with each id as both item and key. Both instances share it, so the
    ''' counter covers writes on either net.
    ''' </summary>
    Dim MessageCollection As New Collection

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim s As String
        Dim i As Integer
        Dim OK As Boolean
        Dim baudRate As Integer, comNumber As Short
        For i = 1 To 4
            s = "203.0.113." & (i + 30)
        Next i
        ' Every property below is set on the selected instance only; the other instance keeps its
        ' own settings.
        If k IsNot Nothing Then
            k.Protocol = 64

            k.NetID = 1
            k.Activated = 0
            k.lPassword = 0
            Dim Timeout As Object
            Timeout = 1000
            Label7.Text = ""
            ' The keep-alive settings are only touched in event mode, so in polling mode the
            ' instance keeps whatever keep-alive values it already had.
            If EventMode.Checked Then
                If chkEventModeKeepAliveYesNo.Checked Then
                    k.EventModeKeepAliveYesNo = True
                    k.EventModeKeepAlive = 40
                Else
                    k.EventModeKeepAliveYesNo = False
                End If
            End If
            If COM.Checked Then
                ' Takes the fourth character of the selected port name as the port number, e.g.
                ' "COM3" gives "3", which is converted to 3, so entries are expected as COM plus a
                ' single digit.
                comNumber = Mid(ListBox1.Text, 4, 1)
                baudRate = CLng(txtBaud.Text)
                ' The same Timeout value is later reused as PollingTimeout.
                OK = k.Connect(comNumber, baudRate, 0, 8, 2, Timeout, 64)
            Else
                If RadioButton1.Checked Then
                    OK = k.ConnectTCP(TextBox2.Text, TextBox3.Text, txtTimeout.Text, 64)
                Else
                    OK = k.ConnectModem(txtModem.Text, TxtPhone.Text, txtTimeout.Text, 64)
                End If
            End If

            ' Listening is started in event mode whatever the connect call returned.
            If EventMode.Checked Then k.StartListen("")
            If OK Then
                Label7.Text = "Connected"
            Else
                Label7.Text = "Connection Failed"
            End If
            ' Delay and RetryDelay both take the polling delay text, converted implicitly from the
            ' string.
            k.Delay = txtPollingDelay.Text
            k.RetryDelay = txtPollingDelay.Text
            k.PollingTimeout = Timeout

            k.MaxRetry = CInt(txtMaxRetry.Text)
            k.wantDebug = CBWantDebug.Checked
            k.isDBCom1 = DBCOM1.Checked
            k.isDBCom2 = DBCOM2.Checked
            k.isDBCom4 = DBCOM4.Checked
            k.isDBCom8 = DBCOM8.Checked
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If k IsNot Nothing Then
            k.Deconnect()
            Label7.Text = "Disconnected"
        End If

    End Sub
    'Relay on
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim loopname As String
        Dim values(1) As Short
        Dim ctrvalue As Byte
        values(0) = 513
        values(1) = 0
        ' The controller address is the text box value plus one, e.g. "3" becomes address 4.
        ctrvalue = CByte(CtrldID.Text) + 1
        ' The id is a command prefix followed by a random fraction, so repeated clicks normally
        ' give distinct keys, which the collection needs.
        Dim MsgDDSComID As String = "1003" & CStr(VBMath.Rnd())

        If k IsNot Nothing Then
            ' The id is recorded before the write is queued, so that a TPLWriteDone arriving
            ' quickly still finds its key.
            AddMessage(MsgDDSComID)
            k.WriteOnce(ctrvalue, 16, CmdNum.BAOEnableCtrRelay, 1, values, MsgDDSComID, 19200, False)
        End If
    End Sub

    'Relay off on ctr 
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim loopname As String
        Dim values(1) As Short
        Dim ctrvalue As Byte
        ' 10 * 256 = 2560, which places 10 in the upper byte of the first word and leaves the
        ' lower byte zero.
        values(0) = 10 * 256
        values(1) = 0
        ctrvalue = CByte(CtrldID.Text) + 1
        Dim MsgDDSComID As String = "1003" & CStr(VBMath.Rnd())
        If k IsNot Nothing Then
            AddMessage(MsgDDSComID)
            k.WriteOnce(ctrvalue, 16, CmdNum.daoWriteCounterReset, 1, values, MsgDDSComID, 19200, False)
        End If
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim loopname As String
        Dim values(1) As Short
        values(0) = 0
        values(1) = 0
        Dim ctrvalue As Byte
        ctrvalue = CByte(CtrldID.Text)
        ctrvalue = ctrvalue + 1
        Dim i As Integer
        For i = 1 To 4
        Next i
        If k IsNot Nothing Then
            ' Two loops share the key "CTR" plus the address, and a third uses "IOCTR" plus the
            ' address; for example, text "2" gives keys "CTR3" and "IOCTR3". HandleTPLChanged
            ' treats keys starting with "IO" differently.
            k.AddLoop("CTR" & ctrvalue, ctrvalue, 4, 194, 1, values, False, False, "")
            k.AddLoop("CTR" & ctrvalue, ctrvalue, 4, 130, 1, values, False, False, "")
            k.AddLoop("IOCTR" & ctrvalue, ctrvalue, 4, 780, 19, values, False, False, "")

            Dim vals(3) As Short
            Dim MsgDDSComID As String
            vals(0) = &HE06
            vals(1) = &H7104
            vals(2) = 1841
            vals(3) = 0
            ' The same sensor list goes to address 0 four times, each write with its own prefix
            ' (1015 to 1018), so four ids are pending at once.
            MsgDDSComID = "1015" & CStr(VBMath.Rnd())
            AddMessage(MsgDDSComID)
            k.WriteOnce(0, 16, CmdNum.BAOSetSensorList, 3, vals, MsgDDSComID, 0, True)
            MsgDDSComID = "1016" & CStr(VBMath.Rnd())
            AddMessage(MsgDDSComID)
            k.WriteOnce(0, 16, CmdNum.BAOSetSensorList, 3, vals, MsgDDSComID, 0, True)
            MsgDDSComID = "1017" & CStr(VBMath.Rnd())
            AddMessage(MsgDDSComID)
            k.WriteOnce(0, 16, CmdNum.BAOSetSensorList, 3, vals, MsgDDSComID, 0, True)
            MsgDDSComID = "1018" & CStr(VBMath.Rnd())
            AddMessage(MsgDDSComID)
            k.WriteOnce(0, 16, CmdNum.BAOSetSensorList, 3, vals, MsgDDSComID, 0, True)
        End If
    End Sub

    Private Sub UcModbus1_AlarmOnBus2(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short) Handles UcModbus1.AlarmOnBus2
        Dim s As String
        s = "* UcModbus1_AlarmOnBus2: " & "Ctrl" & CtrAddress
        SendText(s)
    End Sub

    Private Sub UcModbus1_dc(ByVal st As String) Handles UcModbus1.dc
        SendText("UcModbus1_dc: " & st)
    End Sub

    Private Sub UcModbus1_DebugSent(ByVal st As String) Handles UcModbus1.DebugSent
        SendText("UcModbus1_DebugSent: " & st)
    End Sub

    Private Sub UcModbus1_errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String) Handles UcModbus1.errortrt
        SendText("UcModbus1_errortrt: " & "Error : " & ErrDescription & " location: " & location)
    End Sub

    ''' <summary>
    ''' Prepends each message, so the newest line is at the top of TextBox1. When called from a
    ''' non-UI thread it uses Invoke, which waits until the UI thread has applied the text.
    ''' </summary>
    Sub SendText(ByVal s As String)
        If Me.TextBox1.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf Me.SendText)
            Me.Invoke(d, New Object() {(s)})
        Else
            Me.TextBox1.Text = s + vbCrLf & Me.TextBox1.Text
        End If

    End Sub


    Private Sub UcModbus1_TPLErrorLoop(ByVal result As Integer, ByVal Key As String) Handles UcModbus1.TPLErrorLoop
        SendText("TPLErrorLoop: " & "Result : " & result & " Key: " & Key)
    End Sub

    Private Sub UcModbus1_TPLLoopOK(ByVal Key As String) Handles UcModbus1.TPLLoopOK
        SendText("TPLLoopOK: " & "Key:" & Key & vbCrLf)
    End Sub

    Private Sub UcModbus1_TPLLoopPosition(ByVal Key As String, ByVal position As Short) Handles UcModbus1.TPLLoopPosition
        SendText("TPLLoopPosition: " & "Key:" & Key & " position: " & position)
    End Sub

    Private Sub UcModbus1_TPLWriteDone(ByVal result As Integer, ByVal MsgDdscomID As String) Handles UcModbus1.TPLWriteDone
        ' The id is removed before logging, so the counter is updated even when the log line is
        ' the last thing shown.
        RemoveFromMSGCollection(MsgDdscomID)
        SendText("UcModbus1::TPLWriteDone: " & "Result : " & result & " MsgDdscomID: " & MsgDdscomID)
    End Sub

    ''' <summary>
    ''' Ids not present are only logged, so a completion reported twice or a write sent without
    ''' AddMessage does not raise an error.
    ''' </summary>
    Public Sub RemoveFromMSGCollection(ByVal MsgID As String)
        If MessageCollection.Contains(MsgID) Then
            SendText("Removing key " & MsgID)
            MessageCollection.Remove(MsgID)
            ' Goes through UpdateLabel because this path runs from write-completion events, which
            ' may arrive on a thread other than the UI thread.
            UpdateLabel(Me.lblMSGCounter)
        Else
            SendText("Recived message:" & MsgID & " not in collection ")
        End If
    End Sub

    Public Delegate Sub UpdateLabelCallback(ByRef label As Label)
    ''' <summary>
    ''' Shows the current pending count, re-invoking itself on the UI thread when the label reports
    ''' InvokeRequired.
    ''' </summary>
    Public Sub UpdateLabel(ByRef alabel As Label)

        If alabel.InvokeRequired Then
            Dim d As New UpdateLabelCallback(AddressOf UpdateLabel)
            Me.Invoke(d, New Object() {(alabel)})
        Else
            alabel.Text = CStr(MessageCollection.Count)
        End If
    End Sub

    Const NumberOfNets As Short = 4

    ''' <summary>
    ''' Declared WithEvents in code, so the UcModbus2 Handles clauses bind to this instance when it
    ''' is created.
    ''' </summary>
    Dim WithEvents UcModbus2 As New UCModbusNet

    Dim ucmodbus(4) As UCModbusNet
    ''' <summary>
    ''' InitializeComponent must run before any control is touched. ShowTCP sets the initial address
    ''' layout.
    ''' </summary>
    Sub New()
        MyBase.New()
        InitializeComponent()
        Me.TextBox1.ScrollBars = ScrollBars.Vertical
        ShowTCP()
        ListBox1.SelectedIndex = 0

        UcModbus1.UserControl_Initialize()
        UcModbus1.UserControl_InitProperties()
        ' Net ids and debug levels are assigned before Init is called on each instance.
        UcModbus1.NetID = 1
        UcModbus2.NetID = 2
        UcModbus2.MaxRetry = CInt(txtMaxRetry.Text)
        Dim i As Short
        For i = 1 To NumberOfNets
        Next
        UcModbus1.DebugLevel = UCModbusNet.DebugLevelType.Detailed
        UcModbus2.DebugLevel = UCModbusNet.DebugLevelType.Detailed
        UcModbus1.Init()
        UcModbus2.Init()
        ' Changing the index raises SelectedIndexChanged, which sets k to UcModbus1; until then k
        ' is Nothing.
        ListBox2.SelectedIndex = 0
    End Sub
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        If k IsNot Nothing Then k.RemoveALLLoop()
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        Dim answer() As Short
        Dim values(1) As Short
        values(0) = 513
        values(1) = 0
        ' Sends the same relay values as Button3, but synchronously to the fixed address 1 and
        ' without recording the id in MessageCollection.
        k.WriteSync(1, 16, CmdNum.BAOEnableCtrRelay, 1, values, "1003" & CStr(VBMath.Rnd()), answer, 0, False, "")

    End Sub
    ''' <summary>
    ''' Picks the layout from whichever connection option is checked; each test can apply a layout.
    ''' </summary>
    Private Sub ChangeCom()
        If COM.Checked Then
            showCom()

        End If
        If RadioButton1.Checked Then

            ShowTCP()
        End If
        If RadioButton2.Checked Then

            ShowModem()
        End If
    End Sub

    Sub showCom()
        COM.Checked = True
        Label1.Text = "Port"
        ListBox1.Visible = True

        Label2.Visible = False
        TextBox3.Visible = False
        TxtPhone.Visible = False
        txtBaud.Visible = True
        lblBaud.Visible = True
    End Sub
    ''' <summary>
    ''' Unlike showCom and ShowModem, this does not set its own radio button, since RadioButton1's
    ''' CheckedChanged event is what calls it.
    ''' </summary>
    Sub ShowTCP()
        ListBox1.Visible = False
        TextBox2.Visible = True
        Label1.Text = "Address"
        Label2.Visible = True
        TextBox3.Visible = True
        TxtPhone.Visible = False
        txtBaud.Visible = False
        lblBaud.Visible = False
    End Sub
    Sub ShowModem()
        RadioButton2.Checked = True
        ListBox1.Visible = False
        Label1.Text = "Phone"
        ' The address field lies over the phone field.
        TextBox2.Visible = False
        Label2.Visible = False
        TextBox3.Visible = False
        TxtPhone.Visible = True
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Both instances are disconnected before either is terminated.
        UcModbus1.Deconnect()
        UcModbus2.Deconnect()
        UcModbus1.UserControl_Terminate()
        UcModbus2.UserControl_Terminate()
    End Sub

    Private Sub Form1_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Leave

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub txtPollingDelay_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPollingDelay.TextChanged
        ' IIf evaluates both branches, but empty text selects 0, so clearing the box sets Delay to
        ' zero.
        If k IsNot Nothing Then k.Delay = IIf(txtPollingDelay.Text = "", 0, txtPollingDelay.Text)
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        TextBox1.Text = ""
    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        Dim number As Short
        Dim ctlid As Long
        ' For example, text "5" gives controller 6; CByte limits the text to 0 through 255 before
        ' the addition.
        ctlid = CByte(CtrldID.Text) + 1
        Dim Values() As Short
        '* Vals(2 = ack error 1: srq 8: p5v 4: short circuit 2: alarm
        ' *         vals(3) & 0x8000
        '* vals(3)= first byte
        '          & 0x0800 ctr overload
        '          & 0x02 relay open
        '          & 1: relay1_ctr  4: relay2_ctr 8: relay3_ctr & c0 relay3_en
        '* Vals(4) = second byte

        '          & 0x10: ctr overload 0x7: temp status 1: cold 2: normal 4: hot
        '          & 0x20: relay4_en

        Dim msg As String
        number = k.ReadSync(CByte(ctlid), 4, 884, 4, "1003" & CStr(VBMath.Rnd()), Values, False, "")
        ' Any non-negative result other than 263 is treated as a successful read before Values is
        ' indexed.
        If (number >= 0 And number <> 263) Then
            Dim vals2 As Integer
            Dim vals3 As Integer
            Dim vals4 As Integer
            Dim val5 As Integer
            Dim val6 As Integer
            vals2 = Values(2)
            vals3 = Values(3)
            vals4 = Values(4)
            val5 = Values(5)
            val6 = Values(6)

            ' Hex of a negative Short gives four digits, e.g. -1 gives "FFFF". The last field
            ' keeps only the rightmost two characters of its hex text.
            msg = UC.COM.Zero(Hex(vals2), 2) & "/" & UC.COM.Zero(Hex(vals3), 2) & "/" & UC.COM.Zero(Hex(vals4), 2) & " " & UC.COM.Zero(Hex(val5), 2) & Strings.Right(UC.COM.Zero(Hex(val6), 2), 2)
            SendText(msg)
        End If
    End Sub

    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        ' The two markers bracket the Pause call, so their timestamps show in the debug output how
        ' long it took.
        DebugString(vbCrLf & "*** Pausing for 10 seconds ***" & vbCrLf)
        Call Pause(10)
        DebugString(vbCrLf & "*** Finished pausing for 10 seconds " & vbCrLf)
    End Sub

    Private Sub DebugString(ByVal msg As String)
        ' Prefixes each message with a timestamp in which the time parts are separated by dashes,
        ' e.g. "2024-01-02 13-05-09".
        Dim msg2 As String = Format(Now, "yyyy-MM-dd HH-mm-ss") & ":Ed.Net:" & msg
        OutputDebugString(msg2)

    End Sub

    Private Sub UcModbus1_UCDebugInfo(ByVal info As String, ByVal ControllerID As Integer) Handles UcModbus1.UCDebugInfo
        If Not cbDebugInfo.Checked Then
            Exit Sub
        End If
        ' Any exception raised while logging is discarded, so the event handler always returns
        ' normally.
        Try
            SendText("UcModbus1_UCDebugInfo:ControllerID" & ControllerID & " Info:" & info)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnSetSerialConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetSerialConfig.Click
        k.SetSerialCfg(19200, 0, 8, 2, True)
    End Sub

    Private Sub ListBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox2.SelectedIndexChanged
        If ListBox2.SelectedIndex = 0 Then
            ' Index 0 selects UcModbus1; any other index, including -1, selects UcModbus2.
            k = UcModbus1
        Else
            k = UcModbus2
        End If
    End Sub

    Private Sub UcModbus2_dc(ByVal st As String) Handles UcModbus2.dc
        SendText("UcModbus2_dc: " & st)
    End Sub

    Private Sub UcModbus2_DebugSent(ByVal st As String) Handles UcModbus2.DebugSent
        SendText("UcModbus2_DebugSent: " & st)
    End Sub

    Private Sub UcModbus2_errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String) Handles UcModbus2.errortrt
        SendText("UcModbus2_errortrt: " & "Error : " & ErrDescription & " location: " & location)

    End Sub

    Private Sub UcModbus2_TPLChanged(ByVal Key As String, ByRef Data() As Short) Handles UcModbus2.TPLChanged
        If cbTPLChanged.Checked Then
            Dim l As String
            l = "UcModbus2_TPLChanged: " & "Key : " & Key & " Data: "
            HandleTPLChanged(l, 1, Key, Data)
        End If
    End Sub

    Private Sub UcModbus1_TPLChanged(ByVal Key As String, ByRef Data() As Short) Handles UcModbus1.TPLChanged
        If cbTPLChanged.Checked Then
            Dim l As String
            l = "UcModbus1_TPLChanged: " & "Key : " & Key & " Data: "
            ' Both instances pass 1 as CtrlID; HandleTPLChanged does not read that argument.
            HandleTPLChanged(l, 1, Key, Data)
        End If
    End Sub
    Private Sub HandleTPLChanged(ByVal s As String, ByVal CtrlID As Integer, ByVal key As String, ByRef data() As Short)
        If cbTPLChanged.Checked Then

            Dim j As Long
            ' Appends each data word in hex followed by a space, e.g. words 96 and 0 give "60 00 "
            ' if Zero pads to two characters.
            For j = LBound(data) To UBound(data) Step 1
                s = s & UC.COM.Zero(Hex(data(j)), 2) & " "
            Next j
            SendText(s)
            ' Loops whose key does not start with "IO" must report &H60 or &H70 in their first
            ' word; any other value shows an "Error" box. IO loops skip this check.
            If Strings.Left(key, 2) <> "IO" Then
                If data(0) <> &H60 And data(0) <> &H70 Then
                    MsgBox("Error")
                End If
            End If
        End If
    End Sub
    Private Sub UcModbus2_UCDebugInfo(ByVal info As String, ByVal ControllerID As Integer) Handles UcModbus2.UCDebugInfo
        If Not cbDebugInfo.Checked Then
            Exit Sub
        End If
        Try
            SendText("UcModbus2_UCDebugInfo:ControllerID" & ControllerID & " Info:" & info)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Form1_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseHover

    End Sub

    Private Sub UcModbus2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' CheckedChanged also fires when RadioButton1 is cleared, so ShowTCP can run while another
    ''' option is being chosen. The COM and RadioButton2 Click handlers run afterwards and set their
    ''' own layout.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        ShowTCP()
    End Sub

    Private Sub RadioButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.Click
        ShowModem()
    End Sub

    Private Sub COM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles COM.Click
        ChangeCom()
    End Sub

    Private Sub TxtPhone_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TxtPhone.TextChanged

    End Sub

    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button11.Click
        k.StopConnecting()
    End Sub

    Private Sub EventMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EventMode.CheckedChanged
        If EventMode.Checked Then
            chkEventModeKeepAliveYesNo.Visible = True
        Else
            chkEventModeKeepAliveYesNo.Visible = False
        End If
    End Sub

    Private Sub Mode_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Mode.Enter

    End Sub

    Private Sub PollingMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PollingMode.CheckedChanged
        ' Same body as EventMode_CheckedChanged, so switching either radio button refreshes the
        ' keep-alive checkbox from EventMode.
        If EventMode.Checked Then
            chkEventModeKeepAliveYesNo.Visible = True
        Else
            chkEventModeKeepAliveYesNo.Visible = False
        End If
    End Sub

    Private Sub TextBox3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox3.TextChanged

    End Sub

    Private Sub Button12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button12.Click
        Dim ctlid As Byte
        Dim lPwrd As Integer
        ctlid = CByte(CtrldID.Text) + 1
        If k IsNot Nothing Then
            ' The password is written to the controller first, then the same eight hex digits are
            ' given to the instance. For example, fields "12", "34", "56", "78" give &H12345678.
            SendPassword(ctlid)
            lPwrd = Val("&H" & GetByteString(txtPass1.Text) & GetByteString(txtPass2.Text) & GetByteString(txtPass3.Text) & GetByteString(txtPass4.Text))
            k.SetPasswordInDLL(1, lPwrd)
        End If
    End Sub

    ''' <summary>
    ''' Each word packs two fields, e.g. "1" and "A" give "010A", which is &amp;H10A = 266. The
    ''' write goes to address 0 once and then to ctlAddr twice.
    ''' </summary>
    Public Sub SendPassword(ByVal ctlAddr As Byte)
        Dim answer() As Short
        Dim Values(4) As Short

        Values(0) = 0
        Values(1) = 0
        Values(2) = Val("&H" & GetByteString(txtPass1.Text) & GetByteString(txtPass2.Text))
        Values(3) = Val("&H" & GetByteString(txtPass3.Text) & GetByteString(txtPass4.Text))
        k.WriteSync(0, 16, CmdNum.BAOWritePassword, 4, Values, "1003" & CStr(VBMath.Rnd()), answer, 0, False, "")
        k.WriteSync(ctlAddr, 16, CmdNum.BAOWritePassword, 4, Values, "1003" & CStr(VBMath.Rnd()), answer, 0, False, "")
        k.WriteSync(ctlAddr, 16, CmdNum.BAOWritePassword, 4, Values, "1003" & CStr(VBMath.Rnd()), answer, 0, False, "")
    End Sub


    ''' <summary>
    ''' Joins the four fields as eight hex characters, e.g. "1", "A", "" and "FF" give "010A00FF".
    ''' </summary>
    Public Function BuildNetworkPassword() As String
        Dim s As String
        s = GetByteString(txtPass1.Text) & GetByteString(txtPass2.Text) & GetByteString(txtPass3.Text) & GetByteString(txtPass4.Text)
        If s = "00000000" Then
            s = ""
        End If

        Return s
    End Function

    ''' <summary>
    ''' Pads a one-character field to two characters and turns an empty field into "00". Longer text
    ''' is returned unchanged, so "ABC" stays "ABC".
    ''' </summary>
    Public Function GetByteString(ByVal byteString As String) As String
        If Len(byteString) = 1 Then
            byteString = "0" & byteString
        End If
        If Len(byteString) = 0 Then
            byteString = "00"
        End If
        Return byteString
    End Function

    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        Dim answer() As Short
        Dim ctlid As Byte
        Dim Values(4) As Short
        Values(3) = 0
        Values(4) = 0
        ' Unlike SendPassword, the password words go in the first two slots, and the instance
        ' password is reset with SetPasswordInDLL(0, 0) after the write.
        Values(0) = Val("&H" & GetByteString(txtPass1.Text) & GetByteString(txtPass2.Text))
        Values(1) = Val("&H" & GetByteString(txtPass3.Text) & GetByteString(txtPass4.Text))
        ctlid = CByte(CtrldID.Text) + 1
        If k IsNot Nothing Then
            k.WriteSync(ctlid, 16, CmdNum.BAOWritePassword, 4, Values, "1003" & CStr(VBMath.Rnd()), answer, 0, False, "")
            k.SetPasswordInDLL(0, 0)
        End If
    End Sub

    Private Sub UcModbus2_TPLWriteDone(ByVal result As Integer, ByVal MsgDdscomID As String) Handles UcModbus2.TPLWriteDone
        RemoveFromMSGCollection(MsgDdscomID)
        ' The id is always removed, and only the log line depends on the checkbox.
        If cbTPLWriteDone.Checked Then
            SendText("UcModbus2::TPLWriteDone" & " result: " & result & " MsgDdscomID:" & MsgDdscomID & vbCrLf)
        End If
    End Sub

    Private Sub UcModbus1_ForeColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UcModbus1.ForeColorChanged

    End Sub

    Private Sub cmd79_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd79.Click
        Dim ctrvalue As Byte
        Dim values(1) As Short
        Dim sensorvalue As Short
        Dim msgDdsComID As String

        sensorvalue = CmdNum.BAOSetHVAC
        ' Multiplying by 256 puts the command value in the upper byte of the first word. That word
        ' is then sent with the counter-reset command rather than as a command of its own.
        values(0) = 256 * sensorvalue
        ctrvalue = CByte(CtrldID.Text) + 1
        If k IsNot Nothing Then
            msgDdsComID = "1003" & CStr(VBMath.Rnd())
            AddMessage(msgDdsComID)
            k.WriteOnce(ctrvalue, 16, CmdNum.daoWriteCounterReset, 1, values, msgDdsComID, 19200, False)
        End If
    End Sub

    Private Sub AddMessage(ByVal msgID As String)
        SendText("Adding key " & msgID)
        ' Collection.Add raises an error if the key is already present, so an id must not be
        ' reused while it is still pending.
        MessageCollection.Add(msgID, msgID)
        ' Set directly rather than through UpdateLabel, because AddMessage is only called from
        ' button handlers running on the UI thread.
        Me.lblMSGCounter.Text = MessageCollection.Count
    End Sub

    Private Sub cbDebugInfo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbDebugInfo.CheckedChanged

    End Sub

    Private Sub btnDebugLevel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDebugLevel.Click
        ' Val turns non-numeric text into 0, so invalid input sets the debug level to 0 instead of
        ' raising an error.
        If k IsNot Nothing Then k.DebugLevel = CInt(Val(Me.txtDebugLevel.Text))

    End Sub


    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged

    End Sub
End Class
