Imports System.ServiceProcess
Imports IxleRenEm

''' <summary>
''' Shares the xUnit collection "Service" with ServiceTests, so these tests never run in parallel
''' with the tests that start a live service instance.
''' </summary>
<Collection("Service")>
Public Class InstallerTests

    <Fact>
    Public Sub InstallerDescribesTheService()
        Dim Inst As New IxleRenEvControllerInstaller
        Dim Proc As ServiceProcessInstaller = Inst.Installers.OfType(Of ServiceProcessInstaller).Single()
        Dim Serv As ServiceInstaller = Inst.Installers.OfType(Of ServiceInstaller).Single()
        Assert.Equal(ServiceAccount.LocalSystem, Proc.Account)
        Assert.Equal(GetType(IxleRenEvControllerInstaller).Assembly.GetName().Name, Serv.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, Serv.StartType)
        Assert.False(Serv.DelayedAutoStart)
        ' xUnit compares the arrays element by element, so the installer must list these three
        ' dependencies in exactly this order.
        Assert.Equal({"RpcSs", "Winmgmt", "TermService"}, Serv.ServicesDependedOn)
    End Sub

End Class
