''' <summary>
''' Example of the IxleRen library: the window stations with their desktops, a named pipe server
''' answering a call, and the trace settings loaded from the registry and printed through.
''' Usage: IxleRenExample [pipe name] [message]
''' </summary>
Module IxleRenExample
    Sub Main(ByVal args() As String)
        Dim PipeName As String = If(args.Length > 0, args(0), "IxleRenExample")
        Dim Message As String = If(args.Length > 1, args(1), "Hello")

        Console.WriteLine("Window stations\desktops:")
        Dim Stations() As String = New IxleRen.ClassWindowStation().GetWindowStations(True)
        If Stations IsNot Nothing Then
            For Each Station As String In Stations
                Console.WriteLine("  " + Station)
            Next
        End If

        Dim Server As New IxleRen.ClassNamedPipe(PipeName)
        AddHandler Server.Called, Sub(strIn As String, ByRef strOut As String) strOut = "Received: " + strIn
        Console.WriteLine("Pipe server " + Server.PipeFullName + " ready: " + Server.WaitInit().ToString())
        Console.WriteLine("Reply to """ + Message + """: " + IxleRen.ClassNamedPipe.CommunicatePipe(PipeName, Message))
        Server.Dispose()

        Dim Reg As New IxleRen.RegistrySettings
        Reg.Load()
        Console.WriteLine("Trace settings of " + Reg.ApplicationName + ": TraceLogEnable=" + Reg.Settings.TraceLogEnable.ToString() + _
            ", TraceLogPath=" + Reg.Settings.TraceLogPath + ", TraceLogMaxSize=" + Reg.Settings.TraceLogMaxSize.ToString())
        Dim Trace As New IxleRen.DebugTrace(Reg.Settings)
        Trace.Print("An Information print, written only when TraceLogEnable is on")
        Trace.Print("A Warning print, written whatever the settings", EventLogEntryType.Warning)
        Trace.Print()
    End Sub
End Module
