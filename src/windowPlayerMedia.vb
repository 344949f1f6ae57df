Imports System.Threading

Friend NotInheritable Class windowPlayerMedia
    Inherits SF
    '
    Private Const mr As UInt32 = 100UI ' timers
    Private Const tsq As UInt32 = 100UI ' trackBarSeek
    '
    ' создаётся при запуске
    Private Shared ZRH As IntPtr  ' падение громкости
    Private Shared ZRX As IntPtr  ' преход на следующий файл
    '
    Private zj As String ' npv
    '
    Private ztp As IntPtr ' таймер обновления времени
    Private zrw As IntPtr  ' таймер удержания левой клавиши мыши
    Private zts As IntPtr ' таймер после перемотки
    '
    Private WithEvents mzs As New Controls.Seeker
    '
    Private CK5 As Boolean ' трек имеет отрисовку seek
    Private CK6 As Boolean ' полноэкранный режим
    Private zpp As Boolean ' пауза
    Private CK3 As Boolean ' автовоспроизведении следующей композиции
    Private CK4 As Boolean
    '
    Private Zmd As Boolean ' левая клавиша мыши над окном (для проведений операций)
    '
    Private CLB As Boolean ' следует запустить таймер прозрачности иконок над экраном
    Private zri As Boolean
    '
    Private A As Boolean ' первый показ
    '
    Private CK9 As UInt64 ' текущая позиция
    Private CLD As UInt64 ' длительность
    ''' <summary>
    ''' Upper limit for forward seeks, set in CMA to the length minus 100.
    ''' </summary>
    Private CK8 As UInt64 ' длительность - 100
    '
    Friend Sub CMA(ByVal AQ As String, ByVal n As n0G, Optional ByVal p As Boolean = False)
        ' Called for each new file. It shows the form, attaches MCI device npv to this window,
        ' sizes the window to the video, updates taskbar progress and starts the position timer.
        ' With p set, the window is neither resized nor brought to the front.
        Show()
        '
        If zj Is Nothing Then
            ' The command string is built once, since the window handle stays the same, and it is
            ' sent on every call.
            zj = "window npv handle " & fh.ToInt64.ToString & " wait"
        End If
        '
        API.mciSendString(zj, Nothing, 0, IntPtr.Zero)
        '
        SuspendLayout()
        '
        CLD = lib_multimedia.CN
        '
        If CLD = 0UL Then
            ' заможно, еще не грузился
            If CK5 Then
                ' A zero length leaves nothing to seek in, so the seek bar stays hidden until a
                ' later call gets a length.
                CK5 = False
                mzs.Hide()
            End If
        Else
            CK9 = 0UL ' file start
            CK8 = CLD - 100UI ' имитация перехода на предыдущий файл
            ' The seek bar range runs from 0 to the length.
            mzs.p = 0UL
            mzs.m = CLD
            If Not CK5 Then
                CK5 = True
                mzs.Show()
            End If
        End If
        Text = NG.ZGE(AQ)
        '
        If Not A Then
            ' при первом запуске
            A = True
            '
            Do
                ' задаём первоначальный размер петера, не выходя за границ монитора, на котором находимся
                Dim DZS, DZQ, zb, z6 As Int32
                '
                Dim f As Size = MyBase.ClientSize
                ' The Do loop runs once and exists only so Exit Do can leave early. DZS is the
                ' window frame width, and DZQ is the frame height plus the seek bar, that is, what
                ' the window adds around the video.
                DZS = Me.Width - f.Width
                DZQ = Me.Height - f.Height + mzs.Height
                '
                Dim C63 As sys.dd.DFF = sys.dS.VB(n.Z60b, n.Z60a, n.Z3cc, n.Z38b, Nothing)
                '
                zb = C63.wA8 - DZS
                ' zb and z6 are the room left for the video inside the monitor area returned by
                ' sys.dS.VB.
                z6 = C63.wBK - DZQ
                '
                Dim fz As Int32 = lib_multimedia.CGZ
                Dim fG As Int32 = lib_multimedia.CG0
                '
                If fz > zb OrElse fG > z6 Then
                    ' видео имее больший размер, чем растянутое рабочее поле
                    Me.WindowState = FormWindowState.Maximized
                    Exit Do
                End If
                '
                ' выставляем размер исходя из действующих размеров видео
                '
                DZS += fz
                ' With the video added, the window size is known. The integer test below means DZS
                ' >= zb and DZQ >= z6: 1000 in 1000 gives 8000 \ 1000 = 8 and maximizes, while 999
                ' gives 7. If not maximized, the window is centered, with left = area left + (area
                ' width - window width) >> 1.
                DZQ += fG
                '
                If (DZS << 3) \ zb >= 8 AndAlso (DZQ << 3) \ z6 >= 8 Then
                    ' размер окна не меньше рабочей области
                    Me.WindowState = FormWindowState.Maximized
                    Exit Do
                End If
                '
                MyBase.SetBoundsCore(C63.wGF + ((C63.wA8 - DZS) >> 1), C63.wzY + ((C63.wBK - DZQ) >> 1), DZS, DZQ, BoundsSpecified.All)
                '
                Exit Do
            Loop
            '
            ResumeLayout(True)
        Else
            ' When shown quietly, in full screen or maximized, the window keeps its current size
            ' and only the video rectangle is refitted. Otherwise the first-show sizing is
            ' repeated for the new video.
            If p OrElse CK6 OrElse Me.WindowState = FormWindowState.Maximized Then
                fi()
                ResumeLayout(False)
            Else
                Do
                    ' задаём первоначальный размер петера, не выходя за границ монитора, на котором находимся
                    Dim yf, yQ, c7, d3 As Int32
                    '
                    Dim f As Size = MyBase.ClientSize
                    yf = Me.Width - f.Width
                    yQ = Me.Height - f.Height + mzs.Height
                    '
                    Dim mw As sys.dd.DFF = sys.dS.VB(n.Z60b, n.Z60a, n.Z3cc, n.Z38b, Nothing)
                    '
                    c7 = mw.wA8 - yf
                    d3 = mw.wBK - yQ
                    '
                    Dim fz As Int32 = lib_multimedia.CGZ
                    Dim fG As Int32 = lib_multimedia.CG0
                    '
                    If fz > c7 OrElse fG > d3 Then
                        ' видео имее больший размер, чем растянутое рабочее поле
                        Me.WindowState = FormWindowState.Maximized
                        Exit Do
                    End If
                    '
                    ' выставляем размер исходя из действующих размеров видео
                    '
                    yf += fz
                    yQ += fG
                    '
                    If (yf << 3) \ c7 >= 8 AndAlso (yQ << 3) \ d3 >= 8 Then
                        ' размер окна не меньше рабочей области
                        Me.WindowState = FormWindowState.Maximized
                        Exit Do
                    End If
                    '
                    MyBase.SetBoundsCore(mw.wGF + ((mw.wA8 - yf) >> 1), mw.wzY + ((mw.wBK - yQ) >> 1), yf, yQ, BoundsSpecified.All)
                    '
                    Exit Do
                Loop
                '
                ResumeLayout(True)
            End If
            '
        End If
        '
        ' прогресс
        '
        If sys.zO > 2 Then
            ' Taskbar progress runs from 0 to the length when the track is seekable; otherwise
            ' state 0 removes the indicator.
            If CK5 Then
                shll.taskbar.SetProgressValue(fh, 0UL, CLD)
            Else
                shll.taskbar.SetProgressState(fh, 0)
            End If
        End If
        '
        If Not p Then
            API.SetForegroundWindow(fh)
        End If
        '
        ' запускаем таймер
        '
        ztp = API.SetTimer(fh, ztp, mr, 2)
        '
    End Sub
    '
    Private Sub fi()
        ' Fits the video below the seek bar while keeping its aspect ratio, and centers it with
        ' the MCI put command. In full screen the whole window is used, and the thinner bar height
        ' s3 is subtracted.
        Dim vy, vn, vc As Int32
        If CK6 Then
            vy = Me.Width
            vn = Me.Height
            If CK5 Then
                vn -= mDPI.s3
            End If
        Else
            With MyBase.ClientSize
                vy = .Width
                vn = .Height
            End With
            If CK5 Then
                vn -= mDPI.s8
            End If
        End If
        '
        Dim vq As Int32 = lib_multimedia.CG0 * vy \ lib_multimedia.CGZ
        '
        If vq > vn Then
            ' At full width the video would be too tall, so the height is fixed and the width
            ' derived. A 1920x1080 video in 800x400 gives 450 > 400, so it becomes 400 high and
            ' 1920*400\1080 = 711 wide, placed (800-711)>>1 = 44 from the left.
            vq = vn
            vc = lib_multimedia.CGZ * vn \ lib_multimedia.CG0
        Else
            vc = vy
        End If
        '
        API.mciSendString("put npv destination at " & CStr((vy - vc) >> 1) & " " & CStr((vn - vq) >> 1) & "  " & CStr(vc) & " " & CStr(vq), Nothing, 0, IntPtr.Zero)
        '
    End Sub
    '
    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        ' Refitting runs before the base handler, so the video follows every size change,
        ' including those made by CL8 and CL9.
        fi()
        MyBase.OnSizeChanged(e)
    End Sub
    '
    Protected Overrides Sub WndProc(ByRef m As Message)
        Try
            Select Case m.Msg
                ' Replaces the icon passed in lParam: lb.C4P selects Icon.l and zero selects
                ' Icon.s. The message then goes straight to DefWndProc.
                Case &H80 ' WM_SETICON
                    Select Case m.WParam
                        Case lb.C4P
                            m.LParam = Icon.l
                        Case IntPtr.Zero
                            m.LParam = Icon.s
                    End Select
                    MyBase.DefWndProc(m)
                    Exit Sub
                Case &H112 ' WM_SYSCOMMAND
                    Select Case m.WParam.ToInt64
                        ' Because these commands are not passed on, the screen saver and monitor
                        ' power-off are not started through this window.
                        Case &HF140, &HF170 ' SC_SCREENSAVE, SC_MONITORPOWER
                            Exit Sub
                    End Select
                Case &H20 ' WM_SETCURSOR
                    ' In full screen, the cursor from sys.cc is set and the base handler is
                    ' skipped, so the cursor is not reset.
                    If CK6 Then
                        API.SetCursor(sys.cc)
                        Exit Sub
                    End If
                ' A double click toggles full screen in either direction.
                Case &H203 ' WM_LBUTTONDBLCLK
                    If CK6 Then
                        CL8()
                    Else
                        CL9()
                    End If
                    Exit Sub
                Case &H113 ' WM_TIMER
                    Select Case m.WParam
                        ' Cleared timer fields hold zero, so this empty case catches a zero wParam
                        ' first and keeps it from matching any of them.
                        Case IntPtr.Zero
                        Case ztp
                            CL7()
                            Exit Sub
                        Case zrw
                            ' The button has been held for 500 ms. zri records this so the
                            ' button-up handler knows the hold timer is already gone.
                            zri = True
                            Dim h As IntPtr = Interlocked.Exchange(zrw, IntPtr.Zero)
                            If h <> IntPtr.Zero Then
                                API.KillTimer(fh, h)
                            End If
                            MyBase.WndProc(m)
                            Exit Sub
                        Case zts
                            CMH()
                            Exit Sub
                    End Select
                    MyBase.DefWndProc(m)
                    Exit Sub
                Case &H202 ' WM_LBUTTONUP
                    ' Ends a press; if the hold timer has not fired yet, it is killed here.
                    If Zmd Then
                        Zmd = False
                        CLB = False
                        If zri Then
                            zri = False
                        Else
                            Dim h As IntPtr = Interlocked.Exchange(zrw, IntPtr.Zero)
                            If h <> IntPtr.Zero Then
                                API.KillTimer(fh, h)
                            End If
                        End If
                    End If
                Case &H200 ' WM_MOUSEMOVE
                    ' This is the first mouse move with the button held outside full screen,
                    ' whether or not the hold timer has fired. The press state is cleared, mouse
                    ' capture released, and WM_NCLBUTTONDOWN with lb.C2U posted, which hands the
                    ' press to non-client handling.
                    If CLB Then
                        Zmd = False
                        CLB = False
                        If zri Then
                            zri = False
                        Else
                            Dim h As IntPtr = Interlocked.Exchange(zrw, IntPtr.Zero)
                            If h <> IntPtr.Zero Then
                                API.KillTimer(fh, h)
                            End If
                        End If
                        API.ReleaseCapture()
                        API.PostMessage(fh, 161UI, lb.C2U, IntPtr.Zero) ' WM_NCLBUTTONDOWN
                        Exit Sub
                    End If
                Case &H201 ' WM_LBUTTONDOWN
                    ' Only outside full screen does a press arm CLB and the 500 ms hold timer.
                    If Not Zmd Then
                        Zmd = True
                        If Not CK6 Then
                            CLB = True
                            zrw = API.SetTimer(fh, zrw, 500UI, 0)
                        End If
                    End If
            End Select
            MyBase.WndProc(m)
        Catch ex As Exception
            ' Exceptions from any branch are reported through AP.DFU and are not rethrown.
            AP.DFU(ex)
        End Try
    End Sub
    '
    Private Sub CL7()
        ' The position is not queried from MCI; it advances by the tick period, and seeks and CMA
        ' set it directly.
        CK9 += CULng(mr)
        '
        If CK9 >= CLD Then
            ' Once the length is reached, the timer stops itself; CMH and the Space key start it
            ' again.
            Dim h As IntPtr = Interlocked.Exchange(ztp, IntPtr.Zero)
            If h <> IntPtr.Zero Then
                API.KillTimer(fh, h)
                ' таймер будем запускать при SeekEndChange
            End If
        End If
        If CK5 Then
            Try
                mzs.u(CK9)
                ' Taskbar progress is not updated in full screen.
                If Not CK6 AndAlso sys.zO > 2 Then
                    shll.taskbar.SetProgressValue(fh, CK9, CLD)
                End If
            Catch
                ' ошибка, которая может произойти на 1-ой
            End Try
        End If
        '
    End Sub
    '
    Private Sub CL8()
        ' Leaves full screen. It restores the frame, the normal seek bar height, and the maximized
        ' or normal state that CL9 saved in CK4.
        SuspendLayout()
        Me.TopMost = False
        Me.FormBorderStyle = FormBorderStyle.Sizable
        mzs.Height = mDPI.s8
        ResumeLayout(False)
        If CK4 Then
            API.ShowWindowAsync(fh, 3) ' SW_MAXIMIZE
        Else
            API.ShowWindowAsync(fh, 9) ' SW_RESTORE
        End If
        CK6 = False
    End Sub
    '
    Private Sub CL9()
        ' Enters full screen. It remembers whether the window was maximized, hides it while the
        ' frame is removed and TopMost set, then maximizes it borderless with the thinner seek
        ' bar.
        CK4 = (Me.WindowState = FormWindowState.Maximized)
        '
        SuspendLayout()
        API.ShowWindowAsync(fh, 0) ' SW_HIDE
        Me.TopMost = True
        FormBorderStyle = FormBorderStyle.None
        mzs.Height = mDPI.s3
        ResumeLayout(False)
        API.ShowWindowAsync(fh, 3) ' SW_MAXIMIZE
        CK6 = True
    End Sub
    '
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If CK5 Then
            Select Case e.KeyData And Keys.KeyCode
                Case Keys.Home
                    ' zsa, zsb and CMI share this seek handling. The first seek of a burst sets
                    ' lib_multimedia.CGR and stops the position timer; later seeks only cancel the
                    ' pending 300 ms zts timer. Each seek re-arms zts, so CMH resumes playback 300
                    ' ms after the last one.
                    If CK9 > 0UL Then
                        Dim h As IntPtr
                        If lib_multimedia.CGR Then
                            h = Interlocked.Exchange(zts, IntPtr.Zero)
                            If h <> IntPtr.Zero Then
                                API.KillTimer(fh, h)
                            End If
                        Else
                            lib_multimedia.CGR = True
                            h = Interlocked.Exchange(ztp, IntPtr.Zero)
                            If h <> IntPtr.Zero Then
                                API.KillTimer(fh, h)
                            End If
                        End If
                        mzs.u(0UL)
                        CK9 = 0UL
                        API.mciSendString("seek npv to 0000", Nothing, 0, IntPtr.Zero)
                        zts = API.SetTimer(fh, zts, 300UI, 1)
                    End If
                Case Keys.Left
                    ' Left and Right step 5 seconds; PageDown and PageUp step 60 seconds.
                    zsa(5UI)
                Case Keys.Right
                    zsb(5UI)
                Case Keys.PageDown
                    zsa(60UI)
                Case Keys.PageUp
                    zsb(60UI)
            End Select
        End If
    End Sub
    '
    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        Select Case e.KeyData And Keys.KeyCode
            Case Keys.Enter
                If CK6 Then
                    CL8()
                Else
                    CL9()
                End If
            Case Keys.Space
                ' play / pause
                lib_multimedia.CGR = True
                If zpp Then
                    zpp = False
                    ' If a seek finished during the pause, the device is started with play and
                    ' notification to lib_multimedia.DR; otherwise a plain resume is enough. The
                    ' position timer restarts only for seekable media.
                    If CK3 Then
                        CK3 = False
                        API.mciSendString("play npv notify", Nothing, 0, lib_multimedia.DR)
                    Else
                        API.mciSendString("resume npv", Nothing, 0, IntPtr.Zero)
                        If Not CK5 Then
                            Exit Sub
                        End If
                    End If
                    ztp = API.SetTimer(fh, ztp, mr, 2)
                Else
                    ' ставим на паузу
                    zpp = True
                    ' Pausing stops the position timer for seekable media, so the shown position
                    ' holds still.
                    If CK5 Then
                        Dim h As IntPtr = Interlocked.Exchange(ztp, (IntPtr.Zero))
                        If h <> IntPtr.Zero Then
                            API.KillTimer(fh, h)
                        End If
                    End If
                    API.mciSendString("pause npv", Nothing, 0, IntPtr.Zero)
                End If
            Case Keys.Escape
                '
                If CK6 Then
                    CL8()
                Else
                    Me.Close()
                End If
        End Select
    End Sub
    '
    Private Sub CMH()
        ' воспроизведение следующей композиции
        If zpp Then
            ' ставится на паузу - автовоспроизведении следующей по завершению данной не делать!
            CK3 = True
        Else
            ' When not paused, playback restarts from the sought position with notification to
            ' lib_multimedia.DR, and the position timer resumes.
            API.mciSendString("play npv notify", Nothing, 0, lib_multimedia.DR)
            ztp = API.SetTimer(fh, ztp, mr, 2)
        End If
        ' zts is one-shot: it is killed after its first tick.
        Dim h As IntPtr = Interlocked.Exchange(zts, IntPtr.Zero)
        If h <> IntPtr.Zero Then
            API.KillTimer(fh, h)
        End If
    End Sub
    '
    Private Sub CMI() Handles mzs.CIW
        ' Runs when the seek bar raises CIW. It uses the same burst handling as the Home key,
        ' taking the target from mzs.p.
        Dim h As IntPtr
        If Not lib_multimedia.CGR Then
            lib_multimedia.CGR = True
            h = Interlocked.Exchange(ztp, IntPtr.Zero)
            If h <> IntPtr.Zero Then
                API.KillTimer(fh, h)
            End If
        Else
            ' была перемотка
            h = Interlocked.Exchange(zts, IntPtr.Zero)
            If h <> IntPtr.Zero Then
                API.KillTimer(fh, h)
            End If
        End If
        CK9 = mzs.p
        API.mciSendString("seek npv to " & CK9.ToString, Nothing, 0, IntPtr.Zero)
        zts = API.SetTimer(fh, zts, 300UI, 1)
    End Sub
    '
    Private Sub zsa(ByVal i As UInt32)
        ' Seeks back by i seconds, clamped at 0: at 3000 ms a 5-second step goes to 0. At position
        ' 0 nothing happens.
        If CK9 > 0UL Then
            Dim h As IntPtr
            If lib_multimedia.CGR Then
                h = Interlocked.Exchange(zts, IntPtr.Zero)
                If h <> IntPtr.Zero Then
                    API.KillTimer(fh, h)
                End If
            Else
                lib_multimedia.CGR = True
                h = Interlocked.Exchange(ztp, IntPtr.Zero)
                If h <> IntPtr.Zero Then
                    API.KillTimer(fh, h)
                End If
            End If
            If CK9 > CULng(i) * 1000UL Then
                CK9 -= CULng(i) * 1000UL
                mzs.u(CK9)
                API.mciSendString("seek npv to " & CK9.ToString, Nothing, 0, IntPtr.Zero)
            Else
                CK9 = 0UL
                mzs.u(0UL)
                API.mciSendString("seek npv to 0000", Nothing, 0, IntPtr.Zero)
            End If
            zts = API.SetTimer(fh, zts, 300UI, 1)
        End If
    End Sub
    '
    Private Sub zsb(ByVal i As UInt32)
        ' Seeks forward by i seconds, capped at CK8. With a length of 60000, CK8 is 59900, so
        ' 58000 plus 5000 stops at 59900. At or past CK8 nothing happens.
        If CK9 < CK8 Then
            Dim h As IntPtr
            If lib_multimedia.CGR Then
                h = Interlocked.Exchange(zts, IntPtr.Zero)
                If h <> IntPtr.Zero Then
                    API.KillTimer(fh, h)
                End If
            Else
                lib_multimedia.CGR = True
                h = Interlocked.Exchange(ztp, IntPtr.Zero)
                If h <> IntPtr.Zero Then
                    API.KillTimer(fh, h)
                End If
            End If
            CK9 += CULng(i) * 1000UL
            If CK8 < CK9 Then
                CK9 = CK8
            End If
            mzs.u(CK9)
            API.mciSendString("seek npv to " & CStr(CK9), Nothing, 0, IntPtr.Zero)
            zts = API.SetTimer(fh, zts, 300UI, 1)
        End If
    End Sub
    '
    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.ResizeRedraw, False)
        '
        CK5 = True
        '
        With mzs
            .Dock = DockStyle.Bottom
            .TabIndex = 0
            .Height = mDPI.s8
        End With
        '
        With Me
            .SuspendLayout()
            .AutoScaleMode = AutoScaleMode.None
            .SizeGripStyle = SizeGripStyle.Hide
            '
            .BackColor = Color.Black
            .Icon = zGR.irP
            .Controls.Add(mzs)
            .MinimumSize = xhm.gS(160, 160)
            .ResumeLayout(False)
        End With
    End Sub
    '
    Friend Sub zuq()
        ' Stops the position and seek timers but leaves the hold timer running.
        Dim h As IntPtr = Interlocked.Exchange(ztp, IntPtr.Zero)
        If h <> IntPtr.Zero Then
            API.KillTimer(fh, h)
        End If
        h = Interlocked.Exchange(zts, IntPtr.Zero)
        If h <> IntPtr.Zero Then
            API.KillTimer(fh, h)
        End If
    End Sub
    '
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Errors from lib_multimedia.fif are ignored, so closing always reaches the base handler.
        On Error Resume Next
        lib_multimedia.fif()
        MyBase.OnFormClosing(e)
    End Sub
    '
    Protected Overrides Sub zq()
        ' Kills all three timers and disposes the seek bar.
        Dim h As IntPtr = Interlocked.Exchange(ztp, IntPtr.Zero)
        If h <> IntPtr.Zero Then
            API.KillTimer(fh, h)
        End If
        h = Interlocked.Exchange(zrw, IntPtr.Zero)
        If h <> IntPtr.Zero Then
            API.KillTimer(fh, h)
        End If
        h = Interlocked.Exchange(zts, IntPtr.Zero)
        If h <> IntPtr.Zero Then
            API.KillTimer(fh, h)
        End If
        mzs.Dispose()
    End Sub
    '
End Class
