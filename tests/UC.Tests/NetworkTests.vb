''' <summary>
''' Rules and error paths of UCModbusNet's queues and replies (ToSend, Notification, SendEvents)
''' that Form1's runs (FormTests) do not take, against the driver stand-in and the controller
''' stand-in (Bench). Registers in the data file are wire numbers: the control's TPLCmd - 1.
''' </summary>
<TestFixture>
Public Class NetworkTests
    Private uc As UCModbusNet
    ''' <summary>
    ''' Event texts are kept in arrival order, and every access takes the lock because the handlers
    ''' can run while the test thread reads.
    ''' </summary>
    Private events As New List(Of String)

    <SetUp>
    Public Sub NewControl()
        SyncLock events
            events.Clear()
        End SyncLock
        ' The control is initialized, given NetID 1 and started with Init before the timings are
        ' set; short delays, two retries and no minimum error time bring error events well within
        ' WaitFor's ten seconds.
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
        AddHandler uc.TPLLoopOK, Sub(key) Add("TPLLoopOK " & key)
        AddHandler uc.TPLErrorLoop, Sub(result, key) Add("TPLErrorLoop " & result & " " & key)
        AddHandler uc.TPLWriteDone, Sub(result, id) Add("TPLWriteDone " & result & " " & id)
        AddHandler uc.AnError, Sub(e) Add("AnError " & e.ErrDescription)
        AddHandler uc.errortrt, Sub(n, d, l) TestContext.Progress.WriteLine("errortrt " & n & " " & d & " " & l)
    End Sub

    <TearDown>
    Public Sub CloseControl()
        uc.Deconnect()
        uc.UserControl_Terminate()
    End Sub

    <Test>
    Public Sub UnchangedDataRaisesNothingUntilAWriteChangesIt()
        ' The first scan reports the current value once, and later scans of an unchanged value
        ' raise nothing.
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", Bench.Port, 500, 64))
        uc.AddLoop("IO1000", 2, 4, 1000, 1, {0S}, False, False, "")
        WaitFor("TPLChanged IO1000 0000")
        Thread.Sleep(500)
        Assert.AreEqual(1, Count("TPLChanged IO1000"), "unchanged data raises nothing")
        Dim answer() As Short = Nothing
        ' Writing 0x61 with function 16 to the register the loop reads changes its data, so a
        ' second TPLChanged follows.
        Assert.AreEqual(0, uc.WriteSync(2, 16, 1000, 1, {&H61S}, "w1", answer, 0, False, ""))
        WaitFor("TPLChanged IO1000 0061")
    End Sub

    <Test>
    Public Sub SilentControllerRaisesErrorLoopAndComesBack()
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", Bench.Port, 300, 64))
        ' Nothing answers NetID 9, so CTR9 ends in error 267 while CTR2 on NetID 2 keeps being
        ' read.
        uc.AddLoop("CTR9", 9, 4, 194, 1, {0S}, False, False, "")
        uc.AddLoop("CTR2", 2, 4, 194, 1, {0S}, False, False, "")
        WaitFor("TPLErrorLoop 267 CTR9")
        WaitFor("TPLChanged CTR2 ", "the other loop goes on")
        uc.Deconnect()
        ' With the link closed, the loop reports -1 rather than 267, and reconnecting brings
        ' TPLLoopOK.
        WaitFor("TPLErrorLoop -1 CTR2", "no link: no answer")
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", Bench.Port, 300, 64))
        WaitFor("TPLLoopOK CTR2")
        Assert.AreEqual(1, Count("TPLErrorLoop 267 CTR9"), "raised once")
    End Sub

    <Test>
    Public Sub FailedWritesAreReported()
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", Bench.Port, 300, 64))
        uc.WriteOnce(9, 16, CmdNum.BAOEnableCtrRelay, 1, {1S}, "id1", 0, False)
        WaitFor("TPLWriteDone 267 id1", "no answer (0x10B) after the retries")
        'The driver has lost the link and sends nothing: reported, and sent again once it is back
        ModuleModBus.CloseConnection(CInt(GetType(UCModbusNet).GetField("IdConnect", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(uc)))
        uc.WriteOnce(2, 16, CmdNum.BAOEnableCtrRelay, 1, {2S, 0S}, "id2", 0, False)
        WaitFor("AnError ")
        StringAssert.Contains("WriteData error No:266: 1F 00 02", Matching("AnError")(0))
        Assert.IsTrue(uc.ConnectTCP("127.0.0.1", Bench.Port, 300, 64))
        WaitFor("TPLWriteDone 0 id2")
    End Sub

    Private Sub OnTPLChanged(ByVal Key As String, ByRef Data() As Short)
        Add("TPLChanged " & Key & " " & Words(Data))
    End Sub

    Private Shared Function Words(ByVal data() As Short) As String
        ' Each word becomes four hex digits, so &H61 reads "0061" as the waits expect.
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
            ' The filter is run and copied under the lock, so callers get a snapshot while events
            ' keep arriving.
            Return events.Where(Function(e) e.StartsWith(start)).ToArray()
        End SyncLock
    End Function

    Private Function Count(ByVal start As String) As Integer
        Return Matching(start).Length
    End Function

    ''' <summary>
    ''' It matches by prefix, so "TPLChanged CTR2 " accepts any value; it polls every 20 ms and
    ''' fails after ten seconds, giving the text and why.
    ''' </summary>
    Private Sub WaitFor(ByVal text As String, Optional ByVal why As String = "")
        Dim t0 = Now
        Do Until Count(text) > 0
            If Now > t0.AddSeconds(10) Then Assert.Fail("no """ & text & """ " & why)
            Thread.Sleep(20)
        Loop
    End Sub

End Class
