' Holds per-request state for a Modbus polling loop and the register values with their
' communication error history. ClassLoopBuff describes one block to send (slave index, Modbus
' function, command, retry flags and a copied data buffer) and marks itself ToDelete after five
' empty replies in a row. ClassLoopData keeps the values read for a key plus a failure counter:
' NewError counts failures and stamps the first one, MaxRetryReached fires on every multiple of
' maxRetry, ErrorToRaise and ErrorRaised latch a single report, and ShouldTryCommunication
' throttles retries once that report is out. NoError resets all of it, and StartInError begins an
' entry already in the reported state.
Imports UC
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Threading

Namespace Global.IXRIRIX
Public Class ClassLoopBuff

    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
    'Contains the Values to write
    Public Key As String

    ''' <summary>
    ''' Public fields are set and read directly by callers; only the buffer and the counters go
    ''' through members.
    ''' </summary>
    Public CtlAddr As Byte      ' index of the slave in the controler list
    Public ModBusFunction As Byte   ' Modbus function to execute
    Public TPLCmd As Integer    'TPL Command
    Public ToRetry As Boolean   ' indicates that this is the second attempt
    Public NbrRetry As Integer  ' defines the number of attempt to be executed.
    Public ToDelete As Boolean  ' Indicates that the blok should be deleted.
    Public ReadMemoryOnly As Boolean    ' Indicates that the block is used to read only.
    ''' <summary>
    ''' Counts consecutive empty replies; only IncrementEmptyMessageCounter and
    ''' ResetEmptyMessageCounter change it.
    ''' </summary>
    Private EmptyMessageCounter As Integer  'Counter for the empth message buffer. (Here connection is OK but nothing to read no possible to write)
    ''' <summary>
    ''' Stored separately from pData, so it is not updated when paramData is assigned.
    ''' </summary>
    Private myLength As Integer
    Dim pData As System.Int16()
    Private ddsErrContext As String
    Private messageDDSErrContext As String

    Public Sub New()

        MyBase.New()

        Try
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
        Catch ex As Exception
            ddsErrContext = IIf(Not messageDDSErrContext Is Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Property Length() As Integer
        Get
            Try
                Return myLength
            Catch ex As Exception
                Length = 0
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                myLength = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    Property paramData() As System.Int16()
        Get
            Try
                Return pData
            Catch ex As Exception
                paramData = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As System.Int16())
            Try
                ' Copies element by element into a new array, so later changes to the caller's
                ' array do not reach pData. An empty array gives an empty pData, and Nothing makes
                ' UBound throw before the ReDim, which leaves pData as it was.
                ReDim pData(UBound(Value))
                Dim i As Integer
                For i = LBound(pData) To UBound(pData)
                    pData(i) = Value(i)
                Next
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    Public Function isReadingMemory() As Boolean

        Try
            Return ReadMemoryOnly
        Catch ex As Exception
            isReadingMemory = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

    Public Sub ResetEmptyMessageCounter()

        Try
            ' Clearing the counter does not clear ToDelete once it has been set.
            EmptyMessageCounter = 0
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Public Sub IncrementEmptyMessageCounter()

        Try
            EmptyMessageCounter += 1
            ' The test is for equality, so ToDelete is set on the fifth consecutive empty reply;
            ' later increments leave it True without setting it again.
            If EmptyMessageCounter = 5 Then
                ToDelete = True
                'This condition can be added to be sure that no system attributs should be messed up.
            End If
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

End Class

Public Class ClassLoopData

    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Public Key As String
    ''' <summary>
    ''' Lets several requests share one entry for the same register.
    ''' </summary>
    Public RefCount As Integer  ' Number of time the same register is requested.
    Private pData() As System.Int16
    ''' <summary>
    ''' Divisor used by MaxRetryReached; it must be nonzero for that check to work.
    ''' </summary>
    Public maxRetry As Integer  ' 5 should be enought to have no false information caused by timeout or other errors.
    ''' <summary>
    ''' Number of seconds a failure must last before ErrorToRaise reports it.
    ''' </summary>
    Public minSecondError As Long
    Private ComErrorAlreadyRaised As Boolean
    ''' <summary>
    ''' Time of the first failure in the current run; NoError and the constructor reset it to a
    ''' fixed past date.
    ''' </summary>
    Private FirstErrorDate As Date
    Private mvarToRetry As Boolean
    Private mvarNbrRetry As Long
    ''' <summary>
    ''' Elapsed-seconds mark of the last allowed attempt, used by ShouldTryCommunication to space
    ''' retries 60 seconds apart.
    ''' </summary>
    Private LastSec As Long
    ''' <summary>
    ''' Seconds after the first failure during which every call to ShouldTryCommunication allows an
    ''' attempt.
    ''' </summary>
    Private Const DelayTryingCommunication As Int16 = 120
    Private MyForceVerification As Boolean
    Private ddsErrContext As String
    Private messageDDSErrContext As String

    Public Sub New()

        MyBase.New()

        Try
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
            ' Same starting date that NoError restores.
            FirstErrorDate = #1/1/2005#

        Catch ex As Exception
            ddsErrContext = If(Not messageDDSErrContext Is Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Public Sub ForceVerification()

        Try
            ' Consumed by the next call to ShouldTryCommunication, which then answers True once
            ' regardless of the error state.
            MyForceVerification = True
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Public Sub StartInError()

        Try
            ' Starting at maxRetry makes MaxRetryReached True at once, and the raised flag keeps
            ' ErrorToRaise False. Because the fixed date lies long past, ShouldTryCommunication
            ' goes straight to its 60-second spacing.
            NbrRetry = maxRetry
            ComErrorAlreadyRaised = True
            FirstErrorDate = #11/4/2005#
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Private Property NbrRetry() As Long
        Get
            Try
                Return mvarNbrRetry
            Catch ex As Exception
                NbrRetry = 0
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Long)
            Try
                mvarNbrRetry = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    Public Property ToRetry() As Boolean
        Get
            Try
                Return mvarToRetry
            Catch ex As Exception
                ToRetry = False
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                mvarToRetry = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    Public Sub NoError()

        Try
            ' Restores the no-error state: the counter goes to zero, the latch is cleared and the
            ' first-error date is set back to the constructor's value.
            NbrRetry = 0
            ComErrorAlreadyRaised = False
            FirstErrorDate = #1/1/2005#
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Public Sub NewError()

        Try
            NbrRetry += 1
            ' Wraps from 25000 back to 1, and that wrap also restamps FirstErrorDate on the next
            ' line.
            If NbrRetry = 25000 Then NbrRetry = 1    'Security added to be sure it doesn't overflow.
            ' Only the first failure of a run records the time, so ErrorToRaise measures from the
            ' start of the run, not from the latest failure.
            If NbrRetry = 1 Then FirstErrorDate = Now
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Public Function MaxRetryReached() As Boolean

        Try
            ' True on each multiple of maxRetry: with maxRetry 5 it is True at counts 5, 10, 15
            ' and also at 0. If maxRetry is 0 the Mod throws and the catch returns False.
            Return NbrRetry Mod maxRetry = 0
        Catch ex As Exception
            MaxRetryReached = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

    Public Function ErrorToRaise() As Boolean

        Try
            ' DateDiff counts whole seconds, so with minSecondError 30 a run that began 29.9
            ' seconds ago does not qualify yet. Once ErrorRaised has been called, the result stays
            ' False until NoError.
            Return (DateDiff("s", FirstErrorDate, Now()) >= minSecondError) And Not ComErrorAlreadyRaised
        Catch ex As Exception
            ErrorToRaise = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

    Public Function isErrorRaised() As Boolean

        Try
            Return ComErrorAlreadyRaised
        Catch ex As Exception
            isErrorRaised = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

    Public Sub ErrorRaised()

        Try
            ' Latches the reported state, which stops ErrorToRaise from reporting the same run
            ' again and switches ShouldTryCommunication to throttling.
            ComErrorAlreadyRaised = True
        Catch ex As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    ''' <summary>
    ''' Example after a report whose run began at t0, with LastSec 0: calls at 30 and 120 seconds
    ''' return True, a call at 150 returns False (150 is not above 180), 181 returns True and sets
    ''' LastSec 181, 241 returns False and 242 returns True.
    ''' </summary>
    Public Function ShouldTryCommunication() As Boolean

        Dim CurSec As Long

        Try
            If MyForceVerification Then
                MyForceVerification = False
                ShouldTryCommunication = True
                ' Zeroing LastSec means the next throttled check compares against a fresh mark.
                LastSec = 0
            ElseIf ComErrorAlreadyRaised Then

                Try
                    CurSec = DateDiff("s", FirstErrorDate, Now())
                    ' Within the first 120 seconds every call is allowed, and each one moves the
                    ' mark forward.
                    If CurSec <= DelayTryingCommunication Then
                        ShouldTryCommunication = True
                        LastSec = CurSec
                    Else
                        ShouldTryCommunication = CurSec > (LastSec + 60)
                        ' The mark only moves when an attempt is allowed, so refused calls do not
                        ' push the next attempt further away.
                        If CurSec > (LastSec + 60) Then LastSec = CurSec
                    End If
                Catch ex As Exception
                    ' Any failure of the time arithmetic here refuses the attempt instead of
                    ' allowing it.
                    ShouldTryCommunication = False
                    ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                    RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
                End Try

            Else
                ' With no report outstanding, every call allows communication.
                ShouldTryCommunication = True
                LastSec = 0
            End If
        Catch ex As Exception
            ShouldTryCommunication = False
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

    Public Property data() As Int16()
        Get
            Try
                Return pData
            Catch ex As Exception
                data = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name

                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Int16())
            Try
                ' Same copying as in ClassLoopBuff.paramData: a new array sized from Value, filled
                ' element by element; Nothing throws before the ReDim and leaves pData unchanged.
                ReDim pData(UBound(Value))
                Dim i As Integer
                For i = LBound(pData) To UBound(pData)
                    pData(i) = Value(i)
                Next
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

End Class

End Namespace
