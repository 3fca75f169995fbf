''' <summary>
''' Event payload that carries a message and the NetID integer, and tags itself as UCDebugInfo
''' through the inherited EventValue. The constructor also builds an error-context prefix from the
''' assembly name, the version and the object's ToString text. If construction throws, the private
''' errortrt event is raised with the HRESULT, the message and that prefix plus the method name.
''' </summary>
Friend Class UCDebugInfoClass
    Inherits SimpleEventClass

    Private Delegate Sub errortrtEventHandler(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
    Private Event errortrt As errortrtEventHandler
    Friend m_Message As String
    Friend m_NetID As Integer
    Private weldavikErrContext As String
    Private messageWELDAVIKErrContext As String

    Public Sub New(ByVal Message As String, ByVal NetID As Integer)
        Try
            Me.messageWELDAVIKErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & ToString() & "_"
            m_NetID = NetID
            m_Message = Message
            EventValue = EventType.UCDebugInfo
        Catch ex As Exception
            weldavikErrContext = CStr(IIf(Not messageWELDAVIKErrContext Is Nothing, messageWELDAVIKErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name)
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)

        End Try
    End Sub

End Class
