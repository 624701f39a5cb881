Imports System.IO
Imports System.Runtime.CompilerServices

Public Class TraceTests

    ''' <summary>
    ''' Builds the trace directly from SettingsData, so the registry is not touched.
    ''' </summary>
    Private Shared Function NewTrace(ByVal Path As String, ByVal Enable As Boolean, ByVal MaxSize As Integer, ParamArray Filter() As String) As DebugTrace
        Return New DebugTrace(New RegistrySettings.SettingsData With {
            .TraceLogEnable = Enable, .TraceLogPath = Path, .TraceLogMaxSize = MaxSize, .TraceLogFilter = Filter})
    End Function

    Friend Shared Function ReadLog(ByVal Path As String) As String
        Using R As New StreamReader(New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return R.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' NoInlining keeps each helper as a frame of its own. The filters are expected to match the
    ''' calling method's name: "+Keep" lets it in, "-KeepNot" shuts out its namesake, and
    ''' "#KeepStack" adds a stack trace.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub PrintFromKeep(ByVal T As DebugTrace, ByVal Msg As String)
        T.Print(Msg)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub PrintFromKeepNot(ByVal T As DebugTrace, ByVal Msg As String)
        T.Print(Msg)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub PrintFromKeepStack(ByVal T As DebugTrace, ByVal Msg As String)
        T.Print(Msg)
    End Sub

    <Fact>
    Public Sub TextLogTakesWhatTheFiltersLetIn()
        Dim Path As String = IO.Path.GetTempFileName()
        Dim T As DebugTrace = NewTrace(Path, True, 0, "+Keep", "-KeepNot", "#KeepStack")
        PrintFromKeep(T, "msg-kept")
        ' The test method itself matches no "+" filter, so its Information print is left out. The
        ' Error print below is expected regardless.
        T.Print("msg-not-let-in")
        PrintFromKeepNot(T, "msg-kept-out")
        T.Print("msg-error", EventLogEntryType.Error)
        PrintFromKeepStack(T, "msg-stack")
        Dim Log As String = ReadLog(Path)
        Assert.Contains("msg-kept", Log)
        Assert.DoesNotContain("msg-not-let-in", Log)
        Assert.DoesNotContain("msg-kept-out", Log)
        Assert.Contains("msg-error", Log)
        ' Exactly one stack-trace block is expected, and it must follow msg-stack.
        Assert.Equal(1, Log.Split({"<StackTrace List>"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<StackTrace List>" & vbCrLf, Log.Substring(Log.IndexOf("msg-stack")))
    End Sub

    <Fact>
    Public Sub DisabledTraceStillPrintsErrors()
        Dim EventDir As String = Path.Combine(Win32Stub.Dir, "eventlog")
        ' With this variable, Mono's EventLog writes entries as files under EventDir. It is
        ' cleared again afterwards so other tests are not affected.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventDir)
        ' Trace disabled with no path: an Information print is expected to be dropped, while an
        ' Error print reaches the event log under the source set below.
        Dim T As DebugTrace = NewTrace("", False, 0)
        T.SetEventLogSource("IxleRenTraceTest")
        T.Print("msg-info")
        T.Print("msg-error", EventLogEntryType.Error)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
        Dim Entries As String = String.Concat(Directory.GetFiles(EventDir, "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
        Assert.DoesNotContain("msg-info", Entries)
        Assert.Contains("msg-error", Entries)
        Assert.Contains("Source: IxleRenTraceTest", Entries)
    End Sub

    <Fact>
    Public Sub TextLogIsCutToItsLastHalfPastTheFloor()
        Dim Path As String = IO.Path.GetTempFileName()
        Dim T As DebugTrace = NewTrace(Path, True, 1000)
        T.Print("FIRST" & New String("a"c, 60000))
        ' The 60000-character first print is kept whole, far above the configured 1000.
        Assert.True(New FileInfo(Path).Length > 60000)
        T.Print("LAST" & New String("b"c, 60000))
        Dim Log As String = ReadLog(Path)
        ' After the second print the log is expected to be exactly 51200 characters, half of
        ' 102400 and not of 1000. Cutting from the front removes FIRST.
        Assert.Equal(102400 \ 2, Log.Length)
        Assert.DoesNotContain("FIRST", Log)
        ' Each print is expected to end with vbCrLf followed by Environment.NewLine.
        Assert.EndsWith(New String("b"c, 100) & vbCrLf & Environment.NewLine, Log)
    End Sub

End Class
