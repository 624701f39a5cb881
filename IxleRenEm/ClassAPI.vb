Imports System.Runtime.InteropServices

''' <summary>
''' The Win32 calls of the service: the console session, the sessions list, and starting a program
''' in a session and waiting for it (Windows x64 layouts).
''' </summary>
Public Class ClassAPI
    ''' <summary>
    ''' Passed to WaitForSingleObject as the timeout, this is 0xFFFFFFFF, which means wait with no
    ''' time limit.
    ''' </summary>
    Public Const INFINITE As Integer = -1
    ''' <summary>
    ''' WaitForSingleObject returns this when the handle is signalled; for a process handle, that
    ''' means the process has ended.
    ''' </summary>
    Public Const WAIT_OBJECT_0 As Integer = 0
    ''' <summary>
    ''' GetExitCodeProcess reports 259 while the process is still running; the controller also uses
    ''' it as the exit code before the real one is known.
    ''' </summary>
    Public Const STILL_ACTIVE As Integer = 259

    ''' <summary>
    ''' The members keep the native order, 0 through 9, because the State field is read from native
    ''' memory as an integer.
    ''' </summary>
    Public Enum WTS_CONNECTSTATE_CLASS
        WTSActive
        WTSConnected
        WTSConnectQuery
        WTSShadow
        WTSDisconnected
        WTSIdle
        WTSListen
        WTSReset
        WTSDown
        WTSInit
    End Enum

    ''' <summary>
    ''' On x64, Marshal.SizeOf gives 24 bytes: a 4-byte id, 4 bytes of padding, an 8-byte name
    ''' pointer, a 4-byte state and 4 bytes of padding. The name is read as an ANSI string, to match
    ''' the A entry point.
    ''' </summary>
    Private Structure WTS_SESSION_INFO
        Dim SessionID As Integer
        Dim pWinStationName As String
        Dim State As WTS_CONNECTSTATE_CLASS
    End Structure

    ''' <summary>
    ''' The strings marshal as ANSI pointers, to match CreateProcessAsUserA; cb must hold
    ''' Marshal.SizeOf of this structure before the call.
    ''' </summary>
    Public Structure STARTUPINFO
        Dim cb As Integer
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As IntPtr
        Dim hStdInput As IntPtr
        Dim hStdOutput As IntPtr
        Dim hStdError As IntPtr
    End Structure

    ''' <summary>
    ''' CreateProcessAsUser fills this in, and the caller then owns both handles and must close
    ''' them.
    ''' </summary>
    Public Structure PROCESS_INFORMATION
        Dim hProcess As IntPtr
        Dim hThread As IntPtr
        Dim dwProcessId As Integer
        Dim dwThreadId As Integer
    End Structure

    ''' <summary>
    ''' Visual Basic Declare statements record the last Win32 error, so callers can read it with
    ''' Marshal.GetLastWin32Error after a call returns 0.
    ''' </summary>
    Private Declare Function WTSGetActiveConsoleSessionId Lib "kernel32" () As Integer
    ''' <summary>
    ''' IntPtr.Zero selects the local server, and Version must be 1. On success the buffer written
    ''' to ppSessionInfo has to be released with WTSFreeMemory.
    ''' </summary>
    Private Declare Function WTSEnumerateSessions Lib "wtsapi32.dll" Alias "WTSEnumerateSessionsA" (ByVal hServer As IntPtr, ByVal Reserved As Integer, ByVal Version As Integer, ByRef ppSessionInfo As IntPtr, ByRef pCount As Integer) As Integer
    Private Declare Sub WTSFreeMemory Lib "wtsapi32.dll" (ByVal pMemory As IntPtr)
    ''' <summary>
    ''' On success phToken holds a primary token for the session's user, which the caller must
    ''' close.
    ''' </summary>
    Public Declare Function WTSQueryUserToken Lib "wtsapi32.dll" (ByVal SessionId As Integer, ByRef phToken As IntPtr) As Integer
    ''' <summary>
    ''' With lpApplicationName zero, the program is taken from the first token of lpCommandLine, so
    ''' a path that contains spaces must be quoted there.
    ''' </summary>
    Public Declare Function CreateProcessAsUser Lib "advapi32.dll" Alias "CreateProcessAsUserA" (ByVal hToken As IntPtr, ByVal lpApplicationName As IntPtr, ByVal lpCommandLine As String, ByVal lpProcessAttributes As IntPtr, ByVal lpThreadAttributes As IntPtr, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As IntPtr, ByVal lpCurrentDirectory As IntPtr, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    Public Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As IntPtr, ByRef lpExitCode As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As IntPtr, ByVal uExitCode As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer

    ''' <summary>
    ''' -1 (0xFFFFFFFF) when no session is at the console.
    ''' </summary>
    Public Shared Function GetActiveConsoleSessionId() As Integer
        Return WTSGetActiveConsoleSessionId()
    End Function

    Public Shared Function GetSessionsList() As String
        Dim pSessionInfo As IntPtr
        Dim Count As Integer
        If WTSEnumerateSessions(IntPtr.Zero, 0, 1, pSessionInfo, Count) = 0 Then
            Return "[WTSEnumerateSessions] Error" + vbCrLf + "GetLastWin32Error=" + Marshal.GetLastWin32Error().ToString()
        End If
        Dim StrRet As String = "<Sessions List> SessionId, WinStationName, State" + vbCrLf
        For i As Integer = 0 To Count - 1
            ' Entry i lies i strides past the start; with 24-byte entries, entry 2 begins at byte
            ' 48. PtrToStructure copies the name into a managed string.
            Dim Info As WTS_SESSION_INFO = CType(Marshal.PtrToStructure(pSessionInfo + i * Marshal.SizeOf(GetType(WTS_SESSION_INFO)), GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
            StrRet += " " + Info.SessionID.ToString() + ", " + Info.pWinStationName + ", " + Info.State.ToString() + vbCrLf
        Next
        ' The buffer is freed only after every entry has been copied out of it.
        WTSFreeMemory(pSessionInfo)
        Return StrRet
    End Function
End Class
