Imports System.Threading
Imports System.Windows.Forms

' Lock and unlock access as the tray menu starts them (StateGate.StartConfirmation / StartPrompt)
' and as a guarded action asks (StateGate.AwaitAnswer); the passphrase dialog is answered as a user
' would, by typing into it and pressing its button.
Public Class LockTests

    ' Waits (bounded) for the passphrase dialog StateGate opened on its own thread.
    Private Shared Function WaitDialog() As dialogPassphrase
        Dim until As Date = Date.Now.AddSeconds(10)
        Do While Date.Now < until
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                If TypeOf f Is dialogPassphrase AndAlso f.IsHandleCreated AndAlso f.Visible Then Return DirectCast(f, dialogPassphrase)
            Next
            Thread.Sleep(100)
        Loop
        Return Nothing
    End Function

    ' Types text into the dialog and presses its button on the dialog's thread; returns whether the
    ' dialog is still open afterwards (refused).
    Private Shared Function Answer(ByVal dialog As dialogPassphrase, ByVal text As String) As Boolean
        Assert.NotNull(dialog)
        dialog.Invoke(New MethodInvoker(Sub()
                                            dialog._passphraseBox.Text = text
                                            dialog.ConfirmButton.PerformClick()
                                        End Sub))
        Thread.Sleep(300)
        Return Not dialog.IsDisposed AndAlso dialog.Visible
    End Function

    Private Shared Function WaitIdle() As Boolean
        Dim until As Date = Date.Now.AddSeconds(10)
        Do While StateGate.GateState(0) <> 0 AndAlso Date.Now < until
            Thread.Sleep(50)
        Loop
        Return StateGate.GateState(0) = 0
    End Function

    <Fact>
    Public Sub LockAsksBeforeGuardedActionsAndUnlockClearsIt()
        Init()
        ' A store of its own, so the lock bits and the hash touch no other test's settings.
        Dim live As lib_database = AppConfig.Database, folder As String = Path.Combine(Path.GetTempPath(), "lock" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        AppConfig.Database = New lib_database(Path.Combine(folder, "np.dat"), True)
        AppConfig.RetryAttempts = 0
        Try
            ' Lock: the passphrase is kept hashed, the mask set and stored.
            StateGate.StartConfirmation()
            Assert.False(Answer(WaitDialog(), "secret"))
            Assert.True(WaitIdle())
            Assert.Equal(1894, AppConfig.RetryAttempts And 1894)
            Assert.Equal(1894, AppConfig.Database.GetOrDefault(Of Integer)("lock", 0) And 1894)
            Assert.Equal(HashUtil.Sha512Hex("secret"), AppConfig.Database.GetOrDefault(Of String)("pps", Nothing))

            ' A guarded action asks: a wrong passphrase is refused (the dialog stays), the right one
            ' lets it through and the lock stays.
            Dim allowed As Boolean
            Dim asker As New Thread(Sub() allowed = StateGate.AwaitAnswer(20000))
            asker.Start()
            Dim dialog As dialogPassphrase = WaitDialog()
            Assert.True(Answer(dialog, "wrong"))
            Assert.False(Answer(dialog, "secret"))
            Assert.True(asker.Join(10000))
            Assert.True(allowed)
            Assert.Equal(1894, AppConfig.RetryAttempts And 1894)

            ' Unlock: asked again, then the mask and the stored hash are gone.
            StateGate.StartPrompt()
            Assert.False(Answer(WaitDialog(), "secret"))
            Assert.True(WaitIdle())
            Assert.Equal(0, AppConfig.RetryAttempts And 1894)
            Assert.Equal(0, AppConfig.Database.GetOrDefault(Of Integer)("lock", 0) And 1894)
            Assert.False(AppConfig.Database.ContainsKey("pps"))
        Finally
            AppConfig.RetryAttempts = 0
            DirectCast(AppConfig.Database, IDisposable).Dispose()
            AppConfig.Database = live
        End Try
    End Sub
End Class
