''' <summary>
''' Before loading, gives forms shorter than mDPI.Scaled100 the Control background and taller ones
''' the Window background, and fixes the window size. It calls API.C5Q in wide mode when
''' OsVersionIndex exceeds 2.
''' </summary>
Friend MustInherit Class ThemedForm : Inherits ScaledForm
    Friend Const DefaultLimit As Integer = 100
    Friend Const SizeModePrimary As Integer = 1
    Friend Const SizeModeSecondary As Integer = 2
    Friend Const SizeModeDefault As Integer = 0
    Friend Const SizeModeWide As Integer = 3
    Friend _sizeMode As Integer

    Protected Overrides Sub OnLoadCore(ByVal e As EventArgs)
        BackColor = If(ClientSize.Height < mDPI.Scaled100, SystemColors.Control, SystemColors.Window)
        If SystemMonitor.OsVersionIndex > 2 AndAlso _sizeMode = SizeModeWide Then API.C5Q(_handle)
        Dim currentSize As Size = Size
        ' Equal minimum and maximum sizes stop the form from being resized.
        MaximumSize = currentSize
        MinimumSize = currentSize
        MyBase.OnLoadCore(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Message 32 is answered here and never reaches the base WndProc.
        If m.Msg = 32 Then
            API.SetCursor(SystemMonitor.ArrowCursor)
        Else
            MyBase.WndProc(m)
        End If
    End Sub

End Class
