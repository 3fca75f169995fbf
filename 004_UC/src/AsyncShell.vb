' Waits on another Windows process, found by its process id, and returns that process's exit code,
' or -1 when the process cannot be opened or an exception is caught. WaitOnProgram opens a handle
' with OpenProcess. It then either waits a bounded time with WaitForSingleObject or polls
' GetExitCodeProcess, and closes the handle before returning. Failures are reported through the
' errortrt event, using a location string that InitializeErrorContext prepares first.
Option Explicit On

Imports System.Runtime.InteropServices
Module AsyncShell

    ''' <summary>
    ''' EXIT_CODE_ERROR (-1) is what WaitOnProgram returns when it cannot open the process or
    ''' catches an exception.
    ''' </summary>
    Private Enum BasicExitCodes

        EXIT_CODE_ERROR = -1
        EXIT_CODE_SUCCESS = 0
        EXIT_CODE_TERMINATED = 1

    End Enum


    Private Declare Function OpenProcess Lib "kernel32" ( _
                        ByVal dwDesiredAccess As Integer, _
                        ByVal bInheritHandle As Integer, _
                        ByVal dwProcessId As Integer) As IntPtr

    Private Declare Function GetExitCodeProcess Lib "kernel32" ( _
                        ByVal hProcess As IntPtr, _
                        ByRef lpExitCode As Integer) As Integer

    Private Declare Function WaitForSingleObject Lib "kernel32" ( _
                        ByVal hHandle As IntPtr, _
                        ByVal dwMilliseconds As Integer) As Integer

    Public Declare Function CloseHandle Lib "Kernel32" ( _
                        ByVal hObject As IntPtr) As Integer


    Const PROCESS_ALL_ACCESS = &H1F0FFF

    Const WAIT_FAILED = -1

    ''' <summary>
    ''' GetExitCodeProcess reports this code while the process is still running, and the polling
    ''' loop keys on it.
    ''' </summary>
    Const STILL_ACTIVE = 259


    Public Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Dim ddsErrContext As String
    Dim messageDDSErrContext As String

    ''' <summary>
    ''' Builds the assembly name and version prefix that each catch block joins with its own method
    ''' name for the location argument of errortrt.
    ''' </summary>
    Private Sub InitializeErrorContext()
        Try
            messageDDSErrContext = My.Application.Info.AssemblyName + "_Version_" + My.Application.Info.Version.ToString + "_Com.bas_"
        Catch ex As Exception
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)
        End Try
    End Sub
    Public Function WaitOnProgram(idProg As Long, Optional WaitDead As Boolean = False) As Long
        Dim hProgram As IntPtr
        Dim exitCode As Integer
        Dim lngResult As Integer

        Try
            InitializeErrorContext()
            hProgram = OpenProcess(PROCESS_ALL_ACCESS, 0, idProg)
            ' No such process, or no access to it
            If hProgram = IntPtr.Zero Then Return BasicExitCodes.EXIT_CODE_ERROR

            ' With WaitDead the wait is bounded: after 5000 ms WaitForSingleObject returns anyway,
            ' and if the process is still running the exit code read next is STILL_ACTIVE (259).
            If WaitDead Then
                lngResult = WaitForSingleObject(hProgram, 5000)

                ' WAIT_FAILED and EXIT_CODE_ERROR are both -1, so a failed wait returns the same
                ' value as a failed open.
                If (lngResult = WAIT_FAILED) Then
                    exitCode = WAIT_FAILED
                Else
                    GetExitCodeProcess(hProgram, exitCode)
                End If

            Else

                ' Wait until process has terminated...
                GetExitCodeProcess(hProgram, exitCode)

                ' Polls without sleeping and ends only once GetExitCodeProcess reports a code
                ' other than STILL_ACTIVE.
                Do While exitCode = STILL_ACTIVE
                    GetExitCodeProcess(hProgram, exitCode)
                Loop
            End If

            CloseHandle(hProgram)
            WaitOnProgram = exitCode
        Catch ex As Exception
            WaitOnProgram = BasicExitCodes.EXIT_CODE_ERROR
            ddsErrContext = messageDDSErrContext + System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, ddsErrContext)

        End Try
    End Function

End Module
