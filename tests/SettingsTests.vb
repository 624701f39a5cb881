Imports Microsoft.Win32

Public Class SettingsTests

    <Fact>
    Public Sub SoapRoundTripKeepsEveryField()
        ' The filter entries use the +, - and # prefixes, so the round trip is checked on a string
        ' array as well as on the scalar fields.
        Dim Data As New RegistrySettings.SettingsData With {
            .TraceLogEnable = True, .TraceLogPath = "/tmp/trace.log",
            .TraceLogMaxSize = 204800, .TraceLogFilter = {"+Foo", "-Bar", "#Baz"}}
        ' Only the round trip is checked. The result must equal the input field by field.
        Dim Back = RegistrySettings.DeserializeBySoap(RegistrySettings.SerializeBySoap(Data), Nothing)
        Assert.True(Back.TraceLogEnable)
        Assert.Equal(Data.TraceLogPath, Back.TraceLogPath)
        Assert.Equal(Data.TraceLogMaxSize, Back.TraceLogMaxSize)
        Assert.Equal(Data.TraceLogFilter, Back.TraceLogFilter)
    End Sub

    <Fact>
    Public Sub LoadWritesDefaultsAndReadsWhatWasSaved()
        Dim Name As String = "IxleRenTest" & Guid.NewGuid().ToString("N")
        Dim Key As String = "SYSTEM\CurrentControlSet\Services\" & Name
        Try
            Dim Reg As New RegistrySettings With {.ApplicationName = Name}
            ' Loading a name with no key behind it is expected to write the defaults under
            ' Parameters. Those defaults are a DWORD 0, an empty path, 1048576 as the maximum
            ' size, and an empty multi-string filter.
            Reg.Load()
            Using K As RegistryKey = Registry.LocalMachine.OpenSubKey(Key & "\Parameters")
                Assert.Equal(0, K.GetValue("TraceLogEnable"))
                Assert.Equal("", K.GetValue("TraceLogPath"))
                Assert.Equal(1024 * 1024, K.GetValue("TraceLogMaxSize"))
                Assert.Empty(CType(K.GetValue("TraceLogFilter"), String()))
            End Using
            Reg.Settings.TraceLogEnable = True
            Reg.Settings.TraceLogPath = "/tmp/x.log"
            Reg.Settings.TraceLogMaxSize = 4096
            Reg.Settings.TraceLogFilter = {"+A", "-B"}
            Reg.Save()
            ' A separate instance loads the values, so they come from the registry and not from
            ' Reg's memory.
            Dim Again As New RegistrySettings With {.ApplicationName = Name}
            Again.Load()
            Assert.True(Again.Settings.TraceLogEnable)
            Assert.Equal("/tmp/x.log", Again.Settings.TraceLogPath)
            Assert.Equal(4096, Again.Settings.TraceLogMaxSize)
            Assert.Equal({"+A", "-B"}, Again.Settings.TraceLogFilter)
        Finally
            ' Runs even when an assertion fails, so no test key is left behind. The GUID in the
            ' name keeps it clear of any real service.
            Registry.LocalMachine.DeleteSubKeyTree(Key, False)
        End Try
    End Sub

End Class
