' Handles the life cycle and the per-request bus traffic of the UCModbusNet control: setting it
' up, stopping reconnection, shutting it down, and turning queued read and write buffers into
' ModuleModBus calls. ReadData and WriteData each copy a buffer entry into a ModbusMsg, set the
' link timeout, clear NotificationMutex and then poll or write. When there is no connection they
' mark the transaction Simulated and set NotificationMutex themselves so a thread waiting on it
' can go on. Most methods catch every exception and report it through errortrt or an async event
' instead of throwing, and the functions then return Nothing, 0 or -1.
Option Strict Off
Option Explicit On


Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Reads the item at index 1 of ReadOnceBuff. If that lookup throws, the caller gets Nothing
    ''' and an errortrt event carrying the HRESULT, the message and m_NetID.
    ''' </summary>
    Private Function getNextReadBuff() As ClassLoopBuff
        Try 'Retrieve the next extracted ClassLoopBuff from the collection
            getNextReadBuff = ReadOnceBuff(1)
        Catch ex As Exception
            getNextReadBuff = Nothing
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as getNextReadBuff, applied to WriteOnceBuff: the item at index 1, or Nothing
    ''' plus an errortrt event on failure.
    ''' </summary>
    Private Function getNextWriteBuff() As ClassWriteOnceBuff
        Try
            getNextWriteBuff = WriteOnceBuff(1)
        Catch ex As Exception
            getNextWriteBuff = Nothing
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Function

    Public Sub UserControl_Initialize()
        Try
            Me.DebugString("UserControl_Initialize" & vbCrLf, DebugLevelType.Functional)
            lastQueryType = QueryTypes.QueryNone
            IdConnect = 0
            HasHook = False 'Set False, it will be set true when the first Hook event is triggered
            myLocalPath = localFolder
            myBaudRate = 0
            ' Zero means no value was set, so 30 becomes the default; any non-zero value already
            ' set is kept.
            If m_minSecondError = 0 Then m_minSecondError = 30

            DLLversion = Get_Modbus_DLL_Revision()

            TryingToTerminate = False
            SleepingDelay = 1
            ' Wraps ToSendCompleted in a SendOrPostCallback, the delegate type taken by
            ' SynchronizationContext.Post and AsyncOperation.Post.
            onToSendCompletedDelegate = New Threading.SendOrPostCallback(AddressOf ToSendCompleted)

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing beyond logging at Detailed level.
    ''' </summary>
    Public Sub ToSendCompleted(ByVal state As Object)
        Try
            DebugString("ToSend Completed" & vbCrLf, DebugLevelType.Detailed)

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext)
        End Try
    End Sub

    Public Sub NotificationCompleted(ByVal state As Object)
        Try
            DebugString("Notification Completed" & vbCrLf, DebugLevelType.Detailed)

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Blocks the caller until another thread clears TryingToConnect, checking again every
    ''' DefaultWaitNextPing milliseconds. This code sets no upper limit on the wait. ShouldReconnect
    ''' and bStopConnecting are set first, so a running reconnection loop that reads them can end.
    ''' </summary>
    Public Sub StopConnecting()
        Try
            DebugString("StopConnecting:Entred" & vbCrLf, DebugLevelType.Functional)
            ShouldReconnect = False
            bStopConnecting = True
            SetTimeout(-1, "StopConnecting")
            Do While TryingToConnect 'loop while there is a reconnection loop
                DebugString("Waiting to stop reconnection" & vbCrLf, DebugLevelType.Functional)
                Threading.Thread.Sleep(DefaultWaitNextPing)
            Loop
            DebugString("StopConnecting:Exited" & vbCrLf, DebugLevelType.Functional)
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when UseTimer1 is False, so callers can disable the timer without checking
    ''' whether it is in use.
    ''' </summary>
    Private Sub EnableTimer1(ByVal state As Boolean)
        Try
            If UseTimer1 Then
                Me.timer1.Enabled = state
            End If
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext)
        End Try
    End Sub


    Public Sub UserControl_Terminate()
        Try
            ' The timer goes off before the termination flags are set, so it raises no new work
            ' during shutdown.
            EnableTimer1(False)
            CloseThreads = True
            DebugString("UserControl_Terminate Entered" & vbCrLf, DebugLevelType.Functional)
            TryingToTerminate = True 'received by the other threads to terminate asap
            Dim AllCheck As Boolean = False
            bStopConnecting = False
            Dim dStartTerminate As Date = Now
            DebugString("UserControl_Terminate: Entered, ToSendMutex Is Nothing:=" & (ToSendMutex Is Nothing) & " bSendEventEnded" & bSendEventEnded & vbCrLf, DebugLevelType.Functional)
            ' Waits up to about five seconds for ToSendMutex to be released and bSendEventEnded to
            ' be True. Both handles are set once, on the first pass, to wake threads blocked on
            ' them. DoEvents keeps the UI message queue running while the loop spins. Both
            ' operands of And are always evaluated.
            Do While Not (ToSendMutex Is Nothing And bSendEventEnded) And Math.Abs(DateDiff(DateInterval.Second, Now, dStartTerminate)) < 5
                If Not AllCheck Then
                    SetToSendMutex("UserControl_Terminate")
                    SetNotificationMutex()
                    AllCheck = True
                End If
                System.Windows.Forms.Application.DoEvents()
            Loop

            ' The references are dropped whether the loop ended because the threads finished or
            ' because the five seconds ran out.
            If Not ToSendMutex Is Nothing Then ToSendMutex = Nothing
            If Not NotificationMutex Is Nothing Then NotificationMutex = Nothing

            DebugString(vbCrLf & "*** UserControl_Terminate Killed all threads. ***" & vbCrLf, DebugLevelType.Functional)
            MyBase.Finalize()
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try

    End Sub
    ''' <summary>
    ''' The null check makes a call before the handle exists, or after Terminate has dropped it, do
    ''' nothing.
    ''' </summary>
    Public Sub SetNotificationMutex()
        Try
            If Not NotificationMutex Is Nothing Then
                NotificationMutex.Set()
                DebugString("SetNotificationMutex" & vbCrLf, DebugLevelType.Detailed)
            End If
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext)
        End Try
    End Sub
    ''' <summary>
    ''' FromFunc is used only in the log line, to show which caller released the send cycle.
    ''' </summary>
    Public Sub SetToSendMutex(ByVal FromFunc As String)
        Try
            If Not ToSendMutex Is Nothing Then
                ToSendMutex.Set()
                DebugString("SetToSendMutex. Called from " & FromFunc & "  Timeout is :" & millisecondsTimeout & vbCrLf, DebugLevelType.Detailed)
            End If
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext)
        End Try
    End Sub

    Public Sub UserControl_InitProperties()
        Try
            BeetweenNotification = False

            m_Delay = m_def_Delay
            m_wantDebug = False

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a TPLCmd value, not a list index. The first item whose Key matches is kept in
    ''' retIndex and retTpl. Each later match overwrites retIndexL and retTPlL, so those end up
    ''' holding the last match. A pending retry on the first match takes priority over one on the
    ''' last match. Example: Key matches items 2 and 4 and neither has a retry pending. If
    ''' currentIndex is 2, item 2's TPLCmd is returned; if currentIndex is 3, item 4's is returned.
    ''' </summary>
    Private Function GetLoopPosition(ByVal Key As String) As Integer
        Try 'return the position of the tpl command, correspondant to the Collection Key (was the property ToString) 
            Dim retIndex, retTpl, retTPlL As Integer
            Dim retRetry, retRetryL As Boolean
            Dim TplIndex, retIndexL As Integer

            ' With no list there is nothing to match, so 0 is returned, the same value as for no
            ' match or an exception.
            If cl Is Nothing Then
                GetLoopPosition = 0
                Exit Function
            End If
            For TplIndex = 1 To cl.Count 'Loop until when found the command posizion that has not a retry pending 
                If cl.Item(TplIndex).Key = Key Then 'The scan will starts from current position waiting for the same Tpl command (not queued by send during the scan)
                    If retIndex = 0 Then
                        retIndex = TplIndex
                        retTpl = cl.Item(TplIndex).TPLCmd
                        retRetry = cl.Item(TplIndex).ToRetry
                    Else
                        retIndexL = TplIndex
                        retTPlL = cl.Item(TplIndex).TPLCmd
                        retRetryL = cl.Item(TplIndex).ToRetry
                    End If
                End If
            Next
            If retRetry Then
                GetLoopPosition = retTpl
                Exit Function
            End If
            If retRetryL Then
                GetLoopPosition = retTPlL
                Exit Function
            End If

            ' When neither match has a retry pending, the first match wins if it sits at
            ' currentIndex, the request that just answered, or if it is the only one; otherwise the
            ' last match is returned. 0 comes back only when nothing matches.
            If retIndex = currentIndex Or retIndexL = 0 Then
                GetLoopPosition = retTpl
            Else
                GetLoopPosition = retTPlL
            End If

        Catch ex As Exception
            GetLoopPosition = 0
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)

        End Try

    End Function


    ''' <summary>
    ''' Returns 0 for a Nothing buffer or when not connected. Returns -1 on an exception. Otherwise
    ''' returns whatever PollMODBUS or WriteMODBUS returns. For function &amp;H10 the buffer's
    ''' paramData is sent; every other function is polled.
    ''' </summary>
    Private Function ReadData(ByVal clb As ClassLoopBuff, ByVal threadID As Short) As Long
        Try
            If clb Is Nothing Then ReadData = 0 : Exit Function ' nothing to read 
            DebugString("ReadData:: Entered, threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
            Dim AddressID As Long
            Dim Params As ModuleModBus.ModbusMsg 'Structure for communication
            Params.Address = clb.TPLCmd
            Params.CmdId = clb.ModBusFunction
            Params.Length = clb.Length
            Params.SlaveId = clb.CtlAddr
            Dim readArray() As Short
            If clb.ModBusFunction = &H10 Then
                readArray = clb.paramData
            Else
                ReDim readArray(220)
            End If

            If isDBCom1 Or isDBCom2 Then
                Dim temp As String
                ' Builds a readable hex trace of the request. A register whose four-digit hex text
                ' is 1234 is appended as "12 34 ". Mid(temp, 1, Len(temp) - 7) then removes the
                ' last seven characters before the text is queued as a DC event.
                temp = COM.Zero(clb.CtlAddr, 0) & " 10 00 " & Strings.Right(COM.Zero(Hex(clb.TPLCmd - 1), 0), 2)
                temp = temp & " 00 " & COM.Zero(Hex(clb.Length), 0) & " "
                temp = temp & COM.Zero(Hex(2 * clb.Length), 0) & " "
                If clb.ModBusFunction = &H10 Then

                    For ind = LBound(readArray) To UBound(readArray)
                        temp = temp & Mid(COM.Zero(Hex(readArray(ind)), 4), 1, 2) + " " & Mid(COM.Zero(Hex(readArray(ind)), 4), 3, 2) + " "
                    Next

                End If
                temp = Mid(temp, 1, Len(temp) - 7)
                AddEventToCollection(ClassEventToRaise.RaiseTypes.DC, 0, temp, 0, "", "", "")
                DebugString("ReadData:: Cmd Sent: " + temp + vbCrLf, DebugLevelType.Detailed)
            End If

            ' Setting NotificationMutex here stands in for the answer that would normally arrive,
            ' so the thread waiting on it does not stall.
            If IdConnect = 0 Then 'not connected, return to notify that a data will be ready
                Simulated = True 'original
                SetNotificationMutex()
                ReadData = 0
                Exit Function
            End If

            ' Addresses &H82 and &HC2 use m_PollingTimeOut. Every other address uses myTimeout.
            ' The timeout is set on the link before each request.
            If Params.Address = &H82 Or Params.Address = &HC2 Then
                AddressID = ModuleModBus.SetTimeout(IdConnect, m_PollingTimeOut)
            Else
                AddressID = ModuleModBus.SetTimeout(IdConnect, myTimeout)
            End If

            Params.BaudRate = 0
            NotificationMutex.Reset() 'a Set left from an earlier answer must not end the wait for this one
            If clb.ModBusFunction = &H10 Then
                ' readArray(0) is passed as the start of the register block to send.
                ReadData = ModuleModBus.WriteMODBUS(IdConnect, Params, readArray(0))
            Else
                ReadData = ModuleModBus.PollMODBUS(IdConnect, Params)
            End If

            DebugString("Exiting ReadData , threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            ' Reported through RaiseEventAsync on ToSendasyncOp instead of raising errortrt
            ' directly.
            RaiseEventAsync(New errortrtClass(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext & " - m_NetID = " & m_NetID), ToSendasyncOp)
            ReadData = -1
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 for a Nothing buffer or when not connected, the WriteMODBUS code otherwise, and -1
    ''' on an exception.
    ''' </summary>
    Private Function WriteData(ByVal cwob As ClassWriteOnceBuff, ByVal threadID As Short) As Short

        Try

            If cwob Is Nothing Then WriteData = 0 : Exit Function ' nothing to write
            Me.DebugString("Entering WriteData , IDConnect = " & IdConnect & ", threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
            Dim retCode, sendInt As Short
            Dim AddressID As Long
            Dim TotalLength As Integer
            Dim temp As String
            ' The timeout is set only when a connection id exists. It is set before the optional
            ' ToSendReconnect call.
            If Not (IdConnect = 0) Then
                If cwob.Params.TPLCmd - 1 = &H57 Then
                    AddressID = ModuleModBus.SetTimeout(IdConnect, m_def_Delay) 'Speed configurations with short timeout 
                Else
                    AddressID = ModuleModBus.SetTimeout(IdConnect, myTimeout)
                End If
            End If

            If cwob.Reconnect Then ToSendReconnect()

            Dim Params As ModuleModBus.ModbusMsg 'Structure for communication
            Params.Address = cwob.Params.TPLCmd
            Params.CmdId = cwob.Params.ModBusFunction
            Params.Length = cwob.Params.Length
            Params.SlaveId = cwob.Params.CtlAddr
            Dim WriteArray() As Short = cwob.data

            ' Builds the same hex trace as ReadData, but always includes the data registers. It is
            ' sent as a DebugSent event when wantDebug is set, and queued as a DC event when the
            ' debug flags are set.
            If wantDebug Or isDBCom1 Or isDBCom2 Or isDBCom8 Then 'Debugging only
                temp = COM.Zero(cwob.Params.CtlAddr, 0) & " 10 00 " & COM.Zero(Hex(cwob.Params.TPLCmd - 1), 0)
                temp = temp & " 00 " & COM.Zero(Hex(cwob.Params.Length), 0) & " "
                temp = temp & COM.Zero(Hex(2 * cwob.Params.Length), 0) & " "

                For ind = LBound(WriteArray) To UBound(WriteArray)
                    temp = temp & Mid(COM.Zero(Hex(WriteArray(ind)), 4), 1, 2) + " " & Mid(COM.Zero(Hex(WriteArray(ind)), 4), 3, 2) + " "
                Next
                temp = Mid(temp, 1, Len(temp) - 7)
                If wantDebug Then RaiseEventAsync(New DebugSent(temp), Me.ToSendasyncOp)
                If isDBCom1 Or isDBCom2 Or isDBCom8 Then AddEventToCollection(ClassEventToRaise.RaiseTypes.DC, 0, temp, 0, "", "", "")
            End If

            ' Returns only after the trace has been produced, so simulated writes still show up in
            ' the debug output.
            If IdConnect = 0 Then 'not connected, mark the simulated and return
                Simulated = True
                Me.DebugString("WriteData:Not Connected, creating a simulated transaction, and exiting" & vbCrLf, DebugLevelType.Detailed)
                SetNotificationMutex() 'needed to continue the ToSend cycle
                WriteData = 0
                Exit Function
            End If

            'SettingBaudRate
            If Not (cwob.AtBaudRate = 0) Then
                Params.BaudRate = cwob.AtBaudRate
                Me.DebugString("WriteData:Not Calling SetTibboBaudRate" & vbCrLf, DebugLevelType.Functional)
                If isTCP Then SetTibboBaudRate(cwob.AtBaudRate, False)
            End If

            ' For function &H10 with a Length above 128, Length is replaced by 1 + 2 *
            ' UBound(WriteArray), and the change is reported as an error event. Example:
            ' WriteArray(0 To 99) has UBound 99, so Length becomes 199.
            If (Params.CmdId = &H10) And (Params.Length > 128) Then
                temp = COM.Zero(Hex(cwob.Params.TPLCmd - 1), 2) & " "
                For ind = LBound(WriteArray) To UBound(WriteArray)
                    temp = temp & Mid(COM.Zero(Hex(WriteArray(ind)), 4), 1, 2) + " " & Mid(COM.Zero(Hex(WriteArray(ind)), 4), 3, 2) + " "
                Next
                temp = Mid(temp, 1, Len(temp) - 7)
                TotalLength = 1 + 2 * UBound(WriteArray)
                RaiseEventAsync(New errortrtClass("--1", CStr(Now) & " Correction of the msg.length in WriteData from " & Params.Length & " to " & TotalLength & " - Msg: " & temp, "UCModbusNet WriteData"), ToSendasyncOp)
                Params.Length = CType(TotalLength, Short)
            End If

            ' CShort raises an OverflowException when IdConnect is outside the Short range; the
            ' Catch then returns -1.
            sendInt = CShort(IdConnect)
            NotificationMutex.Reset() 'as in ReadData
            retCode = CShort(ModuleModBus.WriteMODBUS(sendInt, Params, WriteArray(0))) 'new parameter Command, that's WriteArray(0) just a starting point of the array
            DebugString("Writing data , WriteArray(0): " & WriteArray(0) & " threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
            ' A non-zero return code does not end the method. It is reported with a hex dump of
            ' the data, and baud-rate restoration still runs.
            If Not (retCode = 0) Then
                temp = COM.Zero(Hex(cwob.Params.TPLCmd - 1), 2) & " "
                For ind = LBound(WriteArray) To UBound(WriteArray)
                    temp = temp & Mid(COM.Zero(Hex(WriteArray(ind)), 4), 1, 2) + " " & Mid(COM.Zero(Hex(WriteArray(ind)), 4), 3, 2) + " "
                Next
                temp = Mid(temp, 1, Len(temp) - 7)

                RaiseEventAsync(New errortrtClass("--1", CStr(Now) & " WriteData error No:" & retCode & ": " & temp, "UCModbusNet WriteData"), ToSendasyncOp)
                If isDBCom4 Then RaiseDebugInfoEvent(CStr(Now) & " WriteData error No:" & retCode & ": " & temp, Me.NetID)
            End If

            If Not (cwob.AtBaudRate = 0) Then
                Params.BaudRate = 0
                If isTCP Then Me.SetTibboBaudRate(myBaudRate, False)
            End If
            ' Cleared so the same buffer, if sent again, does not switch the baud rate a second
            ' time.
            cwob.AtBaudRate = 0
            DebugString("Exiting WriteData threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
            WriteData = retCode
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
            ' Reported through RaiseErrorEventByThread, unlike ReadData, which uses
            ' RaiseEventAsync.
            RaiseErrorEventByThread(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), ex.Message, ddsErrContext & " - m_NetID = " & m_NetID)
            WriteData = -1
        End Try
    End Function


End Class
