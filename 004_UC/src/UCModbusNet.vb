#Region "Options"
Option Strict On
Option Explicit On
#End Region

Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel
Imports System.Threading
Imports System.Reflection
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Collections.Generic
Imports System.Timers

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<ComClass("9394C3E1-C49F-4a8a-AB8C-BE3E4A0DF270", "4CB244D0-98A7-49a6-BA59-86F4E806B969", "EC96AC3A-C746-4a41-86C1-ED5289022A22")> _
Partial Public Class UCModbusNet
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "Members"
    Private UCInstanceNo As Long
    Private TryingToConnect As Boolean = False
    Dim ddsErrContext As String
    Dim messageDDSErrContext As String
#End Region

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is only disposed on an explicit Dispose call, not from a finalizer. The base
        ' Dispose always runs, whether or not disposing is True.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UCModbusNet))
        Me.TimerListen = New System.Timers.Timer()
        CType(Me.TimerListen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TimerListen
        '
        Me.TimerListen.Interval = 10000.0R
        Me.TimerListen.SynchronizingObject = Me
        '
        'UCModbusNet
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Red
        Me.Name = "UCModbusNet"
        CType(Me.TimerListen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub


    Private Sub timer1_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timer1.Disposed

    End Sub

    Public Event dc As dcEventHandler
    Public Event DebugSent As DebugSentEventHandler
    Public Event TPLChanged As TPLChangedEventHandler
    Public Event TPLErrorLoop As TPLErrorLoopEventHandler
    Public Event TPLLoopOK As TPLLoopOKEventHandler
    Public Event TPLWriteDone As TPLWriteDoneEventHandler
    Public Event TPLLoopPosition As TPLLoopPositionEventHandler
    Public Event NeedPolling As NeedPollingEventHandler
    Public Event GotEvent As GotEventEventHandler
    Public Event AlarmOnBus2 As AlarmOnBus2EventHandler
    Public Event errortrt As errortrtEventHandler
    Public Event UCDebugInfo As UCDebugInfoEventHandler
    Public Event AnError As AnErrorEventHandler
    Public WithEvents TimerListen As System.Timers.Timer
    Private WithEvents timer1 As System.Timers.Timer

    ''' <summary>
    ''' This returns the file version string stored by GetComponentVersion during construction.
    ''' </summary>
    Public ReadOnly Property GetVersion() As String
        Get
            Try
                'Try to continue as defined
                GetVersion = m_fileversion
            Catch ex As Exception
                ' On failure the getter returns Nothing. The same pattern below gives 0 for
                ' Integer and Short properties and False for Boolean ones, so callers cannot tell
                ' a failure from a real zero or False.
                GetVersion = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                ' The first argument is the HRESULT of the exception as a decimal string, e.g.
                ' "-2146233088" for a plain Exception (0x80131500). The event is raised
                ' synchronously, so handlers run on the thread that read the property.
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try

        End Get
    End Property

    Public Sub New()
        MyBase.New()

        Try

            'Get ID
            Me.messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"

            ' No SynchronizingObject is set on this timer, so its Elapsed handler runs on a
            ' thread-pool thread and not the UI thread. Handlers that touch the control must
            ' marshal back to the UI thread themselves.
            TimerListen = New System.Timers.Timer
            With TimerListen
                ' 10000 ms is 10 seconds between Elapsed calls. AutoReset repeats it until Enabled
                ' is set False, and the timer starts disabled, so nothing fires until listening is
                ' switched on.
                .Interval = 10000
                .Enabled = False
                .AutoReset = True
            End With
            ' This runs last, so if anything before it throws, m_fileversion is never filled and
            ' GetVersion returns Nothing.
            GetComponentVersion()
        Catch ex As System.Exception
            ' No outside handler can be attached while the constructor runs, so this errortrt is
            ' not seen by callers and the control is still created. If the first statement failed,
            ' the prefix is still Nothing and the context is only ".ctor".
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

            RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            Exit Sub
        End Try

    End Sub





#Region "InternalPropertiesModbus"

#Region "Global Properties Implementation"

    Public Property DebugLevel() As DebugLevelType
        Get
            Try
                DebugLevel = m_DebugLevel
            Catch ex As Exception
                DebugLevel = DebugLevelType.None
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try

        End Get
        Set(ByVal Value As DebugLevelType)
            Try


                m_DebugLevel = Value
                ' The field is stored before setDebugLevel is called, so the getter already
                ' reports the new level even if setDebugLevel throws.
                setDebugLevel(m_DebugLevel)
                Dim s As String = "Debug Level is set to:" & m_DebugLevel & vbCrLf
                OutputDebugString(s)
            Catch ex As System.Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                ' Unlike the other setters, this one rethrows after raising errortrt, so a failed
                ' assignment also reaches the caller as an exception.
                Throw
            End Try
        End Set
    End Property


    Public Property Protocol() As Short
        Get
            Try
                ' Values stored through the setter come from a Short, so converting back to Short
                ' stays in range.
                Protocol = CShort(m_Protocol)
            Catch ex As Exception
                Protocol = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try


        End Get
        Set(ByVal Value As Short)
            Try
                ' The Short widens to Integer without loss. No range check is made, so any Short
                ' value, including zero and negatives, is kept.
                m_Protocol = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try

        End Set
    End Property
    ''' <summary>
    ''' This Boolean and the Integer EventModeKeepAlive are separate fields. Setting one never
    ''' changes the other.
    ''' </summary>
    Public Property EventModeKeepAliveYesNo() As Boolean

        Get
            Try
                EventModeKeepAliveYesNo = m_EventModeKeepAliveYesNo
            Catch ex As Exception
                EventModeKeepAliveYesNo = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try


        End Get
        Set(ByVal Value As Boolean)
            Try

                m_EventModeKeepAliveYesNo = value
                'Added Thin 9.1.33
                DebugString(" EventModeKeepAlive is set to " & m_EventModeKeepAliveYesNo & vbCrLf, DebugLevelType.Functional)
                'end Added Thin 9.1.33
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try

        End Set
    End Property
    Public Property EventModeKeepAlive() As Integer
        'Changed from Boolean (ThinUC 2.3.1)
        Get
            Try
                EventModeKeepAlive = m_EventModeKeepAlive
            Catch ex As Exception
                EventModeKeepAlive = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try


        End Get
        Set(ByVal Value As Integer)
            'changed from Boolean (ThinUC 2.3.1)
            Try

                ' Any Integer is accepted here, with no range check.
                m_EventModeKeepAlive = value
                'Added Thin 9.1.33
                DebugString(" EventModeKeepAlive is set to " & m_EventModeKeepAlive & vbCrLf, DebugLevelType.Functional)
                'end Added Thin 9.1.33
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try

        End Set
    End Property

    ''' <summary>
    ''' The timeout is stored as given. Zero and negative values are not rejected here.
    ''' </summary>
    Public Property PollingTimeout() As Integer
        Get
            Try
                PollingTimeout = m_PollingTimeOut
            Catch ex As Exception
                PollingTimeout = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try


        End Get
        Set(ByVal Value As Integer)
            Try

                m_PollingTimeOut = value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try

        End Set
    End Property
    ''' <summary>
    ''' Stored as given, with no range check.
    ''' </summary>
    Public Property minSecondError() As Integer
        Get
            Try
                minSecondError = m_minSecondError
            Catch ex As Exception
                minSecondError = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try


        End Get
        Set(ByVal Value As Integer)
            Try

                m_minSecondError = value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name

                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
                Exit Property
            End Try

        End Set
    End Property

#Region "InternalProperties"

#End Region
#End Region

#End Region

#Region "Internal Variables"
    Private m_PingTimeout As Integer
    Friend mycallbackfunc As ModuleModBus.CallbackFunc
    Const MaxColToRaise As Integer = 5
    Dim ToSendasyncOp As System.ComponentModel.AsyncOperation
    '#222
    Private AppThreadID As Integer   'Application thread ID
    Private ToSendThreadID As Integer 'ToSend Raise event thread ID . 'Property or function to be called to check if it's ThreadA !

    Private m_PollingTimeOut As Integer
    Private m_NetID As Integer
    Private m_lPassword As Integer
    Private m_Activated As Byte
    Private m_minSecondError As Integer
#End Region

#Region "End of Register Scan Loop"
    ''' <summary>
    ''' As a Byte the limit holds 0 to 255.
    ''' </summary>
    Public MaxPollingMsgCounter As Byte
#End Region

#Region "Debug"

    Public m_DebugLevel As DebugLevelType = DebugLevelType.None


#End Region

    Private m_EventModeKeepAliveYesNo As Boolean
    Private m_EventModeKeepAlive As Integer
    Private ConnectionStatus As Boolean

    Private CloseThreads As Boolean
    Private allThreadsAreFree As Boolean

    'This flag is set when querying the server simulator
    Private Simulated As Boolean
    Private TryingToTerminate As Boolean

    Dim LoopCounter As Long
    Dim millisecondsTimeout As Long
    Private bStopConnecting As Boolean
    Private ListenEventReceivedDate As Date


    'ping
    Dim pingClient As System.Net.NetworkInformation.Ping

    'Version Number
    Dim localFolder As String
    Private m_fileversion As String 'stock the version of the file in a string ie: 1.0.268 for the moment
    Private Const UseTimer1 As Boolean = False


    'Thin 8
    'System.Threading.Thread is used in order to have access to threading
    'Manual resets objects allows flow control between threads
    'The object sent is used as the lock() construct to make sure some part
    'of code are unbreakable

    'RaiseEvent thread
    Dim myThread As Thread
    Dim myEventsThread As Thread
    'Code Multithread update sur massage queue (ajout d'un message
    'Code Multithread read massage queue
    'Code Multithread update d'un LOOP (suppression d'une loop)
    Dim TPLChangedObject As Object
    'Code Multithread read of a LOOP


    Private m_bRemoveAllLoopCalled As Boolean

    'To move here all initialisations
    Private ShouldListen As Boolean
    Private WasListen As Boolean
    Private isListening As Boolean  'Flag reset in StopProcessingMessage


    'Thin 8
    'Flags and manual resets are used in order to
    'determine what is the state of this thread
    'it can be busy or NOT
    Dim ToSendMutex As ManualResetEvent
    Dim NotificationMutex As ManualResetEvent
    Private bSendEventEnded As Boolean

    '****************Mutexes ending *****************

    Dim ReconnectMutex As ManualResetEvent

    Friend onEventsReportDelegate As System.Threading.SendOrPostCallback


    'Create a event timer for retransmission
    Private ToSendTimer As System.Timers.Timer
    'End of code Thin6

    'Code Multithread read event stack
    'End of Thin 8

    Dim FirstErrorDate As Date

    'used to check if we are stuck in a server side situation, like when using
    'serial converter with no data flow control
    'Or during SimulateComError (when DoIt=True)
    Dim ComErrorAlreadyRaised As Boolean

    'Code Thin5. SSL mechanism for Alarms uniformisation
    'An error mode exit : After 20 errors on all the communication link,
    Dim ShouldReconnect As Boolean
    Dim m_TriedToConnect As Boolean        ' For reporting via Get Connection Status
    Dim TCPReconnectCount As Integer

    'Thin8
    Dim myport As Long
    Dim myBaudRate As Long
    Dim myParity As Byte
    Dim myDatabits As Byte
    Dim myStopBits As Byte
    Dim myProtocol As Integer
    Dim myTimeout As Integer
    Dim myLocalPath As String

    Const DefaultParity As Integer = 0
    Const DefaultDataBits As Integer = 8
    Const DefaultStopBits As Integer = 2
    Const defaultWaitFirstPing As Integer = 5  '05 seconds


#Region "ToHook"
    Private HasHook As Boolean
    Private NbReconnect As Long
    Public m_maxRetry As Integer
#End Region


    'Added Thin6
    Private m_Protocol As Integer  'Modbus/TCP/Serial


    'Code Thin6. StateMachine description
    Const stNone As Integer = 0      'No Data Available
    Const stLow As Integer = 1       'LowState Value Will raise an Event
    Const stHigh As Integer = 2      'HighState Value Will raise an Event
    ''' <summary>
    ''' ErrorState holds one of stNone, stLow or stHigh.
    ''' </summary>
    Private ErrorState As Integer  'Value of Com State WaitState, HighState or LowState
    Private ErrorCount As Integer
    Private LastErrorDate As Date
    'End of Code Thin6

    'Added Thin9.1.21
    'Array Register
    Private ShouldPollNow As Boolean
    Private lastCommand As QueryTypes
    Private lastQueryType As QueryTypes
    Private lastSyncSent As New ClassSynchronQuery


    Private colSyncToSend As New Collection

    Dim LastPollingDate As Date
    Dim LastPollingDateMs As Double

    'Code Multithread touched
    Private WriteOnceBuff As New Collection

    Private pShouldPause As Boolean
    Private pResetTibbo As Boolean

    'Code Multithread Read
    'Code Multithread Update
    Public ColEventsToRaise As New Collection 'Used to only cumulate Events.

    'Code Multithread Read
    'Code Multithread Update
    Private DuringReconnection As Boolean

    Private LastRaisedEventTime As Double

    'Multithreading Event Buffer/Stack Treatment
    'Delegate (VB Stack) to the appropriate buffer/stack according to the Events state machine
    'A face (WeakReference) can be attributed to many VB Stacks. The VB stacks are storing events
    'until the next property call.
    'This faces (instanciated dynamically) are trashed after the next call to the property (see the get EventsReported property, filling the lpInstance variable(s)
    'When some event already send to the Faces are not cleared in the next call (like flash, alarms...), the dev people will just
    'have a redundant information.
    'In the meantime improve the Com Driver by waiting the next thread to flush the Query by UC invokation.

    Friend onToSendCompletedDelegate As System.Threading.SendOrPostCallback

    'Connection parameters
    Private isMODEM As Boolean
    Private isTCP As Boolean
    Private pIP_Addr As String
    Private pIP_Port As Long
    Private pTimeout As Integer
    Private pProtocol As Integer
    Private IdConnect As Integer
    Private lpPrevWndProc As Long

    'Scan loops
    Private cl As New CollectionLoop
    Private currentIndex As Long
    Private Interrupt As Boolean
    Private BeetweenNotification As Boolean
    Private ToSendNumber As Long
    Private ReadOnceBuff As New Collection
    Private queuesHandler As New ClassQueuesHandler
    Private DLLversion As Long
    ''' <summary>
    ''' As a Byte this counter holds 0 to 255.
    ''' </summary>
    Private PollingMsgCounter As Byte
    Public SleepingDelay As Integer

    Private m_wantDebug As Boolean
    Dim m_Delay As Integer
    Dim m_RetryDelay As Integer
    Private ctlStartTime As Long
    Private ctlEndTime As Long

    'Default property values
    Private Const m_def_wantDebug As Integer = 0
    Private Const m_def_Delay As Integer = 50

#Region "COM GUIDs"
    ''' <summary>
    ''' These three values must stay equal to the GUIDs in the ComClass attribute on this class. COM
    ''' clients bind to the class, its interface and its event interface through them, so changing
    ''' only one copy breaks registered callers.
    ''' </summary>
    Public Const ClassId As String = "9394C3E1-C49F-4a8a-AB8C-BE3E4A0DF270"
    Public Const InterfaceId As String = "4CB244D0-98A7-49a6-BA59-86F4E806B969"
    Public Const EventsId As String = "EC96AC3A-C746-4a41-86C1-ED5289022A22"
#End Region


End Class
