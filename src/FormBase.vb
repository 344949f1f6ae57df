''' <summary>
''' Routes form loading through the overridable OnLoadCore inside a try block, so an exception
''' thrown while loading, including from Load event handlers raised by the base OnLoad, reaches
''' Startup.HandleFatalException.
''' </summary>
Friend MustInherit Class FormBase : Inherits Form

    Protected Overridable Sub OnLoadCore(ByVal e As EventArgs)
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Try
            OnLoadCore(e)
        Catch ex As Exception
            Startup.HandleFatalException(ex, True)
        End Try
    End Sub

    Protected Shared Sub SendIconMessages(ByVal hWnd As IntPtr, ByVal ico As IconHandle)
        API.PostMessage(hWnd, 128UI, AppConfig.ProcAddress3, ico.LargeHandle)
        API.PostMessage(hWnd, 128UI, IntPtr.Zero, ico.SmallHandle)
    End Sub

End Class
