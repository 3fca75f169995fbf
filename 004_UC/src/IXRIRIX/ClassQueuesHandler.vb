' Chooses which kind of Modbus query to issue next, based on how many write and read requests are
' pending and whether the last query has to be repeated. The chosen type is kept in qt between
' calls, so each call to getNext starts from the previous answer, and setting Retry to True makes
' it return that same type again. Each member catches its own exceptions and reports them through
' errortrt with the HRESULT, the message and a context string.
Imports UC
Namespace Global.IXRIRIX
Friend Class ClassQueuesHandler

    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
    ''' <summary>
    ''' Last query type handed out; getNext reads and overwrites it, so it carries state from one
    ''' call to the next.
    ''' </summary>
    Dim qt As UCModbusNet.QueryTypes
    Private mvarRetry As Boolean
    Private ddsErrContext As String
    Private messageDDSErrContext As String

    Public Sub New()

        MyBase.New()

        Try
            ' Prefix of assembly name, version and type name that later catch blocks extend with
            ' the method name; if building it throws, the catch uses an empty prefix.
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
        Catch ex As Exception
            ddsErrContext = IIf(Not messageDDSErrContext Is Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Public Property Retry() As Boolean
        Get
            Try
                Retry = mvarRetry
            Catch ex As Exception
                Retry = False
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                mvarRetry = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    Public Function getNext(ByVal WriteBufferCount As Integer, ByVal ReadBufferCount As Integer) As UCModbusNet.QueryTypes

        Try
            ' The first call, while qt is still QueryNone, answers QueryLoop whatever the buffer
            ' counts are.
            If qt = UCModbusNet.QueryTypes.QueryNone Then
                qt = UCModbusNet.QueryTypes.QueryLoop
            ElseIf Not Retry Then
                ' Pending reads take precedence over pending writes: with 2 reads and 3 writes
                ' queued the answer is QueryRead.
                If ReadBufferCount > 0 Then
                    qt = UCModbusNet.QueryTypes.QueryRead
                ElseIf WriteBufferCount > 0 Then
                    qt = UCModbusNet.QueryTypes.Querywrite
                Else
                    ' With both buffers empty, qt moves to the next enum value but is clamped so
                    ' it never goes past QueryRead, where it then stays.
                    qt += 1
                    If qt > UCModbusNet.QueryTypes.QueryRead Then qt = UCModbusNet.QueryTypes.QueryRead
                End If
            End If
            Return qt

        Catch ex As Exception
            getNext = UCModbusNet.QueryTypes.QueryNone
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Function

End Class
End Namespace
