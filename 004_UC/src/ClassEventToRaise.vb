' Holds the details of one event to be raised as a settable bag of values: its RaiseTypes kind,
' message ID, raise key, a payload of Short values, a result, a controller address, a message
' length, a location and an error number. Each property accessor wraps its single field read or
' write in Try/Catch. On an exception it raises the private errortrt event with the HRESULT text,
' the exception message and a context string, so no accessor lets the exception reach its caller.
' The context prefix is built once in the constructor, and each accessor appends its own method
' name to it. No property checks its value or relates it to another; the data setter is the only
' one that copies its input.
Option Explicit On 
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")> _
    Friend Class ClassEventToRaise
    ''' <summary>
    ''' The numbering starts at 1, so an unset EventType field, which defaults to 0, matches no
    ''' named member.
    ''' </summary>
    Public Enum RaiseTypes
        TPLWriteDone = 1
        TPLLoopOK = 2
        TPLChanged = 3
        TPLErrorLoop = 4
        NeedPolling = 5
        GotEvent = 6
        AlarmOnBus2 = 7
        ErrorEvent = 8
        DC = 9
        DebugSent = 10
        UCDebugInfo = 11
        TPLLoopPosition = 12
    End Enum

    ''' <summary>
    ''' Every accessor's Catch block reports through this event, passing the HRESULT as a decimal
    ''' string, the exception message and ddsErrContext as the location.
    ''' </summary>
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Private mvarCtrAddress As Byte 'local copy
    Private mvarMsgLength As Byte 'local copy
    Private mvarResult As Long   'local copy
    ''' <summary>
    ''' Holds a separate copy of the array made in the data setter, not the caller's array itself.
    ''' </summary>
    Private pData() As Short
    Private mvarRaiseKey As String 'local copy
    Private mvarMsgID As String
    Private mvarEventType As RaiseTypes
    Private mvarLocation As String
    Private mvarErrorNumber As String
    ''' <summary>
    ''' Rebuilt on each failure as the prefix plus the failing method's name; it holds only the most
    ''' recent failure's context.
    ''' </summary>
    Private ddsErrContext As String
    ''' <summary>
    ''' Set once in the constructor in the form AssemblyName_Version_x.y.z.w_TypeName_, with the
    ''' trailing underscore there so a method name can be appended directly.
    ''' </summary>
    Private messageDDSErrContext As String
    Public Sub New()

        MyBase.New()
        Try
            ' Me.ToString returns the type's full name here, because the class does not override
            ' ToString.
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
        Catch ex As Exception
            ' If building the prefix failed, messageDDSErrContext is still Nothing, so an empty
            ' string is used in its place and the context becomes just the constructor's method
            ' name.
            ddsErrContext = IIf(Not IsNothing(messageDDSErrContext), messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
        End Try

    End Sub

    Public Property EventType() As RaiseTypes
        Get
            Try
                EventType = mvarEventType
            Catch ex As Exception
                ' This default is returned only when the read fails; callers then get 0, which is
                ' not a named RaiseTypes value.
                EventType = CType(0, RaiseTypes)
                ' Inside a property, GetCurrentMethod.Name gives the accessor's compiled name,
                ' such as get_EventType or set_EventType, so the context shows both the property
                ' and the direction.
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As RaiseTypes)
            Try
                mvarEventType = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Like RaiseKey, Location and ErrorNumber, this stores the string as given; Nothing and empty
    ''' strings are accepted without a check.
    ''' </summary>
    Public Property MsgID() As String
        Get
            Try
                MsgID = mvarMsgID
            Catch ex As Exception
                MsgID = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                mvarMsgID = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property
    Public Property RaiseKey() As String
        Get
            Try
                RaiseKey = mvarRaiseKey
            Catch ex As Exception
                RaiseKey = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                mvarRaiseKey = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    Public Property data() As Short()
        Get
            Try
                ' The stored array is returned by reference, so element changes made through the
                ' returned array alter this object's payload.
                data = pData
            Catch ex As Exception
                data = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value() As Short)
            Try
                ' For a source array with UBound 2, this sizes pData to indices 0 through 2. If
                ' Value is Nothing, UBound throws; the Catch then reports the error and pData
                ' keeps its earlier contents.
                ReDim pData(UBound(Value))
                Dim i As Int32
                ' The copy goes element by element, so later changes to the caller's array do not
                ' reach pData.
                For i = LBound(pData) To UBound(pData)
                    pData(i) = Value(i)
                Next
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' In VB.NET, Long is 64-bit, so the full range of Int64 is stored without being narrowed.
    ''' </summary>
    Public Property Result() As Long
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.Result
            Try
                Result = mvarResult
            Catch ex As Exception
                Result = 0
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Long)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.Result = 5
            Try
                mvarResult = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Byte limits the address to 0 through 255; a wider value fails at the caller's conversion,
    ''' before this setter runs.
    ''' </summary>
    Public Property CtrAddress() As Byte
        Get
            Try
                CtrAddress = mvarCtrAddress
            Catch ex As Exception
                CtrAddress = 0
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Byte)
            Try
                mvarCtrAddress = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Stored on its own and never compared with the length of data, so the two can disagree.
    ''' </summary>
    Public Property MsgLength() As Byte
        Get
            Try
                MsgLength = mvarMsgLength
            Catch ex As Exception
                MsgLength = 0
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As Byte)
            Try
                mvarMsgLength = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    Public Property Location() As String
        Get
            Try
                Location = mvarLocation
            Catch ex As Exception
                ' As in the other string getters, Nothing is the fallback only if the field read
                ' fails; a location that was never set also reads as Nothing.
                Location = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                mvarLocation = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property

    Public Property ErrorNumber() As String
        Get
            Try
                ErrorNumber = mvarErrorNumber
            Catch ex As Exception
                ErrorNumber = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' The error number is kept as a string, matching the string HRESULT text that
                ' errortrt passes, so no numeric parsing takes place.
                mvarErrorNumber = Value
            Catch ex As Exception
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
            End Try
        End Set
    End Property
End Class
