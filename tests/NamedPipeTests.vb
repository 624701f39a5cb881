Public Class NamedPipeTests

    Shared Sub New()
        ' Points the stand-in at the tests' folder before any pipe is made.
        IO.Directory.CreateDirectory(Win32Stub.Dir)
    End Sub

    Private Shared Sub Answer(ByVal strIn As String, ByRef strOut As String)
        strOut = If(strIn = "big", New String("x"c, 10000), "echo:" & strIn)
    End Sub

    <Fact>
    Public Sub ServerAnswersBothClientsUntilDisposed()
        Dim Name As String = "PipeTest"
        Dim Server As New ClassNamedPipe(Name)
        AddHandler Server.Called, AddressOf Answer
        Assert.True(Server.WaitInit())
        Assert.Equal("echo:hi", ClassNamedPipe.CommunicatePipe(Name, "hi"))
        Assert.Equal("echo:hi", ClassNamedPipe.CommunicatePipeVar(Name, "hi"))
        Assert.Equal(10000, ClassNamedPipe.CommunicatePipeVar(Name, "big").Length)
        Assert.False(New ClassNamedPipe(Name).WaitInit())
        Server.Dispose()
        Assert.Equal("", ClassNamedPipe.CommunicatePipe(Name, "hi"))
    End Sub

    <Fact>
    Public Sub ClientsOfAMissingPipeGetEmpty()
        Assert.Equal("", ClassNamedPipe.CommunicatePipe("NoSuchPipe", "hi"))
        Assert.Equal("", ClassNamedPipe.CommunicatePipeVar("NoSuchPipe", "hi"))
    End Sub

End Class
