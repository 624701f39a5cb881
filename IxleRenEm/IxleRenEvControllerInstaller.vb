''' <summary>
''' Sets up installation of this assembly as a Windows service named after the assembly, running as
''' LocalSystem. It starts automatically, without delay, and depends on RpcSs, Winmgmt and
''' TermService. Before that, the constructor loads the shared registry settings and builds the
''' shared debug trace, with the product name as its event log source, so the installer can log its
''' own construction.
''' </summary>
Public Class IxleRenEvControllerInstaller

    Public Sub New()
        MyBase.New()
        'CA1020 Avoid namespaces and types with the same name
        _DbgTrace.RegSettings = New IxleRen.RegistrySettings
        _DbgTrace.RegSettings.ApplicationName = My.Application.Info.AssemblyName()
        _DbgTrace.RegSettings.Load()
        _DbgTrace.DbgTrace = New IxleRen.DebugTrace(_DbgTrace.RegSettings.Settings)
        _DbgTrace.DbgTrace.SetEventLogSource(My.Application.Info.ProductName)
        _DbgTrace.DbgTrace.Print("IxleRenEvControllerInstaller .ctor")
        'Flash Debug Trace
        Call _DbgTrace.DbgTrace.Print()
        Me.ServInstallerService = New ServiceProcess.ServiceInstaller
        Me.ServInstallerService.ServiceName = My.Application.Info.AssemblyName()
        Me.ServInstallerService.DelayedAutoStart = False
        Me.ServInstallerService.StartType = ServiceProcess.ServiceStartMode.Automatic
        Me.ServInstallerService.ServicesDependedOn = { _
        "RpcSs", _
        "Winmgmt", _
        "TermService" _
        }
        Me.ServInstProcInst = New ServiceProcess.ServiceProcessInstaller
        Me.ServInstProcInst.Account = ServiceProcess.ServiceAccount.LocalSystem
        Me.Installers.AddRange( _
        New System.Configuration.Install.Installer() { _
        Me.ServInstProcInst, _
        Me.ServInstallerService}) 'instace
    End Sub

End Class
