''' <summary>
''' Points the Win32 stand-in (stubs/win32) at a folder of this test run's own.
''' </summary>
Module Win32Stub
    Public ReadOnly Dir As String = MakeDir()

    Private Function MakeDir() As String
        Dim D As String = IO.Path.Combine(IO.Path.GetTempPath(), "win32stub-test")
        If IO.Directory.Exists(D) Then IO.Directory.Delete(D, True)
        IO.Directory.CreateDirectory(D)
        Environment.SetEnvironmentVariable("WIN32STUB_DIR", D)
        Return D
    End Function
End Module
