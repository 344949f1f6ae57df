Imports System.Diagnostics

' J1: what the start runs — the settings store opened as Startup.Run opens it, the licence gate's key,
' and one instance at a time.
Public Class StartTests

    <Fact>
    Public Sub LicenceAcceptanceIsKeptInTheSettingsStore()
        NameHelper.F1()
        File.Delete(NameHelper.F5 & "np.dat")
        Dim db As New lib_database("np", False)
        Assert.False(db.GetOrDefault(Of Boolean)("nl3", False))
        db.SetValue(Of Boolean)("nl3", True)
        DirectCast(db, IDisposable).Dispose()

        db = New lib_database("np", False)
        Assert.True(db.GetOrDefault(Of Boolean)("nl3", False))
        DirectCast(db, IDisposable).Dispose()
    End Sub

    <Fact>
    Public Sub SecondStartExitsWhileTheFirstRuns()
        Dim exe As String = GetType(AppCore).Assembly.Location
        Dim first As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
        Try
            Threading.Thread.Sleep(4000)
            Assert.False(first.HasExited)
            Dim second As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
            Assert.True(second.WaitForExit(15000))
            Assert.False(first.HasExited)
        Finally
            If Not first.HasExited Then first.Kill()
        End Try
    End Sub
End Class
