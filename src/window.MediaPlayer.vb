Imports System.Runtime.InteropServices
Imports System.Threading

Partial Friend Class windowMediaPlayer : Inherits StatefulForm
    Private player As MediaUtil.PlaybackController
    Private duration As Integer        ' Media length
    Private timerHandle As IntPtr      ' Timer
    Private loaded As Boolean          ' Loaded
    Private bufferPtr As IntPtr        ' Reply buffer address
    Private buffer() As Byte           ' Data
    Private bufferHandle As GCHandle   ' Pinned buffer
    Private timerId As IntPtr          ' Position timer
    Private lastKey As Integer
    Private barX As Integer            ' Old position on bar
    Private position As Integer        ' Current position
    ''' <summary>
    ''' A value of -1 means no seek is pending; any other value is the position the next timer tick
    ''' plays from.
    ''' </summary>
    Private seekTo As Integer          ' Requested position
    Private barTop As Integer          ' Bar y
    Private barBrush As Brush          ' Bar brush
    Private clientWidth As Integer     ' Client W
    Private mouseIsDown As Boolean
    Private Sub UpdateVideoBounds()   ' Update video bounds
        Dim csz, vpw, vpy, vph, vch As Integer
        ' { Set clientsize }
        With ClientSize
            vpw = .Width
            clientWidth = vpw
            ' The bottom Px5 pixels are kept for the progress bar, and the video gets the height
            ' above it.
            vpy = .Height - mDPI.Px5
            barTop = vpy
            ' Maps the position to pixels: position 30000 of duration 60000 on an 800 px client
            ' gives 400.
            ' Taken in Int64, as position * width overflows Int32 past about 18 minutes.
            barX = CInt((CLng(position) * vpw) \ duration)
        End With
        ' { Set video }
        With player
            csz = .Width
            vph = .Height
        End With
        ' For a 640x360 video in 800 width, vch is 450. If only 400 fits, vch becomes 400 and csz
        ' becomes 711, and the left edge is (800-711)>>1 = 44.
        vch = (vpw * vph) \ csz
        If vch > vpy Then  ' Height limited
            vch = vpy
            csz = (csz * vpy) \ vph
        Else  ' Width stable
            csz = vpw
        End If
        ' { Send }
        API.mciSendString("put npv destination at " & ((vpw - csz) >> 1).ToString(Nothing, Nothing) & "  " & ((vpy - vch) >> 1).ToString(Nothing, Nothing) & "  " & csz.ToString(Nothing, Nothing) & " " & vch.ToString(Nothing, Nothing), IntPtr.Zero, 0UI, IntPtr.Zero)
    End Sub     ' UpdateVideoBounds
    Protected Overrides Sub OnClientSizeChanged(ByVal e As EventArgs)
        MyBase.OnClientSizeChanged(e)
        UpdateVideoBounds()
    End Sub
    ' [ Mouse down ]
    Private Sub OnBarMouseDown(ByVal lParam As IntPtr)
        Dim q As API.ClientPoint = Nothing
        q.v = lParam
        ' Only clicks at or below barTop seek. The new position is applied on the next timer tick,
        ' not immediately.
        If q.b >= barTop Then
            mouseIsDown = True
            ' With x 400 of 800 and a duration of 60000, this gives 30000.
            seekTo = CInt((CLng(duration) * q.a) \ clientWidth)   ' In Int64, as above
        End If
    End Sub   ' OnBarMouseDown
    ' [ Mouse drag ]
    Private Sub OnBarMouseMove(ByVal lParam As IntPtr)
        Dim q As API.ClientPoint = Nothing
        q.v = lParam
        If q.b >= barTop Then
            seekTo = CInt((CLng(duration) * q.a) \ clientWidth)   ' In Int64, as above
        End If
    End Sub   ' OnBarMouseMove
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            ' Background erase is answered without erasing, so the video area is not cleared.
            Case 20   ' WM_ERASEBKGND
                m.Result = AppConfig.ProcAddress3
                Exit Sub
            Case 70   ' WM_WINDOWPOSCHANGING
            Case 128   ' WM_SETICON
                Dim w As IntPtr = m.WParam
                If w = AppConfig.ProcAddress3 Then   ' Big
                    m.LParam = Icon.LargeHandle
                ElseIf w = IntPtr.Zero Then   ' Small
                    m.LParam = Icon.SmallHandle
                End If
            Case 275   ' WM_TIMER
                Dim t As IntPtr = m.WParam
                ' Only this window's position timer updates the bar; other timer messages fall
                ' through to DefWndProc.
                If t <> IntPtr.Zero AndAlso t = timerId Then
                    UpdatePosition()
                    MyBase.WndProc(m)
                    Exit Sub
                End If
            Case 512   ' WM_MOUSEMOVE
                ' Moves only seek after a button-down on the bar has set mouseIsDown.
                If mouseIsDown Then
                    OnBarMouseMove(m.LParam)
                End If
                Exit Sub
            Case 513   ' WM_LBUTTONDOWN
                OnBarMouseDown(m.LParam)
                Exit Sub
            Case 514   ' WM_LBUTTONUP
                mouseIsDown = False
                Exit Sub
            Case Else
                MyBase.WndProc(m)
                Exit Sub
        End Select
        ' Messages that leave the Select go to DefWndProc rather than the form's WndProc,
        ' including WM_SETICON with its replaced LParam.
        DefWndProc(m)
    End Sub
    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        lastKey = 0
    End Sub   ' OnKeyUp
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Dim kc As Integer = CInt(e.KeyCode)
        Select Case kc   ' Actions
            Case Keys.Escape
                Close()
            Case Keys.Space
                ' lastKey holds Space until key up, so auto-repeat while the key is held toggles
                ' only once.
                If kc <> lastKey Then
                    TogglePause()
                    ' Cancels any pending seek so the next tick reads the real position.
                    seekTo = -1
                    lastKey = Keys.Space
                End If
            Case Keys.Left   ' Rewind 10 sec.
                ' A new seek is accepted only when none is pending, so repeated presses before the
                ' next tick do not add up.
                If seekTo = -1 Then
                    kc = position
                    If kc > 10000 Then
                        seekTo = kc - 10000
                    Else
                        seekTo = 0
                    End If
                End If
            Case Keys.Right   ' FF 10 sec.
                If seekTo = -1 Then
                    kc = duration
                    ' The unsigned compare clamps to the duration, and a seek equal to the
                    ' duration ends the item on the next tick.
                    Dim i As UInteger = CUInt(10000 + position)
                    seekTo = CInt(If(i >= CUInt(kc), CUInt(kc), i))
                End If
            Case Else
        End Select
    End Sub   ' OnKeyDown
    Private Sub StartTimer()      ' Start timer
        timerId = API.SetTimer(_handle, timerId, 1000UI, 2)
    End Sub   ' StartTimer
    Private Sub StopTimer()   ' Stop timer
        ' timerId is cleared by the exchange first, so StopTimer and OnShutdown never kill the
        ' same timer twice.
        Dim id As IntPtr = Interlocked.Exchange(timerId, IntPtr.Zero)
        If id <> IntPtr.Zero Then
            API.KillTimer(_handle, id)
        End If
    End Sub   ' StopTimer
    ' [ Update Position ]
    Private Sub UpdatePosition()
        Dim tmd As Integer = duration
        Dim mcp As Integer = seekTo
        Dim seeked As Boolean = False

        ' { Seek to }
        If mcp <> -1 Then
            ' A pending seek equal to the duration ends the item instead of playing from its end.
            If mcp = tmd Then
                PlayEnded()
                Exit Sub
            End If
            seekTo = -1
            ' On success mcp is taken as the position; on failure the device is queried below.
            seeked = (API.mciSendString("play npv from " & mcp.ToString(Nothing, Nothing), IntPtr.Zero, 0UI, _handle) = 0)
        End If
        If Not seeked Then
            mcp = GetPosition()
            If mcp < 0 Then Exit Sub
            If mcp >= tmd Then
                PlayEnded()
                Exit Sub
            End If
        End If
        position = mcp
        ' Update bar
        mcp = CInt((CLng(mcp) * clientWidth) \ tmd)   ' In Int64, as in UpdateVideoBounds
        tmd = barX
        If tmd <> mcp Then
            barX = mcp
            Dim cr As Rectangle
            If tmd > mcp Then   ' Bar shrinks
                cr = New Rectangle(mcp, barTop, tmd - mcp, mDPI.Px5)
            Else   ' Bar grows
                cr = New Rectangle(tmd, barTop, mcp - tmd, mDPI.Px5)
            End If
            Invalidate(cr, False)
        End If
    End Sub   ' UpdatePosition
    Private Function GetPosition() As Integer  ' Get position
        Dim f As Integer
        Dim bd As Integer
        ' The reply is written into the pinned 24-byte buffer. Characters are read every 2 bytes,
        ' and parsing stops at the first byte below '0'. The length is in characters, so 12.
        If API.mciSendString("status npv position", bufferPtr, 12UI, IntPtr.Zero) = 0 Then
            Dim b As Byte() = buffer
            Do
                Dim bg As Byte = b(bd)
                If bg < 48 Then Exit Do   ' Not a digit
                f = (f * 10) - 48 + bg
                If bd >= 24 Then Exit Do
                bd += 2
            Loop
            Return f
        Else
            Return -1
        End If
    End Function   ' GetPosition
    Private Sub TogglePause()      ' Pause/Run
        If API.mciSendString("status npv mode", bufferPtr, 8UI, IntPtr.Zero) = 0 Then
            If Marshal.ReadInt64(bufferPtr, 0) = 34058888800895088L Then  ' Mode is "play"
                ' { Call pause }
                If API.mciSendString("pause npv", IntPtr.Zero, 0UI, _handle) = 0 Then
                    ' The timer stops while paused, so no position reads or seeks happen.
                    StopTimer()
                End If
            Else  ' Should be play
                If API.mciSendString("play npv", IntPtr.Zero, 0UI, _handle) = 0 Then
                    StartTimer()
                End If
            End If
        End If
    End Sub   ' TogglePause
    Private Sub PlayEnded()      ' Play end
        If API.mciSendString("close npv", IntPtr.Zero, 0UI, IntPtr.Zero) = 0 Then   ' Close gears
            StopTimer()
            Dim fe As String = Nothing
            Dim dal As Byte
            ' { Now check for Next video remember repeating }
            Dim mp As MediaUtil.PlaybackController = player
            If mp.TryGetMedia(fe, dal) Then
                mp.OpenMedia(fe, dal)
                ' Playback continues only if the next item opens with Status 3 and attaches; every
                ' other path falls through to Close.
                If mp.Status = 3 Then   ' Videos keep playing only for Status = 3
                    If mp.TryAttach(Me) Then
                        ' { Continue for Next file }
                        position = 0
                        Dim tmd As Integer = barX
                        If tmd > 0 Then
                            ' The whole old bar is erased before barX is reset.
                            Invalidate(New Rectangle(0, barTop, tmd, mDPI.Px5), False)
                        End If
                        barX = 0
                        duration = mp._duration
                        ' The reopened device needs the window handle, size and video bounds set
                        ' again.
                        AssignWindow()   ' Re-Assign window
                        UpdateSize()
                        UpdateVideoBounds()
                        If player.PlayNotify(_handle) <> 0 Then
                            seekTo = -1
                            StartTimer()
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If
        Close()
    End Sub   ' PlayEnded
    ' [Title, MinimumSize and WindowState]
    Private Sub UpdateSize()
        Dim vpb, vph, csz, hp4, vw, vh, mw, wh As Integer
        Dim mmz As Boolean
        Dim tdm As SystemMonitor.ScreenLayout.MonitorRect
        ' { Set clientsize and calculate offset }
        With ClientSize
            vpb = .Width
            clientWidth = vpb
            ' vpb is the frame width; vph is the frame height plus the Px5 bar strip.
            vpb = Me.Width - vpb
            vph = Me.Height - .Height + mDPI.Px5
        End With
        ' { Video size }
        With player
            hp4 = .Width
            vw = hp4
            wh = .Height
            vh = wh
        End With

        ' { MinimumSize keeps the video aspect }
        mw = mDPI.Scaled163
        ' With Scaled163 and a 640x360 video, csz is 91, which is below the minimum, so the
        ' minimum height is 163 and the minimum width is 640*163\360 = 289.
        csz = (wh * mw) \ hp4
        If csz < mw Then
            csz = mw
            mw = (hp4 * mw) \ wh
        End If
        MinimumSize = New Size(mw + vpb, csz + vph)  ' Minimum size local
        ' { Window size }
        mmz = loaded
        ' Before load the size is always set; after load only in the Normal state.
        If Not mmz OrElse WindowState = FormWindowState.Normal Then   ' Update size
            hp4 += vpb
            wh += vph
            tdm = player.Listener.GetSourceInfo()  ' Current visible
            ' The window counts as big when it exceeds the work area, or when both sides reach it,
            ' since x<<3\W >= 8 holds exactly when x >= W.
            If hp4 > tdm.WorkWidth OrElse wh > tdm.WorkHeight OrElse (hp4 << 3) \ tdm.WorkWidth >= 8 AndAlso (wh << 3) \ tdm.WorkHeight >= 8 Then
                ' { Big }
                If Not mmz Then
                    ' Starts at 5/8 of the work width: 1920 gives 1200.
                    mw = (tdm.WorkWidth * 5) >> 3
                    csz = (vh * mw) \ vw
                    wh = csz + vph

                    csz = tdm.WorkHeight
                    If wh > csz Then   ' Adjust
                        wh = csz
                        hp4 = (vw * (wh - vph)) \ vh + vpb
                    Else
                        hp4 = mw + vpb
                    End If

                    ' The normal bounds are set before maximizing, so restoring gives a centered
                    ' 5/8 window.
                    SetBoundsCore(tdm.WorkLeft + ((tdm.WorkWidth - hp4) >> 1), tdm.WorkTop + ((csz - wh) >> 1), hp4, wh, BoundsSpecified.All)
                End If

                WindowState = FormWindowState.Maximized
            Else   ' Fit to video
                SetBoundsCore(tdm.WorkLeft + ((tdm.WorkWidth - hp4) >> 1), tdm.WorkTop + ((tdm.WorkHeight - wh) >> 1), hp4, wh, BoundsSpecified.All)
            End If
        End If
    End Sub    ' UpdateSize
    ' [New]
    Friend Sub New(ByVal m As MediaUtil.PlaybackController)
        buffer = New Byte(23) {}
        ' The buffer is pinned so MCI can write to its address; OnShutdown frees the handle.
        bufferHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        bufferPtr = bufferHandle.AddrOfPinnedObject()
        Dim bv As New SolidBrush(Color.FromArgb(CInt(&HFFFFFFFF)))
        Try
            barBrush = bv
            duration = m._duration
            player = m
            SetStyle(ControlStyles.UserPaint Or ControlStyles.Opaque Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
            SetStyle(ControlStyles.SupportsTransparentBackColor, False)
            SuspendLayout()

            BackColor = GraphicsResources.BlackColor
            StartPosition = FormStartPosition.Manual   ' Position is set in UpdateSize
            AutoScaleMode = AutoScaleMode.None
            SizeGripStyle = SizeGripStyle.Hide
            Icon = TrayIconFactory.PinIcon

            seekTo = -1
            UpdateSize()
            SetSeekMode()

            ResumeLayout(False)
        Catch T As Exception
            ' The brush is disposed only on failure; otherwise the form owns it and OnShutdown
            ' disposes it.
            bv.Dispose()
            Throw
        End Try
    End Sub   ' New
    Private Shared Sub SetSeekMode()
        API.mciSendString("set npv seek exactly off", IntPtr.Zero, 0UI, IntPtr.Zero)
    End Sub
    Private Sub AssignWindow()   ' Assign media window
        API.mciSendString("window npv handle " & CType(_handle, IntPtr).ToInt64().ToString(Nothing, Nothing), IntPtr.Zero, 0UI, IntPtr.Zero)
    End Sub   ' AssignWindow
    ''' <summary>
    ''' The MCI window needs the handle, so it is reassigned on every handle creation.
    ''' </summary>
    Protected Overrides Sub CreateHandle()
        MyBase.CreateHandle()   ' Handle exists now.
        AssignWindow()   ' Assign Window.Handle
    End Sub   ' CreateHandle
    Protected Overrides Sub OnLoadCore(ByVal e As EventArgs)
        MyBase.OnLoadCore(e)
        ' Under Mono the load runs inside CreateHandle, before StatefulForm stores the
        ' handle, so the timer and the notification would go to window 0.
        _handle = Handle
        ' If attaching or starting fails, the window closes.
        If player.TryAttach(Me) Then
            UpdateVideoBounds()
            loaded = True
            If player.PlayNotify(_handle) <> 0 Then   ' Start timer
                StartTimer()
                Exit Sub
            End If
        End If
        Close()
    End Sub   ' OnLoadCore
    Protected Overrides Sub OnShutdown()  ' Free object
        ' bufferPtr is cleared before the pinned handle is freed.
        bufferPtr = IntPtr.Zero
        bufferHandle.Free()
        barBrush.Dispose()
        Dim id As IntPtr = Interlocked.Exchange(timerId, IntPtr.Zero)
        If id <> IntPtr.Zero Then
            API.KillTimer(_handle, id)
        End If
    End Sub   ' OnShutdown
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim erb As Integer
        With e.ClipRectangle
            erb = .Bottom  ' Bottom in clip rectangle
            If erb > barTop Then   ' Need draw bar
                Dim bx As Integer
                Dim ex As Integer = .X
                bx = barX
                ' The filled part left of barX is painted, clipped to the clip rectangle and the
                ' bar row.
                If ex < bx Then   ' Fill till bx
                    Dim ys As Integer = .Right
                    If bx > ys Then bx = ys
                    ys = .Top
                    If ys < barTop Then ys = barTop  ' Draw to bar not above
                    e.Graphics.FillRectangle(barBrush, ex, ys, bx - ex, erb - ys)
                End If
                ' Right of barX the row takes the background, so a bar that shrank (a seek back,
                ' or the next item) leaves no old fill behind.
                bx = Math.Max(ex, barX)
                If .Right > bx Then e.Graphics.FillRectangle(GraphicsResources.BlackBrush, bx, Math.Max(.Top, barTop), .Right - bx, erb - Math.Max(.Top, barTop))
            End If
        End With
    End Sub   ' OnPaint
End Class   ' windowMediaPlayer
