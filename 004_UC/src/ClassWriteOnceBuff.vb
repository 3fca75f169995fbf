' Carries one write request: the words to write, a ClassLoopBuff describing the target, and an ID,
' retry count, baud rate and reconnect flag that callers set directly. Both properties guard a
' backing field with Try/Catch. The Catch raises the private errortrt event with the HRESULT as
' text, the message, and a location built from the constructor's prefix plus the method name.
Option Explicit On

Public Class ClassWriteOnceBuff
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Private pData() As Short
    ''' <summary>
    ''' Created together with the object, so Params is not Nothing unless a caller assigns Nothing.
    ''' </summary>
    Private mvarParams As New ClassLoopBuff

    Private ddsErrContext As String
    Private messageDDSErrContext As String
    Public ID As Object
    Public nbRetry As Integer '21 july 2011
    Public AtBaudRate As Integer   '4th Aout 2011
    Public Reconnect As Boolean '22 june 2011

    Public Sub New()
        'DDS management
        Try
            ' The prefix is the assembly name, its version and this object's ToString text joined
            ' with underscores.
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & ToString & "_"
        Catch ex As System.Exception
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

    Public Property data() As Short()
        Get
            Try
                ' Returns the stored array itself, not a copy, so edits by the reader change this
                ' request's data.
                data = pData
            Catch ex As System.Exception
                data = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Short())
            Dim i As Integer
            Try
                ' Copies Value into a new array sized to its upper bound, so Value(0 To 5) gives
                ' six words and the caller can reuse its own array afterwards. A Nothing Value
                ' throws in UBound, the Catch raises errortrt and the old data is kept.
                ReDim pData(UBound(Value))
                For i = LBound(pData) To UBound(pData)
                    pData(i) = Value(i)
                Next i
            Catch ex As System.Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Set
    End Property
End Class
