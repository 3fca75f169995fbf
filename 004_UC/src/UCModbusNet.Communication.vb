Imports System
Imports System.Timers
Imports System.ComponentModel
Imports ModuleModBus
Imports System.Threading
Imports System.IO
Imports System.IO.File

Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl

    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Event defintion"

    '***************************************************************
    'These events are raised by ComThread
    '***************************************************************

    'Events calls at the UC level

#End Region


#Region "Main Functions"

    'NetID is an integer value that contains an unique ID to identify a modbus network in multi COM environnment

    'Message control 


    ''' <summary>
    ''' Also used in myConnect as the pause in ms between closing and reopening a serial port.
    ''' </summary>
    Private Const DefaultPingTimeout As Integer = 500
    Private Const DefaultWaitNextPing As Integer = 20

    '*****************************************************************
    'Open the serial port COM<Port> (driver address 0) at BaudRate, Parity, DataBits and StopBits.
    'The settings are kept in myport, myBaudRate... so that myConnect can reopen the port.
    'Returns True when the port is open; otherwise ToSend keeps reopening it (ToSendReconnect)
    '*****************************************************************
    Public Function Connect(ByVal Port As Short, ByVal BaudRate As Integer, ByVal Parity As Byte, ByVal DataBits As Byte, ByVal StopBits As Byte, ByVal Timeout As Integer, ByVal Protocol As Integer) As Boolean
        Dim OpenSerial As SerialConfig
        Dim myresult As Integer
        Try
            DebugString("Connect::COM" & Port & " BaudRate:" & BaudRate & vbCrLf, DebugLevelType.Functional)
            isTCP = False
            isMODEM = False
            bStopConnecting = False
            myport = Port
            myBaudRate = BaudRate
            myParity = Parity
            myDatabits = DataBits
            myStopBits = StopBits
            myTimeout = Timeout
            myProtocol = Protocol
            If IdConnect <> 0 Then CloseConnection(IdConnect)
            IdConnect = 0
            OpenSerial.dwBaudRate = BaudRate
            OpenSerial.bParity = Parity
            OpenSerial.bDataBits = DataBits
            OpenSerial.bStopBits = StopBits
            myresult = new2ConnectDDS(0, Port, Timeout, OpenSerial, Protocol, PreparePasswordStruct(m_Activated, m_lPassword))
            If myresult <> -1 Then
                IdConnect = myresult
                SetCallback(IdConnect, mycallbackfunc)
            End If
            Connect = ConnectDone(myresult)
        Catch ex As Exception
            Connect = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    '*****************************************************************
    'Open Modbus TCP to IP_Addr:IP_Port (a module such as a Tibbo). Same rules as Connect
    '*****************************************************************
    Public Function ConnectTCP(ByVal IP_Addr As String, ByVal IP_Port As Long, ByVal Timeout As Integer, ByVal Protocol As Integer) As Boolean
        Try
            DebugString("ConnectTCP::" & IP_Addr & ":" & IP_Port & vbCrLf, DebugLevelType.Functional)
            isTCP = True
            isMODEM = False
            bStopConnecting = False
            pIP_Addr = IP_Addr
            pIP_Port = IP_Port
            pTimeout = Timeout
            pProtocol = Protocol
            'ReadData and WriteData give myTimeout to the driver for each message
            myTimeout = Timeout
            ConnectTCP = ConnectDone(myConnectTCP(pIP_Addr, pIP_Port, pTimeout, pProtocol))
        Catch ex As Exception
            ConnectTCP = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    '*****************************************************************
    'Dial PhoneNumber on the line device (modem) named LineDevice and wait until the call is connected.
    'A modem link is not reopened by ToSend (see myConnect)
    '*****************************************************************
    Public Function ConnectModem(ByVal LineDevice As String, ByVal PhoneNumber As String, ByVal Timeout As Integer, ByVal Protocol As Integer) As Boolean
        Dim dwDeviceID As Integer
        Dim i As Integer
        Dim buf As String
        Dim myDialParams As DialParams
        Dim myresult As Integer
        Try
            DebugString("ConnectModem::" & LineDevice & " " & PhoneNumber & vbCrLf, DebugLevelType.Functional)
            isMODEM = True
            isTCP = False
            bStopConnecting = False
            myTimeout = Timeout
            myProtocol = Protocol
            If IdConnect <> 0 Then CloseConnection(IdConnect)
            IdConnect = 0
            'Look for the line device by its name
            dwDeviceID = -1
            For i = 0 To NumberOfLineDevices() - 1
                buf = Space(256)
                GetLineDeviceName(i, buf, Len(buf))
                If Trim(Split(buf, vbNullChar)(0)) = LineDevice Then dwDeviceID = i : Exit For
            Next
            myresult = -1
            If dwDeviceID = -1 Then
                RaiseEvent errortrt("--1", Now & " Line device not found: " & LineDevice, "UCModbusNet ConnectModem")
            Else
                myDialParams.PhoneNumber = PhoneNumber
                myDialParams.ConnectMsg = MODBUSDLL_RESPONSE_MSG
                myDialParams.Protocol = Protocol
                myDialParams.Timeout = Timeout
                myresult = DialCall(dwDeviceID, myDialParams)
                'The call state reads DIALING until the call is CONNECTED; any other state means it failed
                Do While myresult <> -1
                    buf = Space(256)
                    GetCallState(buf, Len(buf))
                    buf = Trim(Split(buf, vbNullChar)(0))
                    DebugString("ConnectModem::Call state " & buf & vbCrLf, DebugLevelType.Detailed)
                    If buf = "CONNECTED" Then Exit Do
                    If buf.StartsWith("DIALING") Then
                        Thread.Sleep(DefaultWaitNextPing)
                    Else
                        AbortTheCall(myresult)
                        myresult = -1
                    End If
                Loop
            End If
            If myresult <> -1 Then
                IdConnect = myresult
                SetCallback(IdConnect, mycallbackfunc)
            End If
            ConnectModem = ConnectDone(myresult)
        Catch ex As Exception
            ConnectModem = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    '*****************************************************************
    'End of Connect, ConnectTCP and ConnectModem: the debug level goes to the new link, a serial or
    'TCP link that did not open (or that the keep-alive closes) is reopened by ToSend, even after
    'RemoveALLLoop, and ToSend is woken up
    '*****************************************************************
    Private Function ConnectDone(ByVal myresult As Integer) As Boolean
        ConnectDone = (myresult <> -1)
        If ConnectDone Then SetDebugLevel(m_DebugLevel)
        ShouldReconnect = Not ConnectDone And Not isMODEM
        m_bRemoveAllLoopCalled = False
        ConditionalToSend(False)
    End Function

    '*****************************************************************
    'Close the link: the reconnect loop and the event mode are stopped first so that nothing reopens it
    '*****************************************************************
    Public Sub Deconnect()
        Try
            DebugString("Deconnect::Entered" & vbCrLf, DebugLevelType.Functional)
            StopConnecting()
            StopListen()
            If IdConnect <> 0 Then
                If isMODEM Then AbortTheCall(IdConnect) Else CloseConnection(IdConnect)
                IdConnect = 0
            End If
            'A request still waiting for its answer gets none now
            If lastQueryType <> QueryTypes.QueryNone Then SetNotificationMutex()
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    '*****************************************************************
    'Network password: kept for the next connections and given to the open link (setPassword)
    '*****************************************************************
    Public Function SetPasswordInDLL(ByVal Activated As Byte, ByVal Password As Integer) As Integer
        Try
            m_Activated = Activated
            m_lPassword = Password
            If IdConnect <> 0 Then SetPasswordInDLL = setPassword(IdConnect, PreparePasswordStruct(Activated, Password))
            DebugString("SetPasswordInDLL::Activated:" & Activated & " result:" & SetPasswordInDLL & vbCrLf, DebugLevelType.Functional)
        Catch ex As Exception
            SetPasswordInDLL = -1
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    '*****************************************************************
    'Add a cyclic read to the scan loop. Requests with the same Key share their data (CollectionLoop)
    '*****************************************************************
    Public Sub AddLoop(ByVal Key As String, ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Short, ByVal Length As Short, ByVal paramValue() As Short, ByVal ReadMemoryOnly As Boolean, ByVal InComError As Boolean, Optional ByVal sKey As String = "")
        Try
            DebugString("AddLoop::" & Key & " TPLCmd:" & TPLCmd & vbCrLf, DebugLevelType.Functional)
            cl.Add(Key, CtlAddr, ModBusFunction, TPLCmd, Length, m_maxRetry, m_minSecondError, paramValue, ReadMemoryOnly, InComError, sKey)
            m_bRemoveAllLoopCalled = False
            If currentIndex < 1 Then currentIndex = 1
            ConditionalToSend(False)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    Public Sub RemoveALLLoop()
        Try
            DebugString("RemoveALLLoop::" & cl.Count & " loops" & vbCrLf, DebugLevelType.Functional)
            m_bRemoveAllLoopCalled = True
            Do While cl.Count > 0
                cl.Remove(1)
            Loop
            currentIndex = 1
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    '*****************************************************************
    'Next request of the scan loop, back to the first after the last
    '*****************************************************************
    Private Sub IncrementCurrentIndex()
        Try
            currentIndex += 1
            If currentIndex > cl.Count Then currentIndex = 1
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseErrorEventByThread(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    '*****************************************************************
    'Asynchronous write: queued in WriteOnceBuff, TPLWriteDone comes back with MsgID
    '*****************************************************************
    Public Sub WriteOnce(ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Short, ByVal Length As Short, ByVal data() As Short, ByVal MsgID As String, ByVal AtBaudRate As Integer, ByVal Reconnect As Boolean)
        Dim cwob As New ClassWriteOnceBuff
        Try
            DebugString("WriteOnce::" & MsgID & " TPLCmd:" & TPLCmd & vbCrLf, DebugLevelType.Functional)
            cwob.Params.CtlAddr = CtlAddr
            cwob.Params.ModBusFunction = ModBusFunction
            cwob.Params.TPLCmd = TPLCmd
            cwob.Params.Length = Length
            cwob.data = data
            cwob.ID = MsgID
            cwob.AtBaudRate = AtBaudRate
            cwob.Reconnect = Reconnect
            WriteOnceBuff.Add(cwob)
            ConditionalToSend(False)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    '*****************************************************************
    'Synchronous write: returns the driver's result (0 when done) and the answer in answer()
    '*****************************************************************
    Public Function WriteSync(ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Short, ByVal Length As Short, ByVal data() As Short, ByVal MsgID As String, ByRef answer() As Short, ByVal AtBaudRate As Integer, ByVal Reconnect As Boolean, Optional ByVal sKey As String = "") As Integer
        Dim Query As New ClassSynchronQuery
        Try
            DebugString("WriteSync::" & MsgID & " TPLCmd:" & TPLCmd & vbCrLf, DebugLevelType.Functional)
            Query.qType = QueryTypes.Querywrite
            Query.Reconnect = Reconnect
            Query.writeParams.Params.Key = sKey
            Query.writeParams.Params.CtlAddr = CtlAddr
            Query.writeParams.Params.ModBusFunction = ModBusFunction
            Query.writeParams.Params.TPLCmd = TPLCmd
            Query.writeParams.Params.Length = Length
            Query.writeParams.data = data
            Query.writeParams.ID = MsgID
            Query.writeParams.AtBaudRate = AtBaudRate
            Query.writeParams.Reconnect = Reconnect
            WriteSync = SendSync(Query, answer)
        Catch ex As Exception
            WriteSync = -1
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    '*****************************************************************
    'Synchronous read: returns the driver's result (0 when done) and the registers in data()
    '*****************************************************************
    Public Function ReadSync(ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Short, ByVal Length As Short, ByVal MsgID As String, ByRef data() As Short, ByVal Reconnect As Boolean, Optional ByVal sKey As String = "") As Integer
        Dim Query As New ClassSynchronQuery
        Try
            DebugString("ReadSync::" & MsgID & " TPLCmd:" & TPLCmd & vbCrLf, DebugLevelType.Functional)
            Query.qType = QueryTypes.QueryRead
            Query.Reconnect = Reconnect
            Query.Params = New ClassLoopBuff
            Query.Params.Key = sKey
            Query.Params.CtlAddr = CtlAddr
            Query.Params.ModBusFunction = ModBusFunction
            Query.Params.TPLCmd = TPLCmd
            Query.Params.Length = Length
            ReadSync = SendSync(Query, data)
        Catch ex As Exception
            ReadSync = -1
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    '*****************************************************************
    'Queue a synchronous query for ToSend and wait for its answer (Notification), keeping the
    'application's messages flowing meanwhile. -1 when the control closes first
    '*****************************************************************
    Private Function SendSync(ByVal Query As ClassSynchronQuery, ByRef answer() As Short) As Integer
        colSyncToSend.Add(Query)
        ConditionalToSend(False)
        Do Until Query.Answered Or CloseThreads
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(SleepingDelay)
        Loop
        If Not Query.Answered Then Return -1
        answer = Query.AnswerData
        Return Query.Result
    End Function


#End Region

#Region "Enqueuing related Functions "

    'This collection will contain the EventsToRaise queued as Class instances
    Private Sub AddEventToCollection(ByVal EventType As ClassEventToRaise.RaiseTypes, ByVal Result As Long, ByVal RaiseKey As String, ByVal CtrAddress As Byte, ByVal MsgID As String, ByVal Location As String, ByVal ErrorNumber As String, Optional ByVal data() As Short = Nothing, Optional ByVal MsgLength As Byte = 0)
        Dim evt As New ClassEventToRaise
        Try
            evt.EventType = EventType
            evt.Result = Result
            evt.RaiseKey = RaiseKey
            evt.CtrAddress = CtrAddress
            evt.MsgID = MsgID
            evt.Location = Location
            evt.ErrorNumber = ErrorNumber
            If Not data Is Nothing Then evt.data = data
            evt.MsgLength = MsgLength
            'SendEvents takes them out under the same lock
            SyncLock ColEventsToRaise
                ColEventsToRaise.Add(evt)
            End SyncLock
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseErrorEventByThread(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    '*****************************************************
    'THREAD CODE
    'This code is for writing messages
    '*****************************************************

    'Event mode: the first word of a frame that a controller sends by itself tells its kind (any other
    'word is GotEvent). The controllers' numbers are not known: these are distinct values chosen here
    Private Const EventAlarmOnBus2 As Short = &HF1
    Private Const EventNeedPolling As Short = &HF2

    '*****************************************************************
    'Callback given to the driver (SetCallback): called on the driver's thread when an answer, an
    'error or an event frame is ready. Notification reads it with MODBUSResponse
    '*****************************************************************
    Private Sub Response()
        SetNotificationMutex()
    End Sub

    '*****************************************************************
    'Called by ToSend after a request went out (or listening started): waits for Response, reads
    'the answer and queues the events for SendEvents according to lastQueryType
    '*****************************************************************
    Private Sub Notification()
        Dim Params As ModbusMsg
        Dim answer(220) As Short
        Dim MaxArraySize As Short = 221
        Dim result As Integer
        Dim newData() As Short
        Dim clb As ClassLoopBuff
        Dim ld As ClassLoopData
        Dim cwob As ClassWriteOnceBuff
        Dim st As SYSTEMTIME
        Try
            DebugString("Notification:: Waiting for the answer, lastQueryType:" & lastQueryType & vbCrLf, DebugLevelType.Detailed)
            NotificationMutex.WaitOne()
            NotificationMutex.Reset()
            If CloseThreads Then Exit Sub
            If Simulated Then
                'Not connected: nothing went out, so no answer
                Simulated = False
                result = -1
            ElseIf lastQueryType <> QueryTypes.QueryNone Then
                result = MODBUSResponse(IdConnect, Params, answer(0), MaxArraySize)
            End If
            DebugString("Notification:: result:" & result & " lastQueryType:" & lastQueryType & vbCrLf, DebugLevelType.Detailed)
            Select Case lastQueryType
                Case QueryTypes.QueryLoop
                    clb = cl.Item(currentIndex)
                    If Not clb Is Nothing Then
                        ld = cl.loopData(clb.Key)
                        If result = 0 Then
                            'The loop answers again after its COM error was raised
                            If ld.isErrorRaised Then AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLLoopOK, 0, clb.Key, clb.CtlAddr, "", "", "")
                            ld.NoError()
                            ReDim newData(clb.Length - 1)
                            Array.Copy(answer, newData, newData.Length)
                            If Not newData.SequenceEqual(cl(clb.Key)) Then
                                cl(clb.Key) = newData
                                'Which TPL command of the Key brought the change
                                AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLLoopPosition, GetLoopPosition(clb.Key), clb.Key, clb.CtlAddr, "", "", "")
                                AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLChanged, 0, clb.Key, clb.CtlAddr, "", "", "", newData, clb.Length)
                            End If
                            'Only now, so that GetLoopPosition sees the request that answered (not the next one)
                            IncrementCurrentIndex()
                            clb.ToRetry = False
                        Else
                            'Read again after RetryDelay until maxRetry errors, then go on with the next request;
                            'TPLErrorLoop once the errors last minSecondError
                            ld.NewError()
                            clb.ToRetry = Not ld.MaxRetryReached
                            If Not clb.ToRetry Then
                                IncrementCurrentIndex()
                                If ld.ErrorToRaise Then
                                    AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLErrorLoop, result, clb.Key, clb.CtlAddr, "", "", "")
                                    ld.ErrorRaised()
                                End If
                            End If
                        End If
                    End If
                    GetSystemTime(st)
                    LastPollingDate = Now
                    LastPollingDateMs = st.wMilliseconds
                Case QueryTypes.QueryWriteAsync
                    cwob = getNextWriteBuff()
                    If result <> 0 And cwob.nbRetry < m_maxRetry Then
                        'ToSend sends it again
                        cwob.nbRetry += 1
                    Else
                        WriteOnceBuff.Remove(1)
                        AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLWriteDone, result, "", cwob.Params.CtlAddr, cwob.ID, "", "")
                    End If
                Case QueryTypes.QueryRead, QueryTypes.Querywrite
                    lastSyncSent.ToRetry = (result <> 0 And lastSyncSent.nbRetry < m_maxRetry)
                    If lastSyncSent.ToRetry Then
                        lastSyncSent.nbRetry += 1
                    Else
                        lastSyncSent.AnswerData = answer
                        lastSyncSent.Result = result
                        lastSyncSent.Answered = True
                    End If
                Case QueryTypes.QueryListen
                    If result = 0 Then
                        ListenEventReceivedDate = Now
                        ReDim newData(Params.Length - 1)
                        Array.Copy(answer, newData, newData.Length)
                        Select Case If(newData.Length > 0, newData(0), 0S)
                            Case EventAlarmOnBus2
                                AddEventToCollection(ClassEventToRaise.RaiseTypes.AlarmOnBus2, result, "", Params.SlaveId, "", "", "", newData, Params.Length)
                            Case EventNeedPolling
                                AddEventToCollection(ClassEventToRaise.RaiseTypes.NeedPolling, result, "", Params.SlaveId, "", "", "", newData, Params.Length)
                            Case Else
                                AddEventToCollection(ClassEventToRaise.RaiseTypes.GotEvent, result, "", Params.SlaveId, "", "", "", newData, Params.Length)
                        End Select
                        'The controller is alive: its loops in COM error are verified again
                        CheckForComError(Params.SlaveId)
                        'Frames that came together woke this wait once: look again before waiting
                        SetNotificationMutex()
                    End If
            End Select
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEventAsync(New errortrtClass(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID), ToSendasyncOp)
        Finally
            'A sync query to send again keeps lastQueryType for ToSend
            If Not lastSyncSent.ToRetry Then lastQueryType = QueryTypes.QueryNone
            SetToSendMutex("Notification")
        End Try
    End Sub

    '************************************************************
    'The following settings are used to change the module ip and port
    '************************************************************
    '*****************************************************************
    'Serial settings given to the link (the serial port, or the serial side of a TCP module).
    'With KeepForReconnect they are also kept for myConnect's reopen
    '*****************************************************************
    Public Function SetSerialCfg(ByVal BaudRate As Integer, ByVal Parity As Byte, ByVal DataBits As Byte, ByVal StopBits As Byte, ByVal KeepForReconnect As Boolean) As Integer
        Dim cfg As SerialConfig
        Try
            DebugString("SetSerialCfg::BaudRate:" & BaudRate & vbCrLf, DebugLevelType.Functional)
            cfg.dwBaudRate = BaudRate
            cfg.bParity = Parity
            cfg.bDataBits = DataBits
            cfg.bStopBits = StopBits
            If KeepForReconnect Then
                myBaudRate = BaudRate
                myParity = Parity
                myDatabits = DataBits
                myStopBits = StopBits
            End If
            SetSerialCfg = -1
            If IdConnect <> 0 Then SetSerialCfg = ModuleModBus.SetSerialCfg(IdConnect, cfg)
        Catch ex As Exception
            SetSerialCfg = -1
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseErrorEventByThread(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    '*****************************************************************
    'Baud rate of the TCP module's serial side, the other settings unchanged (the defaults where
    'none were kept: only Connect and SetSerialCfg keep them)
    '*****************************************************************
    Public Function SetTibboBaudRate(ByVal BaudRate As Integer, ByVal KeepForReconnect As Boolean) As Integer
        If myDatabits = 0 Then Return SetSerialCfg(BaudRate, DefaultParity, DefaultDataBits, DefaultStopBits, KeepForReconnect)
        SetTibboBaudRate = SetSerialCfg(BaudRate, myParity, myDatabits, myStopBits, KeepForReconnect)
    End Function

#End Region


#Region "Timer1_Elapsed"

    ''' <summary>
    ''' Raises queued ClassEventToRaise items from the timer, so event handlers run on the timer's
    ''' thread instead of the communication threads.
    ''' </summary>
    Private Sub timer1_Elapsed1(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer1.Elapsed

        'simply retrieve each item in CollEventsToRaise and raise the corresponding event
        'this avoids executing user code in ModbusNET thread & event
        Dim EventsToRaise As Integer

        Try
            ' Switching the timer off keeps a slow handler from overlapping the next tick. It is
            ' switched back on only at the end of the outer Try, so an exception reaching the
            ' outer catch leaves it off.
            timer1.Enabled = False

            EventsToRaise = ColEventsToRaise.Count

            If EventsToRaise > 0 Then

                Try

                    DebugString("Timer1_Elapsed::Entered Timer1_Elapsed , thread name " & GetThreadName() & " Events in collection: " & EventsToRaise & vbNewLine, DebugLevelType.Functional)

                    Dim Element As New ClassEventToRaise

                    ' The Collection is 1-based and item 1 is the oldest, so events leave in
                    ' arrival order, one per tick. A backlog of 10 events needs 10 ticks.
                    Element = ColEventsToRaise.Item(1)
                    ColEventsToRaise.Remove(1)

                    DebugString("Timer1_Elapsed:Event EventsToRaise:" & EventsToRaise & "type received: " & Element.EventType & vbNewLine, DebugLevelType.Detailed)

                    Select Case Element.EventType
                        Case ClassEventToRaise.RaiseTypes.TPLWriteDone
                            RaiseEvent TPLWriteDone(Element.Result, Element.MsgID)
                        Case ClassEventToRaise.RaiseTypes.TPLLoopOK
                            RaiseEvent TPLLoopOK(Element.RaiseKey)
                        Case ClassEventToRaise.RaiseTypes.TPLChanged
                            If isDBCom4 Then
                                ' Keys beginning with "IO" get the shorter message, without queue
                                ' sizes.
                                If Not Strings.Left(Element.RaiseKey, 2) = "IO" Then
                                    ' Count + 1 is the queue size before the removal, so the text
                                    ' reads like "5->4".
                                    RaiseEvent UCDebugInfo(DateAndTime.Now & " UC.RE " & ColEventsToRaise.Count + 1 & "->" & ColEventsToRaise.Count & ": " & Element.RaiseKey, m_NetID)
                                Else
                                    RaiseEvent UCDebugInfo(DateAndTime.Now & " UC.RE TPLChanged : " & Element.RaiseKey, m_NetID)
                                End If
                            End If
                            RaiseEvent TPLChanged(Element.RaiseKey, Element.data)
                        Case ClassEventToRaise.RaiseTypes.TPLErrorLoop
                            RaiseEvent TPLErrorLoop(Element.Result, Element.RaiseKey)
                        Case ClassEventToRaise.RaiseTypes.AlarmOnBus2
                            RaiseEvent AlarmOnBus2(Element.CtrAddress, Element.data, Element.MsgLength)
                        Case ClassEventToRaise.RaiseTypes.NeedPolling
                            RaiseEvent NeedPolling(Element.CtrAddress, Element.data, Element.MsgLength)
                        Case ClassEventToRaise.RaiseTypes.GotEvent
                            RaiseEvent GotEvent(Element.CtrAddress, Element.data, Element.MsgLength)
                        Case ClassEventToRaise.RaiseTypes.ErrorEvent
                            RaiseEvent errortrt(Element.Result, Element.MsgID, Element.Location)
                        Case ClassEventToRaise.RaiseTypes.DC
                            RaiseEvent dc(Element.RaiseKey)
                        Case ClassEventToRaise.RaiseTypes.DebugSent
                            RaiseEvent DebugSent(Element.RaiseKey)
                        Case ClassEventToRaise.RaiseTypes.UCDebugInfo
                            RaiseEvent UCDebugInfo(Element.RaiseKey, Element.CtrAddress)
                        Case ClassEventToRaise.RaiseTypes.TPLLoopPosition
                            RaiseEvent TPLLoopPosition(Element.RaiseKey, Element.Result)
                    End Select
                Catch ex As Exception
                    ' The item was already removed, so an exception thrown by an event handler
                    ' drops that event. It is reported through errortrt, and the queue keeps going
                    ' on later ticks.
                    Dim Line As String = ""
                    Dim ErrMsg As String = ""

                    If Not ex.StackTrace Is Nothing Then
                        Line = ex.StackTrace.ToString
                    End If
                    If Not ex.Message Is Nothing Then
                        ErrMsg = ex.Message.ToString
                    End If
                    If isDBCom4 Then RaiseEvent UCDebugInfo(DateAndTime.Now & " UC.Timer1_Elapsed Error " & ErrMsg, m_NetID)
                    RaiseEvent errortrt("0", ErrMsg, "UCModbusNet Timer1_Elapsed - m_NetID " & m_NetID & " at:" & Line)
                End Try

                DebugString("Timer1_Elapsed::Exiting, TryingToTerminate:" & TryingToTerminate & vbNewLine, DebugLevelType.Detailed)

            End If  'if column EventsToRaise.count

            timer1.Enabled = True
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

#End Region

#Region "Properties"

    'Property NetID that should be immediatly initialized 
    Public Property NetID() As Integer

        Get
            Return (m_NetID)
        End Get

        Set(ByVal value As Integer)
            ' PropertyChanged is raised only when the value actually differs.
            If Not m_NetID = value Then
                m_NetID = value
                NotifyPropertyChanged("NetID")
            End If
        End Set

    End Property



#End Region

#Region "myConnect"

    '='''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '=== function myConnect (for TCP or COM connections) --
    '===   called from ToSend() and from CheckThread() only
    '='''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function myConnect() As Boolean
        ' Returns True only when a link was opened.
        Dim myresult As Long
        Dim ret2 As Long 'Used to close the MGB opened with udp_conf.exe
        Dim waitResult As Long
        Dim OpenSerial As SerialConfig
        Dim passworda As PasswordParams
        Try
            myConnect = False
            If isTCP Then
                'isTCP used for Tibbo and Tibbo used for MODEMAdmin
                If pResetTibbo Then
                    RaiseEventAsync(New errortrtClass("--1", Now & " Reset Tibbo No:" & TCPReconnectCount, "UCModbusNet WriteData"), ToSendasyncOp)
                    ' udp_conf.exe runs only when the address is Nothing or contains no space, tab
                    ' or double quote, so the value cannot split the command line. Otherwise the
                    ' reset is skipped, and the TCP connect below still runs.
                    If pIP_Addr Is Nothing OrElse pIP_Addr.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Quote}) < 0 Then
                        ret2 = Shell(myLocalPath & "udp_conf.exe /ip:" & pIP_Addr & " /cd:_LR /ex")
                        ' Waiting on the started program keeps the module reset ahead of the
                        ' reconnect.
                        waitResult = AsyncShell.WaitOnProgram(ret2, False)
                    End If
                End If
                myresult = myConnectTCP(pIP_Addr, pIP_Port, pTimeout, pProtocol)
                NbReconnect += 1
                If isDBCom4 Then RaiseDebugInfoEvent(Now & " " & pIP_Addr & " Reconnect result " & myresult & " Number:" & NbReconnect, m_NetID)
                ' -1 is the failure value, and any other result counts as connected. NbReconnect
                ' above counts attempts, not successes.
                myConnect = ((myresult <> -1))
            Else
                ' With isMODEM set and TCP off, nothing is opened and the function returns False.
                ' That makes ShouldReconnect True unless bStopConnecting is set.
                If Not isMODEM Then

                    'Close the connection 
                    RaiseDebugInfoEvent(Now & " myConnect:Close Connection  COM" & myport, m_NetID)
                    myresult = CloseConnection(IdConnect)
                    ' The pause of DefaultPingTimeout, 500 ms, separates the close of the old
                    ' serial handle from the reopen.
                    Thread.Sleep(DefaultPingTimeout)
                    ' IdConnect stays 0 unless new2ConnectDDS succeeds, so a failed reopen leaves
                    ' no old handle in place.
                    IdConnect = 0
                    OpenSerial.dwBaudRate = myBaudRate
                    OpenSerial.bParity = myParity
                    OpenSerial.bDataBits = myDatabits
                    OpenSerial.bStopBits = myStopBits
                    ' The activation flag and password are sent again on every serial reopen.
                    passworda = PreparePasswordStruct(m_Activated, m_lPassword)
                    'Call ConnectDDS function : it will open the serial connection and return a pointer on the connection
                    DebugString("Before ConnectDDS" & vbNewLine, DebugLevelType.Functional)
                    myresult = new2ConnectDDS(0, myport, myTimeout, OpenSerial, myProtocol, passworda)
                    DebugString("After ConnectDDS" & vbNewLine, DebugLevelType.Functional)
                    If isDBCom4 Then RaiseDebugInfoEvent(Now & " ReOpen Connection COM" & myport & " result " & myresult, m_NetID)
                    If myresult <> -1 Then
                        IdConnect = myresult
                        ' Each reopen yields a new id, so the callback is registered again for
                        ' every new connection.
                        SetCallback(IdConnect, mycallbackfunc) 'IdConnect will be used to access connection parameters
                        myConnect = True
                    Else
                        myConnect = False
                    End If

                End If

            End If

            ' The debug level is reapplied after every successful connect, serial or TCP.
            If myConnect Then SetDebugLevel(m_DebugLevel)

            ' A reconnect is requested only after a failed attempt, and only while bStopConnecting
            ' is False.
            ShouldReconnect = (myConnect = False) And (bStopConnecting = False)

            If Not myConnect Then

                DebugString("Reconnection failed." & vbNewLine, DebugLevelType.Functional)

            Else

                ' The default Date value clears the start of the error window. The flag allows the
                ' next communication error to be raised again.
                FirstErrorDate = #12:00:00 AM#
                ComErrorAlreadyRaised = False

            End If

        Catch ex As Exception

            myConnect = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            ' myConnect is called from the ToSend thread, so its errors are posted through
            ' ToSendasyncOp rather than raised directly.
            RaiseEventAsync(New errortrtClass(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID), ToSendasyncOp)

        End Try

    End Function

    '='''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '=== function myConnectTCP: opens Modbus TCP to IP_Addr:IP_Port and
    '===   registers the callback; returns the connection id or -1
    '='''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function myConnectTCP(ByVal IP_Addr As String, ByVal IP_Port As Long, ByVal Timeout As Integer, ByVal Protocol As Integer) As Long
        Dim SvrIPaddr As Integer
        Try
            If IdConnect <> 0 Then CloseConnection(IdConnect)
            IdConnect = 0
            'inet_addr gives the address in network order, -1 when the text is no address
            SvrIPaddr = inet_addr(IP_Addr)
            myConnectTCP = -1
            If SvrIPaddr <> -1 Then myConnectTCP = new2ConnectDDS2(SvrIPaddr, IP_Port, Timeout, 0, Protocol, PreparePasswordStruct(m_Activated, m_lPassword))
            DebugString("myConnectTCP::" & IP_Addr & ":" & IP_Port & " result " & myConnectTCP & vbNewLine, DebugLevelType.Functional)
            If myConnectTCP <> -1 Then
                IdConnect = myConnectTCP
                SetCallback(IdConnect, mycallbackfunc)
            End If
        Catch ex As Exception
            myConnectTCP = -1
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseErrorEventByThread(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    '*****************************************************************
    'The driver's password structure: the 32-bit password high byte first (&H01000000 gives Byte1 = 1)
    '*****************************************************************
    Private Function PreparePasswordStruct(ByVal Activated As Byte, ByVal Password As Integer) As PasswordParams
        Dim pwd As PasswordParams
        pwd.Byte1 = (Password >> 24) And &HFF
        pwd.Byte2 = (Password >> 16) And &HFF
        pwd.Byte3 = (Password >> 8) And &HFF
        pwd.Byte4 = Password And &HFF
        pwd.Activated = Activated
        Return pwd
    End Function

    '*****************************************************************
    'THREAD CODE (ToSend): the reconnection loop. myConnect is tried at once, then again every
    'WaitNextPing seconds until the link opens, StopConnecting or UserControl_Terminate.
    'A modem link is not reopened (as in ConnectDone): the loop is left at once
    '*****************************************************************
    Private Sub ToSendReconnect()
        Dim dStart As Date
        Try
            TryingToConnect = True
            DuringReconnection = True
            ShouldReconnect = Not isMODEM
            DebugString("ToSendReconnect::Entered" & vbNewLine, DebugLevelType.Functional)
            Do While ShouldReconnect And Not bStopConnecting And Not TryingToTerminate
                TCPReconnectCount += 1
                If myConnect() Then Exit Do
                dStart = Now
                Do While DateDiff(DateInterval.Second, dStart, Now) < options.WaitNextPing And Not bStopConnecting And Not TryingToTerminate
                    Thread.Sleep(DefaultWaitNextPing)
                Loop
            Loop
            DebugString("ToSendReconnect::Exited, IdConnect:" & IdConnect & vbNewLine, DebugLevelType.Functional)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEventAsync(New errortrtClass(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID), ToSendasyncOp)
        Finally
            DuringReconnection = False
            TryingToConnect = False
        End Try
    End Sub

#End Region

#Region "RaiseEventAsync"

    Private Sub RaiseEventAsync(ByVal aResult As SimpleEventClass, ByVal asyncop As AsyncOperation)

        'This Function will call the EventsReport function in the GUI's thread so that
        'errortrt or dc events is raised in the GUI's thread. The raisedevent result 

        Dim e As ProgressChangedEventArgs = Nothing

        Try
            ' Requires Init, which sets asyncop and onEventsReportDelegate in
            ' InitializeThreadsAndMutexes. A Nothing asyncop ends in the catch, which raises
            ' errortrt on the calling thread.
            e = New UCProgressChangedEvents(aResult, 0, asyncop.UserSuppliedState)
            asyncop.Post(onEventsReportDelegate, e)

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

#End Region

#Region "PollingQueueNotEmpty"

    '*****************************************************************
    'function used by UCModbusNet Timer to see if there are items in Polling list
    '*****************************************************************
    Public Function PollingQueueNotEmpty() As Boolean

        Try

            ' Any exception here, including cl being Nothing, returns False.
            PollingQueueNotEmpty = (cl.Count > 0)

        Catch ex As Exception
            PollingQueueNotEmpty = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

#End Region

#Region "GetThreadName"

    '*****************************************************************
    'This is only used to get the current thread name
    '*****************************************************************
    Private Function GetThreadName() As String

        Try

            ' Pool threads have no name, so they are labeled "WorkerThread". An unnamed dedicated
            ' thread, such as the ToSend thread, returns Nothing.
            If (System.Threading.Thread.CurrentThread.IsThreadPoolThread = True) Then
                GetThreadName = "WorkerThread"
            Else
                GetThreadName = System.Threading.Thread.CurrentThread.Name
            End If

        Catch ex As Exception
            GetThreadName = Nothing
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

#End Region

#Region "DebugString"

    '*****************************************************************
    'Debug output (OutputDebugString) of the messages whose level is within DebugLevel
    '*****************************************************************
    Private Sub DebugString(ByVal msg As String, ByVal Level As DebugLevelType)
        Try
            If Level <= m_DebugLevel Then OutputDebugString(msg)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    Private Function GenerateGUID() As String
        Return System.Guid.NewGuid.ToString
    End Function

#End Region

#Region "GetComponentVersion"

    Private Sub GetComponentVersion()

        Dim folderPath As Integer
        Dim myCodeBase As String
        Dim f As System.Diagnostics.FileVersionInfo

        Try

            ' CodeBase is a file: URI, and GetDirectoryName turns it into a path such as
            ' "file:\C:\app". The next lines strip that prefix: InStr finds "file:\" at position
            ' 1, so Mid from 1 + 6 = 7 leaves "C:\app".
            localFolder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName.CodeBase)
            folderPath = InStr(localFolder, "file:\", CompareMethod.Binary)

            If folderPath > 0 Then localFolder = Mid$(localFolder, folderPath + 6)

            myCodeBase = localFolder & "\uc.dll"

            f = System.Diagnostics.FileVersionInfo.GetVersionInfo(myCodeBase)
            With f
                m_fileversion = .FileVersion.ToString
            End With

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

#End Region

#Region "Init"

    Public Sub Init()

        Try

            ' Rnd returns a value in [0, 1), and conversion to Long rounds, so the number ranges
            ' from 0 to 1000. Without Randomize, Rnd repeats the same sequence in every process,
            ' so the first instance gets the same number on each run.
            UCInstanceNo = Rnd() * 1000

            'ddsErrContext is used for the moddbus.dll
            'messageDDSErrContext is used for ucmodbus.dll
            InitializeVariables()
            ' Variables come first because the ToSend and Events threads start inside this call,
            ' and the options must already hold their defaults by then.
            InitializeThreadsAndMutexes()
            InitializeTimers()
            DebugString(vbCrLf & "******************************" & vbCrLf & " File: " & localFolder & "\uc.dll " & vbCrLf & " Version number:" & m_fileversion & vbCrLf & "****************************" & vbCrLf, DebugLevelType.Functional)

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

#End Region

#Region "InitializeTimers"

    Public Sub InitializeTimers()
    End Sub
#End Region

#Region "GeneralVariablesInitialization"

    '*****************************************************************
    'This function will initialize variables related to the construction of messages to be polled
    '*****************************************************************
    Public Sub InitializeVariables()
        'Initialise options of the solution
        Try

            m_maxRetry = 3

            LoopCounter = 0
            MaxPollingMsgCounter = 1
            ' The defaults come from the constants, 20 and 500, and WaitFirstPing starts at 5.
            options.WaitNextPing = DefaultWaitNextPing 'Default value during the init. 
            options.PingTimeout = DefaultPingTimeout
            options.WaitFirstPing = defaultWaitFirstPing


        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

#End Region

#Region "InitializeThreadsAndMutexes"

    '*****************************************************************
    'This function will initialize all the necessary threads and thread synchronisation mutexes
    '*****************************************************************
    Public Sub InitializeThreadsAndMutexes()

        Dim MaxThreads As Integer
        Dim MaxIOThreads As Integer
        Dim bEventModeEnabled As Boolean

        Try

            DebugString("Entered InitializeThreadsAndMutexes" & vbNewLine, DebugLevelType.Functional)

            'Define the number of WorkerThread in the ThreadPool
            ThreadPool.GetMaxThreads(MaxThreads, MaxIOThreads)
            ' The pool limits are only logged; nothing here changes them.
            DebugString(" MaxThreads is: " & MaxThreads & vbNewLine, DebugLevelType.Functional)

            'Initialize synchronisation objets used by ToSend() Thread
            ToSendMutex = New ManualResetEvent(False)
            ' Both events start unsignaled, so threads waiting on them block until Set. A
            ' ManualResetEvent stays signaled until Reset.
            NotificationMutex = New ManualResetEvent(False)

            'ReconnectMutex will be set after the timeout related to EventModeKeepAlive (See TimerListen_timer)
            ReconnectMutex = New ManualResetEvent(True) 'ManualReset is initially signaled

            If Not (ToSendMutex Is Nothing Or NotificationMutex Is Nothing) Then
                DebugString("All mutex initialized successfully" & vbNewLine, DebugLevelType.Functional)
            Else
                DebugString(vbCrLf & "*** Failed to initialize mutexes *** " & vbCrLf, DebugLevelType.Functional)
            End If


            CloseThreads = False

            'Initialize context switching mecanism
            ToSendasyncOp = AsyncOperationManager.CreateOperation(GenerateGUID)

            'Start the ToSend() Thread
            myThread = New System.Threading.Thread(AddressOf ToSend)
            ' This thread has no name and is not a background thread, so it keeps the process
            ' alive until ToSend returns.
            myThread.Start()

            bEventModeEnabled = True
            If bEventModeEnabled Then
                'Start the SendEvents() Thread
                myEventsThread = New System.Threading.Thread(AddressOf SendEvents)
                myEventsThread.Name = "Events Thread"
                myEventsThread.Start()
            End If

            onEventsReportDelegate = New SendOrPostCallback(AddressOf EventsReport)
            onToSendCompletedDelegate = New SendOrPostCallback(AddressOf ToSendCompleted)

            ' Captured on the thread that runs Init. IsAppThread compares the current thread
            ' against it.
            AppThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId
            ' Used to know if a response is as a result of a message sent with (WriteData or Polling) or if it is an Event raised by device. 
            mycallbackfunc = AddressOf Response

            DebugString("Exited InitializeThreadsAndMutexes" & vbNewLine, DebugLevelType.Functional)

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

#End Region

#Region "IsAppThread"

    '*****************************************************************
    'This Function will return True if the current thread is the component thread.
    'This means: the thread on which the component was initialized. This thread should be the
    ' Application GUI's thread. 
    'This test is mainly used to decide wether or not to call the ToSend() function directly or 
    'throuh the ToSend thread
    '*****************************************************************
    Public Function IsAppThread() As Boolean

        Try
            IsAppThread = (AppThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId)
        Catch ex As Exception
            IsAppThread = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

#End Region

#Region "Listen functions"

    '******************************************************************
    'Check if EventKeepAliveMessage is expired. 
    '******************************************************************
    Private Sub TimerListen_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerListen.Elapsed
        Dim res As Long
        Try
            DebugString("TimerListen_Tick Entered " & vbCrLf, DebugLevelType.Detailed)
            If (m_EventModeKeepAliveYesNo And isListening) Then
                DebugString("Checking if to reconnect? " & vbCrLf, DebugLevelType.Detailed)
                ' DateDiff "s" counts whole-second boundaries. With EventModeKeepAlive = 30, the
                ' link is reopened once 30 seconds pass with no event. A value of 0 or less
                ' reopens on every tick.
                If DateAndTime.DateDiff("s", ListenEventReceivedDate, Now) >= m_EventModeKeepAlive Then
                    DebugString("TimerListen_Tick Entered " & vbCrLf, DebugLevelType.Functional)
                    DebugString(" EventModeKeepAlive delay expire. Close and reOpen connection" & vbCrLf, DebugLevelType.Functional)
                    If isDBCom4 Then RaiseEvent UCDebugInfo(DateAndTime.Now & " EventModeKeepAlive delay expire. Close and reOpen connection", NetID)
                    ' Resetting the date first makes the next check measure from this reopen,
                    ' instead of firing again at once.
                    ListenEventReceivedDate = Now
                    ' TimerListen is switched off here; StartListen below switches it back on.
                    TimerListen.Enabled = False

                    StopListen()
                    res = CloseConnection(IdConnect)
                    'Only now, so that ToSend reopens a closed link and this thread closes no new one
                    ShouldReconnect = True
                    StartListen("")
                    ' Because this is a ManualResetEvent, every thread waiting on
                    ' NotificationMutex is released once the link is reopened.
                    NotificationMutex.Set()
                End If
            End If
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    '******************************************************************
    'Event mode: ToSend listens to the frames that the controllers send by themselves (see
    'StartListenDLL) instead of polling. With EventModeKeepAliveYesNo, TimerListen reopens the
    'link when no event came for EventModeKeepAlive seconds
    '******************************************************************
    Public Sub StartListen(ByVal sKey As String)
        Try
            DebugString("StartListen::Entered " & sKey & vbCrLf, DebugLevelType.Functional)
            ShouldListen = True
            ListenEventReceivedDate = Now
            TimerListen.Enabled = m_EventModeKeepAliveYesNo
            ConditionalToSend(False)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseErrorEventByThread(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    Public Sub StopListen()
        Try
            DebugString("StopListen::Entered" & vbCrLf, DebugLevelType.Functional)
            ShouldListen = False
            TimerListen.Enabled = False
            'Gets ToSend out of the listening Notification
            ConditionalToSend(False)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseErrorEventByThread(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    '******************************************************************
    'THREAD CODE (ToSend): switch the driver to event mode once, then let Notification wait for
    'the next frame. -1 without a link; another value is the driver's error
    '******************************************************************
    Private Function StartListenDLL() As Integer
        Try
            If IdConnect = 0 Then Return -1
            If Not isListening Then
                StartListenDLL = StartEventMode(IdConnect)
                DebugString("StartListenDLL::StartEventMode result " & StartListenDLL & vbCrLf, DebugLevelType.Functional)
                If StartListenDLL <> 0 Then Exit Function
                isListening = True
            End If
            lastCommand = QueryTypes.QueryListen
            lastQueryType = QueryTypes.QueryListen
            StartListenDLL = 0
        Catch ex As Exception
            StartListenDLL = -1
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseErrorEventByThread(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Function

    Private Sub StopListenDLL()
        Try
            If isListening And IdConnect <> 0 Then StopEventMode(IdConnect)
            DebugString("StopListenDLL::Event mode stopped" & vbCrLf, DebugLevelType.Functional)
            isListening = False
            If lastQueryType = QueryTypes.QueryListen Then lastQueryType = QueryTypes.QueryNone
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseErrorEventByThread(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

#End Region

End Class
