Imports System.Threading

''' <summary>
''' Icon reference class; lets icons be wrapped in classes and disposed outside code
''' </summary>
Friend NotInheritable Class IconHandle : Implements IDisposable
    ''' <summary>
    ''' Safe small icon handle
    ''' </summary>
    Friend SmallHandle As IntPtr

    ''' <summary>
    ''' Safe large icon handle
    ''' </summary>
    Friend LargeHandle As IntPtr

#Region "Dispose"
    ''' <summary>
    ''' Disposes of unmanaged resources
    ''' </summary>
    Friend Overloads Sub Release()
        ' Each handle is swapped to zero before DestroyIcon, so repeated or concurrent calls
        ' destroy each handle at most once. Finalization is suppressed only when something was
        ' destroyed.
        Dim m As IntPtr = Interlocked.Exchange(SmallHandle, IntPtr.Zero)
        If IntPtr.Zero <> m Then
            API.DestroyIcon(m)
            m = Interlocked.Exchange(LargeHandle, IntPtr.Zero)
            If IntPtr.Zero <> m Then API.DestroyIcon(m)
            GC.SuppressFinalize(Me)
        Else
            m = Interlocked.Exchange(LargeHandle, IntPtr.Zero)
            If IntPtr.Zero <> m Then
                API.DestroyIcon(m)
                GC.SuppressFinalize(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Private, so it is reachable only through IDisposable, as in a Using block.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        Release()
    End Sub
#End Region
End Class
