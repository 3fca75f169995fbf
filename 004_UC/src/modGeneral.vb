' Holds program-wide option flags and paths plus shared helpers. These convert between empty
' strings, DBNull and zero for database values, between dates and OLE Automation day numbers, and
' between byte buffers, zero-terminated strings and hex text. Most helpers call
' InitializeErrorContext first. On an exception they return Nothing or a default and raise
' errortrt with the HRESULT, the message, and a location made of the assembly prefix plus the
' method name. IIfNull0 chains IIfNull and IIfEmpty0, and StrCmpDate builds on IIfNull0.
Option Explicit On

Imports Microsoft.Win32


Public Module modGeneral


    Public optionDebugCom As Byte

    Public Declare Function timeGetTime Lib "winmm.dll" () As Long
    Public Declare Sub OutputDebugString Lib "kernel32" _
      Alias "OutputDebugStringA" (ByVal lpBuffer As String)


    Public optionCom_ShowCommands As Boolean
    Public OptionTPLChangedStop As Boolean
    Public OptionSpecialDays As Boolean
    Public OptionWaitNextPing As Integer
    Public optionCom_OldRelayCmd As Boolean
    Public optionisSQLServer As Boolean

    Public OptionPingTimeout As Long

    Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Long) As Long

    Public Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Dim ddsErrContext As String
    Dim messageDDSErrContext As String


    ''' <summary>
    ''' Recomputed on every call; if reading the assembly info fails, the error is reported under
    ''' this method's own name.
    ''' </summary>
    Private Sub InitializeErrorContext()
      Try
            messageDDSErrContext = My.Application.Info.AssemblyName + "_Version_" + My.Application.Info.Version.ToString + "_Com.bas_"
        Catch ex As Exception
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
        End Try
    End Sub


    Public Sub Pause(ByVal Seconds As Integer)

        Dim StopTime As Date

        Try
            InitializeErrorContext()
            StopTime = Now() ' Obtiene ahora.

            ' Polls the clock every 5 ms until Seconds have passed since the start; with zero or a
            ' negative value the condition is false at once and the sub returns.
            Do While Now() < DateAdd(DateInterval.Second, Seconds, StopTime)

                Sleep(5)
            Loop

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
        End Try
    End Sub

    Public Function IIfEmpty(ByVal st As String) As Object
        Try
            InitializeErrorContext()
            ' An empty string becomes DBNull so it can be stored as a database null. Because
            ' Nothing compares equal to "" in Visual Basic, a Nothing string becomes DBNull too.
            Return IIf(st = "", DBNull.Value, st)
        Catch ex As Exception
            IIfEmpty = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try
    End Function
    Public Function IIfEmpty0(ByVal st As String) As Object
        Try
            ' An empty or Nothing string becomes the integer 0, giving callers a numeric default;
            ' any other string is returned unchanged.
            Return IIf(st = "", 0, st)
        Catch ex As InvalidCastException
            Return st
        End Try
    End Function

    Public Function IIfNull(ByVal st As Object) As Object
        Try
            InitializeErrorContext()
            ' The reverse of IIfEmpty: DBNull becomes "" and any other value passes through.
            Return IIf(IsDBNull(st), "", st)
        Catch ex As Exception
            IIfNull = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try
    End Function


    Public Function IIfNull0(ByVal st As Object) As Object
        Try
            InitializeErrorContext()
            ' DBNull goes to "" through IIfNull and then to 0 through IIfEmpty0; a non-empty value
            ' comes back as a string, so 5 returns "5".
            Return IIfEmpty0(IIfNull(st))
        Catch ex As Exception
            IIfNull0 = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try
    End Function


    Public Function IIfTrue(ByVal B As Boolean) As Integer
        Try
            InitializeErrorContext()
            Return CInt(IIf(B, 1, 0))
        Catch ex As Exception
            IIfTrue = 0
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try
    End Function


    Public Function IsInt(ByVal B As Object) As Boolean
        On Error GoTo ErrPlace
        Dim aa As Integer

        ' If CInt fails, On Error jumps to ErrPlace and the result is False. CInt rounds, so 2.7
        ' gives True while "abc" gives False.
        aa = CInt(B)

        Return True
ErrPlace:
        IsInt = False

    End Function


    Public Function Date2Str(ByVal d As Date) As String
        Try
            InitializeErrorContext()
            ' The OLE Automation value is a Double of whole days plus the time of day as a
            ' fraction (6 a.m. adds 0.25). It becomes a String on return, using the current
            ' culture's decimal separator.
            Return d.ToOADate()

        Catch ex As Exception
            Date2Str = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try
    End Function


    Public Function Str2Date(ByVal s As String) As Date
        Try
            Dim SepD As String
            InitializeErrorContext()
            If Not IsNumeric(s) Then

                ' Formatting 0.5 yields "0.5" or "0,5" depending on culture, so the second
                ' character is the current decimal separator. Swapping "." for it lets a day
                ' number written with a dot parse where the comma is the separator.
                SepD = Mid(0.5, 2, 1)
                s = Replace(s, ".", SepD)

            End If

            'A number is the OLE Automation day count that Date2Str writes
            If IsNumeric(s) Then Return Date.FromOADate(CDbl(s))
            ' Text that is still not numeric after the swap is parsed by CDate as an ordinary date
            ' string.
            Return CDate(s)

        Catch ex As Exception
            Str2Date = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try
    End Function

    Public Function Byte2Str(ByVal Str() As Byte) As String
        Dim ContByte As Long
        Dim ST As String
    
        Try
            InitializeErrorContext()
            ST = ""
            For ContByte = 0 To UBound(Str)
                ' A Byte cannot be negative, so this stops at the first zero byte, as in a C-style
                ' buffer; each byte before it becomes one character through Chr.
                If Str(ContByte) <= 0 Then Exit For
                ST = ST + Chr(Str(ContByte))
            Next
            Return ST
        Catch ex As Exception
            Byte2Str = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try
    End Function

    Public Function Byte2ByteStr(ByVal Str() As Byte, Optional ByVal length As Long = 0) As String
        Dim ContByte As Long
        Dim ST As String
        Dim Car As String
        Try
            InitializeErrorContext()
            ST = ""
            ' length is the last index read, not a count: 0 means the whole array, and length 3
            ' reads four bytes.
            If length = 0 Then length = UBound(Str)

            For ContByte = 0 To length
                ' Each byte becomes exactly two hex digits, high nibble then low, so 10 gives "0A"
                ' and 255 gives "FF".
                Car = Hex(Str(ContByte) \ 16) + Hex(Str(ContByte) Mod 16)

                ST = ST + Car

            Next
            Return ST
        Catch ex As Exception
            Byte2ByteStr = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try

    End Function
    Public Function ByteStr2Byte(ByVal ByteStr As String, ByRef buffer() As Byte) As Long
        Dim I As Long
        Try
            InitializeErrorContext()

            ' Reads the text two characters at a time as hex, so "0AFF" sets buffer(0)=10 and
            ' buffer(1)=255. The caller must size buffer beforehand, and the return value is the
            ' character count (4 here), not the byte count.
            For I = 1 To Len(ByteStr) / 2
                buffer(I - 1) = CType("&H" & Mid(ByteStr, 1 + (I - 1) * 2, 2), Byte)
            Next
            Return Len(ByteStr)
        Catch ex As Exception
            ByteStr2Byte = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try

    End Function
    Public Function StrCmpDate(ByVal Date1 As Object, ByVal Date2 As Object) As Integer
        Try
            InitializeErrorContext()
            ' DateDiff counts seconds from Date2 to Date1, so the result is positive when Date1 is
            ' later: two dates 90 seconds apart give 90 or -90.
            Return CInt(DateDiff("s", CDate(IIfNull0(Date2)), CDate(IIfNull0(Date1))))
        Catch ex As Exception
            StrCmpDate = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try

    End Function

    Function MyByte2Str(ByVal Str() As Byte, Optional ByVal length As Long = 0) As String
        Dim ContByte As Long
        Dim ST As String

        Try
            InitializeErrorContext()
            ST = ""
            If length = 0 Then length = UBound(Str)
            For ContByte = 0 To length
                ' Unlike Byte2Str, a zero byte is skipped rather than ending the string, so bytes
                ' after it are still read; length follows the same last-index rule as
                ' Byte2ByteStr.
                ST = ST + CStr(IIf(Str(ContByte) = 0, "", Chr(Str(ContByte))))

            Next
            Return ST
        Catch ex As Exception
            MyByte2Str = Nothing
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try

    End Function

    Sub MyStr2Byte(ByVal st As String, ByRef ByteArray() As Byte)
        Dim I As Long
        Try
            InitializeErrorContext()
            ' If the buffer's upper bound is below the string length, it is replaced by one with
            ' Len(st)+2 elements. Otherwise the existing buffer is kept and zeroed, so no old
            ' bytes remain after the terminator.
            If UBound(ByteArray) < Len(st) Then
                ReDim ByteArray(Len(st) + 1)
            Else

                For I = 0 To UBound(ByteArray)
                    ByteArray(I) = 0
                Next
            End If
            ' Writes one character code per character, then a terminating zero at index Len(st);
            ' "AB" written into a 3-element buffer gives 65, 66, 0.
            For I = 0 To Len(st) - 1
                ByteArray(I) = (Asc(Mid(st, I + 1, 1)))
            Next
            ByteArray(Len(st)) = 0

        Catch ex As Exception
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try

    End Sub


    Public localFolder As String
    Public INIFILE As String
End Module
