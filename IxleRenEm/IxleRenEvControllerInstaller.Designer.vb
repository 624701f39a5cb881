<System.ComponentModel.RunInstaller(True)> _
Partial Class IxleRenEvControllerInstaller
    Inherits System.Configuration.Install.Installer

    Friend WithEvents ServInstallerService As System.ServiceProcess.ServiceInstaller
    Friend WithEvents ServInstProcInst As System.ServiceProcess.ServiceProcessInstaller

End Class
