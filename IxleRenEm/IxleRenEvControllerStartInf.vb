''' <summary>
''' What each new controller is started with: the session program beside the service's exe, the
''' desktop it runs on, and the service's trace pipe, which is named after the service whose
''' settings the shared trace holds.
''' </summary>
Public Class IxleRenEvControllerStartInf
    Public ReadOnly ProgramPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(IxleRenEvControllerStartInf).Assembly.Location), "IxleRenEvSession.exe")
    Public ReadOnly Desktop As String = "WinSta0\Default"
    Public ReadOnly TracePipeName As String = _DbgTrace.RegSettings.ApplicationName
End Class
