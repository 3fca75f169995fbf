''' <summary>
''' Stores an integer result and a string key in m_result and m_Key, and marks the instance as
''' EventType.TPLErrorLoop through the inherited EventValue. Any exception in the constructor
''' becomes an errortrt event; the location prefix falls back to an empty string when
''' messageDDSErrContext was never assigned.
''' </summary>
Friend Class TPLErrorLoopclass
    Inherits SimpleEventClass

    Friend m_result As Integer
    Friend m_Key As String

#Region "Events"
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
#End Region

    Private ddsErrContext As String
    Private messageDDSErrContext As String


    Public Sub New(ByVal result As Integer, ByVal Key As String)
        Try
            Me.messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
            m_Key = Key
            m_result = result
            EventValue = EventType.TPLErrorLoop

        Catch ex As Exception
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

End Class
