''' <summary>
''' Jobs M1-M8 as Form1's users run them: its buttons clicked, its log box read, against the
''' controller stand-in (Bench). Form1's network 1 talks to controller 2 (its controller ID 1).
''' </summary>
<TestFixture>
Public Class FormTests
    ''' <summary>
    ''' Open creates the form under test for each test, and CloseForm closes it; every read or click
    ''' goes through Invoke because the form's window belongs to Bench's UI thread.
    ''' </summary>
    Private f As Form1

    ''' <summary>
    ''' Net reads Form1's private field k by reflection on each access, so it always returns the
    ''' network that the form's buttons act on at that moment; M1 shows it changing with ListBox2's
    ''' selection.
    ''' </summary>
    Private ReadOnly Property Net As UCModbusNet
        Get
            Return CType(GetType(Form1).GetField("k", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), UCModbusNet)
        End Get
    End Property

    'Form1 on the thread with the message loop (Bench), as in UC.exe; the test works it through Invoke
    <SetUp>
    Public Sub Open()
        f = Bench.OnUI(Function()
                           Dim form As New Form1
                           form.Show()
                           form.TextBox2.Text = "127.0.0.1"
                           form.TextBox3.Text = CStr(Bench.Port)
                           form.txtDebugLevel.Text = "0"
                           form.btnDebugLevel.PerformClick()
                           Return form
                       End Function)
    End Sub

    <TearDown>
    Public Sub CloseForm()
        ' Closing and disposing run on the form's own thread, because f was created there in Open.
        OnForm(Sub()
                   f.Close()
                   f.Dispose()
               End Sub)
    End Sub

    <Test>
    Public Sub M1_TwoNetworksAreInitialisedAndTheFirstIsSelected()
        ' UcModbus2 is a non-public property, so it is read by reflection to reach the second
        ' network directly.
        Dim second = CType(GetType(Form1).GetProperty("UcModbus2", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), UCModbusNet)
        Assert.AreSame(f.UcModbus1, Net)
        Assert.AreEqual(1, f.UcModbus1.NetID)
        Assert.AreEqual(2, second.NetID)
        second.DebugLevel = UCModbusNet.DebugLevelType.None
        ' Changing the selection makes Form1 repoint k, which the next assertion checks through
        ' Net.
        OnForm(Sub() f.ListBox2.SelectedIndex = 1)
        Assert.AreSame(second, Net, "the buttons now work on network 2")
        Click(f.Button1)
        Assert.AreEqual("Connected", Ask(Function() f.Label7.Text))
        ' Read goes through Net, so this request uses network 2's new connection.
        Assert.AreEqual({&H70S}, Read(2, 130, 1))
        Click(f.Button3)
        ' The test waits until the message counter shows 0, so Button3's write has come back
        ' before TearDown closes the form.
        WaitForNoMessage()
    End Sub

    <Test>
    Public Sub M2_ConnectsByTcpSerialAndModemAndStopsConnecting()
        Click(f.Button1)
        Assert.AreEqual("Connected", Ask(Function() f.Label7.Text))
        ' The TCP link is closed first, so the serial attempt starts from a disconnected state.
        Click(f.Button2)
        Assert.AreEqual("Disconnected", Ask(Function() f.Label7.Text))
        'Serial: COM1 is one end of the socat pty pair; SetSerialConfig reopens it at 19200 baud
        Click(f.COM)
        Click(f.Button1)
        Assert.AreEqual("Connected", Ask(Function() f.Label7.Text))
        Click(f.btnSetSerialConfig)
        Click(f.Button9)
        Assert.AreEqual(1, CountOf("FFFF8802/1234/00 0000"), "status words by ReadSync")
        'Modem: the line device named in Form1 dials the controller; the phone field is in front
        Click(f.RadioButton2)
        Assert.IsTrue(Ask(Function() f.TxtPhone.Visible And Not f.TextBox2.Visible))
        Click(f.Button1)
        Assert.AreEqual("Connected", Ask(Function() f.Label7.Text))
        Click(f.Button9)
        ' The log still holds the serial result, so the modem read brings the count to 2 rather
        ' than to 1 again.
        Assert.AreEqual(2, CountOf("FFFF8802/1234/00 0000"))
        'Polling: the sensor lists' writes ask for a reconnect, which a modem link does not take
        Click(f.Button5)
        WaitForNoMessage()
        ' Polling over the modem link must still report an IOCTR2 change before Button7 stops it.
        WaitFor("UcModbus1_TPLChanged: Key : IOCTR2 Data: ")
        Click(f.Button7)
        ' Bench maps this name through MODBUSM_LINE1 to ClosedPort, where nothing listens.
        OnForm(Sub() f.txtModem.Text = "Other Modem")
        Click(f.Button1)
        Assert.AreEqual("Connection Failed", Ask(Function() f.Label7.Text), "nobody answers the call")
        'A TCP link that does not open is tried again until Stop connecting (Reset UC Instance)
        Click(f.RadioButton1)
        ' Bench found ClosedPort free and never binds it, so every TCP attempt there fails.
        OnForm(Sub() f.TextBox3.Text = CStr(Bench.ClosedPort))
        Click(f.Button1)
        Assert.AreEqual("Connection Failed", Ask(Function() f.Label7.Text))
        ' TryingToConnect is private and is read by reflection. The loop waits up to 3 s for it to
        ' turn True, and the assertion after the loop reports the case where it never does.
        Dim trying = GetType(UCModbusNet).GetField("TryingToConnect", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim t0 = Now
        Do Until CBool(trying.GetValue(Net)) Or Now > t0.AddSeconds(3)
            Thread.Sleep(20)
        Loop
        Assert.IsTrue(CBool(trying.GetValue(Net)), "reconnect loop")
        ' The timer restarts just before Button11, so the 2-second bound measures only how long it
        ' takes to leave the reconnect loop.
        t0 = Now
        Click(f.Button11)
        Assert.IsFalse(CBool(trying.GetValue(Net)))
        Assert.Less((Now - t0).TotalSeconds, 2)
    End Sub

    <Test>
    Public Sub M3_LoopsArePolledChangesShownInHexUntilRemoved()
        Click(f.Button1)
        Click(f.Button5)
        ' This line is matched exactly: 19 words in hex from 101 to 1313, each followed by a
        ' space.
        WaitFor("UcModbus1_TPLChanged: Key : IOCTR2 Data: 101 202 303 404 505 606 707 808 909 A0A B0B C0C D0D E0E F0F 1010 1111 1212 1313 ")
        'Both requests of CTR2 share its data: each brings its own word, after its TPL command;
        'IOCTR2, the last loop, after its own
        WaitFor("UcModbus1_TPLChanged: Key : CTR2 Data: 70 ")
        Click(f.Button7)
        ' Removing empty entries keeps CR LF pairs from producing blank lines between log lines.
        Dim lines = Log().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each loopData In {({"CTR2", "194", "60 "}), ({"CTR2", "130", "70 "}), ({"IOCTR2", "780", "101 "})}
            Dim position = "TPLLoopPosition: Key:" & loopData(0) & " position: " & loopData(1)
            ' The log is newest-first, so lines(i - 1) is logged after lines(i). For CTR2 at 194,
            ' a line reading "TPLLoopPosition: Key:CTR2 position: 194" must sit just below a CTR2
            ' change line whose data starts with "60 ". The range starts at 1, so lines(i - 1)
            ' always exists.
            Assert.IsTrue(Enumerable.Range(1, lines.Length - 1).Any(Function(i) lines(i) = position And lines(i - 1).StartsWith("UcModbus1_TPLChanged: Key : " & loopData(0) & " Data: " & loopData(2))), position)
        Next
        ' Queued events are drained and given time to reach the log, so the empty-log check after
        ' clearing can only fail on output written after the loops were removed.
        Do While Net.ColEventsToRaise.Count > 0
            Thread.Sleep(20)
        Loop
        Thread.Sleep(200)
        Click(f.Button6)
        ' The log must still be empty 500 ms after clearing.
        Thread.Sleep(500)
        Assert.AreEqual("", Log(), "no loop polled after Remove all loops (and Clear Log)")
    End Sub

    <Test>
    Public Sub M4_AsynchronousWritesComeBackWithTheirIds()
        Click(f.Button1)
        Click(f.Button3)
        Click(f.Button4)
        Click(f.cmd79)
        Click(f.Button5)
        Click(f.Button7)
        WaitForNoMessage()
        ' Each of the seven queued writes logs one "Adding key " line and one successful
        ' TPLWriteDone line, so both counts must match.
        Assert.AreEqual(7, CountOf("Adding key "), "relay on, relay off, HVAC, 4 sensor lists")
        Assert.AreEqual(7, CountOf("UcModbus1::TPLWriteDone: Result : 0 MsgDdscomID: "))
        ' Only the presence of each ID is checked, not its order in the log.
        For Each id In {"1003", "1015", "1016", "1017", "1018"}
            StringAssert.Contains("TPLWriteDone: Result : 0 MsgDdscomID: " & id, Log())
        Next
        Assert.AreEqual({513S}, Read(2, CmdNum.BAOEnableCtrRelay, 1))
        Assert.AreEqual({&H4F00S}, Read(2, CmdNum.daoWriteCounterReset, 1), "HVAC goes last, as CMD 79 to the counter reset")
        Assert.AreEqual({&HE06S, &H7104S, 1841S}, Read(1, CmdNum.BAOSetSensorList, 3), "to address 0: every controller")
    End Sub

    <Test>
    Public Sub M5_SynchronousWriteAndReadOfTheStatusWords()
        Click(f.Button1)
        Click(f.Button8)
        Assert.AreEqual({513S}, Read(1, CmdNum.BAOEnableCtrRelay, 1), "written when WriteSync returns")
        Click(f.Button9)
        WaitFor("FFFF8802/1234/00 0000")
    End Sub

    <Test>
    Public Sub M6_EventModeRaisesEventsAndTheKeepAliveReopensTheLink()
        Dim events As New List(Of String)
        ' The handlers only append strings. The list is compared after the wait below, which ends
        ' at two entries or after 10 s.
        AddHandler f.UcModbus1.GotEvent, Sub(ctr As Byte, ByRef data() As Short, n As Short) events.Add("GotEvent " & ctr & " " & data(0) & " " & n)
        AddHandler f.UcModbus1.NeedPolling, Sub(ctr As Byte, ByRef data() As Short, n As Short) events.Add("NeedPolling " & ctr & " " & n)
        Click(f.Button7) 'after Stop polling too
        OnForm(Sub()
                   f.EventMode.Checked = True
                   f.chkEventModeKeepAliveYesNo.Checked = True
                   f.DBCOM4.Checked = True
                   f.cbDebugInfo.Checked = True
               End Sub)
        Click(f.Button1)
        ' Checking the box gives a keep-alive of 40. Setting it to 1 makes the reconnect happen
        ' within the 15-second WaitFor below.
        Assert.AreEqual(40, Net.EventModeKeepAlive)
        Net.EventModeKeepAlive = 1 'TimerListen checks every 10 s
        Thread.Sleep(300)
        Bench.SendEvent("2 0xF1 6")
        WaitFor("* UcModbus1_AlarmOnBus2: Ctrl2")
        Bench.SendEvent("3 0x0102 5")
        Bench.SendEvent("2 0xF2")
        Dim t0 = Now
        Do Until events.Count = 2 Or Now > t0.AddSeconds(10)
            Thread.Sleep(20)
        Loop
        ' 0x0102 appears as 258, the first data word of GotEvent. The list order is the order in
        ' which the handlers ran.
        Assert.AreEqual({"GotEvent 3 258 2", "NeedPolling 2 1"}, events)
        Click(f.Button3)
        WaitFor("TPLWriteDone: Result : 0", "a write leaves the event mode and comes back")
        WaitFor("EventModeKeepAlive delay expire. Close and reOpen connection", "", 15)
        WaitFor("127.0.0.1 Reconnect result ")
        ' Any reconnect result of -1 anywhere in the log fails the test.
        StringAssert.DoesNotContain("Reconnect result -1", Log())
        Thread.Sleep(300)
        Bench.SendEvent("2 0xF1 7")
        ' Two occurrences are required, because the first alarm line was logged before the
        ' reconnect.
        WaitFor("* UcModbus1_AlarmOnBus2: Ctrl2", "events on the reopened link", 10, 2)
    End Sub

    <Test>
    Public Sub M7_PasswordIsSentToTheControllersAndSetInTheDriverThenReset()
        Click(f.Button1)
        Click(f.Button12)
        Assert.AreEqual({0S, 0S, &H100S, 0S}, Read(2, CmdNum.BAOWritePassword, 4))
        Assert.AreEqual({0S, 0S, &H100S, 0S}, Read(1, CmdNum.BAOWritePassword, 4), "address 0 first")
        ' Field converts with CInt, so these private fields are compared as Integers.
        Assert.AreEqual(&H1000000, Field("m_lPassword"))
        Assert.AreEqual(1, Field("m_Activated"))
        Click(f.Button13)
        Assert.AreEqual({&H100S, 0S, 0S, 0S}, Read(2, CmdNum.BAOWritePassword, 4))
        Assert.AreEqual(0, Field("m_lPassword"))
        Assert.AreEqual(0, Field("m_Activated"))
    End Sub

    <Test>
    Public Sub M8_DebugOutputAndErrorsReachTheLog()
        'An error (errortrt) reaches the log: no line device of that name; then Clear Log
        Click(f.RadioButton2)
        ' Bench defines only two line devices, so this name matches none of them.
        OnForm(Sub() f.txtModem.Text = "No Modem")
        Click(f.Button1)
        StringAssert.Contains("UcModbus1_errortrt: Error : ", Log())
        StringAssert.Contains("Line device not found: No Modem location: UCModbusNet ConnectModem", Log())
        Click(f.Button6)
        Assert.AreEqual("", Log(), "Clear Log")
        Click(f.RadioButton1)
        OnForm(Sub()
                   f.CBWantDebug.Checked = True
                   f.DBCOM1.Checked = True
                   f.DBCOM4.Checked = True
                   f.cbDebugInfo.Checked = True
               End Sub)
        Click(f.Button1)
        Click(f.Button3)
        ' The same frame bytes must appear under both DebugSent and dc.
        WaitFor("UcModbus1_DebugSent: 02 10 00 1F 00 01 02 02 01")
        WaitFor("UcModbus1_dc: 02 10 00 1F 00 01 02 02 01")
        Click(f.Button5)
        ' Only the start of this frame is matched.
        WaitFor("UcModbus1_dc: 02 10 00 C1 00")
        WaitFor("UcModbus1_UCDebugInfo:ControllerID1 Info:", "DBCOM4: TPLChanged trace")
        Click(f.Button7)
    End Sub

    ''' <summary>
    ''' ReadSync runs on whatever network Net is at the time, and any non-zero result fails the test
    ''' at once. Take(n) keeps only the first n words, so comparisons do not depend on the length of
    ''' values.
    ''' </summary>
    Private Function Read(ByVal ctl As Byte, ByVal cmd As Short, ByVal n As Short) As Short()
        Dim values() As Short = Nothing
        Assert.AreEqual(0, Net.ReadSync(ctl, 4, cmd, n, "r", values, False))
        Return values.Take(n).ToArray()
    End Function

    Private Function Field(ByVal name As String) As Integer
        Return CInt(GetType(UCModbusNet).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Net))
    End Function

    ''' <summary>
    ''' Invoke runs the action on the form's thread and blocks until it finishes, so the next line
    ''' of the test sees its effect.
    ''' </summary>
    Private Sub OnForm(ByVal action As Action)
        f.Invoke(action)
    End Sub

    Private Function Ask(Of T)(ByVal question As Func(Of T)) As T
        Return CType(f.Invoke(question), T)
    End Function

    Private Sub Click(ByVal b As Button)
        OnForm(Sub() b.PerformClick())
    End Sub

    Private Sub Click(ByVal b As RadioButton)
        OnForm(Sub() b.PerformClick())
    End Sub

    'The log box, newest line first
    Private Function Log() As String
        Return Ask(Function() f.TextBox1.Text)
    End Function

    Private Function CountOf(ByVal text As String) As Integer
        Dim all = Log()
        ' The count is the number of characters removed divided by the text's length. For example,
        ' a log of "abxab" with text "ab" gives (5 - 1) \ 2 = 2. Occurrences that overlap are not
        ' all counted.
        Return (all.Length - all.Replace(text, "").Length) \ text.Length
    End Function

    'Every write came back (TPLWriteDone): Form1's message counter is down to 0
    Private Sub WaitForNoMessage()
        Dim t0 = Now
        ' The label is read through Invoke on each pass. The loop ends at "0" or after 10 s, and
        ' the assertion after it reports the second case.
        Do Until Ask(Function() f.lblMSGCounter.Text) = "0" Or Now > t0.AddSeconds(10)
            Thread.Sleep(20)
        Loop
        Assert.AreEqual("0", Ask(Function() f.lblMSGCounter.Text), "messages left")
    End Sub

    ''' <summary>
    ''' times counts occurrences anywhere in the log, including older ones. On timeout, the failure
    ''' message includes the whole log.
    ''' </summary>
    Private Sub WaitFor(ByVal text As String, Optional ByVal why As String = "", Optional ByVal seconds As Integer = 10, Optional ByVal times As Integer = 1)
        Dim t0 = Now
        Do Until CountOf(text) >= times
            If Now > t0.AddSeconds(seconds) Then Assert.Fail("no """ & text & """ in the log " & why & vbCrLf & Log())
            Thread.Sleep(50)
        Loop
    End Sub

End Class
