Imports System.Runtime.InteropServices

''' <summary>
''' One controller: the session program started in a session, which serves its own control pipe
''' (CtrlPipeName), and a pipe of the controller's on which the program reports the end of the
''' session as "ENDSESSION|wParam|lParam".
''' </summary>
Public Class IxleRenEvController
    ''' <summary>
    ''' Raised from WaitProc's background thread once the process has ended.
    ''' </summary>
    Public Event Process_Exited(ByVal sender As IxleRenEvController)
    Public Event Process_EndSession(ByVal sender As IxleRenEvController, ByVal wParam As Integer, ByVal lParam As Integer)

    ''' <summary>
    ''' Shared by all instances and incremented atomically, so two controllers for the same session
    ''' in one service process still get different pipe names.
    ''' </summary>
    Private Shared CtrlPipeCount As Integer = 0
    Private ReadOnly TestWaitTime As Integer = 10000

    Private IntSessionId As Integer
    Private StrCtrlPipeName As String
    Private StrConstructorErr As String = ""
    Private BlnIsActive As Boolean = False
    ''' <summary>
    ''' Stays STILL_ACTIVE until WaitProc reads the real exit code.
    ''' </summary>
    Private IntExitCode As Integer = ClassAPI.STILL_ACTIVE
    Private ProcInfo As ClassAPI.PROCESS_INFORMATION
    Private WithEvents EndSessionPipe As IxleRen.ClassNamedPipe

    Public Sub New(ByVal SessionId As Integer, ByVal StartInf As IxleRenEvControllerStartInf)
        IntSessionId = SessionId
        ' For example, trace pipe "Svc", session 2, process 1234 and a third controller give
        ' "Svc_Ctrl_2_1234_3".
        StrCtrlPipeName = StartInf.TracePipeName + "_Ctrl_" + SessionId.ToString() + "_" + _
            Process.GetCurrentProcess().Id.ToString() + "_" + Threading.Interlocked.Increment(CtrlPipeCount).ToString()
        Dim hToken As IntPtr
        Try
            ' Created before the process starts, because its name is passed on the command line.
            EndSessionPipe = New IxleRen.ClassNamedPipe(StrCtrlPipeName + "_EndSession")
            If EndSessionPipe.WaitInit() = False Then
                Throw New Exception("[ClassNamedPipe] Error" + vbCrLf + EndSessionPipe.InitErr)
            End If
            If ClassAPI.WTSQueryUserToken(SessionId, hToken) = 0 Then
                Throw New Exception(Win32Err("WTSQueryUserToken"))
            End If
            Dim SI As New ClassAPI.STARTUPINFO
            SI.cb = Marshal.SizeOf(SI)
            SI.lpDesktop = StartInf.Desktop
            Dim CmdLine As String = """" + StartInf.ProgramPath + """ " + StrCtrlPipeName + " " + _
                StartInf.TracePipeName + " " + EndSessionPipe.PipeName
            ' There are no inherited handles and no creation flags. A zero environment and a zero
            ' directory make the child use the service's own environment and current directory.
            Dim Ret As Integer = ClassAPI.CreateProcessAsUser(hToken, IntPtr.Zero, CmdLine, IntPtr.Zero, IntPtr.Zero, _
                0, 0, IntPtr.Zero, IntPtr.Zero, SI, ProcInfo)
            If Ret = 0 Then
                Throw New Exception(Win32Err("CreateProcessAsUser") + vbCrLf + "CommandLine=" + CmdLine)
            End If
            ' The program is ready once its pipe answers the built-in TEST.
            Dim Watch As Stopwatch = Stopwatch.StartNew()
            ' The reply is upper-cased, so the comparison ignores case.
            Do Until IxleRen.ClassNamedPipe.CommunicatePipe(StrCtrlPipeName, ControlChars.NullChar + "TEST").ToUpper = "TEST=OK"
                ' The 100 ms wait on the process handle doubles as the poll delay. The loop gives
                ' up if the process ends or 10 s pass without an answer.
                If ClassAPI.WaitForSingleObject(ProcInfo.hProcess, 100) = ClassAPI.WAIT_OBJECT_0 OrElse Watch.ElapsedMilliseconds > TestWaitTime Then
                    Throw New Exception("[IxleRenEvController.New] Error" + vbCrLf + "SessionID=" + SessionId.ToString() + vbCrLf + _
                        "CtrlPipeName=" + StrCtrlPipeName + " does not answer TEST")
                End If
            Loop
            ' Only set after TEST succeeds, so a failed start leaves an inactive instance.
            BlnIsActive = True
            Dim WaitThread As New Threading.Thread(AddressOf WaitProc)
            WaitThread.IsBackground = True
            ' A background thread does not keep the service process alive.
            WaitThread.Start()
        Catch ex As Exception
            ' The constructor never throws, so callers check IsActive and ConstructorErr instead.
            StrConstructorErr = ex.Message
            If ProcInfo.hProcess <> IntPtr.Zero Then
                ' BlnIsActive is still False here, so Dispose will not send END, and the process
                ' is ended directly with exit code 1.
                ClassAPI.TerminateProcess(ProcInfo.hProcess, 1)
            End If
            Dispose()
        Finally
            ' The token is closed on both the success path and the failure path.
            If hToken <> IntPtr.Zero Then ClassAPI.CloseHandle(hToken)
        End Try
    End Sub

    ''' <summary>
    ''' Must be called straight after the failing API, before any other call can overwrite the last
    ''' error.
    ''' </summary>
    Private Function Win32Err(ByVal FuncName As String) As String
        Return "[" + FuncName + "] Error" + vbCrLf + "SessionID=" + IntSessionId.ToString() + vbCrLf + _
            "GetLastWin32Error=" + Marshal.GetLastWin32Error().ToString()
    End Function

    Private Sub WaitProc()
        ' Any result other than WAIT_OBJECT_0 leaves IsActive and ExitCode unchanged and raises no
        ' event.
        If ClassAPI.WaitForSingleObject(ProcInfo.hProcess, ClassAPI.INFINITE) <> ClassAPI.WAIT_OBJECT_0 Then
            Exit Sub
        End If
        ClassAPI.GetExitCodeProcess(ProcInfo.hProcess, IntExitCode)
        ' Cleared before the event is raised, so handlers already see the controller as inactive.
        BlnIsActive = False
        RaiseEvent Process_Exited(Me)
    End Sub

    Private Sub EndSessionPipe_Called(ByVal strIn As String, ByRef strOut As String) Handles EndSessionPipe.Called
        ' For example, "ENDSESSION|1|0" gives wParam 1 and lParam 0. Any other shape leaves strOut
        ' unchanged and raises nothing.
        Dim Parts() As String = strIn.Split("|"c)
        If Parts.Length = 3 AndAlso Parts(0) = "ENDSESSION" Then
            strOut = "ENDSESSION=OK"
            RaiseEvent Process_EndSession(Me, CInt(Parts(1)), CInt(Parts(2)))
        End If
    End Sub

    Public ReadOnly Property SessionId() As Integer
        Get
            Return IntSessionId
        End Get
    End Property

    Public ReadOnly Property PId() As Integer
        Get
            Return ProcInfo.dwProcessId
        End Get
    End Property

    Public ReadOnly Property CtrlPipeName() As String
        Get
            Return StrCtrlPipeName
        End Get
    End Property

    Public ReadOnly Property ExitCode() As Integer
        Get
            Return IntExitCode
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return BlnIsActive
        End Get
    End Property

    Public ReadOnly Property ConstructorErr() As String
        Get
            Return StrConstructorErr
        End Get
    End Property

    ''' <summary>
    ''' Ends the program through its pipe's built-in END, then the controller's own pipe, and
    ''' closes the process handles.
    ''' </summary>
    Public Sub Dispose()
        ' END is sent only while the program is known to be running.
        If BlnIsActive = True Then
            IxleRen.ClassNamedPipe.CommunicatePipe(StrCtrlPipeName, ControlChars.NullChar + "END")
            BlnIsActive = False
        End If
        If EndSessionPipe IsNot Nothing Then EndSessionPipe.Dispose()
        If ProcInfo.hThread <> IntPtr.Zero Then ClassAPI.CloseHandle(ProcInfo.hThread)
        If ProcInfo.hProcess <> IntPtr.Zero Then ClassAPI.CloseHandle(ProcInfo.hProcess)
        ' Zeroing the handles makes a second Dispose skip the CloseHandle calls.
        ProcInfo.hThread = IntPtr.Zero
        ProcInfo.hProcess = IntPtr.Zero
    End Sub
End Class
