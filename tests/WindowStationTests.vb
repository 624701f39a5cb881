''' <summary>
''' Lays out window stations as folders under the Win32Stub winsta directory, with desktops as
''' subfolders. The listings come back sorted, desktops are joined as station\desktop, and an
''' unknown station gives Nothing.
''' </summary>
Public Class WindowStationTests

    <Fact>
    Public Sub ListsStationsAndDesktopsOfTheTree()
        For Each D As String In {"WinSta0/Default", "WinSta0/Winlogon", "Service-0x0-3e7$"}
            IO.Directory.CreateDirectory(IO.Path.Combine(Win32Stub.Dir, "winsta", D))
        Next
        Dim Ws As New ClassWindowStation
        Assert.Equal({"Service-0x0-3e7$", "WinSta0"}, Ws.GetWindowStations(False))
        Assert.Equal({"Service-0x0-3e7$", "WinSta0\Default", "WinSta0\Winlogon"}, Ws.GetWindowStations(True))
        Assert.Equal({"Default", "Winlogon"}, Ws.GetDesktops("WinSta0"))
        Assert.Null(Ws.GetDesktops("NoSuchStation"))
    End Sub

End Class
