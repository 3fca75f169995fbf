' Exposes the control's settings as properties and routes background notifications to its public
' events. Each property is backed either by a private field or by the shared `options` object.
' Delay, RetryDelay, ShouldPause and ResetTibbo also raise PropertyChanged. WndProc watches for
' the DLL response message and signals NotificationMutex so that a waiting thread can go on.
' EventsReport takes a progress-state object, casts its payload by event kind and hands it to a
' small handler that raises the matching public event. Every member catches its own exceptions and
' reports them through errortrt rather than letting them propagate.
Option Strict On
Imports System.Threading
Imports System.ComponentModel

Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl
    Implements INotifyPropertyChanged

    'Event Definition
    ''' <summary>
    ''' Raised by Delay, RetryDelay, ShouldPause and ResetTibbo here, and by NetID (UCModbusNet.Communication.vb).
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler _
           Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Context string for the exception just caught. Each catch block rebuilds it as the prefix
    ''' plus the name of the failing member, which for a property accessor has the form
    ''' "get_Activated" or "set_Activated". Because it is a shared field, it holds only the most
    ''' recent context.
    ''' </summary>
    Private weldavikErrContext As String
    ''' <summary>
    ''' Prefix put in front of the member name in every error context built in this class.
    ''' </summary>
    Private messageWELDAVIKErrContext As String


    ''' <summary>
    ''' Plain Byte stored in m_Activated, with no validation and no change notification. On failure
    ''' the getter's Return Nothing yields 0, since Nothing converts to a value type's default.
    ''' </summary>
    Public Property Activated() As Byte
        Get
            Try
                Return m_Activated
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                ' errortrt carries three values: the HRESULT that Marshal maps from the exception,
                ' formatted as a string; the exception message; and the context built on the
                ' previous line.
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Byte)
            Try
                m_Activated = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Int32 stored as given in m_lPassword, with no range check and no PropertyChanged.
    ''' </summary>
    Public Property lPassword() As Int32
        Get
            Try
                Return m_lPassword
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Int32)
            Try
                m_lPassword = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Int32 held in m_PingTimeout, with no range check and no PropertyChanged.
    ''' </summary>
    Public Property PingTimeout() As Int32
        Get
            Try
                Return m_PingTimeout
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Int32)
            Try
                m_PingTimeout = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Unlike the properties above, this one reads and writes through the `options` object rather
    ''' than a field of this control. If options is Nothing, the access throws
    ''' NullReferenceException: the catch reports it through errortrt, and the getter then returns
    ''' 0.
    ''' </summary>
    Public Property WaitNextPing() As Int32
        Get
            Try
                Return options.WaitNextPing
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Int32)
            Try
                options.WaitNextPing = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set

    End Property

    ''' <summary>
    ''' One of four Boolean flags kept on `options` (suffixes 1, 2, 4 and 8), all passed through
    ''' unchanged. A failed read returns False, because Nothing converts to False for Boolean.
    ''' </summary>
    Public Property isDBCom1() As Boolean
        Get
            Try
                Return options.isDBCom1
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                options.isDBCom1 = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same pass-through to options as isDBCom1, for the second flag.
    ''' </summary>
    Public Property isDBCom2() As Boolean
        Get
            Try
                Return options.isDBCom2
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                options.isDBCom2 = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same pass-through to options as isDBCom1, for the third flag.
    ''' </summary>
    Public Property isDBCom4() As Boolean
        Get
            Try
                Return options.isDBCom4
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                options.isDBCom4 = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same pass-through to options as isDBCom1, for the fourth flag.
    ''' </summary>
    Public Property isDBCom8() As Boolean
        Get
            Try
                Return options.isDBCom8
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                options.isDBCom8 = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' The setter acts only on a real change. Setting the value it already holds raises no
    ''' PropertyChanged, writes no debug line and does not call ConditionalToSend.
    ''' </summary>
    Public Property ShouldPause() As Boolean
        Get
            Try
                Return pShouldPause
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                If (pShouldPause <> Value) Then
                    pShouldPause = Value
                    ' Listeners are notified before the debug line and before any send attempt, so
                    ' they see the new value first.
                    NotifyPropertyChanged("ShouldPause")
                    DebugString("ShoulldPause is set to : " & CStr(Value) & vbCrLf, DebugLevelType.Functional)
                    ' Only the change from True to False calls ConditionalToSend. Changing to True
                    ' just records the value and notifies.
                    If (pShouldPause = False) Then
                        ConditionalToSend(False)
                    End If
                End If
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Guarded by a change check like ShouldPause, but a change here only records the value and
    ''' raises PropertyChanged.
    ''' </summary>
    Public Property ResetTibbo() As Boolean
        Get
            Try
                Return pResetTibbo
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                If (pResetTibbo <> Value) Then
                    pResetTibbo = Value
                    NotifyPropertyChanged("ResetTibbo")
                End If
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    Public ReadOnly Property TriedToConnect() As Boolean
        Get
            Try
                ' Assigns to the property-name variable instead of using Return, so that the next
                ' line can read the value back for the log. Every read writes a Functional-level
                ' debug line.
                TriedToConnect = m_TriedToConnect
                DebugString("TriedToConnect::TriedToConnect=" & CStr(TriedToConnect) & vbCrLf, DebugLevelType.Functional)
            Catch ex As Exception
                ' On failure the result is set to Nothing, which is False for Boolean.
                TriedToConnect = Nothing
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Get

    End Property


    ''' <summary>
    ''' Unlike ShouldPause, the setter raises PropertyChanged on every assignment, even when the
    ''' value is unchanged.
    ''' </summary>
    Public Property Delay() As Integer
        Get
            Try
                Return m_Delay
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                m_Delay = Value
                NotifyPropertyChanged("Delay")
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Notifies on every set, as Delay does, with no change check.
    ''' </summary>
    Public Property RetryDelay() As Integer
        Get
            Try
                Return m_RetryDelay
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                m_RetryDelay = Value
                NotifyPropertyChanged("RetryDelay")
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Plain Boolean flag stored in m_wantDebug, with no notification.
    ''' </summary>
    Public Property wantDebug() As Boolean
        Get
            Try
                Return m_wantDebug
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                m_wantDebug = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    Public Property MaxRetry() As Int32
        Get
            Try
                Return m_maxRetry
            Catch ex As Exception
                ' Besides reporting the failure, the getter's catch also switches wantDebug off.
                wantDebug = False
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Get
        Set(ByVal Value As Int32)
            Try
                m_maxRetry = Value
            Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Intercepts window messages. Only MODBUSDLL_RESPONSE_MSG, and only when the platform is not
    ''' Unix, signals NotificationMutex. The platform test keeps the same message number, when sent
    ''' by WinForms under Mono, from being taken for a response.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        'WS_NOTIFY is a winsock message
        Dim msg As Int32
        Dim currentThId As Int32
        Try
            msg = m.Msg
            ' Any other message value is ignored. Under Mono, WinForms sends &H401 itself (mouse enter).
            If msg = MODBUSDLL_RESPONSE_MSG And Environment.OSVersion.Platform <> PlatformID.Unix Then
                'A TCP message was just received
                currentThId = Thread.CurrentThread.ManagedThreadId
                ' WndProc runs on the thread that owns the control's window, so the logged ID is
                ' that thread's, not the ID of the thread that waits on NotificationMutex.
                DebugString("WndProc ThreadID is " & CStr(currentThId) & vbCrLf, DebugLevelType.Detailed)
                ' Signals the wait handle. A thread blocked on NotificationMutex can then resume
                ' and process the response that just arrived.
                NotificationMutex.Set()
            End If
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
        ' Placed after the Try block, so every message, including the response message and one
        ' whose handling threw, still reaches the default window processing.
        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Raises PropertyChanged on the caller's thread. If a subscriber's handler throws, the
    ''' exception is caught here and reported through errortrt, so it does not escape the property
    ''' setter that called this method.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatcher for background event states. operationState must be a UCProgressChangedEvents
    ''' whose Data is the SimpleEventClass subclass matching its EventValue. Kinds not listed in the
    ''' Select are ignored without any report.
    ''' </summary>
    Private Sub EventsReport(ByVal operationState As Object)
        Dim data As SimpleEventClass
        Try
            ' DirectCast throws InvalidCastException if either object is of an unrelated type. If
            ' Data is Nothing, the next line throws NullReferenceException. The catch below
            ' reports both cases.
            data = DirectCast(DirectCast(operationState, UCProgressChangedEvents).Data, SimpleEventClass)
            ' For example, EventValue DC casts data to DCClass, and onDC then raises dc with its
            ' m_str. A kind whose payload is of another class fails the cast and ends up in the
            ' catch.
            Select Case data.EventValue
                Case SimpleEventClass.EventType.ErrorTrt
                    ' The payload for ErrorTrt must be an errortrtClass. onErrorTrt converts it
                    ' into an ErrorTrt object for the public AnError event.
                    onErrorTrt(CType(data, errortrtClass))
                Case SimpleEventClass.EventType.TPLLoopPosition
                    onTPLLoopPosition(CType(data, TPLLoopPositionClass))
                Case SimpleEventClass.EventType.UCDebugInfo
                    onUCDebugInfo(CType(data, UCDebugInfoClass))
                Case SimpleEventClass.EventType.TPLErrorLoop
                    onTPLErrorLoop(CType(data, TPLErrorLoopclass))
                Case SimpleEventClass.EventType.DebugSent
                    onDebugSent(CType(data, DebugSent))
                Case SimpleEventClass.EventType.DC
                    onDC(CType(data, DCClass))
                ' The write done, loop OK, changed, alarm on bus 2, need polling and got event kinds
                ' all share TPLGenericEvent.
                Case SimpleEventClass.EventType.TPLWriteDone
                    ' Each of the six generic kinds casts to TPLGenericEventClass, so anything
                    ' that posts these kinds must put that class, or a subclass of it, in Data.
                    TPLGenericEvent(CType(data, TPLGenericEventClass))
                Case SimpleEventClass.EventType.TPLoopOK
                    TPLGenericEvent(CType(data, TPLGenericEventClass))
                Case SimpleEventClass.EventType.TPLChanged
                    TPLGenericEvent(CType(data, TPLGenericEventClass))
                Case SimpleEventClass.EventType.AlarmOnBus2
                    TPLGenericEvent(CType(data, TPLGenericEventClass))
                Case SimpleEventClass.EventType.NeedPolling
                    TPLGenericEvent(CType(data, TPLGenericEventClass))
                Case SimpleEventClass.EventType.GotEvent
                    TPLGenericEvent(CType(data, TPLGenericEventClass))
            End Select
        Catch even As Exception
            ' The failure is written to the Detailed debug log and also raised through errortrt
            ' with this method's name as context.
            DebugString("EventsReport:::" & even.Message & vbCrLf, DebugLevelType.Detailed)
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(even).ToString, even.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the internal error payload into an ErrorTrt object and raises AnError, after writing
    ''' two Detailed debug lines. If a handler throws, the failure is logged with the original
    ''' description and context, then reported through errortrt.
    ''' </summary>
    Private Sub onErrorTrt(ByVal err As errortrtClass)
        Try
            DebugString("onErrorTrt::Caught onErrorTrt" & vbCrLf, DebugLevelType.Detailed)
            DebugString("onErrorTrt::Error: " & err.m_Description.ToString & err.m_Description.ToString & " Context " & err.m_DDSContext & vbCrLf, DebugLevelType.Detailed)
            RaiseEvent AnError(New ErrorTrt(err.m_Number, err.m_Description, err.m_DDSContext))
        Catch even As Exception
            DebugString("onErrorTrt::Failed to throw exception: " & err.m_Description.ToString & " Context " & err.m_DDSContext & vbCrLf, DebugLevelType.Detailed)
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(even).ToString, even.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the payload's m_str unchanged as the DebugSent event.
    ''' </summary>
    Private Sub onDebugSent(ByVal anEvent As DebugSent)
        Try
            RaiseEvent DebugSent(anEvent.m_str)
        Catch even As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(even).ToString, even.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the payload's m_str unchanged as the dc event.
    ''' </summary>
    Private Sub onDC(ByVal anEvent As DCClass)
        Try
            RaiseEvent dc(anEvent.m_str)
        Catch even As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(even).ToString, even.Message, weldavikErrContext)
        End Try
    End Sub

    Private Sub onTPLLoopPosition(ByVal anEvent As TPLLoopPositionClass)
        Try
            ' CType narrows m_position to Int16. With Visual Basic's default overflow checking, a
            ' value such as 40000 throws OverflowException, and the catch then reports it through
            ' errortrt instead of raising TPLLoopPosition.
            RaiseEvent TPLLoopPosition(anEvent.m_Key, CType(anEvent.m_position, Int16))
        Catch even As Exception
            weldavikErrContext = messageWELDAVIKErrContext & Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(even).ToString, even.Message, weldavikErrContext)
        End Try
    End Sub

End Class
