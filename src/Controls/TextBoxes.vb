' Wraps Windows Forms text and combo boxes so they can show a cue banner and balloon tips, and
' adds a passphrase box that warns about empty input, over-long input and Caps Lock. The
' module-level helpers send edit-control messages to a native handle. The TextBox and ComboBox
' classes record that handle when it is created and replay any stored cue onto it. Passphrase
' builds on TextBox, tracks its notices in a bit set and intercepts the balloon message to
' substitute its own Caps Lock text. XlibLockedTarget, installed as a message filter, wraps each
' text box's window target so the box's messages run under Mono's paint and Xlib locks.
Imports System.Runtime.InteropServices

Namespace Controls
Friend Module TextBoxes
    ''' <summary>
    ''' WM_ACTIVATE carries a zero wParam on deactivation; Passphrase.WndProc uses it to keep
    ''' FlagActive.
    ''' </summary>
    Private Const WM_ACTIVATE As Int32 = 6
    Private Const EM_SETCUEBANNER As Int32 = &H1501
    Private Const EM_SHOWBALLOONTIP As Int32 = &H1503
    Private Const EM_HIDEBALLOONTIP As Int32 = &H1504
    ''' <summary>
    ''' In milliseconds: a balloon request arriving within this time of a Caps Lock key press is
    ''' treated as caused by that press.
    ''' </summary>
    Private Const CapsLockDelay As UInt32 = 200UI

    ''' <summary>
    ''' The cue is copied into a native UTF-16 buffer for the message and freed once SendMessage
    ''' returns; On Error Resume Next lets the free run even when the send fails.
    ''' </summary>
    Private Sub SetCueBanner(ByVal hwnd As IntPtr, ByVal s As String)
        On Error Resume Next
        Dim p As IntPtr = Marshal.StringToHGlobalUni(s)
        API.SendMessage(hwnd, EM_SETCUEBANNER, AppConfig.ProcAddress3, p)
        Marshal.FreeHGlobal(p)
    End Sub

    Private Sub HideBalloonTip(ByVal hwnd As IntPtr)
        On Error Resume Next
        API.SendMessage(hwnd, EM_HIDEBALLOONTIP, IntPtr.Zero, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Mirrors the native balloon-tip record: a size, two Unicode string pointers and an icon
    ''' number, laid out in declaration order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure BalloonTip
        Friend StructSize As Int32
        <MarshalAs(UnmanagedType.LPWStr)>
        Friend Title As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Friend Text As String
        Friend Icon As Int32
    End Structure

    Private TipType As Type = GetType(BalloonTip)
    ''' <summary>
    ''' Size and offsets are measured once per process. With sequential layout in a 64-bit process
    ''' this gives StructSize at 0, Title at 8 after padding, Text at 16, Icon at 24 and a size of
    ''' 32; in a 32-bit process they are 0, 4, 8, 12 and 16.
    ''' </summary>
    Private TipSize As Int32 = Marshal.SizeOf(TipType)
    Private TitleOffset As Int32 = Marshal.OffsetOf(TipType, "Title").ToInt32()
    Private TextOffset As Int32 = Marshal.OffsetOf(TipType, "Text").ToInt32()
    Private IconOffset As Int32 = Marshal.OffsetOf(TipType, "Icon").ToInt32()

    ''' <summary>
    ''' Fills a native balloon record in fixed global memory (flags 0) with t as title, w as text
    ''' and i as icon, then shows a balloon ToolTip under the control that owns hwnd. Each nested
    ''' Try frees what was allocated before it, in reverse order, even if a later step throws.
    ''' </summary>
    Private Sub ShowBalloonTip(ByVal hwnd As IntPtr, ByVal t As String, ByVal w As String, Optional ByVal i As Int32 = 0)
        Dim e As Int32 = 0
        Dim a As IntPtr = API.GlobalAlloc(e, New IntPtr(TipSize))
        Try
            Dim b, c As IntPtr

            ' The record's first field holds its own byte size.
            Marshal.WriteInt32(a, 0, TipSize)

            b = Marshal.StringToHGlobalUni(t)
            Try
                Marshal.WriteIntPtr(a, TitleOffset, b)

                c = Marshal.StringToHGlobalUni(w)
                Try
                    Marshal.WriteIntPtr(a, TextOffset, c)
                    Marshal.WriteInt32(a, IconOffset, i)
                    ' EM_SHOWBALLOONTIP reaches no edit control under Mono: the framework's balloon ToolTip
                    ' (same icon numbers) shows the tip on the control itself.
                    Dim ctl As Control = Control.FromHandle(hwnd)
                    ' A handle not owned by a Windows Forms control gets no tooltip.
                    If ctl IsNot Nothing Then
                        ' The icon number is cast straight to ToolTipIcon, so the 3 passed by
                        ' Passphrase becomes ToolTipIcon.Error.
                        Dim tip As New ToolTip With {.IsBalloon = True, .ToolTipTitle = t, .ToolTipIcon = CType(i, ToolTipIcon)}
                        ' Each call creates a new ToolTip, which is disposed only when the
                        ' control's handle is destroyed.
                        AddHandler ctl.HandleDestroyed, Sub() tip.Dispose()
                        ' Shown at the control's left edge just below it (y equals its height) for
                        ' 5000 ms.
                        tip.Show(w, ctl, 0, ctl.Height, 5000)
                    End If
                Finally
                    API.GlobalFree(c)
                End Try
            Finally
                API.GlobalFree(b)
            End Try
        Finally
            API.GlobalFree(a)
        End Try
    End Sub

    Friend Const ModeNone As Int32 = 0
    Friend Const ModeMasked As Int32 = 1
    Friend Const ModeCapsWarning As Int32 = 2
    Friend Const ModeTimed As Int32 = 3

    Friend Class PathBox
        Inherits TextBox

        Public Sub New()
            MyBase.New()
            ' In a right-to-left interface a path keeps left-to-right reading order but is aligned
            ' to the right like the surrounding text.
            If Localizer.RTL Then
                Me.RightToLeft = Windows.Forms.RightToLeft.No
                Me.TextAlign = HorizontalAlignment.Right
            End If
        End Sub
    End Class

    Friend Class Passphrase
        Inherits TextBox

        ''' <summary>
        ''' Bits of the flags field; FlagNotices, 12, is FlagTooLong and FlagEmpty together.
        ''' </summary>
        Private Const FlagNone As Int32 = 0
        Private Const FlagActive As Int32 = 1
        Private Const FlagCapsPending As Int32 = 2
        Private Const FlagTooLong As Int32 = 4
        Private Const FlagEmpty As Int32 = 8
        Private Const FlagOwnBalloon As Int32 = 16
        Private Const FlagUnmasked As Int32 = 64
        Private Const FlagNotices As Int32 = 12

        Private flags As Int32
        Private tooLongTitle, tooLongText, capsTitle, capsText, emptyTitle, emptyText As String
        ''' <summary>
        ''' capsDown stays True from Caps Lock key-down to key-up, so key repeat does not restart
        ''' the timing; capsTick first holds the press time, then the elapsed time.
        ''' </summary>
        Private capsDown As Boolean
        Private capsTick As UInt32

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' PasswordChar changes only when the requested state differs from FlagUnmasked, so
        ''' repeated calls do nothing; ChrW(0) shows the text and U+2022 masks it.
        ''' </summary>
        Friend Sub SetMasking(ByVal unmasked As Boolean)
            If unmasked Then
                If (flags And FlagUnmasked) <> FlagUnmasked Then
                    flags = flags Or FlagUnmasked
                    Me.PasswordChar = ChrW(0)
                End If
            Else
                If (flags And FlagUnmasked) = FlagUnmasked Then
                    flags = flags And (Not FlagUnmasked)
                    Me.PasswordChar = ChrW(&H2022)
                End If
            End If
        End Sub

        Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
            ' Releasing Caps Lock ends the held state, so the next press is timed again.
            If capsDown AndAlso ((e.KeyData And Keys.KeyCode) = Keys.Capital) Then
                capsDown = False
            End If
            MyBase.OnKeyUp(e)
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
            ' An empty box raises the empty notice once; nothing in this class clears FlagEmpty,
            ' so emptying the box again shows no balloon.
            If Me.TextLength = 0 Then
                If (flags And FlagEmpty) <> FlagEmpty Then
                    ' Titles and texts are translated on first use and cached in the fields.
                    If emptyTitle Is Nothing Then
                        emptyTitle = Localizer.Translate("Empty passphrase field")
                        emptyText = Localizer.Translate("Passphrase field must not be empty.")
                    End If
                    flags = flags Or FlagEmpty
                    Me.ShowBalloon(emptyTitle, emptyText, 3)
                End If
            End If
            MyBase.OnTextChanged(e)
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
            Dim m As Int32 = e.KeyData
            ' Only the first key-down of a held Caps Lock records the time, and only when no
            ' earlier press is still pending.
            If Not capsDown AndAlso ((m And Keys.KeyCode) = Keys.Capital) Then
                capsDown = True
                If (flags And FlagCapsPending) <> FlagCapsPending Then
                    flags = flags Or FlagCapsPending
                    capsTick = API.GetTickCount()
                End If
            End If

            ' 131072 is Keys.Control, so Ctrl shortcuts pass; the low 16 bits are the key code,
            ' and codes from Keys.A (65) up count as typing. With MaxLength 64, 64 characters and
            ' no selection, pressing A is blocked, while with a selection the key would replace
            ' text and is let through.
            If (m And 131072) <> 131072 AndAlso (m And 65535) >= Keys.A AndAlso Me.TextLength >= Me.MaxLength AndAlso Me.SelectionLength <= 0 Then
                If (flags And FlagTooLong) <> FlagTooLong Then
                    If tooLongTitle Is Nothing Then
                        tooLongTitle = Localizer.Translate("Passphrase too long")
                        ' The ~c placeholder takes the MaxLength current at the first notice,
                        ' since the text is cached afterwards.
                        tooLongText = (Localizer.Translate("Passphrase length must not be longer than ~c characters.").Replace("~c", Me.MaxLength.ToString()))
                    End If
                    flags = flags Or FlagTooLong
                    Me.ShowBalloon(tooLongTitle, tooLongText, 3)
                End If
                ' The key is dropped on every such press, even after the notice has been shown.
                e.SuppressKeyPress = True
            End If

            MyBase.OnKeyDown(e)
        End Sub

        ''' <summary>
        ''' Marks the next balloon message as the box's own, so WndProc passes it through instead of
        ''' treating it as a Caps Lock balloon.
        ''' </summary>
        Friend Overloads Overrides Sub ShowBalloon(ByVal Title As String, ByVal Text As String, Optional ByVal Icon As Int32 = 0)
            flags = flags Or FlagOwnBalloon
            MyBase.ShowBalloon(Title, Text, Icon)
        End Sub

        Friend Overloads Overrides Sub HideBalloon()
            ' Sends the hide message only while the base class has seen a show without a later
            ' hide.
            If BalloonShown Then
                MyBase.HideBalloon()
            End If
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Select Case m.Msg
                Case WM_ACTIVATE
                    ' A zero wParam means deactivation; any other value sets FlagActive.
                    If IntPtr.Zero = m.WParam Then
                        flags = flags And (Not FlagActive)
                    Else
                        flags = flags Or FlagActive
                    End If
                Case EM_SHOWBALLOONTIP
                    ' A balloon from ShowBalloon is passed on unchanged, and the pending Caps Lock
                    ' press is cleared so it cannot claim a later balloon.
                    If (flags And FlagOwnBalloon) = FlagOwnBalloon Then
                        flags = flags And (Not (FlagOwnBalloon Or FlagCapsPending))
                    Else
                        Dim showCaps As Boolean
                        ' Otherwise the request is taken as a Caps Lock prompt. It is shown if a
                        ' press is pending and recent, or, with none pending, if the box is not
                        ' active and Caps Lock is on.
                        If (flags And FlagCapsPending) = FlagCapsPending Then
                            flags = flags And (Not FlagCapsPending)

                            Dim x As UInt32 = API.GetTickCount()
                            ' Elapsed time across wrap-around of the 32-bit tick count: capsTick
                            ' 4294967290 and x 5 give 4294967295 - 4294967290 + 5 = 10 ms, which
                            ' is under the 200 ms delay.
                            capsTick = If(x < capsTick, UInt32.MaxValue - capsTick + x, x - capsTick)
                            showCaps = capsTick < CapsLockDelay
                        Else
                            showCaps = (flags And FlagActive) <> FlagActive AndAlso SystemMonitor.IsCapsLockOn()
                        End If

                        If showCaps Then
                            If capsTitle Is Nothing Then
                                capsTitle = Localizer.Translate("Caps Lock is On")
                                capsText = Localizer.Translate("Having Caps Lock on may cause you to enter passphrase incorrectly.") & vbNewLine & vbNewLine & Localizer.Translate("Press Caps Lock key to turn it off before entering passphrase.")
                            End If

                            Dim t, w, p As IntPtr

                            ' The request's record is replaced by one carrying the cached Caps
                            ' Lock title and text with icon 2.
                            p = API.GlobalAlloc(0, New IntPtr(TipSize))
                            Try
                                Marshal.WriteInt32(p, 0, TipSize)

                                t = Marshal.StringToHGlobalUni(capsTitle)
                                Try
                                    Marshal.WriteIntPtr(p, TitleOffset, t)

                                    w = Marshal.StringToHGlobalUni(capsText)
                                    Try
                                        Marshal.WriteIntPtr(p, TextOffset, w)
                                        Marshal.WriteInt32(p, IconOffset, 2)
                                        m.LParam = p

                                        ' The base handles the message with the new record before
                                        ' returning; Return skips the second base call, and the
                                        ' Finally blocks then free text, title and record.
                                        MyBase.WndProc(m)
                                        Return
                                    Finally
                                        API.GlobalFree(w)
                                    End Try
                                Finally
                                    API.GlobalFree(t)
                                End Try
                            Finally
                                API.GlobalFree(p)
                            End Try
                        End If
                    End If
            End Select
            ' Every other message, and a balloon request not turned into the Caps Lock warning,
            ' reaches the base with its original parameters.
            MyBase.WndProc(m)
        End Sub
    End Class

    Friend Class TextBox
        Inherits System.Windows.Forms.TextBox

        ''' <summary>
        ''' Set and cleared by WndProc as the show and hide messages pass; Passphrase.HideBalloon
        ''' reads it.
        ''' </summary>
        Friend BalloonShown As Boolean
        ''' <summary>
        ''' Zero until the first handle is created; Cue and ShowBalloon use it only when non-zero.
        ''' </summary>
        Private editHandle As IntPtr
        Private cueText As String

        Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
            MyBase.OnHandleCreated(e)

            ' The cue is held in cueText and applied here to each new handle. The handle is
            ' recorded again whenever it is recreated.
            If editHandle <> Handle Then
                Dim w As String = cueText
                If w IsNot Nothing AndAlso w.Length > 0 Then
                    editHandle = Handle
                    SetCueBanner(editHandle, w)
                Else
                    editHandle = Handle
                End If
            End If
        End Sub

        Public Sub New()
            MyBase.New()
            ' Uses the scaled message font from SystemMonitor instead of the framework default.
            Me.Font = SystemMonitor.ScaledMessageFont
        End Sub

        ''' <summary>A text set from code moves the caret, which may scroll the box (see XlibLockedTarget).</summary>
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal value As String)
                SyncLock XlibLockedTarget.XlibLock : MyBase.Text = value : End SyncLock
            End Set
        End Property

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Select Case m.Msg
                ' Only messages passing through this window procedure change BalloonShown; the
                ' ToolTip shown by ShowBalloonTip does not.
                Case EM_SHOWBALLOONTIP
                    BalloonShown = True
                Case EM_HIDEBALLOONTIP
                    BalloonShown = False
            End Select
            MyBase.WndProc(m)
        End Sub

        Friend Property Cue As String
            Get
                Return cueText
            End Get
            Set(ByVal value As String)
                ' The value is kept for the getter and for OnHandleCreated.
                cueText = value
                ' Before a handle exists the value is only stored, and OnHandleCreated applies it
                ' later.
                If IntPtr.Zero <> editHandle Then
                    SetCueBanner(editHandle, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Without a handle the balloon is skipped without notice.
        ''' </summary>
        Friend Overloads Overridable Sub ShowBalloon(ByVal Title As String, ByVal Text As String, Optional ByVal Icon As Int32 = 0)
            If IntPtr.Zero <> editHandle Then
                ShowBalloonTip(editHandle, Title, Text, Icon)
            End If
        End Sub

        Friend Overridable Sub HideBalloon()
            HideBalloonTip(editHandle)
        End Sub
    End Class

    Friend NotInheritable Class ComboBox
        Inherits System.Windows.Forms.ComboBox

        Private editHandle As IntPtr
        Private cueText As String

        <StructLayout(LayoutKind.Sequential)>
        Private Structure ComboBoxInfo
            Friend Size As Int32
            Friend ButtonRect As API.NativeRect
            Friend ListRect As API.NativeRect
            Friend ButtonState As UInt32
            ''' <summary>
            ''' Handles of the combo, its edit part and its drop-down list.
            ''' </summary>
            Friend ComboHandle, EditControlHandle, ListHandle As IntPtr
        End Structure

        <System.Security.SuppressUnmanagedCodeSecurity, DllImport("user32.dll", EntryPoint:="GetComboBoxInfo", ExactSpelling:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
        Private Shared Function GetComboBoxInfo(ByVal h As IntPtr, ByRef p As ComboBoxInfo) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        Public Sub New()
            MyBase.New()
            Me.Font = SystemMonitor.ScaledMessageFont
        End Sub

        Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
            MyBase.OnHandleCreated(e)

            ' Any exception leaves editHandle as it was.
            Try
                Dim ri As ComboBoxInfo = Nothing
                ' The native call reads Size to check the record, so it is set first.
                ri.Size = Marshal.SizeOf(ri)
                ' Under Mono no edit control is found (False): an editable combo is its own edit
                ' control, so its cue and balloon go to the combo itself, as a TextBox's do.
                If Not GetComboBoxInfo(Me.Handle, ri) AndAlso DropDownStyle <> ComboBoxStyle.DropDownList Then ri.EditControlHandle = Me.Handle

                ' The stored cue goes only to a new, non-zero edit handle. A drop-down list has no
                ' edit part, so its handle stays zero and Cue and ShowBalloon then only store or
                ' skip.
                If editHandle <> ri.EditControlHandle AndAlso IntPtr.Zero <> ri.EditControlHandle Then
                    Dim a As String = cueText
                    If a IsNot Nothing AndAlso a.Length > 0 Then
                        SetCueBanner(ri.EditControlHandle, a)
                    End If
                End If

                ' Recorded even when zero, so a recreated handle without an edit part stops later
                ' cue and balloon calls.
                editHandle = ri.EditControlHandle
            Catch
            End Try
        End Sub

        Public Property Cue As String
            Get
                Return cueText
            End Get
            Set(ByVal value As String)
                ' As with TextBox, the value is kept for OnHandleCreated, which applies it to the
                ' next edit handle.
                cueText = value
                If IntPtr.Zero <> editHandle Then
                    SetCueBanner(editHandle, cueText)
                End If
            End Set
        End Property

        Public Sub ShowBalloon(ByVal Title As String, ByVal Text As String, Optional ByVal Icon As Int32 = 0)
            If IntPtr.Zero <> editHandle Then
                ShowBalloonTip(editHandle, Title, Text, Icon)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Under Mono a text box scrolls its text by ScrollWindow, which waits on the one X connection
    ''' for the NoExpose of its copy; the place windows' UI threads read that connection too and drop
    ''' such an event, so the wait would never end. As the message filter (added once in Main, it
    ''' sees every thread's messages) this gives each text box, the framework's own dialogs' too, at
    ''' its first message a window target that handles the box's messages under Mono's Xlib lock.
    ''' Where the program's code moves a shown box's caret (TextBox.Text, a selection), it holds the
    ''' lock itself.
    ''' </summary>
    Friend NotInheritable Class XlibLockedTarget : Implements IMessageFilter, IWindowTarget
        ''' <summary>Mono's own lock of its X connection, under which its UI threads read events.</summary>
        Friend Shared ReadOnly XlibLock As Object = If(GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUIX11")?.GetField("XlibLock", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)?.GetValue(Nothing), New Object())
        ''' <summary>
        ''' The box's previous window target; every call is forwarded to it.
        ''' </summary>
        Private ReadOnly inner As IWindowTarget

        Friend Sub New(ByVal target As IWindowTarget)
            inner = target
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' The TypeOf check wraps each box's target only once, however many messages it
            ' receives.
            Dim box As TextBoxBase = TryCast(Control.FromHandle(m.HWnd), TextBoxBase)
            If box IsNot Nothing AndAlso Not TypeOf box.WindowTarget Is XlibLockedTarget Then box.WindowTarget = New XlibLockedTarget(box.WindowTarget)
            ' Returning False lets every message go on to normal dispatch.
            Return False
        End Function

        Public Sub OnHandleChange(ByVal newHandle As IntPtr) Implements IWindowTarget.OnHandleChange
            ' Handle changes are forwarded without taking either lock.
            inner.OnHandleChange(newHandle)
        End Sub

        Public Sub OnMessage(ByRef m As Message) Implements IWindowTarget.OnMessage
            ' A box's messages make, move and destroy Mono's one caret, which every thread's paint hides
            ' and shows again: they also run under the places' paint lock, taken first (paint lock, then
            ' Xlib lock, as everywhere).
            SyncLock PlaceSorter._paintLock : SyncLock XlibLock : inner.OnMessage(m) : End SyncLock : End SyncLock
        End Sub
    End Class
End Module
End Namespace
