Imports System.Diagnostics

' What the start runs — the settings store opened as Startup.Run opens it, the licence gate's key,
' and one instance at a time; the quick setup of a first run without places.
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

    ' Finishing the quick setup with a template stores its places and leaves the scaled sizes that
    ' every form reads as they were.
    <Fact>
    Public Sub QuickSetupTemplateLeavesTheScaledSizes()
        Init()
        Dim live As lib_database = AppConfig.Database, places As SortedArrayMap(Of String, PlaceRecord) = AppConfig.ImageInfoCache
        Dim oldData As String = NameHelper.F5, scaled100 As Integer = mDPI.Scaled100
        Dim main As New AppCore(), previous As AppCore = Startup.ActiveWindow
        Dim h As IntPtr = main.Handle ' The template's places open from its message loop, which does not run here.
        Try
            NameHelper.F5 = NameHelper.ZCb(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "setup_" & Guid.NewGuid().ToString("N"))).FullName)
            AppConfig.Database = New lib_database(NameHelper.F5 & "np.dat", True)
            AppConfig.ImageInfoCache = New SortedArrayMap(Of String, PlaceRecord)(GraphicsResources.OrdinalStringSorter)
            Startup.ActiveWindow = main
            Using dialog As New dialogQuickSetup()
                dialog.Show()
                dialog.FinishButton.PerformClick()
                Assert.Equal(Windows.Forms.DialogResult.Yes, dialog.DialogResult)
            End Using
            Assert.Equal(4, AppConfig.Database.GetByPrefix(Of String)("fld_").Count)
            Assert.Equal(scaled100, mDPI.Scaled100)
        Finally
            ' The places' opening, queued on the main window, finds none.
            AppConfig.ImageInfoCache = Nothing : Windows.Forms.Application.DoEvents()
            AppConfig.ImageInfoCache = places
            Startup.ActiveWindow = previous
            main.Dispose()
            DirectCast(AppConfig.Database, IDisposable).Dispose()
            AppConfig.Database = live : NameHelper.F5 = oldData
        End Try
    End Sub
End Class
