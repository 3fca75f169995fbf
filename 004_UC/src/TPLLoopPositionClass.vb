''' <summary>
''' Records a string key and an integer position in m_Key and m_position, then tags the instance as
''' EventType.TPLLoopPosition through the inherited EventValue. If anything in the constructor
''' throws, Marshal.GetHRForException turns the exception into an HRESULT string, which errortrt
''' reports with the message and a location.
''' </summary>
Friend Class TPLLoopPositionClass
    Inherits SimpleEventClass

    Friend m_Key As String
    Friend m_position As Integer

#Region "Events"
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
#End Region

    Private ddsErrContext As String
    Private messageDDSErrContext As String

    Public Sub New(ByVal Key As String, ByVal position As Integer)
        Try
            Me.messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"

            m_Key = Key
            m_position = position

            EventValue = EventType.TPLLoopPosition

        Catch ex As Exception
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try
    End Sub

End Class
