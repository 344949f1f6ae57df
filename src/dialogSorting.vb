' Shows a progress dialog for a sorting job that runs on another thread, and it can only be closed
' by its own close timer. Worker code calls SetProgress and MarkComplete; before the form is shown
' these calls only store values for OnShown to apply, and afterwards they marshal onto the UI
' thread through Invoke. WndProc sends the sort timer's ticks to UpdateEstimate, which puts the
' remaining-time estimate in the caption. Reaching the maximum arms a 700 ms close timer, whose
' tick sets _canClose and closes the form; OnFormClosing cancels every earlier close.
Imports System.Threading
Friend NotInheritable Class dialogSorting : Inherits ThemedForm

    Friend _linkTarget As String

    ''' <summary>
    ''' Invoke targets are kept in fields so that repeated calls reuse one delegate each; OnShutdown
    ''' clears them.
    ''' </summary>
    Private _progressApplier As Action(Of Integer) = AddressOf ApplyProgress
    Private _closeTimerStarter As MethodInvoker = AddressOf StartCloseTimer
    Private _intervalAdjusted As Boolean
    Private _isShown As Boolean
    Private _canClose As Boolean
    Friend _isComplete As Boolean
    Private _startTick As UInt32
    Private _progressValue As Int32
    ''' <summary>
    ''' -1 means the caption shows the estimating text, so UpdateEstimate rewrites the caption only
    ''' when the state changes.
    ''' </summary>
    Private _lastEstimate As Int32
    Friend _progressMaximum As Int32

    Friend _header As New AldaRix.Controls.HeaderLabel
    Friend _progressBar As New ProgressBar
    Friend WithEvents DetailsLink As New AldaRix.Controls.LinkLabel

    ''' <summary>
    ''' Both IDs are swapped to zero with Interlocked.Exchange before KillTimer, so each timer is
    ''' killed once even if WndProc and OnShutdown race.
    ''' </summary>
    Private _sortTimer, _closeTimer As IntPtr '< Sorting Timer

    Private _interval As UInt32 = 2000UI
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' &H113 is WM_TIMER. Timer IDs that belong to neither field go to DefWndProc.
        If m.Msg = &H113 Then
            Dim timerID As IntPtr = m.WParam
            If timerID <> IntPtr.Zero Then
                If timerID = _sortTimer Then
                    UpdateEstimate()
                    Return
                ElseIf timerID = _closeTimer Then
                    timerID = Interlocked.Exchange(_closeTimer, IntPtr.Zero)
                    If timerID <> IntPtr.Zero Then API.KillTimer(_handle, timerID)
                    _canClose = True
                    Close()
                    Return
                End If
            End If
            MyBase.DefWndProc(m)
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Private _textSeconds As String = Localizer.Translate("5 Seconds remaining")
    Private _textOneMinute As String = Localizer.Translate("1 Minute remaining")
    Private _textOneHour As String = Localizer.Translate("1 Hour remaining")
    Private _textOneHourOneMinute As String = Localizer.Translate("1 Hour and 1 Minute remaining")
    Private _textOneHourMinutes As String = Localizer.Translate("1 Hour and ~m Minutes remaining")
    Private _textHours As String = Localizer.Translate("~h Hours remaining")
    Private _textHoursOneMinute As String = Localizer.Translate("~h Hours and 1 Minute remaining")
    Private _textHoursMinutes As String = Localizer.Translate("~h Hours and ~m Minutes remaining")
    Private _textMinutes As String = Localizer.Translate("~m Minutes remaining")
    Private _textEstimating As String = Localizer.Translate("Estimating Time...")
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Shown can fire again, but values are copied and the sort timer is armed only the first
        ' time.
        If Not _isShown Then
            _isShown = True
            With _progressBar
                .Maximum = _progressMaximum
                .Value = _progressValue
            End With
            If SystemMonitor.OsVersionIndex > SystemMonitor.OsVista Then
                ShellLauncher.taskbar.SetProgressState(_handle, 2)
                ShellLauncher.taskbar.SetProgressValue(_handle, _progressValue, _progressMaximum)
            End If
            _sortTimer = API.SetTimer(_handle, _sortTimer, _interval, 0)
        End If
        ' Covers MarkComplete or ApplyProgress having completed the job before the form was shown.
        If _isComplete Then _closeTimer = API.SetTimer(_handle, _closeTimer, 700UI, 1)
    End Sub

    Public Sub New()

        SuspendLayout()

        _progressBar.Location = ScalePoint(12, 80)
        _progressBar.Size = ScaleSize(361, 18)
        _progressBar.Style = ProgressBarStyle.Marquee
        _progressBar.TabIndex = 1

        DetailsLink.Location = ScalePoint(12, 57)
        DetailsLink.Size = ScaleSize(360, 16)
        DetailsLink.TabIndex = 4
        DetailsLink.AutoEllipsis = True

        _header.Dock = DockStyle.Top
        _header.Size = ScaleSize(385, 45)
        _header.TabIndex = 0
        _header.TabStop = False

        Controls.Add(DetailsLink)
        Controls.Add(_progressBar)
        Controls.Add(_header)

        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        ' Shown on a place's thread: Mono's autoscaling at load would measure text through pango
        ' there, outside the paint lock; the dialog is laid out in pixels.
        AutoScale = False
        Icon = Startup.Icon
        MaximizeBox = False
        _sizeMode = 0
        StartPosition = FormStartPosition.CenterParent
        ' Shown until the first sort-timer tick replaces it.
        Text = _textSeconds

        FinalizeLayout(385, 112)
        ' The estimate measures from here, so time spent before the form appears counts as
        ' elapsed.
        _startTick = API.GetTickCount
    End Sub

    Protected Overrides Sub OnShutdown()

        Try
            Dim timerID As IntPtr = Interlocked.Exchange(_closeTimer, IntPtr.Zero)
            If timerID <> IntPtr.Zero Then API.KillTimer(_handle, timerID)
            timerID = Interlocked.Exchange(_sortTimer, IntPtr.Zero)
            If timerID <> IntPtr.Zero Then API.KillTimer(_handle, timerID)
        Finally
            _progressApplier = Nothing
            _closeTimerStarter = Nothing
        End Try
    End Sub

    Friend Sub StartCloseTimer()
        _closeTimer = API.SetTimer(_handle, _closeTimer, 700UI, 1)
    End Sub

    Friend Sub MarkComplete()
        ' Before the form is shown only the flag is set; OnShown then starts the close timer.
        If _isComplete Then Exit Sub
        _isComplete = True
        If Not _isShown Then Exit Sub
        ' Invoke blocks the calling thread until the UI thread has armed the timer.
        Invoke(_closeTimerStarter)
    End Sub

    ''' <summary>
    ''' Values stored before the form is shown are pushed to the bar and taskbar by OnShown.
    ''' </summary>
    Friend Sub SetProgress(v As Integer)
        If _isShown Then
            Invoke(_progressApplier, v)
        Else
            _progressValue = v
        End If
    End Sub
    Private Sub ApplyProgress(v As Integer)
        If _isComplete Then Exit Sub
        If _progressValue = v Then Exit Sub

        ' A value at or past the maximum never reaches the bar; it ends the job and arms the close
        ' timer.
        If v >= _progressMaximum Then
            _isComplete = True
            _closeTimer = API.SetTimer(_handle, _closeTimer, 700UI, 1)
        Else
            _progressBar.Value = v
            _progressValue = v
            If SystemMonitor.OsVersionIndex > SystemMonitor.OsVista Then
                ShellLauncher.taskbar.SetProgressState(_handle, 2)
                ShellLauncher.taskbar.SetProgressValue(_handle, _progressValue, _progressMaximum)
            End If
        End If
    End Sub

    Private Sub UpdateEstimate()
        If _progressValue = 0 Then
            If _lastEstimate <> -1 Then
                _lastEstimate = -1
                Text = _textEstimating
            End If
        Else
            ' On the first tick with progress, the timer is re-armed at 1000 ms under the same ID
            ' and the bar leaves marquee mode.
            If Not _intervalAdjusted Then
                _intervalAdjusted = True
                _interval = 1000UI
                If _sortTimer <> IntPtr.Zero Then
                    _sortTimer = API.SetTimer(_handle, _sortTimer, _interval, 0)
                End If
                _progressBar.Style = ProgressBarStyle.Continuous
            End If
            ' Remaining units times whole seconds from API.hTs per done unit, computed in Int64
            ' and capped at Int32.MaxValue. _progressValue is nonzero in this branch. Example: max
            ' 100, value 25, hTs 30000 gives 75*30\25 = 90 seconds.
            Dim seconds As Int32 = CInt(Math.Min(CLng(_progressMaximum - _progressValue) * CLng(API.hTs(_startTick) \ 1000UI) \ _progressValue, Int32.MaxValue))
            If _lastEstimate = seconds Then Exit Sub
            _lastEstimate = seconds

            ' Up to 5 seconds uses the seconds text, up to 60 the one-minute text. Beyond that the
            ' value is split into minutes, and into hours once minutes exceed 60. Example: 7500 s
            ' gives 125 min, then h=2, min=5, so the "~h Hours and ~m Minutes" text.
            Select Case seconds
                Case Is <= 5
                    Text = _textSeconds
                Case Is <= 60
                    Text = _textOneMinute
                Case Else
                    Dim min As Int32 = seconds \ 60
                    Select Case min
                        Case Is > 60
                            Dim h As Int32 = min \ 60
                            min -= (h * 60)
                            If h = 1 Then
                                Select Case min
                                    Case 0 : Text = _textOneHour
                                    Case 1 : Text = _textOneHourOneMinute
                                    Case Else : Text = _textOneHourMinutes.Replace("~m", min.ToString(Nothing, Nothing))
                                End Select
                            Else
                                Select Case min
                                    Case 0 : Text = _textHours.Replace("~h", h.ToString(Nothing, Nothing))
                                    Case 1 : Text = _textHoursOneMinute.Replace("~h", h.ToString(Nothing, Nothing))
                                    Case Else : Text = _textHoursMinutes.Replace("~h", h.ToString(Nothing, Nothing)).Replace("~m", min.ToString(Nothing, Nothing))
                                End Select
                            End If
                        Case Else
                            Text = _textMinutes.Replace("~m", min.ToString(Nothing, Nothing))
                    End Select
            End Select
        End If
    End Sub

    Private Sub OnDetailsLinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles DetailsLink.LinkClicked
        ' Only a left click opens the target.
        If e.Button <> MouseButtons.Left Then Exit Sub
        ShellLauncher.OpenFile(_linkTarget, Nothing)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only the close timer's tick sets _canClose, so user and programmatic closes are refused
        ' until then.
        If Not _canClose Then e.Cancel = True
        MyBase.OnFormClosing(e)
    End Sub

End Class
