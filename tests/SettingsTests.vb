Public Class SettingsTests

    <Fact>
    Public Sub SoapRoundTripKeepsEveryField()
        Dim Data As New RegistrySettings.SettingsData With {
            .TraceLogEnable = True, .TraceLogPath = "/tmp/trace.log",
            .TraceLogMaxSize = 204800, .TraceLogFilter = {"+Foo", "-Bar", "#Baz"}}
        Dim Back = RegistrySettings.DeserializeBySoap(RegistrySettings.SerializeBySoap(Data), Nothing)
        Assert.True(Back.TraceLogEnable)
        Assert.Equal(Data.TraceLogPath, Back.TraceLogPath)
        Assert.Equal(Data.TraceLogMaxSize, Back.TraceLogMaxSize)
        Assert.Equal(Data.TraceLogFilter, Back.TraceLogFilter)
    End Sub

End Class
