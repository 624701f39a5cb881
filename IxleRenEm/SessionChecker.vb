''' <summary>
''' Polls the active console session and raises ActiveConsoleSessionId_Change whenever it differs
''' from the last one seen, the first poll included. No event is raised after CheckStop returns.
''' </summary>
Public Class SessionChecker
    Public Event ActiveConsoleSessionId_Change(ByVal SessionId As Integer)

    Private ObjForLock As New Object
    Private TimerCheck As New Threading.Timer(AddressOf TimerCheckProc)
    Private ReadOnly TimerCheckInterval As Integer = 1000
    Private IsChecking As Boolean
    Private LastSessionId As Integer?

    Public Sub CheckStart()
        SyncLock ObjForLock
            IsChecking = True
            LastSessionId = Nothing
            TimerCheck.Change(0, 0)
        End SyncLock
    End Sub

    Public Sub CheckStop()
        SyncLock ObjForLock
            IsChecking = False
            TimerCheck.Change(-1, 0)
        End SyncLock
    End Sub

    Private Sub TimerCheckProc(ByVal state As Object)
        SyncLock ObjForLock
            If IsChecking = False Then
                Exit Sub
            End If
            Dim SessionId As Integer = ClassAPI.GetActiveConsoleSessionId()
            If (LastSessionId.HasValue = False) OrElse (LastSessionId.Value <> SessionId) Then
                LastSessionId = SessionId
                RaiseEvent ActiveConsoleSessionId_Change(SessionId)
            End If
            TimerCheck.Change(TimerCheckInterval, 0)
        End SyncLock
    End Sub
End Class
