''' <summary>
''' Stand-in for the session program that IxleRenEm starts in each session (not part of this
''' source). Arguments: its control pipe, the service's trace pipe, and the controller's pipe for
''' end-session reports. It answers MOUSEEVENT_ON / MOUSEEVENT_OFF with "command=OK", passes an
''' "ENDSESSION|wParam|lParam" sent to its pipe (in place of Windows' message) on to the
''' controller, and exits when its pipe ends (the pipe's built-in NUL+"END").
''' </summary>
Module IxleRenEvSession
    Private DbgTrace As IxleRen.DebugTrace
    Private EndSessionPipeName As String

    Sub Main(ByVal args() As String)
        DbgTrace = New IxleRen.DebugTrace(args(1))
        EndSessionPipeName = args(2)
        ' A foreground pipe thread keeps the program running until the pipe ends.
        Dim CtrlPipe As New IxleRen.ClassNamedPipe(args(0), False)
        AddHandler CtrlPipe.Called, AddressOf CtrlPipe_Called
        DbgTrace.Print("Session program on " + args(0) + ": " + CtrlPipe.WaitInit().ToString())
    End Sub

    Private Sub CtrlPipe_Called(ByVal strIn As String, ByRef strOut As String)
        Select Case strIn.Split("|"c)(0)
            Case "MOUSEEVENT_ON", "MOUSEEVENT_OFF"
                strOut = strIn + "=OK"
            Case "ENDSESSION"
                strOut = IxleRen.ClassNamedPipe.CommunicatePipe(EndSessionPipeName, strIn)
        End Select
        DbgTrace.Print(strIn + " -> " + strOut)
    End Sub
End Module
