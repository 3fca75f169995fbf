' Holds the state of one query. This includes its type from UCModbusNet.QueryTypes, a result code,
' retry and reconnect flags, the answer words, and the read and write buffers it works on. Each
' property reads or writes a backing field inside a Try block. Its Catch raises the private
' errortrt event with the exception's HRESULT as text, its message, and a location made from the
' constructor's prefix plus the current method name. writeParams starts as a fresh
' ClassWriteOnceBuff, while Params stays Nothing until a caller assigns it.
Option Explicit On

Friend Class ClassSynchronQuery
    Public qType As UCModbusNet.QueryTypes

    Public Result As Integer
    Public nbRetry As Integer '21 july 2011
    Public ToRetry As Boolean
    Public Reconnect As Boolean '22 june 2011
    Public Answered As Boolean 'set by Notification once Result and AnswerData hold the answer
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Private mvarParams As ClassLoopBuff
    Private mvarWriteParams As New ClassWriteOnceBuff
    Private pAnswerData() As Short

    Private ddsErrContext As String
    Private messageDDSErrContext As String
    Public Sub New()
        'DDS management
        Try
            ' The prefix is the assembly name, its version and this object's ToString text, each
            ' followed by an underscore; every Catch below appends its method name to it.
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & ToString & "_"
        Catch ex As System.Exception
            ' If building the prefix failed it may still be Nothing, so an empty string is used in
            ' its place before the method name is appended.
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
        End Try
    End Sub

    Public Property Params() As ClassLoopBuff
        Get
            Try
                Params = mvarParams
            Catch ex As System.Exception
                Params = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As ClassLoopBuff)
            Try
                mvarParams = Value
            Catch ex As System.Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Set
    End Property
    Public Property writeParams() As ClassWriteOnceBuff
        Get
            Try
                writeParams = mvarWriteParams
            Catch ex As System.Exception
                writeParams = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As ClassWriteOnceBuff)
            Try
                mvarWriteParams = Value
            Catch ex As System.Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Reading returns the stored array itself, so changes the caller makes to that array show up
    ''' here; only the setter copies.
    ''' </summary>
    Public Property AnswerData() As Short()
        Get
            Try
                AnswerData = pAnswerData
            Catch ex As System.Exception
                AnswerData = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Short())
            Dim i As Integer
            Try
                ' The setter copies element by element into a new array sized to Value's upper
                ' bound, so Value(0 To 3) gives four stored words and later edits to the caller's
                ' array don't reach AnswerData. If Value is Nothing, UBound throws, the Catch
                ' raises errortrt and the previous answer stays in place.
                ReDim pAnswerData(UBound(Value))
                For i = LBound(pAnswerData) To UBound(pAnswerData)
                    pAnswerData(i) = Value(i)
                Next i
            Catch ex As System.Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Set
    End Property
End Class
