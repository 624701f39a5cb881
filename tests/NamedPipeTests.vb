Public Class NamedPipeTests

    Shared Sub New()
        ' Points the stand-in at the tests' folder before any pipe is made.
        IO.Directory.CreateDirectory(Win32Stub.Dir)
    End Sub

    Private Shared Sub Answer(ByVal strIn As String, ByRef strOut As String)
        If strIn = "throw" Then Throw New InvalidOperationException("Bad call")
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
        ' A failing handler costs its call only, and its error is kept.
        Assert.Equal("", ClassNamedPipe.CommunicatePipe(Name, "throw"))
        Assert.Equal("echo:hi", ClassNamedPipe.CommunicatePipe(Name, "hi"))
        Assert.Contains("Bad call", Server.InitErr)
        ' A second server of the name fails, says why, and leaves the first one serving.
        Dim Second As New ClassNamedPipe(Name)
        Assert.False(Second.WaitInit())
        Assert.Contains("Already Exists", Second.InitErr)
        Second.Dispose()
        Assert.Equal("echo:hi", ClassNamedPipe.CommunicatePipe(Name, "hi"))
        Server.Dispose()
        Assert.Equal("", ClassNamedPipe.CommunicatePipe(Name, "hi"))
    End Sub

    <Fact>
    Public Sub ClientsOfAMissingPipeGetEmpty()
        Assert.Equal("", ClassNamedPipe.CommunicatePipe("NoSuchPipe", "hi"))
        Assert.Equal("", ClassNamedPipe.CommunicatePipeVar("NoSuchPipe", "hi"))
    End Sub

End Class
