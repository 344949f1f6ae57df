Imports System.Threading

''' <summary>
''' Represents a thread instance
''' </summary>
Friend MustInherit Class WorkerThreadBase
#Region "Fields"
    ''' <summary>
    ''' Zero value for the thread's busy-latch
    ''' </summary>
    Friend Const StateIdle As Integer = 0

    ''' <summary>
    ''' Non-zero value for the thread's busy-latch
    ''' </summary>
    Friend Const StateRunning As Integer = 1

    ''' <summary>
    ''' Represents the thread
    ''' </summary>
    Protected WorkerThread As Thread
#End Region

#Region "Methods"
#Region "IsCurrentThread"
    ''' <summary>
    ''' Checks whether the calling thread is this thread
    ''' </summary>
    Friend Function IsWorkerThreadCurrent() As Boolean
        ' Returns False for every thread once Startup.CrashState is 3 or more (a crash is being
        ' reported); before that WorkerThread is compared, and it must already be assigned by Start.
        If Startup.CrashState >= 3 OrElse WorkerThread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then Return False
        Return True
    End Function
#End Region

#Region "Join"
    ''' <summary>
    ''' Joins threads with no timeout
    ''' </summary>
    Friend Sub JoinWorker()
        ' WorkerThread is assigned only in Start, so joining needs Start to have run.
        WorkerThread.Join()
    End Sub

    ''' <summary>
    ''' Joins threads with a timeout
    ''' </summary>
    Friend Function JoinWithTimeout(ByVal i As Integer) As Boolean
        Return WorkerThread.Join(i)
    End Function
#End Region

#Region "Cancel"
    ''' <summary>
    ''' Cancels the thread
    ''' </summary>
    Friend Sub StopWorker()
        ' Escalates in steps. The thread first gets 25 ms to finish on its own, then Interrupt
        ' wakes it from Wait, Sleep or Join. After 100 ms more it is aborted and joined without a
        ' limit.
        If Not WorkerThread.Join(25) Then
            WorkerThread.Interrupt()
            If Not WorkerThread.Join(100) Then
                WorkerThread.Abort()
                WorkerThread.Join()
            End If
        End If
    End Sub
#End Region
#End Region
End Class

''' <summary>
''' Runs threaded method
''' </summary>
Friend NotInheritable Class InvokerThread : Inherits WorkerThreadBase
#Region "Fields"
    ''' <summary>
    ''' Represents the method to be invoked in the thread
    ''' </summary>
    Private _method As MethodInvoker
#End Region

#Region "Methods"
#Region "miw"
    ''' <summary>
    ''' Private startup wrapper for the method for error handling
    ''' </summary>
    Private Sub RunMethod()
        Try
            _method.Invoke()
        Catch ex As Exception
            ' Interrupt and Abort come from StopWorker and are not reported as crashes. The
            ' runtime still rethrows a ThreadAbortException at the end of the Catch.
            If TypeOf ex Is ThreadAbortException OrElse TypeOf ex Is ThreadInterruptedException Then Return
            Startup.HandleFatalException(ex, False)
        End Try
    End Sub
#End Region

#Region "Overloads Run"
    ''' <summary>
    ''' Starts method in a new STA thread
    ''' </summary>
    Public Sub Start(Optional ByVal p As ThreadPriority = ThreadPriority.Lowest)
        ' As a background thread it does not keep the process alive. The apartment state must be
        ' set before Start, as it cannot change once the thread runs.
        Dim u As New Thread(AddressOf RunMethod)
        u.IsBackground = True
        u.Priority = p
        u.SetApartmentState(ApartmentState.STA)
        ' Assigned before Start so the running method can already call IsWorkerThreadCurrent.
        WorkerThread = u
        u.Start()
    End Sub
#End Region
#End Region

#Region "New"
    ''' <summary>
    ''' Instantiates thread with method to be invoked
    ''' </summary>
    Public Sub New(ByVal f As MethodInvoker)
        _method = f
    End Sub
#End Region
End Class

''' <summary>
''' Runs threaded parameterized method
''' </summary>
''' <typeparam name="M">Parameter type</typeparam>
Friend NotInheritable Class ParameterizedWorker(Of M) : Inherits WorkerThreadBase
#Region "Fields"
    ''' <summary>
    ''' Represents the parameterized action to be invoked in the thread
    ''' </summary>
    Private _action As Action(Of M)
#End Region

#Region "Methods"
#Region "miw"
    ''' <summary>
    ''' Private startup wrapper for the parameterized method for error handling
    ''' </summary>
    Private Sub RunAction(ByVal o As Object)
        Try
            ' The argument arrives as Object from Thread.Start and is cast back to M.
            _action.Invoke(CType(o, M))
        Catch ex As Exception
            If TypeOf ex Is ThreadAbortException OrElse TypeOf ex Is ThreadInterruptedException Then Return
            Startup.HandleFatalException(ex, False)
        End Try
    End Sub
#End Region

#Region "Overloads Run"
    ''' <summary>
    ''' Starts parameterized method in a new STA thread
    ''' </summary>
    Public Sub Start(ByVal o As M, Optional ByVal p As ThreadPriority = ThreadPriority.Lowest)
        Dim u As New Thread(AddressOf RunAction)
        u.IsBackground = True
        u.Priority = p
        u.SetApartmentState(ApartmentState.STA)
        WorkerThread = u
        u.Start(o)
    End Sub

#End Region
#End Region

#Region "New"
    ''' <summary>
    ''' Instantiates thread with parameterized method to be invoked
    ''' </summary>
    Public Sub New(ByVal f As Action(Of M))
        _action = f
    End Sub
#End Region
End Class
