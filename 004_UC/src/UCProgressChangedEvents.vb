' Progress-change arguments that also carry an arbitrary payload object. The constructor passes
' percentage and user state to the base class and keeps the payload for the read-only Data
' property. It also builds an error-context prefix from the assembly name, version and type name,
' used when failures are reported through the private errortrt event.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Friend Class UCProgressChangedEvents
    Inherits ProgressChangedEventArgs


    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Private aObject As Object

    Dim ddsErrContext As String 'chaine contenant les infos debugs de la dll

    Dim messageDDSErrContext As String 'chaine contenant les infos genériques de debugs de la dll

    Public Sub New(ByVal data As Object, ByVal progressPercentage As Integer, ByVal UserState As Object)
        MyBase.New(progressPercentage, UserState)
        Try
            ' The prefix has the form AssemblyName_Version_<version>_<type name>_, and the failing
            ' method's name is appended to it.
            Me.messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" _
                                    & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
            aObject = data
        Catch oExcept As Exception
            ' IIf avoids a Nothing prefix if the failure happened before the prefix was built.
            ddsErrContext = IIf(Me.messageDDSErrContext Is Nothing, "", messageDDSErrContext) & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(CStr(Err.Number), Err.Description, ddsErrContext)
        End Try
    End Sub


    Public ReadOnly Property Data() As Object
        Get
            Try
                Return aObject
            Catch oExcept As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(Marshal.GetHRForException(oExcept).ToString, oExcept.Message, ddsErrContext)
                Return Nothing
            End Try
        End Get
    End Property
End Class
