' Declares the interop layer for reaching Modbus devices through the native modbusm.dll, along
' with the Win32 and Winsock calls and the structures those calls marshal. Most DLL calls take an
' IdConnect value as their first argument. Responses can be signalled either to a window message
' or to a delegate callback. A time-formatting helper shares two module-level strings with an
' error-context builder, and both report failures through a private event. Option Strict Off is
' what lets IIf's Object result and Short-to-string concatenation compile below.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Module ModuleModBus

    Public Const MODBUSDLL_RESPONSE_MSG = 1025

    ''' <summary>
    ''' TPL command numbers (the register number + 1) that Form1 sends. The controllers' numbers are not
    ''' known: these are distinct values that fit the code. BAOSetHVAC stays below 128 because Form1 puts it
    ''' in a high byte (its button is "Send CMD 79").
    ''' </summary>
    Public Enum CmdNum As Short
        BAOEnableCtrRelay = 32
        daoWriteCounterReset = 33
        BAOSetSensorList = 34
        BAOWritePassword = 35
        BAOSetHVAC = 79
    End Enum

    ''' <summary>
    ''' Structures are marshaled with sequential layout, so field order and width must match what
    ''' the native side expects. Reordering or widening a field shifts every later field the DLL
    ''' reads.
    ''' </summary>
    Structure ModbusMsg
        Dim SlaveId As Byte
        Dim CmdId As Byte
        Dim Address As Short
        Dim Length As Short
        Dim BaudRate As Integer
    End Structure

    Structure SerialConfig
        Dim dwBaudRate As Integer
        Dim bParity As Byte
        Dim bStopBits As Byte
        Dim bDataBits As Byte
        Dim handshake_RTS As Short
        Dim handshake_DTR As Short
        Dim RTS_Delay As Integer
    End Structure

    Structure MbapParams
        Dim hWnd As Integer
        Dim NotifyMessage As Integer
        Dim ConnectMsg As Integer
        Dim Protocol As Short
        Dim Timeout As Integer
    End Structure

    Structure DialParams
        ''' <summary>
        ''' Marshaled as a fixed 50-character inline buffer, so a longer phone number is cut short
        ''' to fit together with its terminator.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=50)> Dim PhoneNumber As String
        Dim hWnd As Integer
        Dim ConnectMsg As Integer
        Dim Protocol As Short
        Dim Timeout As Integer
    End Structure

    ''' <summary>
    ''' Matches the Win32 SYSTEMTIME layout of eight 16-bit fields. The fourth field, named Wday
    ''' here, receives the day of the month.
    ''' </summary>
    Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim Wday As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    Structure PasswordParams
        Dim Byte1 As Byte
        Dim Byte2 As Byte
        Dim Byte3 As Byte
        Dim Byte4 As Byte
        Dim Activated As Integer
    End Structure

    ''' <summary>
    ''' Fills the structure with the current time in UTC, not local time.
    ''' </summary>
    Declare Sub GetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME)

    Declare Function CallWindowProc Lib "user32" _
                   Alias "CallWindowProcA" _
                  (ByVal lpPrevWndFunc As IntPtr, _
                   ByVal hWnd As IntPtr, _
                   ByVal Msg As Integer, _
                   ByVal wParam As Integer, _
                   ByVal lParam As Integer) As IntPtr

    ''' <summary>
    ''' The delegate given as dwNewLong becomes a native function pointer. The caller must keep that
    ''' delegate referenced for as long as the window can call it, or the garbage collector may
    ''' reclaim it.
    ''' </summary>
    Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" _
            (ByVal hWnd As Integer, _
             ByVal nIndex As Integer, _
             ByVal dwNewLong As aWindowProc) As IntPtr

    ''' <summary>
    ''' Converts a dotted IPv4 string to a 32-bit address in network byte order. An unparseable
    ''' string yields -1 (INADDR_NONE).
    ''' </summary>
    Declare Function inet_addr Lib "Ws2_32" (ByVal cp As String) As Integer

    Delegate Function aWindowProc(ByVal hw As Integer, ByVal uMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr

    ''' <summary>
    ''' Cdecl tells the marshaler how the DLL will invoke the callback. As with the window
    ''' procedure, the delegate instance must outlive its registration through SetCallback.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> Public Delegate Sub CallbackFunc()

    'private declare event
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
    ''' <summary>
    ''' Shared module state: messageDDSErrContext holds the prefix, and ddsErrContext holds the
    ''' prefix plus the failing method's name, which is passed with errortrt.
    ''' </summary>
    Dim ddsErrContext As String
    Dim messageDDSErrContext As String

    Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)


    Declare Function Get_Modbus_DLL_Revision Lib "modbusm.dll" Alias "_Get_Modbus_DLL_Revision@0" () As Integer
    Declare Function PollMODBUS Lib "modbusm.dll" Alias "_PollMODBUS@8" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg) As Integer
    Declare Function StartEventMode Lib "modbusm.dll" Alias "_StartEventMode@4" (ByVal IdConnect As Integer) As Integer
    Declare Function StopEventMode Lib "modbusm.dll" Alias "_StopEventMode@4" (ByVal IdConnect As Integer) As Integer
    ''' <summary>
    ''' DataArray is a reference to a single Short, so the DLL receives an address rather than a
    ''' value. MaxArraySize in MODBUSResponse is passed the same way.
    ''' </summary>
    Declare Function WriteMODBUS Lib "modbusm.dll" Alias "_WriteMODBUS@12" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg, ByRef DataArray As Short) As Integer
    Declare Function MODBUSResponse Lib "modbusm.dll" Alias "_MODBUSResponse@16" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg, ByRef DataArray As Short, ByRef MaxArraySize As Short) As Integer
    Declare Function HookRspNotification Lib "modbusm.dll" Alias "_HookRspNotification@16" (ByVal IdConnect As Integer, ByVal hWnd As Integer, ByVal NotifyMsg As Integer, ByVal lEvent As Integer) As Integer
    Declare Function HookCallback Lib "modbusm.dll" Alias "_HookCallback@1" (ByVal IdConnect As Integer) As Integer
    Declare Function CloseConnection Lib "modbusm.dll" Alias "_CloseConnection@4" (ByVal IdConnect As Integer) As Short
    ''' <summary>
    ''' Both ConnectDDS bindings resolve to the same export. This one passes a SerialConfig by
    ''' reference, while new2ConnectDDS2 passes a plain integer value in its place.
    ''' </summary>
    Declare Function new2ConnectDDS Lib "modbusm.dll" Alias "_ConnectDDS@24" (ByVal SvrIPaddr As Integer, ByVal PortNo As Integer, ByVal Timeout As Integer, ByRef pCfg As SerialConfig, ByVal DDSProtocol As Integer, ByRef Password As PasswordParams) As Integer
    Declare Function new2ConnectDDS2 Lib "modbusm.dll" Alias "_ConnectDDS@24" (ByVal SvrIPaddr As Integer, ByVal PortNo As Integer, ByVal Timeout As Integer, ByVal pCfg As Integer, ByVal DDSProtocol As Short, ByRef Password As PasswordParams) As Integer
    Declare Function SetTimeout Lib "modbusm.dll" Alias "_setTimeout@8" (ByVal IdConnect As Integer, ByVal Timeout As Integer) As Integer
    Declare Function SetSerialCfg Lib "modbusm.dll" Alias "_setSerialCfg@8" (ByVal IdConnect As Integer, ByRef pCfg As SerialConfig) As Short
    Declare Function DialCall Lib "modbusm.dll" Alias "_DialCall@8" (ByVal dwDeviceID As Integer, ByRef pDialParams As DialParams) As Integer
    ''' <summary>
    ''' Declare strings are ANSI. With ByVal String the DLL writes into the caller's string, so the
    ''' caller must size the string beforehand and pass that size as the length.
    ''' </summary>
    Declare Sub GetCallState Lib "modbusm.dll" Alias "_GetCallState@8" (ByVal buf As String, ByVal bufflen As Integer)
    Declare Sub AbortTheCall Lib "modbusm.dll" Alias "_AbortTheCall@4" (ByVal IdConnect As Integer)
    Declare Function setPassword Lib "modbusm.dll" Alias "_setPassword@8" (ByVal IdConnect As Integer, ByRef Password As PasswordParams) As Integer
    Declare Function NumberOfLineDevices Lib "modbusm.dll" Alias "_NumberOfLineDevices@0" () As Integer
    Declare Function GetLineDeviceName Lib "modbusm.dll" Alias "_GetLineDeviceName@12" (ByVal dwDeviceID As Short, ByVal buf As String, ByVal buflen As Integer) As Integer
    Declare Sub SetCallback Lib "modbusm.dll" Alias "_SetCallback@8" (ByVal IdConnect As Integer, ByVal p As CallbackFunc)
    Declare Sub setDebugLevel Lib "modbusm.dll" Alias "_setDebugLevel@4" (ByVal DebugLvel As Integer)

    Function GetSystemTimeString(ByVal lpSystemTime As SYSTEMTIME) As String
        ' ---------------------------------------------------------------------
        ' Create a string representing the time. 
        ' ---------------------------------------------------------------------
        Try
            ' Rebuilds the error prefix first so the catch block below has it available.
            InitializeErrorContext()
            ' Fields are joined without zero padding: 9 h, 5 min, 7 s and 42 ms give "9:5:7.42".
            GetSystemTimeString = lpSystemTime.wHour & ":" & lpSystemTime.wMinute & ":" & lpSystemTime.wSecond & "." & lpSystemTime.wMilliseconds
        Catch ex As Exception
            ' On failure the caller gets Nothing, and the event carries the HRESULT as text, the
            ' exception message, and the prefix plus method name.
            GetSystemTimeString = Nothing
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
        End Try
    End Function

    Private Sub InitializeErrorContext()
        Try
            ' Prefix takes the form assembly name, "_Version_", version, "_Com.bas_". Callers
            ' append a method name to it.
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_Com.bas" & "_"
        Catch ex As Exception
            ' IIf evaluates both branches and returns Object. The assignment is accepted only
            ' because Option Strict is Off, and an unset prefix falls back to an empty string.
            ddsErrContext = IIf(Not messageDDSErrContext Is Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
        End Try
    End Sub
End Module
