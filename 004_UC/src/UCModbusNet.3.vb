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


#End Region

#Region "Enqueuing related Functions "

    'This collection will contain the EventsToRaise queued as Class instances

    '*****************************************************
    'THREAD CODE
    'This code is for writing messages
    '*****************************************************

    '************************************************************
    'The following settings are used to change the module ip and port
    '************************************************************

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
                        Case ClassEventToRaise.RaiseTypes.TPLWriteDoneEventType
                            RaiseEvent TPLWriteDone(Element.Result, Element.MsgID)
                        Case ClassEventToRaise.RaiseTypes.TPLLoopOKEventType
                            RaiseEvent TPLLoopOK(Element.RaiseKey)
                        Case ClassEventToRaise.RaiseTypes.TPLChangedEventType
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
                        Case ClassEventToRaise.RaiseTypes.TPLErrorLoopEventType
                            RaiseEvent TPLErrorLoop(Element.Result, Element.RaiseKey)
                        Case ClassEventToRaise.RaiseTypes.AlarmOnBus2EventType
                            RaiseEvent AlarmOnBus2(Element.CtrAddress, Element.data, Element.MsgLength)
                        Case ClassEventToRaise.RaiseTypes.NeedPollingEventType
                            RaiseEvent NeedPolling(Element.CtrAddress, Element.data, Element.MsgLength)
                        Case ClassEventToRaise.RaiseTypes.GotEventEventType
                            RaiseEvent GotEvent(Element.CtrAddress, Element.data, Element.MsgLength)
                        Case ClassEventToRaise.RaiseTypes.errortrtEventType
                            RaiseEvent errortrt(Element.Result, Element.MsgID, Element.Location)
                        Case ClassEventToRaise.RaiseTypes.dcEventType
                            RaiseEvent dc(Element.RaiseKey)
                        Case ClassEventToRaise.RaiseTypes.DebugSentEventType
                            RaiseEvent DebugSent(Element.RaiseKey)
                        Case ClassEventToRaise.RaiseTypes.UCDebugInfoEventType
                            RaiseEvent UCDebugInfo(Element.RaiseKey, Element.CtrAddress)
                        Case ClassEventToRaise.RaiseTypes.TPLLoopPositionEventType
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
                OnPropertyChanged("NetID")
            End If
        End Set

    End Property


#Region "EventModeKeepAlive"

    Public Property EventModeKeepAlive() As Integer

        Get
            Return (m_EventModeKeepAlive)
        End Get

        Set(ByVal value As Integer)
            If Not m_EventModeKeepAlive = value Then
                m_EventModeKeepAlive = value
            End If
        End Set

    End Property

#End Region

#Region "Ping Timeout Option"

    Public Property PingTimeout As Integer

        Get
            Return options.PingTimeout
        End Get

        Set(ByVal value As Integer)
            options.PingTimeout = value
        End Set

    End Property

#End Region

#Region "Wait Next Ping Option"

    Public Property WaitNextPing As Integer

        Get
            Return options.WaitNextPing
        End Get

        Set(ByVal value As Integer)
            options.WaitNextPing = value
        End Set

    End Property

#End Region

    '*****************************************************************
    'Property to manage DB_Com4 single hop
    '*****************************************************************
    Public Property isDBCom4() As Boolean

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
            options.WaitFirstPing = 5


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

            Dim t As New WorkerEventHandler(AddressOf ToSend)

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
                    ' TimerListen is switched off here and is not switched back on in this method.
                    TimerListen.Enabled = False

                    ShouldReconnect = True

                    StopListen()
                    res = CloseConnection(IdConnect)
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

#End Region

End Class
