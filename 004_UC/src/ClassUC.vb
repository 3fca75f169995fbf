' Pairs a Key string with a UCModbusNet instance, an integer window handle and a delegate of type
' UCModbusNet.aWndProc, so the four values are stored and looked up together. Every property is a
' plain read or write of its backing field, wrapped in the same Try/Catch pattern. On read the
' Catch sets a fallback value, Nothing or 0. It also raises the private errortrt event with the
' HRESULT as text, the message, and a location built from the constructor's prefix and the method
' name.
Option Explicit On

Friend Class ClassUC
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Public Key As String 'id of the uc
    Private mvarUC As UCModbusNet
    Private mvarhWnd As Integer
    Private mvarlpPrevWndProc As UCModbusNet.aWndProc

    Private ddsErrContext As String
    Private messageDDSErrContext As String
    Public Sub New()
        'DDS management
        Try
            ' Builds the location prefix from the assembly name, its version and this object's
            ' ToString text, separated by underscores, for use by every Catch in the class.
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & ToString & "_"
        Catch ex As System.Exception
            ' The prefix may be Nothing when the line above failed, hence the fallback to an empty
            ' string before the method name is added.
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodInfo.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the delegate by reference; this class never calls it, it only hands it back to whoever
    ''' reads the property.
    ''' </summary>
    Public Property lpPrevWndProc() As UCModbusNet.aWndProc
        Get
            Try
                lpPrevWndProc = mvarlpPrevWndProc
            Catch ex As System.Exception
                lpPrevWndProc = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As UCModbusNet.aWndProc)
            Try
                mvarlpPrevWndProc = Value
            Catch ex As System.Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' 0 is both the value before any assignment and the fallback the getter's Catch returns.
    ''' </summary>
    Public Property hWnd() As Integer
        Get
            Try
                hWnd = mvarhWnd
            Catch ex As System.Exception
                hWnd = 0
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                mvarhWnd = Value
            Catch ex As System.Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Set
    End Property
    Public Property UC() As UCModbusNet
        Get
            Try
                ' Both branches return the same field, so the getter yields mvarUC whether or not
                ' it holds an object, including Nothing before the setter is first called.
                If IsReference(mvarUC) Then
                    UC = mvarUC
                Else
                    UC = mvarUC
                End If
            Catch ex As System.Exception
                UC = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As UCModbusNet)
            Try
                mvarUC = Value
            Catch ex As System.Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodInfo.GetCurrentMethod.Name
                RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
            End Try
        End Set
    End Property


End Class
