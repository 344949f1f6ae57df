Imports System.Reflection
Imports System.Text.RegularExpressions

' What the main window decides and reads at start, through its own code: a place's stored
' conditions (PlaceRecord.Load) against the current location, the hour and the foreground title
' (AppCore.ShouldShow); the language file (Localizer); the crash report's text as it is saved.
Public Class MainWindowTests

    <Fact>
    Public Sub PlaceConditionsDecideWhetherItsWindowShows()
        NameHelper.F1()
        File.Delete(NameHelper.F5 & "np.dat")
        Dim db As New lib_database("np", False)
        Dim flags As Byte = AppConfig.ActiveFlags, tracking As Boolean = SystemMonitor.TrackingForeground
        Try
            ' Work only, 22 to 6 (past midnight).
            db.SetValue(Of Byte)("place_a", 4)
            db.SetValue(Of Integer)("timefrom_a", 22)
            db.SetValue(Of Integer)("timeto_a", 6)
            Dim place As PlaceRecord = PlaceRecord.Load(db, "a", "C:\a\")
            AppConfig.ActiveFlags = 2
            Assert.False(AppCore.ShouldShow(place, 23, Nothing))
            AppConfig.ActiveFlags = 4
            Assert.True(AppCore.ShouldShow(place, 23, Nothing))
            Assert.True(AppCore.ShouldShow(place, 3, Nothing))
            Assert.False(AppCore.ShouldShow(place, 12, Nothing))

            ' A title pattern: shown only while the foreground window's title matches.
            db.SetValue(Of Regex)("matches_b", New Regex("Editor$"))
            place = PlaceRecord.Load(db, "b", "C:\b\")
            SystemMonitor.TrackingForeground = True
            Assert.True(AppCore.ShouldShow(place, 12, "notes - Editor"))
            Assert.False(AppCore.ShouldShow(place, 12, "Browser"))
        Finally
            AppConfig.ActiveFlags = flags : SystemMonitor.TrackingForeground = tracking
            DirectCast(db, IDisposable).Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub LanguageFileTranslatesAndTurnsRightToLeft()
        NameHelper.F1()
        File.Delete(NameHelper.F5 & "np.dat")
        AppConfig.Database = New lib_database("np", False)
        Try
            Directory.CreateDirectory(NameHelper.C1E)
            ' Keys are CompactHash of the English text; a title starting with U+202B is right-to-left.
            Dim text As String = "<lang><title>" & ChrW(&H202B) & "Test</title><" & HashUtil.CompactHash("E&xit") & ">X-exit</" & HashUtil.CompactHash("E&xit") & ">" &
                "<!--" & New String("."c, 4096) & "--></lang>"
            File.WriteAllText(NameHelper.C1E & "TST.xml", text)
            AppConfig.Database.SetValue(Of String)("lang", "TST")
            Localizer.LoadLanguage()
            Assert.Equal("X-exit", Localizer.Translate("E&xit"))
            Assert.True(Localizer.RTL)
            Assert.Equal(ChrW(&H202A) & "Settings", Localizer.Translate("Settings"))
            ' An empty title is left to right, and the file still loads.
            File.WriteAllText(NameHelper.C1E & "TST.xml", text.Replace(ChrW(&H202B) & "Test", ""))
            Localizer.IsLoaded = False : Localizer.RTL = False
            Localizer.LoadLanguage()
            Assert.Equal("X-exit", Localizer.Translate("E&xit"))
        Finally
            Localizer.IsLoaded = False : Localizer.RTL = False : Localizer.LayoutStyle = 0
            DirectCast(AppConfig.Database, IDisposable).Dispose()
            AppConfig.Database = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub CrashReportTextIsSavedAsText()
        Dim thrown As Exception = Nothing
        Try
            Throw New InvalidOperationException("crash for the report")
        Catch ex As Exception
            thrown = ex
        End Try
        Dim list As New FastList(Of Exception)(2)
        list.Add(thrown)
        ' The report as Startup.SaveReport builds and writes it.
        Dim build As MethodInfo = GetType(AppCore).Assembly.GetType("AldaRix.Startup").GetMethod("BuildReport", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim report As String = DirectCast(build.Invoke(Nothing, New Object() {list}), String)
        Dim target As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        FileHelper.KW(target, report)
        Dim saved As String = File.ReadAllText(target)
        File.Delete(target)
        Assert.Contains("0:crash for the report", saved)
        Assert.Contains("1:System.InvalidOperationException", saved)
        Assert.Contains("4:CrashReportTextIsSavedAsText", saved)
    End Sub
End Class
