''' <summary>
''' Tracks one controller per console session and keeps the one on the current active console
''' session running with mouse events switched on. On a session change, TryRunOnNewSession sends
''' MOUSEEVENT_OFF over each active controller's named pipe and drops any that are inactive or give
''' no reply. It then starts a controller for the new session if none is active there, and sends it
''' MOUSEEVENT_ON. A one-shot timer re-checks every two seconds and repeats that start while the
''' session is unchanged and still has no active controller. ObjForLock guards the list, the timer
''' and its counter, and a TimerCheckCt of -1 marks the timer as stopped.
''' </summary>
Public Class IxleRenEvControllerCollection
    ''' <summary>
    ''' Monitor locks are re-entrant on one thread, so members called while it is held, such as
    ''' GetRunOnSession and Remove, can take it again.
    ''' </summary>
    Private ObjForLock As New Object
    Private Controllers As New ObjectModel.Collection(Of IxleRenEvController)
    Private StartInf As New IxleRenEvControllerStartInf
    ''' <summary>
    ''' The controller that last answered MOUSEEVENT_ON, or Nothing if the last ON got no reply;
    ''' while it stays active on the target session, TryRunOnNewSession skips the whole OFF/ON pass.
    ''' </summary>
    Private CtrlerLastOn As IxleRenEvController
    ''' <summary>
    ''' Built with only a callback, so it does not fire until Change is called; every arming uses
    ''' period 0, so each tick fires once and must rearm itself.
    ''' </summary>
    Private TimerCheck As New Threading.Timer(AddressOf TimerCheckProc)
    Private TimerCheckSessionId As Integer
    ''' <summary>
    ''' Ticks since the last arming; -1 means stopped.
    ''' </summary>
    Private TimerCheckCt As Integer
    Private ReadOnly TimerCheckInterval As Integer = 2000
    Private ReadOnly TimerCheckEndCount As Integer = 30

    Private WithEvents SC As New SessionChecker()

    Public Sub New()

        ' Paired with CheckStop in Dispose.
        Call SC.CheckStart()

    End Sub

    Public ReadOnly Property Items() As ObjectModel.ReadOnlyCollection(Of IxleRenEvController)
        Get
            ' Wraps the live list rather than a copy, so it shows later adds and removes, and
            ' reading it does not take ObjForLock.
            Return New ObjectModel.ReadOnlyCollection(Of IxleRenEvController)(Controllers)
        End Get
    End Property

    Public ReadOnly Property AlreadyRunOnSession(ByVal SessionId As Integer) As Boolean
        Get
            SyncLock ObjForLock
                For Each Ctrler As IxleRenEvController In Controllers
                    ' Only active controllers count, so an inactive one left in the list for this
                    ' session does not block starting a new one.
                    If Ctrler.IsActive = True AndAlso Ctrler.SessionId = SessionId Then
                        'Active session already added
                        Return True
                    End If
                Next '--- End of For
                'Not Found
                Return False
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property GetRunOnSession(ByVal SessionId As Integer) As IxleRenEvController
        Get
            SyncLock ObjForLock
                For Each Ctrler As IxleRenEvController In Controllers
                    ' Returns the first active match, or Nothing, which callers treat as "start
                    ' one".
                    If Ctrler.IsActive = True AndAlso Ctrler.SessionId = SessionId Then
                        'Active session already added
                        Return Ctrler
                    End If
                Next '--- End of For
                'Not Found
                Return Nothing
            End SyncLock
        End Get
    End Property

    'TimerCheckProc Interval = 2[S], EndCount = 30  60[S]
    Private Sub TimerCheckProc(ByVal state As Object)
        Dim IsAnotherSession As Boolean
        SyncLock ObjForLock
            ' A callback already queued when the timer was stopped lands here and leaves without
            ' rearming.
            If TimerCheckCt < 0 Then
                Exit Sub
            End If
            TimerCheckCt += 1
            Dim NowSessionId As Integer = ClassAPI.GetActiveConsoleSessionId()
            IsAnotherSession = (NowSessionId <> TimerCheckSessionId)
            If IsAnotherSession = False Then
                ' Same session but no active controller, as when the start failed or the process
                ' exited, so the start is tried again.
                If GetRunOnSession(TimerCheckSessionId) Is Nothing Then
                    _DbgTrace.DbgTrace.Print( _
                    "TimerCheckSessionId=" + TimerCheckSessionId.ToString() + vbCrLf + _
                    "TimerCheckInterval=" + TimerCheckInterval.ToString() + vbCrLf + _
                    "TimerCheckCt=" + TimerCheckCt.ToString() + vbCrLf + _
                    "TimerCheckProc is Call TryRunOnNewSession" _
                     )
                    Call TryRunOnNewSession(TimerCheckSessionId)
                End If
            End If
            ' A session switch ends the chain on the next tick, since the change handler arms a
            ' fresh one; otherwise it ends when the 30th tick has run.
            If (IsAnotherSession = True) OrElse (TimerCheckCt >= TimerCheckEndCount) Then
                _DbgTrace.DbgTrace.Print( _
                "TimerCheckSessionId=" + TimerCheckSessionId.ToString() + vbCrLf + _
                "TimerCheckInterval=" + TimerCheckInterval.ToString() + vbCrLf + _
                "TimerCheckCt=" + TimerCheckCt.ToString() + vbCrLf + _
                "NowSessionId=" + NowSessionId.ToString() + vbCrLf + _
                "TimerCheckProc is Stopped" _
                 )
                TimerCheckCt = -1
                TimerCheck.Change(-1, 0)
                Exit Sub
            End If
            ' Rearms for one more tick only.
            TimerCheck.Change(TimerCheckInterval, 0)
        End SyncLock 'ObjForLock
    End Sub

    Private Sub SC_ActiveConsoleSessionId_Change(ByVal SessionId As Integer) Handles SC.ActiveConsoleSessionId_Change
        _DbgTrace.DbgTrace.Print( _
        "SessionId=" + SessionId.ToString() + vbCrLf + _
        ClassAPI.GetSessionsList() _
        )
        ' A session id of -1 is ignored here and again in TryRunOnNewSession.
        If SessionId = -1 Then
            Exit Sub
        End If
        SyncLock ObjForLock
            ' The old chain is stopped first, and any queued tick exits on -1, so no tick for the
            ' previous session runs during the switch.
            TimerCheckCt = -1
            TimerCheck.Change(-1, 0)
            ' The start runs at once, then a two-second re-check is armed for this session.
            Call TryRunOnNewSession(SessionId)
            TimerCheckSessionId = SessionId
            TimerCheckCt = 0
            TimerCheck.Change(TimerCheckInterval, 0)
        End SyncLock 'ObjForLock
    End Sub

    Private Sub TryRunOnNewSession(ByVal SessionId As Integer)
        If SessionId = -1 Then
            Exit Sub
        End If

        Dim EventLogType As EventLogEntryType
        Dim FuncRetError As String = ""
        Dim TryRunError As String = ""

        SyncLock ObjForLock
            FuncRetError += _
              "SessionID=" + SessionId.ToString() + vbCrLf + _
              "Controllers.Count=" + Controllers.Count.ToString() + vbCrLf
            ' Nothing is resent while the last controller to get ON is still active on this
            ' session.
            If (CtrlerLastOn IsNot Nothing) AndAlso (CtrlerLastOn.IsActive = True) AndAlso (CtrlerLastOn.SessionId = SessionId) Then
                FuncRetError += "Already MOUSEEVENT_ON" + vbCrLf
            Else

                'MOUSEEVENT_(OFF/ON) for All Controllers (resend MOUSEEVENT_ON)
                Dim DeadCtrls As New ObjectModel.Collection(Of IxleRenEvController)
                Dim CommPipeStr_Off As String = ""
                Dim CommPipeStr_On As String = ""
                Dim CommRemoveStr As String = ""
                Dim CommPipeRet As String
                ' OFF goes to every active controller, including one on the target session, which
                ' gets ON again below; an empty reply counts as failure and marks it dead.
                For Each Ctrler As IxleRenEvController In Controllers
                    If Ctrler.IsActive = True Then
                        'NamedPipe Communication MOUSEEVENT_OFF
                        CommPipeRet = IxleRen.ClassNamedPipe.CommunicatePipe(Ctrler.CtrlPipeName, "MOUSEEVENT_OFF")
                        If CommPipeRet <> "" Then
                            CommPipeStr_Off += "OFF -> " + Ctrler.SessionId.ToString() + "(" + Ctrler.PId.ToString() + ") :" + CommPipeRet + vbCrLf
                        Else
                            CommPipeStr_Off += "OFF -> " + Ctrler.SessionId.ToString() + "(" + Ctrler.PId.ToString() + ") -> Error" + vbCrLf
                            DeadCtrls.Add(Ctrler)
                        End If
                    Else
                        DeadCtrls.Add(Ctrler)
                    End If
                Next '--- End of For

                'Remove Dead Controller   
                If DeadCtrls.Count > 0 Then
                    CommRemoveStr += "<Remove List>" + vbCrLf
                End If
                ' Dead controllers are removed after the loop, because removing from Controllers
                ' inside its own For Each would break the enumeration.
                For Each Ctrler As IxleRenEvController In DeadCtrls
                    If Remove(Ctrler) = True Then
                        CommRemoveStr += Ctrler.SessionId.ToString() + "(" + Ctrler.PId.ToString() + ") :" + Ctrler.CtrlPipeName + vbCrLf
                    End If
                Next

                ' After pruning, an active controller already on the target session is reused
                ' rather than started again.
                Dim Ctrler2 As IxleRenEvController = GetRunOnSession(SessionId)
                If Ctrler2 Is Nothing Then
                    Dim TryRunCt As Integer = 0
' Up to 10 attempts one second apart: if the first three constructions are inactive and the fourth
' is active, TryRunCt is 4 and TryRunRet is True.
TryRunAgain:
                    TryRunCt += 1
                    'Session up
                    Ctrler2 = New IxleRenEvController(SessionId, StartInf)
                    Dim TryRunRet As Boolean = Ctrler2.IsActive
                    If TryRunRet = False AndAlso TryRunCt < 10 Then
                        If SessionId <> ClassAPI.GetActiveConsoleSessionId() Then
                            ' Leaving here also leaves the SyncLock, releasing the lock, and skips
                            ' all logging for this call.
                            Exit Sub
                        End If
                        ' The sleep happens while ObjForLock is held, so other members wait for
                        ' the retries to finish.
                        System.Threading.Thread.Sleep(1000)
                        GoTo TryRunAgain
                    End If
                    FuncRetError += "TryRunCt=" + TryRunCt.ToString() + vbCrLf + "TryRunRet=" + TryRunRet.ToString() + vbCrLf

                    If TryRunRet = True Then
                        ' Handlers are attached only to controllers that came up and joined the
                        ' list; Remove detaches them.
                        AddHandler Ctrler2.Process_Exited, AddressOf _Process_Exited
                        AddHandler Ctrler2.Process_EndSession, AddressOf _Process_EndSession

                        Controllers.Add(Ctrler2)
                    Else
                        ' A failure is reported as an error only if the session is still the
                        ' active console one.
                        If SessionId = ClassAPI.GetActiveConsoleSessionId() Then
                            If Ctrler2.ConstructorErr = "" Then
                                TryRunError += "[IxleRenEvController.New] Error" + vbCrLf + _
                                 "SessionID=" + SessionId.ToString() + vbCrLf
                            Else
                                TryRunError += Ctrler2.ConstructorErr + vbCrLf
                            End If
                        End If
                    End If
                End If

                ' Ctrler2 is never Nothing here: it is either the reused controller or the last
                ' one constructed, and a failed one gets no ON.
                If Ctrler2.IsActive = True Then
                    'NamedPipe Communication MOUSEEVENT_ON
                    CommPipeRet = IxleRen.ClassNamedPipe.CommunicatePipe(Ctrler2.CtrlPipeName, "MOUSEEVENT_ON")
                    If CommPipeRet <> "" Then
                        CtrlerLastOn = Ctrler2
                        CommPipeStr_On += "ON -> " + Ctrler2.SessionId.ToString() + "(" + Ctrler2.PId.ToString() + ") :" + CommPipeRet + vbCrLf
                    Else
                        ' Cleared so the next call does not skip the OFF/ON pass.
                        CtrlerLastOn = Nothing
                        CommPipeStr_On += "ON -> " + Ctrler2.SessionId.ToString() + "(" + Ctrler2.PId.ToString() + ") -> Error" + vbCrLf
                    End If
                End If

                FuncRetError += "<CommunicatePipe MOUSEEVENT_(OFF/ON) List> SessionId(Pid) :Ret" + vbCrLf + _
                    CommPipeStr_Off + CommPipeStr_On + CommRemoveStr

            End If
        End SyncLock 'ObjForLock

        ' The log entry becomes an Error only when a start failed on the active session.
        If TryRunError = "" Then
            EventLogType = EventLogEntryType.Information
        Else
            FuncRetError += vbCrLf + TryRunError
            EventLogType = EventLogEntryType.Error
        End If
        ' Drops the trailing line break left by the last appended line.
        If FuncRetError.EndsWith(vbCrLf) = True Then
            FuncRetError = FuncRetError.Substring(0, FuncRetError.Length - vbCrLf.Length)
        End If
        _DbgTrace.DbgTrace.Print(FuncRetError, EventLogType)
    End Sub

    Private Function Remove(ByVal item As IxleRenEvController) As Boolean
        Remove = False
        SyncLock ObjForLock
            ' Loops until no copy is left; each removal detaches the handlers and disposes the
            ' item, and the result is True if at least one copy was removed.
            Do While Controllers.Remove(item) = True
                RemoveHandler item.Process_Exited, AddressOf _Process_Exited
                RemoveHandler item.Process_EndSession, AddressOf _Process_EndSession

                item.Dispose()
                Remove = True
            Loop

        End SyncLock 'ObjForLock

    End Function

    Private Sub _Process_Exited(ByVal sender As IxleRenEvController)
        Call Remove(sender)
        _DbgTrace.DbgTrace.Print( _
         "CtrlPipeName=" + sender.CtrlPipeName + vbCrLf + _
         "PId=" + sender.PId.ToString() + vbCrLf + _
         "ExitCode=0x" + sender.ExitCode.ToString("x") + vbCrLf + _
         "SessionId=" + sender.SessionId.ToString + vbCrLf + _
         ClassAPI.GetSessionsList() _
         )
    End Sub

    Private Sub _Process_EndSession(ByVal sender As IxleRenEvController, ByVal wParam As Integer, ByVal lParam As Integer)
        Dim FuncRetError As String
        SyncLock ObjForLock
            FuncRetError = _
             "TimerCheckSessionId=" + TimerCheckSessionId.ToString() + vbCrLf + _
             "TimerCheckInterval=" + TimerCheckInterval.ToString() + vbCrLf + _
             "TimerCheckCt=" + TimerCheckCt.ToString() + vbCrLf + _
             "sender.SessionId=" + sender.SessionId.ToString() + vbCrLf + _
             "wParam=0x" + wParam.ToString("x") + ", lParam=0x" + lParam.ToString("x")
            ' Stops the re-check only if it is running and armed for the ending controller's
            ' session; the controller itself stays in the list.
            If (TimerCheckCt >= 0) AndAlso (TimerCheckSessionId = sender.SessionId) Then
                TimerCheckCt = -1
                TimerCheck.Change(-1, 0)
                FuncRetError += vbCrLf + "TimerCheckProc is Stopped"
            End If
            _DbgTrace.DbgTrace.Print(FuncRetError)
        End SyncLock 'ObjForLock
    End Sub

    Public Sub Dispose()
        Dim FuncRetError As String = ""

        Call SC.CheckStop()
        Dim DeadCtrls As ObjectModel.Collection(Of IxleRenEvController)
        SyncLock ObjForLock
            DeadCtrls = New ObjectModel.Collection(Of IxleRenEvController)
            TimerCheckCt = -1
            TimerCheck.Change(-1, 0)
            FuncRetError += "<Controller List> SessionId, Pid, IsActive" + vbCrLf
            ' Controllers are copied to DeadCtrls first, because Remove changes the list being
            ' enumerated.
            For Each Ctrler As IxleRenEvController In Controllers
                DeadCtrls.Add(Ctrler)
                FuncRetError += _
                " " + Ctrler.SessionId.ToString() + ", " + _
                Ctrler.PId.ToString() + ", " + _
                Ctrler.IsActive.ToString() + vbCrLf
            Next '--- End of For
            For Each Ctrler As IxleRenEvController In DeadCtrls
                Remove(Ctrler)
            Next
            DeadCtrls.Clear()
            Controllers.Clear()
        End SyncLock 'ObjForLock
        If FuncRetError.EndsWith(vbCrLf) = True Then
            FuncRetError = FuncRetError.Substring(0, FuncRetError.Length - vbCrLf.Length)
        End If
        _DbgTrace.DbgTrace.Print(FuncRetError)
    End Sub

End Class
