''' <summary>
''' Wraps a ClassEventToRaise in m_event. Unlike the other classes here, it takes its EventType from
''' the caller rather than fixing one, so one class can carry several event kinds. Constructor
''' failures raise errortrt with the HRESULT, the message and an assembly, version, type and method
''' location string.
''' </summary>
Friend Class TPLGenericEventClass
    Inherits SimpleEventClass

    Friend m_event As ClassEventToRaise

#Region "Events"
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
#End Region

    Private ddsErrContext As String
    Private messageDDSErrContext As String

    Public Sub New(ByVal myEvent As ClassEventToRaise, ByVal myEventType As EventType)
        Try
            Me.messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
            m_event = myEvent
            EventValue = myEventType

        Catch ex As Exception
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

End Class
