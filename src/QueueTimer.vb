Imports System.Threading

''' <summary>
''' Represents a timer
''' </summary>
Friend NotInheritable Class QueueTimer : Implements IDisposable
    ''' <summary>
    ''' Represents the callback of the timer
    ''' </summary>
    Private _callback As AppConfig.IndexedCallback

    ''' <summary>
    ''' Represents the delegate to be invoked on thread
    ''' </summary>
    Private _handler As AppConfig.Funct(Of Integer, Boolean)

    ''' <summary>
    ''' Represents the period in milliseconds
    ''' </summary>
    Private _period As UInt32

    ''' <summary>
    ''' An opaque pointer representing the timer for synchronization purpose
    ''' </summary>
    Private _handle As IntPtr

    ''' <summary>
    ''' Represents last active timer while running
    ''' </summary>
    Private _active As IntPtr

#Region "miw"
    ''' <summary>
    ''' Private wrapper method that locks the timer with the opaque pointer before calling the delegate
    ''' </summary>
    Private Sub OnTick(ByVal p As IntPtr, ByVal k As Boolean)
        ' _handle states: zero means no timer, ProcAddress3 a creation or re-arm in progress,
        ' ProcAddress4 the handler running, ProcAddress5 disposed. Any other value is a live
        ' timer-queue handle. Only the thread that swaps a state out acts on it.
        Dim u As IntPtr = _handle
        If u <> IntPtr.Zero AndAlso u <> AppConfig.ProcAddress3 AndAlso u <> AppConfig.ProcAddress4 Then
            ' Claims the tick. _active keeps the handle so whichever thread ends the run can
            ' delete it.
            _active = Interlocked.CompareExchange(_handle, AppConfig.ProcAddress4, u)
            If _active = u Then
                If _handler.Invoke(100) Then
                    ' If CreateTimer marked a re-arm while the handler ran, the old handle is put
                    ' back. If that state changed again meanwhile, the timer is deleted here.
                    If Interlocked.CompareExchange(_handle, IntPtr.Zero, AppConfig.ProcAddress4) = AppConfig.ProcAddress3 Then
                        If Interlocked.CompareExchange(_handle, u, AppConfig.ProcAddress3) <> AppConfig.ProcAddress3 Then
                            u = Interlocked.Exchange(_active, IntPtr.Zero)
                            If u <> IntPtr.Zero Then API.DeleteTimerQueueTimer(IntPtr.Zero, u, IntPtr.Zero)
                        End If
                    End If
                Else
                    ' Restores the handle unless the state changed meanwhile. If CancelTimer set
                    ' zero during the run, deleting the timer falls to this thread.
                    Dim v As IntPtr = Interlocked.CompareExchange(_handle, u, AppConfig.ProcAddress4)
                    If v = AppConfig.ProcAddress3 Then
                        If Interlocked.CompareExchange(_handle, u, AppConfig.ProcAddress3) <> IntPtr.Zero Then Return
                    ElseIf v <> IntPtr.Zero Then
                        Return
                    End If
                    u = Interlocked.Exchange(_active, IntPtr.Zero)
                    If u <> IntPtr.Zero Then API.DeleteTimerQueueTimer(IntPtr.Zero, u, IntPtr.Zero)
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Stops the timer
    ''' </summary>
    Friend Sub CancelTimer()
        ' Swapping to zero first means a running tick or a pending creation sees zero and deletes
        ' its own timer.
        Dim u As IntPtr = Interlocked.Exchange(_handle, IntPtr.Zero)
        If u <> IntPtr.Zero AndAlso u <> AppConfig.ProcAddress3 AndAlso u <> AppConfig.ProcAddress4 Then
            API.DeleteTimerQueueTimer(IntPtr.Zero, u, IntPtr.Zero)
        End If
    End Sub

    ''' <summary>
    ''' Restarts the timer
    ''' </summary>
    Friend Sub Restart()
        CancelTimer()
        CreateTimer()
    End Sub

    ''' <summary>
    ''' Starts the timer instantiated on another thread
    ''' </summary>
    Friend Sub CreateTimer()
        Dim v As IntPtr
        Do
            Dim u As IntPtr = Interlocked.CompareExchange(_handle, AppConfig.ProcAddress3, IntPtr.Zero)
            If u = IntPtr.Zero Then
                If Startup.CrashState = 0 Then
                    ' One-shot timer: the due time is _period and the repeat period is 0. No timer
                    ' is created once Startup.CrashState is non-zero.
                    If API.CreateTimerQueueTimer(v, IntPtr.Zero, _callback, IntPtr.Zero, _period, 0, 0) Then
                        ' The timer was cancelled or disposed while the native call ran, so the
                        ' new timer is deleted instead of stored.
                        If Interlocked.CompareExchange(_handle, v, AppConfig.ProcAddress3) <> AppConfig.ProcAddress3 Then API.DeleteTimerQueueTimer(IntPtr.Zero, v, IntPtr.Zero)
                    End If
                End If
            ElseIf u = AppConfig.ProcAddress4 AndAlso Interlocked.CompareExchange(_handle, AppConfig.ProcAddress3, AppConfig.ProcAddress4) = IntPtr.Zero Then
                ' The state went to zero between the two reads, so creation is retried. Otherwise
                ' the ProcAddress4-to-ProcAddress3 swap leaves a re-arm request for OnTick.
                Continue Do
            End If
            Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Handles the disposing method
    ''' </summary>
    Private Sub ReleaseTimer(ByVal g As IntPtr)
        ' The handler is called with -1 for ProcAddress3 or a live handle. While the handler
        ' itself runs (ProcAddress4) it is not called again.
        If g = AppConfig.ProcAddress3 Then
            g = Interlocked.Exchange(_active, IntPtr.Zero)
            If g <> IntPtr.Zero Then API.DeleteTimerQueueTimer(IntPtr.Zero, g, AppConfig.InvalidHandleValue)
            _handler.Invoke(-1)
        ElseIf g = AppConfig.ProcAddress4 Then
            g = Interlocked.Exchange(_active, IntPtr.Zero)
            If g <> IntPtr.Zero Then API.DeleteTimerQueueTimer(IntPtr.Zero, g, AppConfig.InvalidHandleValue)
        ElseIf g <> IntPtr.Zero Then
            API.DeleteTimerQueueTimer(IntPtr.Zero, g, AppConfig.InvalidHandleValue)
            _handler.Invoke(-1)
        End If
        _callback = Nothing
        _handler = Nothing
    End Sub

    ''' <summary>
    ''' Disposes of the timer
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Swapping to ProcAddress5 makes a second Dispose a no-op. It also blocks CreateTimer,
        ' which starts only from zero.
        Dim u As IntPtr = Interlocked.Exchange(_handle, AppConfig.ProcAddress5)
        If u <> AppConfig.ProcAddress5 Then
            ReleaseTimer(u)
            GC.SuppressFinalize(Me)
        End If
    End Sub

#Region "New"
    ''' <summary>
    ''' Instantiates timer with delegate and initial start-up time intervals
    ''' </summary>
    ''' <param name="b">Interval in milliseconds</param>
    Public Sub New(ByVal c As AppConfig.Funct(Of Integer, Boolean), ByVal b As UInt32)
        ' The field keeps the delegate alive while native code holds the callback.
        _callback = New AppConfig.IndexedCallback(AddressOf OnTick)
        _handler = c
        _period = b
    End Sub
#End Region
End Class
