''' <summary>
''' Captures an error number, description and context string, all as text, and tags the instance as
''' EventType.ErrorTrt. Its three fields follow the order of the errortrt event's parameters:
''' number, description, location. A failure inside its own constructor is reported through that
''' private errortrt event, not through a new errortrtClass instance.
''' </summary>
Friend Class errortrtClass
    Inherits SimpleEventClass

    Friend m_DDSContext As String
    Friend m_Number As String
    Friend m_Description As String

#Region "Events"
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
#End Region

    Private ddsErrContext As String
    Private messageDDSErrContext As String

    Public Sub New(ByVal Number As String, ByVal Description As String, ByVal DDSContext As String)
        Try
            Me.messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"

            m_Number = Number
            m_Description = Description
            m_DDSContext = DDSContext

            EventValue = EventType.ErrorTrt

        Catch ex As Exception
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

End Class
