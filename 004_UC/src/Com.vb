' Conversion and validation helpers for hexadecimal, decimal and binary text, plus the ErrorTrt
' exception type. Hex2Dec and Binaire handle one hex digit at a time and recurse on the prefix for
' longer strings, and Ascii builds on Hex2Dec. Every helper except Zero first calls
' InitializeErrorContext to refresh a shared location prefix. On any exception those helpers
' return 0, False or Nothing and raise the module's errortrt event with that prefix plus the
' method name, instead of throwing. Zero works differently and reports its failures by throwing
' ErrorTrt.
Option Explicit On

Friend Module COM

    ''' <summary>
    ''' Raised by each catch block in this module in place of rethrowing. ErrorNumber is the
    ''' exception's HRESULT as text, and location is the context prefix followed by the failing
    ''' method's name. Module events are shared, so one attached handler receives failures from
    ''' every caller.
    ''' </summary>
    Public Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    ''' <summary>
    ''' Holds the location string for the failure being reported. Each catch overwrites it just
    ''' before raising errortrt, so all callers share it.
    ''' </summary>
    Dim weldavikErrContext As String

    ''' <summary>
    ''' Prefix made of the assembly name and version, rebuilt by InitializeErrorContext on every
    ''' call of the helpers below.
    ''' </summary>
    Dim messageWELDAVIKErrContext As String
    Private Sub InitializeErrorContext()
        Try
            messageWELDAVIKErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & "Com.bas" & "_"
        Catch ex As Exception
            ' If building the prefix itself failed, the prefix may still be Nothing, so an empty
            ' string is used in its place before this method's name is appended.
            weldavikErrContext = CStr(IIf(Not messageWELDAVIKErrContext Is Nothing, messageWELDAVIKErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name)
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)

        End Try
    End Sub
    Public Function Hex2Dec(ByVal H As String) As Double
        Try
            InitializeErrorContext()

            ' Empty or whitespace-only input yields 0 before the digit table is checked; the
            ' Select below compares the untrimmed string.
            If Trim(H) = "" Then Hex2Dec = 0 : Exit Function

            ' A single hex digit of either case maps straight to its value; a string of several
            ' characters matches no case and falls to Case Else.
            Select Case (H)
                Case "0"
                    Hex2Dec = 0
                Case "1"
                    Hex2Dec = 1
                Case "2"
                    Hex2Dec = 2
                Case "3"
                    Hex2Dec = 3
                Case "4"
                    Hex2Dec = 4
                Case "5"
                    Hex2Dec = 5
                Case "6"
                    Hex2Dec = 6
                Case "7"
                    Hex2Dec = 7
                Case "8"
                    Hex2Dec = 8
                Case "9"
                    Hex2Dec = 9
                Case "A", "a"
                    Hex2Dec = 10
                Case "B", "b"
                    Hex2Dec = 11
                Case "C", "c"
                    Hex2Dec = 12
                Case "D", "d"
                    Hex2Dec = 13
                Case "E", "e"
                    Hex2Dec = 14
                Case "F", "f"
                    Hex2Dec = 15
                Case Else
                    ' A single character that is not a hex digit, such as "G", counts as 0 instead
                    ' of failing.
                    If Len(H) = 1 Then
                        Hex2Dec = 0
                    Else
                        ' Value of all but the last character times 16, plus the last digit: "1F"
                        ' gives 16 * 1 + 15 = 31, and "2A0" gives 16 * 42 + 0 = 672. Recursion
                        ' depth grows with the string length.
                        Hex2Dec = 16 * Hex2Dec(Mid(H, 1, Len(H) - 1)) + Hex2Dec(Mid(H, Len(H), 1))
                    End If
            End Select
        Catch ex As Exception
            ' Any exception yields 0 and is reported through errortrt, not thrown.
            Hex2Dec = 0
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function

    Public Function Dec2Hex(ByVal H As String) As String
        Dim Dec As Double, Reste As Double
        Try
            InitializeErrorContext()
            ' Decimal strings shorter than 10 characters go straight to Hex$. Longer ones are
            ' split by 16, so the high part is converted separately and the low digit is appended.
            If Len(H) < 10 Then
                Dec2Hex = Hex$(CDbl(H))
            Else
                ' Example: "4294967296" gives Dec = 268435456 and Reste = 0, so the result is
                ' Hex$(268435456) = "10000000" followed by "0", which is "100000000".
                Dec = Int(CDbl(H) / 16)
                ' For whole-number input, Reste is the fractional part of the division, so Reste *
                ' 16 is the remainder 0 to 15 and adds exactly one hex digit.
                Reste = CDbl(H) / 16 - Dec
                Dec2Hex = Hex$(CDbl(Dec)) & Hex$(Reste * 16)
            End If
        Catch ex As Exception
            ' Non-numeric text makes CDbl throw; the result is then Nothing and the failure goes
            ' to errortrt.
            Dec2Hex = Nothing
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function
    'Convert hex string to char (string)
    Public Function Ascii(ByVal H As String) As String
        Try
            InitializeErrorContext()

            ' Example: "41" becomes 65 and then "A". Empty input gives 0 from Hex2Dec, so Chr(0)
            ' is returned; any code that Chr rejects ends in the catch with Nothing.
            Ascii = Chr(Hex2Dec(H))
        Catch ex As Exception
            Ascii = Nothing
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function
    'Convert hex string to binary string
    Public Function Binaire(ByVal s As String) As String
        Try

            InitializeErrorContext()

            ' Only uppercase A to F are matched here, unlike Hex2Dec; a lowercase letter or any
            ' other single character becomes "0000".
            Select Case (s)
                Case "0"
                    Binaire = "0000"
                Case "1"
                    Binaire = "0001"
                Case "2"
                    Binaire = "0010"
                Case "3"
                    Binaire = "0011"
                Case "4"
                    Binaire = "0100"
                Case "5"
                    Binaire = "0101"
                Case "6"
                    Binaire = "0110"
                Case "7"
                    Binaire = "0111"
                Case "8"
                    Binaire = "1000"
                Case "9"
                    Binaire = "1001"
                Case "A"
                    Binaire = "1010"
                Case "B"
                    Binaire = "1011"
                Case "C"
                    Binaire = "1100"
                Case "D"
                    Binaire = "1101"
                Case "E"
                    Binaire = "1110"
                Case "F"
                    Binaire = "1111"
                Case Else
                    If Len(s) = 1 Then
                        Binaire = "0000"
                    Else
                        ' Joins the bits of the prefix and of the last digit: "3F" gives "0011" &
                        ' "1111" = "00111111". An empty string also reaches here, where Mid with
                        ' length -1 throws and the result is Nothing.
                        Binaire = Binaire(Mid(s, 1, Len(s) - 1)) + Binaire(Mid(s, Len(s), 1))
                    End If
            End Select
        Catch ex As Exception
            Binaire = Nothing
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function
    'Convert binary string to Hex string
    Public Function Hexa(ByVal s As String) As String
        Try
            InitializeErrorContext()

            ' Default for any input not listed below, so unrecognised strings or strings of
            ' several groups, such as "00011111", return an empty string rather than Nothing.
            Hexa = ""
            Select Case s
                ' Two-bit forms are accepted for the values 0 to 3 alongside the four-bit groups;
                ' each call converts only one group.
                Case "0000", "00"
                    Hexa = "0"
                Case "0001", "01"
                    Hexa = "1"
                Case "0010", "10"
                    Hexa = "2"
                Case "0011", "11"
                    Hexa = "3"
                Case "0100"
                    Hexa = "4"
                Case "0101"
                    Hexa = "5"
                Case "0110"
                    Hexa = "6"
                Case "0111"
                    Hexa = "7"
                Case "1000"
                    Hexa = "8"
                Case "1001"
                    Hexa = "9"
                Case "1010"
                    Hexa = "A"
                Case "1011"
                    Hexa = "B"
                Case "1100"
                    Hexa = "C"
                Case "1101"
                    Hexa = "D"
                Case "1110"
                    Hexa = "E"
                Case "1111"
                    Hexa = "F"
            End Select
        Catch ex As Exception
            Hexa = Nothing
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function
    'zero fonction
    Public Function Zero(ByVal s As Object, Optional ByVal Length As Integer = 0) As String
        On Error GoTo errorHandler
        Dim Ctrl As String
        ' An omitted or 0 length means pad to two characters; a string already at or past the
        ' length is returned unchanged.
        If Length = 0 Then Length = 2
        Ctrl = s
        ' Example: Zero("5") gives "05", and Zero(7, 4) gives "0007".
        Do While Len(Ctrl) < Length
            Ctrl = "0" & Ctrl
        Loop
        Zero = Ctrl

        Exit Function
errorHandler:
        ' Unlike the other helpers, failures here are thrown as ErrorTrt with the Err number, the
        ' description and the partly padded string, so callers must catch it.
        Throw New ErrorTrt(Str(Err.Number), Err.Description, "Com Zero st= " & Ctrl & " Length = " & CStr(Length))
        Resume Next
    End Function
    'IsHexDigit fonction
    Public Function IsHexDigit(ByVal KeyAscii As Integer) As Boolean
        Try
            InitializeErrorContext()

            ' Accepts code 8 (backspace) and the character codes of '0'-'9', 'A'-'F' and 'a'-'f';
            ' for example, 71 ('G') returns False.
            If KeyAscii = 8 Or (KeyAscii >= 48 And KeyAscii <= 57) Or (KeyAscii >= 97 And KeyAscii <= 102) Or (KeyAscii >= 65 And KeyAscii <= 70) Then
                IsHexDigit = True
            Else
                IsHexDigit = False
            End If
        Catch ex As Exception
            IsHexDigit = False
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function
    'IsDigit fonction
    Public Function IsDigit(ByVal KeyAscii As Integer) As Boolean
        Try
            InitializeErrorContext()

            ' Same test as IsHexDigit without the letter ranges: backspace (8) and '0'-'9' (48 to
            ' 57).
            If KeyAscii = 8 Or (KeyAscii >= 48 And KeyAscii <= 57) Then
                IsDigit = True
            Else
                IsDigit = False
            End If
        Catch ex As Exception
            IsDigit = False
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function
    'BinaryNot fonction
    Public Function BinaryNot(ByVal s As String) As String
        Try
            InitializeErrorContext()

            Dim k As Integer
            Dim Ctrl As String
            Ctrl = ""
            ' Characters other than '0' and '1' are dropped, so "10a1" gives "010", which is
            ' shorter than the input.
            For k = 1 To Len(s)
                If Mid(s, k, 1) = "0" Then Ctrl = Ctrl & "1"
                If Mid(s, k, 1) = "1" Then Ctrl = Ctrl & "0"
            Next
            BinaryNot = Ctrl
        Catch ex As Exception
            BinaryNot = Nothing
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function
    'BinaryOr fonction
    Public Function BinaryOr(ByVal s As String, ByVal s2 As String) As String
        Try
            InitializeErrorContext()

            Dim k As Integer
            Dim Ctrl As String
            BinaryOr = ""
            ' Inputs of unequal length give an empty string without any bits being compared.
            If Len(s) <> Len(s2) Then Exit Function
            Ctrl = ""
            ' Bitwise OR per position: "0101" and "0011" give "0111". A position where either
            ' string holds something other than '0' or '1' adds nothing.
            For k = 1 To Len(s)
                If Mid(s, k, 1) = "0" And Mid(s2, k, 1) = "0" Then Ctrl = Ctrl & "0"
                If Mid(s, k, 1) = "0" And Mid(s2, k, 1) = "1" Then Ctrl = Ctrl & "1"
                If Mid(s, k, 1) = "1" And Mid(s2, k, 1) = "0" Then Ctrl = Ctrl & "1"
                If Mid(s, k, 1) = "1" And Mid(s2, k, 1) = "1" Then Ctrl = Ctrl & "1"
            Next
            BinaryOr = Ctrl
        Catch ex As Exception
            BinaryOr = Nothing
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, weldavikErrContext)
        End Try
    End Function

End Module
#Region "My Application Specific Error Trapping Class"

''' <summary>
''' Exception thrown by Zero that carries an error number, a description and a location as strings.
''' All three are set only through the constructor and are exposed read-only.
''' </summary>
Public Class ErrorTrt
    ' Inherits from the base application exception class.
    Inherits System.ApplicationException
    Private m_Num As String
    Public ReadOnly Property Num() As String
        Get
            ' Provide read access only to this property.
            On Error Resume Next
            Return m_Num
        End Get
    End Property
    Private m_ErrDescription As String
    Public ReadOnly Property ErrDescription() As String
        Get
            ' Provide read access only to this property.
            On Error Resume Next
            Return m_ErrDescription
        End Get
    End Property

    Private m_WELDAVIKContext As String
    Public ReadOnly Property WELDAVIKContext() As String
        Get
            On Error Resume Next
            Return m_WELDAVIKContext
        End Get
    End Property

    Public Sub New(ByVal Num As String, ByVal ErrDescription As String, ByVal WELDAVIKContext As String)
        On Error Resume Next
        m_Num = Num
        m_ErrDescription = ErrDescription
        m_WELDAVIKContext = WELDAVIKContext
    End Sub
End Class

#End Region
