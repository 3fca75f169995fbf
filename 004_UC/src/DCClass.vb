''' <summary>
''' Holds a single string in m_str and tags the instance as EventType.DC through the inherited
''' EventValue. If the constructor throws, it raises errortrt with the exception's HRESULT as text,
''' its message, and a location joining assembly name, version, type name and current method name.
''' </summary>
Friend Class DCClass
    Inherits SimpleEventClass

    Friend m_str As String

#Region "Events"
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
#End Region

    Private ddsErrContext As String
    Private messageDDSErrContext As String

    Public Sub New(ByVal str As String)
        Try
            Me.messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
            m_str = str
            EventValue = EventType.DC

        Catch ex As Exception
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

End Class
