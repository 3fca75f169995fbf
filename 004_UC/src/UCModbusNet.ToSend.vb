Imports System.Threading.Thread
Imports System.ComponentModel
Imports System.Threading
Imports System.Timers
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic


Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl


#Region "Events"

    'ASYNC SEND MANAGEMENT
#End Region

#Region "Variables"

#End Region

    'Communication Management between threads
    'and with other modules


    Private Sub onUCDebugInfo(ByVal anEvent As UCDebugInfoClass)
        Try
            RaiseEvent UCDebugInfo(anEvent.m_Message, anEvent.m_NetID)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    Private Sub onTPLErrorLoop(ByVal err As TPLErrorLoopclass)
        Try
            RaiseEvent TPLErrorLoop(err.m_result, err.m_Key)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    Private Sub TPLGenericEvent(ByVal anEvent As TPLGenericEventClass)
        Try
            DebugString("TPLGenericEvent:: Entered " & vbCrLf, DebugLevelType.Functional)
            Select Case CInt(anEvent.EventValue)
                Case SimpleEventClass.EventType.AlarmOnBus2
                    RaiseEvent AlarmOnBus2(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)
                    Exit Select
                Case SimpleEventClass.EventType.GotEvent
                    RaiseEvent GotEvent(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)
                    Exit Select
                Case SimpleEventClass.EventType.NeedPolling
                    RaiseEvent NeedPolling(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)
                    Exit Select
                Case SimpleEventClass.EventType.TPLoopOK
                    RaiseEvent TPLLoopOK(anEvent.m_event.RaiseKey)
                    Exit Select
                Case SimpleEventClass.EventType.TPLWriteDone
                    RaiseEvent TPLWriteDone(CInt(anEvent.m_event.Result), anEvent.m_event.MsgId)
                    Exit Select
                Case SimpleEventClass.EventType.TPLChanged
                    TPLChangedObject = New Object
                    SyncLock TPLChangedObject
                        RaiseEvent TPLChanged(anEvent.m_event.RaiseKey, anEvent.m_event.data)
                    End SyncLock
                    Exit Select
            End Select
            DebugString("TPLGenericEvent:: exited" & vbCrLf, DebugLevelType.Functional)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try


    End Sub

    Private Sub SetTimeout(ByVal newTimeout As Long, Optional ByVal FromWhere As String = "")
        Try
            If newTimeout < -1 Then
                'to debug
                newTimeout = 1
            End If
            millisecondsTimeout = newTimeout
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    ''' <summary>
    ''' manages the thread waiting for a call to the communication
    ''' When a communication has been asked, periodically reads the data from the kontroller
    ''' according to its loop.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConditionalToSend(Optional ByVal InternalCall As Boolean = False)
        Dim debugLevel As DebugLevelType
        Try
            'get out of listen mode
            If lastQueryType = QueryTypes.QueryListen Then
                StopListenDLL()
                NotificationMutex.Set()
            End If

            If lastQueryType = QueryTypes.QueryNone Then
                If Not ToSendMutex Is Nothing Then
                    DebugString("ConditionalToSend::Release ToSendMutex" & vbCrLf, DebugLevelType.Detailed)
                    SetToSendMutex("ConditionalToSend")
                Else
                    DebugString("ToSendMutex not defined" & vbCrLf, DebugLevelType.Functional)
                End If
            Else
                If InternalCall = True Then
                    debugLevel = DebugLevelType.Detailed
                Else
                    debugLevel = DebugLevelType.Functional
                End If
                DebugString("ToSendMutex not set because lastQueryType is:" & lastQueryType & vbCrLf, debugLevel)
            End If

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseErrorEventByThread(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    Private Sub RaiseErrorEventByThread(ByVal number As String, ByVal Desc As String, ByVal Context As String)
        Dim threadId As Integer
        Try
            threadId = CurrentThread.ManagedThreadId
            Select Case threadId
                Case ToSendThreadID
                    RaiseEventAsync(New errortrtClass(number, Desc, Context), ToSendasyncOp)
                Case Else
                    RaiseEvent errortrt(number, Desc, Context)
            End Select
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    Private Sub RaiseDebugInfoEvent(ByVal msg As String, ByVal NetID As Integer)
        Dim threadId As Integer
        Try
            threadId = CurrentThread.ManagedThreadId
            Select Case threadId
                Case ToSendThreadID
                    AddEventToCollection(ClassEventToRaise.RaiseTypes.UCDebugInfo, Nothing, msg, NetID, "", "", "")
                Case Else
                    RaiseEvent UCDebugInfo(msg, NetID)
            End Select
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Sub that encapsulate the communication with the kontroller(called in other thread by call to B.S.
    ''' Uses timer to control the loop on the elements(kontroller(/parameters)
    ''' to read there, using a round robin scheduling.
    ''' So timer argument is computed to have a round robin with delay specified by user
    ''' making the difference with ThreadAndModBusDLLStartRead
    ''' It makes an infinite loop with calls to ReadDataDLL,waiting for communication to finish in two ways:
    ''' - Use a manual reset event
    '''  the manual reset is set by the NotificationWorker routine
    '''   - Using postMessageModBusDLL in previous loop. 
    ''' This sub must be called in a separate thread to avoid blocking main thread 
    ''' (must be called via an event calling a member or via thread.start(db,n). Doesn't seem to work with sub Main).
    ''' Uses also lastCommand to know if :
    ''' - (1)a write has been made and a read must be made soon
    '''  - then not any write will be processed
    ''' - (2) a sync write has been made and a response is awaited
    '''  - not any write will no be processed to avoid collision
    ''' - (3) a write must be made for a sub in COM_ERR if any other write is needed. 
    ''' - (4) a write must be made for a sub in COM_ERR if any other write is needed. 
    ''' A pb if  a disconnection is made during a sync write operation. Solution: change or shutdwon DB
    ''' Use a private variable collection of events (and a private sub) replacing RaiseEvent in order  to
    ''' ensure the order of the events raised.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ToSend()
        On Error GoTo Error_ToSend
        ToSendThreadID = CurrentThread.ManagedThreadId
        allThreadsAreFree = False
        DebugString("ToSend:: allThreadsAreFree = false" & vbCrLf, DebugLevelType.Functional)

        Me.DebugString("ToSend:: Entered, for Network: " & m_NetID & " On ThreadID " & ToSendThreadID & vbCrLf, DebugLevelType.Functional)
        Dim EllapsedTime As Double
        Dim Delay As Integer
        Dim availableIOThreads As Integer
        Dim availableThreads As Integer
        Dim result As Long
        SetTimeout(-1)
        Do Until CloseThreads = True
            'For perf:
            If LoopCounter < 20 Then LoopCounter += 1
            'That's a kind of a loop
            Me.DebugString("WriteOnceBug.counter " & WriteOnceBuff.Count & " colSyncToSend.Count:" & colSyncToSend.Count & "  ColEventsToRaise.Count : " & ColEventsToRaise.Count & " ReadOnceBuff " & ReadOnceBuff.Count & vbCrLf, DebugLevelType.Detailed)
            System.Threading.ThreadPool.GetAvailableThreads(availableThreads, availableIOThreads)
            If availableThreads < 5 Then DebugString(vbCrLf & " ********WARNING: workerThreads:" & availableThreads & vbCrLf, DebugLevelType.Functional)
            DebugString("ToSend:: Waiting for signaling of mutex for " & millisecondsTimeout & " milliseconds...." & vbCrLf, DebugLevelType.Detailed)
            DebugString("ToSend ThreadID is " & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
            ToSendMutex.WaitOne(CInt(millisecondsTimeout), False)
            SetTimeout(-1, "ToSend")
            DebugString("ToSend:: Finished Waiting for mutex...." & vbCrLf, DebugLevelType.Detailed)
            ToSendNumber += 1
            Delay = Me.Delay

            ToSendMutex.Reset()
            If cl.Count > 0 Then
                If cl.Item(currentIndex).ToRetry Then
                    Delay = Me.RetryDelay
                End If
            End If
            If ShouldReconnect And Not TryingToTerminate And Not m_bRemoveAllLoopCalled And Not bStopConnecting Then
                DebugString("Calling ToSendReconnect on thread:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                ToSendReconnect()
                If m_TriedToConnect = False Then
                    m_TriedToConnect = True
                End If
            End If
            EllapsedTime = Delay - EllapsedMs()
            result = -1
            ShouldPollNow = (EllapsedTime <= 3 And cl.Count > 0 And Not ShouldPause)
            DebugString("ShouldPollNow " & ShouldPollNow & vbCrLf, DebugLevelType.Detailed)
            If lastSyncSent.ToRetry Then
                DebugString("lastSyncSent.ToRetry=true" & vbCrLf, DebugLevelType.Detailed)
                Select Case lastQueryType
                    Case QueryTypes.QueryRead
                        result = ReadData(lastSyncSent.Params, CShort(ToSendThreadID))
                    Case QueryTypes.QueryWrite
                        result = WriteData(lastSyncSent.writeParams, CShort(ToSendThreadID))
                End Select
            Else
                If colSyncToSend.Count > 0 Then
                    DebugString("colSyncToSend.Count > 0 ,ThreadID :" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                    lastSyncSent = CType(colSyncToSend.Item(1), ClassSynchronQuery)
                    colSyncToSend.Remove(1)
                    lastQueryType = lastSyncSent.qType
                    Select Case lastQueryType
                        Case QueryTypes.QueryRead
                            result = ReadData(lastSyncSent.Params, CShort(ToSendThreadID))
                        Case QueryTypes.QueryWrite
                            DebugString("Writing sync" & vbCrLf, DebugLevelType.Functional)
                            result = WriteData(lastSyncSent.writeParams, CShort(ToSendThreadID))
                    End Select

                Else
                    If WriteOnceBuff.Count > 0 Then
                        DebugString("WriteOnceBuff.Count, ThreadID: " & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                        If (cl.Count > 0 And Not ShouldPause) And PollingMsgCounter < MaxPollingMsgCounter And ShouldListen = False Then
                            'do cyclic read first
                            GoTo cyclicRead
                        Else
                            lastCommand = QueryTypes.QueryWriteAsync
                            lastQueryType = QueryTypes.QueryWriteAsync
                            result = WriteData(getNextWriteBuff, CShort(ToSendThreadID))
                            PollingMsgCounter = 0 'reinit the cyclic read counter
                        End If
                    ElseIf ShouldListen Then
                        DebugString("ShouldListen, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                        result = StartListenDLL()
                    ElseIf ShouldPollNow Then
cyclicRead:
                        DebugString("Entered ShouldPollNow, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                        PollingMsgCounter += CByte(1)
                        If PollingMsgCounter = 251 Then PollingMsgCounter = 1
                        lastCommand = QueryTypes.QueryLoop
                        lastQueryType = QueryTypes.QueryLoop
                        If cl.loopData(cl.Item(currentIndex).Key).ShouldTryCommunication Then
                            result = ReadData(cl.Item(currentIndex), CShort(ToSendThreadID))
                        Else
                            DebugString("No communicating with this controller, because its in COM Error, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                            IncrementCurrentIndex()
                            EllapsedTime = 200
                            GoTo jump
                        End If
                    Else
                        GoTo skip
                    End If
                End If
            End If
            GoTo skip2

            'to jump if communication is not effected and we need to increase current index
jump:
skip:
            lastQueryType = QueryTypes.QueryNone
            DebugString("lastqueryType is set to QueryNone" & vbCrLf, DebugLevelType.Detailed)
            If ShouldPause = False And cl.Count > 0 Then
                'NotReadEvent, put call again as if in Timer

                'rescue: Need to know in which thread it is called
                'If called from TPL the setting of Timer doesn't work
                SetTimeout(CLng(EllapsedTime))
                DebugString("Trying Wake up call in Ellapsed Time: " & EllapsedTime & vbCrLf, DebugLevelType.Detailed)
            Else
                DebugString("ShouldPause:" & ShouldPause & " cl.Count:" & cl.Count & vbCrLf, DebugLevelType.Detailed)
            End If
skip2:
            If result = 0 Then
                DebugString("ToSend:: Calling Notification" & vbCrLf, DebugLevelType.Detailed)
                Notification()
            ElseIf result = -1 Then
                'TimeOut
            Else
                DebugString("ToSend:: Error r=" & result & vbCrLf, DebugLevelType.Detailed)
                SetTimeout(200)
            End If

        Loop

        ToSendNumber -= 1
        DebugString("ToSend thread ID " & ToSendThreadID & " has ended" & vbCrLf, DebugLevelType.Functional)
        ToSendMutex = Nothing

        'A normal end: completed without an error
        CompletionMethod(Nothing, TaskCanceled(ToSendasyncOp.UserSuppliedState), _
            ToSendasyncOp, onToSendCompletedDelegate)
        Exit Sub

Error_ToSend:
        ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, ddsErrContext & " - m_NetID = " & m_NetID), ToSendasyncOp)
        'Nothing went out: come round again soon for what waits (Resume keeps this handler armed)
        result = -1
        SetTimeout(200)
        Resume jump

    End Sub

    Private Sub SetToSendTimer(ByVal Ellapsedtime As Integer)
        Try
            If Ellapsedtime > 0 Then
                ToSendTimer.Interval = Ellapsedtime
                ToSendTimer.AutoReset = False
                ToSendTimer.Enabled = True
            Else
                ToSendTimer.Enabled = False
            End If
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

    Private Function TaskCanceled( _
    ByVal taskId As Object _
    ) As Boolean
        Return Nothing
    End Function

    'This method is invoked via the AsyncOperation object,
    ' so it is guaranteed to run on the correct thread.
    Private Sub CompletionMethod( _
   ByVal exc As Exception, _
   ByVal canceled As Boolean, _
   ByVal asyncOp As AsyncOperation, _
   ByVal CompletionDelegate As SendOrPostCallback)
        Try
            Dim e As AsyncCompletedEventArgs = New AsyncCompletedEventArgs(exc, canceled, asyncOp.UserSuppliedState)
            asyncOp.PostOperationCompleted(CompletionDelegate, e)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub



    Private Function EllapsedMs() As Double
        Try
            Dim st As SYSTEMTIME
            GetSystemTime(st)
            Dim tmpDate As Date = Now
            EllapsedMs = Math.Abs(DateDiff("s", CStr(LastPollingDate), CStr(tmpDate)) * 1000 + (CDbl(st.wMilliseconds) - LastPollingDateMs))
        Catch ex As Exception
            EllapsedMs = 0
            ddsErrContext = messageDDSErrContext & Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEventAsync(New errortrtClass(Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext & " - m_NetID = " & m_NetID), ToSendasyncOp)
        End Try

    End Function

End Class
