Imports System.Runtime.CompilerServices
Imports System.Threading

''' <summary>
''' Auto-reset signal. A successful wait swaps 1 back to 0 and so consumes the set state; one Set
''' releases at most one waiter.
''' </summary>
Friend NotInheritable Class EventSignal : Implements ISignal
    ''' <summary>
    ''' 0 = false
    ''' 1 = true
    ''' </summary>
    Private _state As Integer
    
#Region "Latch"
    ''' <summary>
    ''' Resets latch to false
    ''' </summary>
    Friend Sub Reset() Implements ISignal.Reset
        _state = 0
    End Sub

#End Region

#Region "SetEvent"
    ''' <summary>
    ''' Pulse must be issued while holding the monitor. A waiter tests the state under the same
    ''' monitor before Monitor.Wait releases it, so a Set cannot slip unseen between the test and
    ''' the wait.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub PulseWaiter()
        Monitor.Enter(Me)
        Monitor.Pulse(Me)
        Monitor.Exit(Me)
    End Sub

    ''' <summary>
    ''' Sets latch to true
    ''' </summary>
    Friend Sub [Set]() Implements ISignal.[Set]
        ' Only the 0-to-1 transition pulses. Repeated Set calls before a wait collapse into one.
        If Interlocked.Exchange(_state, 1) = 0 Then
            PulseWaiter()
        End If
    End Sub
#End Region

#Region "TryEnter"
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function WaitTimed(ByVal t As Integer) As Boolean
        Monitor.Enter(Me)
        Try
            If Interlocked.CompareExchange(_state, 0, 1) = 1 Then Return True
            Dim w As UInt32 = API.GetTickCount()
            Dim n As Integer = t
            Do
                ' A False return means the remaining interval passed without a pulse.
                If Not Monitor.Wait(Me, t, False) Then Return False
                If Interlocked.CompareExchange(_state, 0, 1) = 1 Then Return True
                If n = Timeout.Infinite Then Continue Do
                ' Elapsed milliseconds since w, allowing for GetTickCount wrapping past
                ' UInt32.MaxValue. Example: w = 100 and i = 350 gives 250; with t = 1000 the next
                ' wait is 750.
                Dim i As UInt32 = API.GetTickCount()
                If i < w Then
                    i += (UInt32.MaxValue - w)
                Else
                    i -= w
                End If
                If i >= n Then Exit Do
                t = n - CInt(i)
            Loop
        Finally
            Monitor.Exit(Me)
        End Try
        ' Reached when the interval ran out after a pulse that found the state already taken. This
        ' is one last attempt, made outside the lock.
        Return (Interlocked.CompareExchange(_state, 0, 1) = 1)
    End Function

    ''' <summary>
    ''' Try to set latch to false; indicate success
    ''' </summary>
    Friend Function TryEnter() As Boolean Implements ISignal.TryEnter
        Return Interlocked.CompareExchange(_state, 0, 1) = 1
    End Function
#End Region

#Region "WaitOne"
    ''' <summary>
    ''' Try to get latch to false within interval
    ''' </summary>
    Friend Overloads Function WaitOne(ByVal t As Integer) As Boolean Implements ISignal.WaitOne
        ' Fast path without the lock. The monitor is entered only when the state is not already
        ' set.
        If Interlocked.CompareExchange(_state, 0, 1) <> 1 Then
            If Not WaitTimed(t) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Private routine to wait indefinitely for latch to go false
    ''' </summary>
    Private Function WaitIndefinitely() As Boolean
        Monitor.Enter(Me)
        Try
            ' Loops because a pulse can arrive after another waiter has already consumed the
            ' state; -1 waits without a timeout.
            Do
                If Interlocked.CompareExchange(_state, 0, 1) = 1 Then Return True
            Loop While Monitor.Wait(Me, -1, False)
        Finally
            Monitor.Exit(Me)
        End Try
        Return (Interlocked.CompareExchange(_state, 0, 1) = 1)
    End Function

    ''' <summary>
    ''' Waits until unlatched
    ''' </summary>
    Friend Overloads Function WaitOne() As Boolean Implements ISignal.WaitOne
        If Interlocked.CompareExchange(_state, 0, 1) <> 1 Then
            If Not WaitIndefinitely() Then Return False
        End If
        Return True
    End Function
#End Region

#Region "New"
    ''' <summary>
    ''' Creates new instance of class
    ''' </summary>
    ''' <param name="n">Is valid, signal true if set</param>
    Public Sub New(ByVal n As Boolean)
        ' True starts the signal set, so the first wait returns at once.
        If n Then _state = 1
    End Sub
#End Region

End Class
