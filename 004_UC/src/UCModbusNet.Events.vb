' Delivers queued notifications to this control's subscribers from a polling loop. SendEvents
' repeatedly drains ColEventsToRaise: under a Monitor lock on the collection it takes and removes
' the first ClassEventToRaise, then raises the public event that matches its EventType, and it
' sleeps m_def_Delay before the next pass. The loop runs until CloseThreads is True, and
' bSendEventEnded shows whether it has finished. Errors within a pass are reported through
' errortrt without ending the loop. CheckForComError, given a controller address, calls
' ForceVerification on matching non-IO entries of cl whose isErrorRaised is set, and the delegates
' fix the signatures of these events.
Option Strict Off
Option Explicit On

Imports System
Imports System.Threading
Imports System.Threading.Timer
Imports System.Net.Sockets
Imports System.Net.EndPoint
Imports System.Runtime.InteropServices

Imports T = System.Threading

Partial Public Class UCModbusNet
    Inherits UserControl

#Region "Events"
    'Gerer les evenement
#End Region

#Region "Delegates"
    Public Delegate Sub AlarmOnBus2EventHandler(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
    Public Delegate Sub AnErrorEventHandler(ByVal Err As ErrorTrt)
    Public Delegate Function CallBack(ByVal result As Boolean) As Boolean
    Public Delegate Sub DebugSentEventHandler(ByVal st As String)
    Public Delegate Sub GotEventEventHandler(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
    Public Delegate Sub NeedPollingEventHandler(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
    Public Delegate Sub TPLChangedEventHandler(ByVal Key As String, ByRef Data() As Short)
    Public Delegate Sub TPLErrorLoopEventHandler(ByVal result As Integer, ByVal Key As String)
    Public Delegate Sub TPLLoopOKEventHandler(ByVal Key As String)
    Public Delegate Sub TPLLoopPositionEventHandler(ByVal Key As String, ByVal position As Short)
    Public Delegate Sub TPLWriteDoneEventHandler(ByVal result As Integer, ByVal MsgDdscomID As String)
    Public Delegate Sub UCDebugInfoEventHandler(ByVal info As String, ByVal ControllerID As Integer)
    Private Delegate Sub WorkerEventHandler()
    Public Delegate Sub aWndProc(ByRef m As Message)
    Public Delegate Sub dcEventHandler(ByVal st As String)
    Public Delegate Sub errortrtEventHandler(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
#End Region

#Region "Enums"
    ''' <summary>
    ''' Level passed to DebugString with each message. In SendEvents, Functional marks entry, exit,
    ''' each dequeued event and errors, while Detailed marks the per-pass queue counts.
    ''' </summary>
    Public Enum DebugLevelType As Integer
        None = 0
        Functional = 1
        Special = 2
        Detailed = 3
    End Enum

    Public Enum QueryTypes As Integer
        QueryNone = 0
        QueryRead = 1
        Querywrite = 2
        QueryLoop = 3
        QueryWriteAsync = 4
        QueryListen = 5
    End Enum
#End Region

#Region "Variables, Collections..."
    'chaine contenant les infos debugs de la dll

    'Collection permettant de stocker les classEventToRaise
#End Region

#Region "Objects"
#End Region
#Region "Default Values"
    'la valeur en ms du timer
#End Region

#Region "Behavior Task"
    '/*------------------------------------------------------------------------------------*/
    '/*----------------------------event task repeate-------------------------------------*/
    '/*------------------------------------------------------------------------------------*/
    Private Sub SendEvents()
        ' Outer handler covers failures outside the per-pass handler. It reports the HRESULT, the
        ' message and a context built from messageDDSErrContext plus the method name, and in that
        ' case bSendEventEnded stays False.
        Try
            ' Cleared on entry and set True only after the loop exits normally, so it shows
            ' whether delivery has stopped.
            bSendEventEnded = False
            Dim Nbr As Integer
            Dim tid As Long = Thread.CurrentThread.ManagedThreadId
            DebugString("SendEvents::Entered SendEvents , thread name " & GetThreadName() & _
            " ThreadID" & tid & vbCrLf, DebugLevelType.Functional)
            ' Checked at the top of each pass and after each delivered event, so a shutdown
            ' request is noticed after at most the current event or the current sleep.
            Do Until CloseThreads = True
                Try
                    ' Count is read without the lock, as a snapshot that only decides whether to
                    ' drain and feeds the debug text.
                    Nbr = ColEventsToRaise.Count
                    If Nbr > 0 Then
                        DebugString("SendEvents::SendEvents:EventsToRaise > 0" & _
                                    "    , thread name " & GetThreadName() & _
                                    " Events in collection: " & Nbr & vbCrLf, _
                                   DebugLevelType.Detailed)
                        ' Items added while draining are delivered in the same pass, so a steady
                        ' stream keeps the loop here until the collection empties or CloseThreads
                        ' is set.
                        Do Until ColEventsToRaise.Count = 0 Or CloseThreads = True
                            Dim evt As New ClassEventToRaise()
                            ' The lock covers only reading and removing item 1, so subscribers'
                            ' handlers run without holding it.
                            Monitor.Enter(ColEventsToRaise)
                            Try
                                'évènement toujours au niveau 1 dans la collection car 
                                'les évènements ont toujours été enlevés du tableau
                                evt = CType(ColEventsToRaise(1), ClassEventToRaise)
                                ColEventsToRaise.Remove(1)
                            Finally
                                Monitor.Exit(ColEventsToRaise)
                            End Try

                            DebugString("SendEvents:Event EventsToRaise:" & Nbr & "type received: " & CInt(evt.EventType) & vbCrLf, DebugLevelType.Functional)
                            ' RaiseEvent runs the handlers synchronously on this thread, so a slow
                            ' handler delays every later event. A RaiseType with no Case here is
                            ' removed and dropped without notice.
                            Select Case evt.EventType
                                '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.TPLWriteDone
                                    RaiseEvent TPLWriteDone(CType(evt.Result, Integer), evt.MsgID)

                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.TPLLoopOK
                                    RaiseEvent TPLLoopOK(evt.RaiseKey)

                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.TPLChanged
                                    ' With isDBCom4 set, a debug line is raised before TPLChanged.
                                    ' For keys not starting with IO it shows the queue size before
                                    ' and after this removal: with 3 items left the text holds
                                    ' 4->3, because the addition binds before the concatenation.
                                    If Me.isDBCom4 Then
                                        If Strings.Left(evt.RaiseKey, 2) <> "IO" Then
                                            RaiseEvent UCDebugInfo(Now() & " UC.RE " & ColEventsToRaise.Count + 1 & "->" & _
                                                ColEventsToRaise.Count & ": " & evt.RaiseKey, Me.m_NetID)
                                        Else
                                            RaiseEvent UCDebugInfo(Now() & " UC.RE TPLChanged : " & _
                                            evt.RaiseKey, Me.m_NetID)
                                        End If
                                    End If
                                    RaiseEvent TPLChanged(evt.RaiseKey, evt.data)

                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.TPLErrorLoop
                                    RaiseEvent TPLErrorLoop(CType(evt.Result, Integer), evt.RaiseKey)

                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.AlarmOnBus2
                                    RaiseEvent AlarmOnBus2(evt.CtrAddress, evt.data, evt.MsgLength)

                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.NeedPolling
                                    RaiseEvent NeedPolling(evt.CtrAddress, evt.data, evt.MsgLength)
                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.GotEvent
                                    RaiseEvent GotEvent(evt.CtrAddress, evt.data, evt.MsgLength)
                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.ErrorEvent
                                    ' Error items reuse fields: Result becomes the error number
                                    ' string, MsgID the description and Location the location.
                                    RaiseEvent errortrt(CType(evt.Result, String), evt.MsgID, evt.Location)
                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.dc
                                    RaiseEvent dc(evt.RaiseKey)

                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.DebugSent
                                    RaiseEvent DebugSent(evt.RaiseKey)
                                    '***************************************************************************
                                Case ClassEventToRaise.RaiseTypes.UCDebugInfo
                                    ' CtrAddress, a Byte, widens to the Integer ControllerID
                                    ' parameter.
                                    RaiseEvent UCDebugInfo(evt.RaiseKey, evt.CtrAddress)
                                Case ClassEventToRaise.RaiseTypes.TPLLoopPosition
                                    ' The position travels in Result and is narrowed to Short for
                                    ' the handler.
                                    RaiseEvent TPLLoopPosition(evt.RaiseKey, CType(evt.Result, Short))
                            End Select
                        Loop
                        DebugString("SendEvents::Exiting, TryingToTerminate:" & TryingToTerminate & vbCrLf, DebugLevelType.Detailed)
                    End If
                Catch excep As Exception
                    Dim msg As String = ""
                    Dim Stl As String = ""
                    If Not excep.StackTrace Is Nothing Then Stl = excep.StackTrace.ToString
                    If Not excep.Message Is Nothing Then msg = excep.Message.ToString
                    If Me.isDBCom4 Then RaiseEvent UCDebugInfo(Now() & " UC.Timer1_Elapsed Error " & msg, m_NetID)
                    DebugString("SendEvents:Error " & vbCrLf, DebugLevelType.Functional)
                    RaiseEvent errortrt(CStr(0), msg, "UCModbusNet SendEvents - m_NetID " & m_NetID & " at:" & Stl)
                End Try
                ' The pause runs after every pass, empty or not, so an item queued just after the
                ' count check waits up to m_def_Delay milliseconds.
                Thread.Sleep(m_def_Delay)
            Loop
            bSendEventEnded = True
            DebugString("SendEvents:Exiting" & vbCrLf, DebugLevelType.Functional)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Walks cl by index from 1 to its count. It calls ForceVerification on the loopData of each
    ''' entry whose key does not start with IO, whose isErrorRaised is True and whose CtlAddr equals
    ''' the argument; with no match, nothing is called.
    ''' </summary>
    Private Sub CheckForComError(ByVal CtlAddr As Byte)
        Try
            Dim i As Integer
            Dim I_End As Integer
            I_End = CInt(cl.Count)
            For i = 1 To I_End
                ' And does not short-circuit, so loopData is looked up for IO keys as well.
                If Strings.Left(cl.Item(i).Key, 2) <> "IO" And _
                        cl.loopData(cl.Item(i).Key).isErrorRaised = True Then
                    If (cl.Item(i).CtlAddr = CtlAddr) Then
                        cl.loopData(cl.Item(i).Key).ForceVerification()
                    End If
                End If
            Next

        Catch oExcept As Exception
            ' An exception stops the scan, so entries after the failing one are not checked; the
            ' report appends m_NetID.
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(oExcept).ToString, oExcept.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub
#End Region
End Class
