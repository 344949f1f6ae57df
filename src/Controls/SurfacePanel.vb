' Panel whose background follows desktop composition on systems with an OS version index of 6 or
' more. It is white while composition is supported and uses the window colour otherwise, updated
' through SystemMonitor.CompositionChanged. Older systems get the control colour once, with no
' subscription.
Namespace Controls

Friend NotInheritable Class SurfacePanel : Inherits Panel

  Private Sub OptimizeBackColor()
    ' _white holds the last state applied, so a repeated notification with no change leaves
    ' BackColor alone.
    If Me._white <> SystemMonitor.CompositionSupported Then
      Me._white = SystemMonitor.CompositionSupported
      If Me._white Then
        Me.BackColor = System.Drawing.Color.White
      Else
        Me.BackColor = System.Drawing.SystemColors.Window
      End If
    End If
  End Sub

  Private Sub OptimizeBackColor(ByVal composition As Boolean)
    ' The flag argument is ignored. The state is read again on the control's thread through
    ' Invoke when a handle exists, or directly when none does yet.
    If Threading.Thread.VolatileRead(Me._notDisposed) = 0 OrElse Me.IsDisposed Then Return
    If Me.InvokeRequired Then
      Try
        ' Invoke can fail once the handle is being destroyed; the notification is then dropped.
        Me.Invoke(Me._optimizeInvoker)
      Catch ex As InvalidOperationException
      End Try
    Else
      Me.OptimizeBackColor()
    End If
  End Sub

  Private _white As Boolean
  Private _notDisposed As Integer = 1

  ''' <summary>
  ''' Bound once, so each Invoke reuses the same parameterless delegate.
  ''' </summary>
  Private _optimizeInvoker As MethodInvoker = AddressOf Me.OptimizeBackColor

  Private _compositionHandler As SystemMonitor.CompositionChangedEventHandler

  Public Sub New()
    MyBase.New()

    If SystemMonitor.OsVersionIndex >= 6 Then
      If SystemMonitor.CompositionSupported Then
        Me._white = True
        Me.BackColor = System.Drawing.Color.White
      Else
        Me.BackColor = System.Drawing.SystemColors.Window
      End If

      Me._compositionHandler = New SystemMonitor.CompositionChangedEventHandler(AddressOf Me.OptimizeBackColor)
      AddHandler SystemMonitor.CompositionChanged, Me._compositionHandler
    Else
      Me.BackColor = System.Drawing.SystemColors.Control
    End If

    Me.RightToLeft = System.Windows.Forms.RightToLeft.Inherit
  End Sub

  Private Sub ReleaseResources()
    If SystemMonitor.OsVersionIndex >= 6 Then
      ' Uses the same version test as the constructor, so the handler is removed only where it was
      ' added.
      RemoveHandler SystemMonitor.CompositionChanged, Me._compositionHandler
    End If
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Threading.Interlocked.Exchange(Me._notDisposed, 0) <> 0 Then
      Me.ReleaseResources()
    End If

    MyBase.Dispose(disposing)
  End Sub
End Class

End Namespace
