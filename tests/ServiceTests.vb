Imports System.Text.RegularExpressions
Imports IxleRenEm
Imports Microsoft.Win32

''' <summary>
''' The service as mono-service runs it, under a name of each test's own, with sessions 1 and 2
''' laid out in the Win32 stand-in and session 1 at the console.
''' </summary>
<Collection("Service")>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Exposes the protected OnStart and OnStop so that each test can drive the service lifecycle
    ''' directly, without a service control manager.
    ''' </summary>
    Private Class Service
        Inherits IxleRenEvControllerService

        Public Sub StartNow()
            OnStart(Nothing)
        End Sub

        Public Sub StopNow()
            OnStop()
        End Sub
    End Class

    ''' <summary>
    ''' The first eight hex digits of a new GUID give each test instance its own service name, and
    ''' with it its own registry key under Services.
    ''' </summary>
    Private ReadOnly Svc As New Service With {.ServiceName = "IxleRenEmTest" & Guid.NewGuid().ToString("N").Substring(0, 8)}
    Private ReadOnly LogPath As String = IO.Path.GetTempFileName()
    Private ReadOnly Controllers As IxleRenEvControllerCollection

    ''' <summary>
    ''' The order matters here: the trace settings are saved and the session files are written
    ''' before StartNow, so they are in place when the service starts. Session 1 is at the console
    ''' first.
    ''' </summary>
    Public Sub New()
        ' The tests themselves hold pool threads while they wait; the service's timers need more.
        Threading.ThreadPool.SetMinThreads(16, 16)
        Dim Reg As New RegistrySettings With {.ApplicationName = Svc.ServiceName}
        Reg.Settings = New RegistrySettings.SettingsData With {
            .TraceLogEnable = True, .TraceLogPath = LogPath, .TraceLogMaxSize = 1024 * 1024, .TraceLogFilter = {}}
        Reg.Save()
        IO.Directory.CreateDirectory(IO.Path.Combine(Win32Stub.Dir, "session"))
        IO.File.WriteAllText(IO.Path.Combine(Win32Stub.Dir, "session", "1"), "Console")
        IO.File.WriteAllText(IO.Path.Combine(Win32Stub.Dir, "session", "2"), "RDP-Tcp#0")
        SetConsole(1)
        Svc.StartNow()
        ' Reads the private Controllers field by reflection. Renaming that field breaks every test
        ' in this class at construction.
        Controllers = CType(GetType(IxleRenEvControllerService).GetField("Controllers", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Svc), IxleRenEvControllerCollection)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Svc.StopNow()
        ' Passing False makes the delete quiet if the key is already gone.
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\" & Svc.ServiceName, False)
    End Sub

    Private Shared Sub SetConsole(ByVal SessionId As Integer)
        IO.File.WriteAllText(IO.Path.Combine(Win32Stub.Dir, "console"), SessionId.ToString())
    End Sub

    ''' <summary>
    ''' Polls the trace file every 100 ms until the pattern matches and gives up after 20 s. ReadLog
    ''' opens the file with FileShare.ReadWrite, so it can read while the service keeps writing.
    ''' </summary>
    Private Function WaitForLog(ByVal Pattern As String) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Do Until Regex.IsMatch(TraceTests.ReadLog(LogPath), Pattern)
            If Watch.ElapsedMilliseconds > 20000 Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Waits for a line such as "ON -&gt; 1(4321) :MOUSEEVENT_ON=OK". Single then throws unless
    ''' exactly one active controller belongs to that session.
    ''' </summary>
    Private Function ActiveOn(ByVal SessionId As Integer) As IxleRenEvController
        Assert.True(WaitForLog("ON -> " & SessionId & "\(\d+\) :MOUSEEVENT_ON=OK"))
        Return Controllers.Items.Single(Function(C) C.IsActive AndAlso C.SessionId = SessionId)
    End Function

    <Fact>
    Public Sub SessionChangeTurnsControllersOffAndOn()
        Dim First As IxleRenEvController = ActiveOn(1)
        SetConsole(2)
        Assert.True(WaitForLog("OFF -> 1\(" & First.PId & "\) :MOUSEEVENT_OFF=OK"))
        ActiveOn(2)
        ' After the console moves to session 2, session 1's controller has only received
        ' MOUSEEVENT_OFF and is still counted as active.
        Assert.Equal({1, 2}, Controllers.Items.Where(Function(C) C.IsActive).Select(Function(C) C.SessionId).OrderBy(Function(S) S))
    End Sub

    <Fact>
    Public Sub ExitedProgramIsDroppedAndStartedAgain()
        Dim First As IxleRenEvController = ActiveOn(1)
        Process.GetProcessById(First.PId).Kill()
        Assert.True(WaitForLog("PId=" & First.PId & "\r\nExitCode=0x89"))
        ' The negative lookahead rejects the killed program's PId, so only a line from a newly
        ' started program matches.
        Assert.True(WaitForLog("ON -> 1\((?!" & First.PId & "\))\d+\) :MOUSEEVENT_ON=OK"))
        Assert.DoesNotContain(First, Controllers.Items)
    End Sub

    <Fact>
    Public Sub SessionWithoutUserTokenGivesInactiveController()
        ' Session 7 has no file in the Win32Stub folder. The test expects the token query to fail
        ' with error 1008, recorded in ConstructorErr, and the controller to stay inactive.
        Dim Ctrler As New IxleRenEvController(7, New IxleRenEvControllerStartInf)
        Assert.False(Ctrler.IsActive)
        Assert.Contains("[WTSQueryUserToken] Error", Ctrler.ConstructorErr)
        Assert.Contains("GetLastWin32Error=1008", Ctrler.ConstructorErr)
    End Sub

    <Fact>
    Public Sub EndSessionStopsTheRetryTimer()
        Dim First As IxleRenEvController = ActiveOn(1)
        ' The session program forwards this to the controller. lParam -2147483648 is expected in
        ' the log as 0x80000000, which is its 32-bit two's-complement hex.
        Assert.Equal("ENDSESSION=OK", ClassNamedPipe.CommunicatePipe(First.CtrlPipeName, "ENDSESSION|1|-2147483648"))
        Assert.True(WaitForLog("sender.SessionId=1\r\nwParam=0x1, lParam=0x80000000\r\nTimerCheckProc is Stopped"))
    End Sub

    <Fact>
    Public Sub RemoteTracePrintsIntoTheServiceLog()
        ' Built from the service name, this trace prints remotely. The log is expected to show the
        ' test's method name, one more line, and then the message.
        Dim Remote As New DebugTrace(Svc.ServiceName)
        Remote.Print("remote print")
        Assert.True(WaitForLog("RemoteTracePrintsIntoTheServiceLog.*\r\n.*\r\nremote print"))
    End Sub

End Class
