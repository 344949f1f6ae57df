' Runs each form through states kept in _state and changed with Interlocked: Running moves to
' Closing directly or through ClosePending, and Shutdown moves any of these to Stopping and then
' Disposed. Instances subscribe to the shared events through Handles, and Dispose unsubscribes
' them, so RaiseShutdownEvents and RaiseReleaseRequested reach every live form. OnShutdown runs
' once per form, whether the trigger is handle destruction, Dispose or the shutdown event.
Imports System.Runtime.CompilerServices
Imports System.Threading

Friend MustInherit Class StatefulForm : Inherits FormBase
    Protected _icon As IconHandle
    Friend _state As Integer
    Friend _handle As IntPtr
    Friend Const StateDisposed As Integer = 0
    Friend Const StateStopping As Integer = 1
    Friend Const StateRunning As Integer = 2
    Friend Const StateClosing As Integer = 3
    Friend Const StateClosePending As Integer = 4

    Private Shared Event CountActive(ByRef count As Integer)
    Private Shared Event CountRemaining(ByRef count As Integer)
    Private Shared Event ReleaseRequested()
    Private Shared Event ShutdownRequested()

    Public Sub New()
        _state = StateRunning
        ' Mono passes a press made while one of the window's menus is open to the first control whose
        ' bounds hold it, the form's own hidden scroll bars first (over a list's bar, a place's edge);
        ' their thumb moves by ScrollWindow outside the Xlib lock (see ListScrollBar). Disabled, they
        ' leave the press alone, and the menu only closes.
        HorizontalScroll.Enabled = False : VerticalScroll.Enabled = False
    End Sub

    Friend Shadows Property Icon As IconHandle
        Get
            Return _icon
        End Get
        Set(ByVal value As IconHandle)
            ' The icon is stored even without a window, and CreateHandle sends it once the handle
            ' exists.
            _icon = value
            Dim hWnd As IntPtr = _handle
            If IntPtr.Zero <> hWnd Then
                SendIconMessages(hWnd, value)
                API.SetWindowPos(hWnd, IntPtr.Zero, 0, 0, 0, 0, 26167UI)
            End If
        End Set
    End Property

    Protected Overrides Sub CreateHandle()
        ' A handle is created only while Running; any other state throws, so a closing or stopped
        ' form gets no new window.
        If _state = StateRunning Then
            MyBase.CreateHandle()
            Dim hWnd As IntPtr = Handle
            _handle = hWnd
            SendIconMessages(hWnd, _icon)
        Else
            Throw New Exception()
        End If
    End Sub

    Friend Shared Sub RaiseReleaseRequested()
        RaiseEvent ReleaseRequested()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' e.Cancel is read after the base call raises FormClosing. A cancel set by then
        ' moves Closing back to Running, so Close can run again.
        MyBase.OnFormClosing(e)
        If e.Cancel Then Interlocked.CompareExchange(_state, StateRunning, StateClosing)
    End Sub

    Protected Overrides Sub DestroyHandle()
        ' Exchange clears _handle and reports whether it was set, so one destruction triggers
        ' Shutdown once, and Icon and PostCloseMessage stop using the handle.
        If Interlocked.Exchange(_handle, IntPtr.Zero) <> IntPtr.Zero Then Shutdown()
        MyBase.DestroyHandle()
    End Sub

    Protected Overridable Sub OnShutdown()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Shutdown()
        RemoveHandler CountActive, AddressOf CountIfActive
        RemoveHandler ReleaseRequested, AddressOf RequestRelease
        RemoveHandler ShutdownRequested, AddressOf Shutdown
        MyBase.Dispose(disposing)
    End Sub

    Private Sub Shutdown() Handles Me.ShutdownRequested
        Dim current As Integer = _state
        Do
            ' Any state above Stopping is moved to Stopping by compare-exchange, retrying if
            ' another thread changed it meanwhile. Only the caller that wins runs OnShutdown.
            If current <= StateStopping Then Return
            Dim previous As Integer = Interlocked.CompareExchange(_state, StateStopping, current)
            If previous = current Then Exit Do
            current = previous
        Loop
        Try
            OnShutdown()
        Finally
            ' Disposed is set even when OnShutdown throws.
            _state = StateDisposed
        End Try
    End Sub

    Friend Shared Sub RaiseShutdownEvents()
        Dim previous As Integer, count As Integer
        ' Active forms are counted every 200 ms until the count stops growing: counts 2, 3, 3 end
        ' the wait at the third poll, and having no subscribers ends it at once.
        Do
            Thread.Sleep(200)
            If CountActiveEvent Is Nothing Then Exit Do
            RaiseEvent CountActive(count)
            If count <= previous Then Exit Do
            previous = count
            count = 0
        Loop
        RaiseEvent ShutdownRequested()
        ' Remaining forms are then polled every 100 ms until the count is not above zero or
        ' nothing is subscribed.
        Do
            Thread.Sleep(100)
            If CountRemainingEvent Is Nothing Then Exit Do
            RaiseEvent CountRemaining(count)
            If count <= 0 Then Exit Do
            count = 0
        Loop
    End Sub

    Public Shadows Sub Close()
        Dim previous As Integer = Interlocked.CompareExchange(_state, StateClosing, StateRunning)
        ' Close proceeds from Running, or from ClosePending set by RequestRelease. Any other
        ' state, including a close already in progress, ignores the call.
        If previous = StateRunning OrElse previous = StateClosePending AndAlso Interlocked.CompareExchange(_state, StateClosing, StateClosePending) = StateClosePending Then
            MyBase.Close()
        End If
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub CountIfActive(ByRef count As Integer) Handles Me.CountActive
        ' Running, Closing and ClosePending all count as active.
        If _state > StateStopping Then count = count + 1
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub PostCloseMessage()
        Dim hWnd As IntPtr = _handle
        If IntPtr.Zero <> hWnd Then API.PostMessage(hWnd, 16UI, IntPtr.Zero, IntPtr.Zero)
    End Sub

    Friend Sub RequestRelease() Handles Me.ReleaseRequested
        ' Only a Running form accepts the request, and the message is queued for the window rather
        ' than handled here.
        If Interlocked.CompareExchange(_state, StateClosePending, StateRunning) = StateRunning Then PostCloseMessage()
    End Sub

End Class
