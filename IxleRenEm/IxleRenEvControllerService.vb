''' <summary>
''' The service, named after its assembly. It serves the trace pipe, named after the service, that
''' the session programs take their settings from and print through, and keeps one controller per
''' console session.
''' </summary>
Public Class IxleRenEvControllerService
    Inherits ServiceProcess.ServiceBase

    Private TracePipe As IxleRen.ClassNamedPipe
    Private Controllers As IxleRenEvControllerCollection

    ''' <summary>
    ''' Runs the service dispatcher, which calls OnStart and OnStop.
    ''' </summary>
    Public Shared Sub Main()
        ServiceProcess.ServiceBase.Run(New IxleRenEvControllerService)
    End Sub

    Public Sub New()
        ' Matches the service name the installer registers.
        Me.ServiceName = GetType(IxleRenEvControllerService).Assembly.GetName().Name
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' RegSettings must exist before the collection is created, because
        ' IxleRenEvControllerStartInf reads the trace pipe name from it.
        _DbgTrace.RegSettings = New IxleRen.RegistrySettings
        _DbgTrace.RegSettings.ApplicationName = Me.ServiceName
        _DbgTrace.RegSettings.Load()
        _DbgTrace.DbgTrace = New IxleRen.DebugTrace(_DbgTrace.RegSettings.Settings)
        _DbgTrace.DbgTrace.SetEventLogSource(Me.ServiceName)
        ' This pipe name is the TracePipeName passed to every session program.
        TracePipe = New IxleRen.ClassNamedPipe(Me.ServiceName)
        AddHandler TracePipe.Called, AddressOf TracePipe_Called
        ' A pipe failure is only logged, and the service keeps starting.
        If TracePipe.WaitInit() = False Then
            _DbgTrace.DbgTrace.Print("[ClassNamedPipe] Error" + vbCrLf + TracePipe.InitErr, EventLogEntryType.Error)
        End If
        ' The collection starts polling the console session in its constructor.
        Controllers = New IxleRenEvControllerCollection
        _DbgTrace.DbgTrace.Print(Me.ServiceName + " OnStart")
    End Sub

    Protected Overrides Sub OnStop()
        Controllers.Dispose()
        TracePipe.Dispose()
        _DbgTrace.DbgTrace.Print(Me.ServiceName + " OnStop")
        'Flash Debug Trace
        Call _DbgTrace.DbgTrace.Print()
    End Sub

    Private Sub TracePipe_Called(ByVal strIn As String, ByRef strOut As String)
        Const PrintCmd As String = "DebugTrace.Print|"
        ' Requests that match neither command leave strOut unchanged.
        If strIn = "GetRegSettings" Then
            strOut = "GetRegSettings=" + IxleRen.RegistrySettings.SerializeBySoap(_DbgTrace.RegSettings.Settings)
        ElseIf strIn.StartsWith(PrintCmd, StringComparison.Ordinal) Then
            _DbgTrace.DbgTrace.Print(New IxleRen.DebugTracePrintData(strIn.Substring(PrintCmd.Length)))
        End If
    End Sub
End Class
