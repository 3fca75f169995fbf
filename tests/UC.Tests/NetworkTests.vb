Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' UCModbusNet's queues and reply handling (ToSend, Notification, SendEvents) against the driver
''' stand-in (libmodbusm.so) and the controller stand-in (stubs/modbusdevice) on a free local port.
''' Registers in the data file are wire numbers: the control's TPLCmd - 1.
''' </summary>
<TestFixture>
Public Class NetworkTests
    Private device As Process
    Private port As Integer
    Private uc As UCModbusNet
    Private events As New List(Of String)

    <OneTimeSetUp>
    Public Sub StartController()
        Dim root = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", ".."))
        Dim data = Path.Combine(Path.GetTempPath(), "uc_tests_" & Process.GetCurrentProcess().Id & ".txt")
        File.WriteAllText(data, "2 193 0x60" & vbLf & "2 129 0x70" & vbLf & "2 31 0" & vbLf & "3" & vbLf)
        port = FreePort()
        device = Process.Start(New ProcessStartInfo("python3", String.Format("""{0}"" --data ""{1}"" --tcp {2}", Path.Combine(root, "stubs", "modbusdevice", "modbusdevice.py"), data, port)) With {.UseShellExecute = False, .RedirectStandardInput = True})
        Dim t0 = Now
        Do Until CanConnect(port) Or Now > t0.AddSeconds(10)
            Thread.Sleep(50)
        Loop
    End Sub

    <OneTimeTearDown>
    Public Sub StopController()
        If Not device.HasExited Then device.Kill()
    End Sub

    <SetUp>
    Public Sub NewControl()
        SyncLock events
            events.Clear()
        End SyncLock
        uc = New UCModbusNet
        uc.UserControl_Initialize()
        uc.UserControl_InitProperties()
        uc.NetID = 1
        uc.Init()
        uc.Delay = 50
        uc.RetryDelay = 50
        uc.MaxRetry = 2
        uc.minSecondError = 0
        AddHandler uc.TPLChanged, AddressOf OnTPLChanged
        AddHandler uc.TPLLoopPosition, Sub(key, position) Add("TPLLoopPosition " & key & " " & position)
        AddHandler uc.TPLLoopOK, Sub(key) Add("TPLLoopOK " & key)
        AddHandler uc.TPLErrorLoop, Sub(result, key) Add("TPLErrorLoop " & result & " " & key)
        AddHandler uc.TPLWriteDone, Sub(result, id) Add("TPLWriteDone " & result & " " & id)
        AddHandler uc.GotEvent, AddressOf OnGotEvent
        AddHandler uc.AlarmOnBus2, AddressOf OnAlarmOnBus2
        AddHandler uc.NeedPolling, AddressOf OnNeedPolling
        AddHandler uc.errortrt, Sub(n, d, l) TestContext.Progress.WriteLine("errortrt " & n & " " & d & " " & l)
    End Sub

    <TearDown>
    Public Sub CloseControl()
        uc.Deconnect()
        uc.UserControl_Terminate()
    End Sub

    <Test>
    Public Sub LoopDataIsRaisedWhenItChanges()
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", port, 500, 64))
        uc.AddLoop("CTR2", 2, 4, 194, 1, {0S, 0S}, False, False, "")
        uc.AddLoop("CTR2", 2, 4, 130, 1, {0S, 0S}, False, False, "")
        WaitFor("TPLChanged CTR2 0060")
        WaitFor("TPLLoopPosition CTR2 194")
        WaitFor("TPLChanged CTR2 0070", "the second request of the Key brings other data")
        WaitFor("TPLLoopPosition CTR2 130")
        uc.RemoveALLLoop()
        uc.AddLoop("IOCTR2", 2, 4, 194, 1, {0S}, False, False, "")
        WaitFor("TPLChanged IOCTR2 0060")
        Thread.Sleep(500)
        Assert.AreEqual(1, Count("TPLChanged IOCTR2"), "unchanged data raises nothing")
        Dim answer() As Short = Nothing
        Assert.AreEqual(0, uc.WriteSync(2, 16, 194, 1, {&H61S}, "w1", answer, 0, False, ""))
        WaitFor("TPLChanged IOCTR2 0061")
        Dim values() As Short = Nothing
        Assert.AreEqual(0, uc.ReadSync(2, 4, 194, 1, "r1", values, False, ""))
        Assert.AreEqual(&H61, values(0))
        Assert.AreEqual(0, Count("TPLLoopOK"))
    End Sub

    <Test>
    Public Sub WritesAreDoneInTurnWithTheirIds()
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", port, 500, 64))
        uc.WriteOnce(2, 16, CmdNum.BAOEnableCtrRelay, 1, {513S, 0S}, "id1", 0, False)
        uc.WriteOnce(2, 16, CmdNum.BAOEnableCtrRelay, 1, {2560S, 0S}, "id2", 0, True)
        WaitFor("TPLWriteDone 0 id2")
        Assert.AreEqual({"TPLWriteDone 0 id1", "TPLWriteDone 0 id2"}, Matching("TPLWriteDone"))
        Dim values() As Short = Nothing
        Assert.AreEqual(0, uc.ReadSync(2, 4, CmdNum.BAOEnableCtrRelay, 1, "r", values, False, ""))
        Assert.AreEqual(2560, values(0))
        uc.WriteOnce(9, 16, CmdNum.BAOEnableCtrRelay, 1, {1S}, "id3", 0, False)
        WaitFor("TPLWriteDone 267 id3", "no answer (0x10B) after the retries")
    End Sub

    <Test>
    Public Sub SilentControllerRaisesErrorLoopAndComesBack()
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", port, 300, 64))
        Dim values() As Short = Nothing
        Assert.AreEqual(&H10B, uc.ReadSync(9, 4, 194, 1, "r", values, False, ""), "no answer")
        Assert.AreEqual(&H103, uc.ReadSync(2, 4, 194, 200, "r", values, False, ""), "exception 3 (0x100 + its code)")
        uc.AddLoop("CTR9", 9, 4, 194, 1, {0S}, False, False, "")
        uc.AddLoop("CTR2", 2, 4, 194, 1, {0S}, False, False, "")
        WaitFor("TPLErrorLoop 267 CTR9")
        WaitFor("TPLChanged CTR2 ", "the other loop goes on")
        uc.Deconnect()
        WaitFor("TPLErrorLoop -1 CTR2", "no link: no answer")
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", port, 300, 64))
        WaitFor("TPLLoopOK CTR2")
        Assert.AreEqual(1, Count("TPLErrorLoop 267 CTR9"), "raised once")
    End Sub

    <Test>
    Public Sub EventFramesAreRaisedByTheirFirstWord()
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", port, 500, 64))
        uc.StartListen("")
        Thread.Sleep(300)
        SendEvent("3 0x0102 5")
        WaitFor("GotEvent 3 0102 0005 2")
        SendEvent("3 0xF1 6")
        WaitFor("AlarmOnBus2 3 00F1 0006 2")
        SendEvent("2 0xF2")
        WaitFor("NeedPolling 2 00F2 1")
        uc.WriteOnce(2, 16, CmdNum.BAOSetHVAC, 1, {7S}, "id1", 0, False)
        WaitFor("TPLWriteDone 0 id1", "a write gets out of the event mode and back")
        Thread.Sleep(300)
        SendEvent("3 4")
        WaitFor("GotEvent 3 0004 1")
    End Sub

    <Test>
    Public Sub ModemDialsTheLineDeviceByItsName()
        'The driver stand-in's line devices: the telephone network is a loopback address
        Environment.SetEnvironmentVariable("MODBUSM_LINE0", "Other Modem=127.0.0.1:1")
        Environment.SetEnvironmentVariable("MODBUSM_LINE1", "Test Modem=127.0.0.1:" & port)
        Assert.IsFalse(uc.ConnectModem("No Modem", "212", 500, 64))
        Assert.IsTrue(uc.ConnectModem("Test Modem", "212", 500, 64))
        Dim values() As Short = Nothing
        Assert.AreEqual(0, uc.ReadSync(2, 4, 130, 1, "r", values, False, ""))
        Assert.AreEqual(&H70, values(0))
        uc.Deconnect()
        Assert.IsFalse(uc.ConnectModem("Other Modem", "212", 500, 64), "nobody answers")
    End Sub

    <Test>
    Public Sub StopConnectingEndsTheReconnectLoop()
        Dim closed = FreePort()
        Assert.IsFalse(uc.ConnectTCP("127.0.0.1", closed, 300, 64))
        Assert.IsFalse(uc.ConnectTCP("no address", port, 300, 64))
        Thread.Sleep(300)
        Dim t0 = Now
        uc.StopConnecting()
        Assert.Less((Now - t0).TotalSeconds, 3)
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", port, 300, 64))
    End Sub

    'One line at a time: the controller stand-in reads one line per wake-up of its stdin
    Private Sub SendEvent(ByVal line As String)
        device.StandardInput.WriteLine(line)
        device.StandardInput.Flush()
    End Sub

    Private Sub OnTPLChanged(ByVal Key As String, ByRef Data() As Short)
        Add("TPLChanged " & Key & " " & Words(Data))
    End Sub
    Private Sub OnGotEvent(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
        Add("GotEvent " & CtrAddress & " " & Words(Data) & " " & longueur)
    End Sub
    Private Sub OnAlarmOnBus2(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
        Add("AlarmOnBus2 " & CtrAddress & " " & Words(Data) & " " & longueur)
    End Sub
    Private Sub OnNeedPolling(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
        Add("NeedPolling " & CtrAddress & " " & Words(Data) & " " & longueur)
    End Sub

    Private Shared Function Words(ByVal data() As Short) As String
        Return String.Join(" ", data.Select(Function(w) COM.Zero(Hex(w), 4)))
    End Function

    Private Sub Add(ByVal text As String)
        TestContext.Progress.WriteLine(text)
        SyncLock events
            events.Add(text)
        End SyncLock
    End Sub

    Private Function Matching(ByVal start As String) As String()
        SyncLock events
            Return events.Where(Function(e) e.StartsWith(start)).ToArray()
        End SyncLock
    End Function

    Private Function Count(ByVal start As String) As Integer
        Return Matching(start).Length
    End Function

    Private Sub WaitFor(ByVal text As String, Optional ByVal why As String = "")
        Dim t0 = Now
        Do Until Count(text) > 0
            If Now > t0.AddSeconds(10) Then Assert.Fail("no """ & text & """ " & why)
            Thread.Sleep(20)
        Loop
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Shared Function CanConnect(ByVal p As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", p)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

End Class
