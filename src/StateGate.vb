' Coordinates this module's passphrase dialogs so that at most one is open, using GateState(0) as
' both a state machine and the monitor lock. 0 is idle. 1, 2 and 5 mark a release prompt, an
' AwaitAnswer dialog and a lock prompt, and 3, 4 and 6 mark the same states with waiters to pulse.
' The lock flags are bits of AppConfig.RetryAttempts under mask 1894, and every change to them is
' persisted as "lock".
Imports System.Threading


Friend Module StateGate
 Private PendingAnswer() As Boolean
 Friend GateState(0) As Integer

 <System.Security.SecurityCritical()> Private Sub ShowReleasePrompt(ByVal g() As Boolean)
  Using Dlg As New dialogPassphrase(2)
   ' The answer is stored before the lock is taken, and waiters read it only after Wait reacquires
   ' the lock following the pulse.
   g(0) = Dlg.ShowDialog = System.Windows.Forms.DialogResult.Yes
  End Using
  SyncLock GateState 'This lock is held for brief intervals.
   If g(0) Then
    AppConfig.Database.Remove("pps")
    Dim Fg As Integer = AppConfig.RetryAttempts And Not 1894
    AppConfig.Database.SetValue("lock", Fg)
    AppConfig.RetryAttempts = Fg
   End If
   If GateState(0) > 1 Then
    Monitor.PulseAll(GateState)
   End If
   GateState(0) = 0
  End SyncLock
 End Sub

 <System.Security.SecurityCritical()> Friend Sub StartPrompt()
  Dim g() As Boolean
  Dim f As Integer
  SyncLock GateState 'This lock is held for brief intervals.
   If GateState(0) <> 0 Then Exit Sub
   f = AppConfig.RetryAttempts
   ' When all 1894 bits are set, a prompt starts; when the masked value is exactly 838, the bits
   ' are cleared without asking.
   Select Case f And 1894
    Case 1894
     GateState(0) = 1
     g = New Boolean(0) {}
     PendingAnswer = g
    Case 838
     f = f And Not 1894
     AppConfig.Database.SetValue("lock", f)
     AppConfig.RetryAttempts = f
     Exit Sub
    Case Else
     Exit Sub
   End Select
  End SyncLock
  Dim er As ParameterizedWorker(Of Boolean())
  er = New ParameterizedWorker(Of Boolean())(AddressOf ShowReleasePrompt)
  er.Start(g, ThreadPriority.Lowest)
 End Sub

 ''' <summary>
 ''' t bounds each wait separately, and a timeout returns False. Unless all 1894 bits are set, the
 ''' function returns True at once.
 ''' </summary>
 <System.Security.SecurityCritical()> Friend Function AwaitAnswer(Optional ByVal t As Integer = Timeout.Infinite) As Boolean
  'True = Unlock
  Dim g() As Boolean
  Dim par As dialogPassphrase
  SyncLock GateState
   While True
    Select Case (AppConfig.RetryAttempts And 1894)
     Case 1894
      Select Case GateState(0)
       Case 0
        GateState(0) = 2
        g = New Boolean(0) {}
        PendingAnswer = g
        ' GoTo leaves the SyncLock, releasing the lock before the dialog is shown.
        GoTo ish
       Case 1, 3
        If GateState(0) = 1 Then
         GateState(0) = 3
        End If
        g = PendingAnswer
        If Monitor.Wait(GateState, t, False) Then
         If g(0) Then
          Return True
         End If
         ' After a declined release prompt, the state is 0 again, so the loop re-checks and may
         ' open its own dialog.
         Continue While
        Else
         Return False
        End If
       Case 2, 4
        If GateState(0) = 2 Then
         GateState(0) = 4
        End If
        g = PendingAnswer
        If Monitor.Wait(GateState, t, False) Then
         If g(0) Then
          Return True
         End If
        End If
        Return False
       Case 5
        GateState(0) = 6
      End Select
      If Not Monitor.Wait(GateState, t, False) Then
       Return False
      End If
      Continue While
    End Select
    Exit While
   End While
  End SyncLock
  Return True
ish:
  par = New dialogPassphrase(1)
  Using par
   g(0) = par.ShowDialog = System.Windows.Forms.DialogResult.Yes
  End Using
  SyncLock GateState
   If GateState(0) > 2 Then
    Monitor.PulseAll(GateState)
   End If
   GateState(0) = 0
  End SyncLock
  Return g(0)
 End Function

 Friend Sub MarkPending()
  Dim f As Integer
  SyncLock GateState
   If GateState(0) <> 0 Then Exit Sub
   f = AppConfig.RetryAttempts
   If (f And 838) <> 838 Then
    f = f Or 838
    AppConfig.Database.SetValue("lock", f)
    AppConfig.RetryAttempts = f
   End If
  End SyncLock
 End Sub

 <System.Security.SecurityCritical()> Private Sub ShowLockPrompt()
  Dim g As Boolean
  Dim Dlg As dialogPassphrase
  Dlg = New dialogPassphrase(0)
  Using Dlg
   g = Dlg.ShowDialog = System.Windows.Forms.DialogResult.Yes
  End Using
  ' The state reset and the new flags are written under one lock, so woken waiters see both when
  ' they re-check.
  SyncLock GateState
   If GateState(0) = 6 Then
    Monitor.PulseAll(GateState)
   End If
   GateState(0) = 0
   If g Then
    Dim f As Integer = AppConfig.RetryAttempts Or 1894
    AppConfig.Database.SetValue("lock", f)
    AppConfig.RetryAttempts = f
   End If
  End SyncLock
 End Sub

 ''' <summary>
 ''' State 5 is claimed before the thread starts, so AwaitAnswer callers wait instead of opening a
 ''' second dialog.
 ''' </summary>
 <System.Security.SecurityCritical()> Friend Sub StartConfirmation()
  SyncLock GateState
   If GateState(0) <> 0 Then Exit Sub
   GateState(0) = 5
  End SyncLock
  Dim er As InvokerThread
  er = New InvokerThread(AddressOf ShowLockPrompt)
  er.Start(ThreadPriority.Lowest)
 End Sub

End Module
