' Stand-in for Windows' shell COM class TaskbarList (CLSID 56FDF344-FD6D-11D0-958A-006097C9A090)
' and its interface ITaskbarList3, which cannot be created under Mono. Only the methods AldaRix
' uses are declared; there is no taskbar button to show progress on, so each does nothing and
' reports success.

Public Interface _ITaskbarList3
    Function HrInit() As Integer
    ''' <summary>completed out of total, on the taskbar button of hwnd.</summary>
    Function SetProgressValue(ByVal hwnd As IntPtr, ByVal completed As ULong, ByVal total As ULong) As Integer
    ''' <summary>flags: 0 none, 1 indeterminate, 2 normal, 4 error, 8 paused.</summary>
    Function SetProgressState(ByVal hwnd As IntPtr, ByVal flags As Integer) As Integer
End Interface

Public Class TaskbarList
    Implements _ITaskbarList3

    Public Function HrInit() As Integer Implements _ITaskbarList3.HrInit
        Return 0
    End Function

    Public Function SetProgressValue(ByVal hwnd As IntPtr, ByVal completed As ULong, ByVal total As ULong) As Integer Implements _ITaskbarList3.SetProgressValue
        Return 0
    End Function

    Public Function SetProgressState(ByVal hwnd As IntPtr, ByVal flags As Integer) As Integer Implements _ITaskbarList3.SetProgressState
        Return 0
    End Function
End Class
