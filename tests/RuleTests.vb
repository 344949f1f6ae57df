Imports System.Text.RegularExpressions

' Rules file new files away. Rules are stored as the settings window stores them ("rule_" and
' the rule's key) and started by the main window's AppCore.LoadRules (one RuleBasedFileWatcher a
' source folder) over real temp folders; files land through the stand-in's change notifications
' and SHFileOperationW, links through lib_shortcut and the ShellLink stand-in.
Public Class RuleTests

    Private Shared Function NewFolder() As String
        Dim p As String = Path.Combine(Path.GetTempPath(), "rule_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(p)
        Return p
    End Function

    ' A rule of the given condition that fires for "a.txt" now, or that does not.
    Private Shared Function MakeRule(ByVal kind As RuleModes, ByVal mode As Byte, ByVal source As String, ByVal destination As String, ByVal fires As Boolean) As MatchRule
        Select Case kind
            Case RuleModes.Name
                Return New MatchRule(mode, source, destination, New Regex(If(fires, "\.txt$", "\.bin$")))
            Case RuleModes.Time
                ' Seconds of the day, as the settings window stores hours; the other window ended an
                ' hour ago.
                Dim t As Integer = API.hrs()
                If fires Then Return New MatchRule(mode, source, destination, t - 3600, t + 3600)
                Return New MatchRule(mode, source, destination, t - 7200, t - 3600)
            Case Else
                ' The settings window's place byte: 225 and Home (2), or 225 and Work (4).
                Return New MatchRule(mode, source, destination, CByte(If(fires, 227, 229)))
        End Select
    End Function

    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(10)
        Do Until condition() OrElse DateTime.Now > until
            Threading.Thread.Sleep(100)
        Loop
        Return condition()
    End Function

    <Theory>
    <InlineData(1)>
    <InlineData(0)>
    <InlineData(2)>
    Public Sub NewFilesAreMovedCopiedOrLinkedWhenTheRuleHolds(ByVal kind As Integer)
        NameHelper.F1()
        If AppConfig.Database Is Nothing Then AppConfig.Database = New lib_database("np", False)
        AppConfig.DH8 = New lib_shortcut()
        AppConfig.ActiveFlags = 2
        Dim stored As SortedArrayMap(Of String, MatchRule) = AppConfig.Database.GetByPrefix(Of MatchRule)("rule_")
        For i As Integer = 0 To If(stored Is Nothing, 0, stored.Count) - 1
            AppConfig.Database.Remove("rule_" & stored.Keys(i))
        Next
        ' Move, Copy, Link that hold, and a Move that does not, stored as the settings window stores
        ' them and started as the main window starts them.
        Dim sources(3), destinations(3) As String
        For i As Integer = 0 To 3
            sources(i) = NewFolder() : destinations(i) = NewFolder()
            Dim rule As MatchRule = MakeRule(kind, CByte(i Mod 3), sources(i), destinations(i), i < 3)
            AppConfig.Database.SetValue(Of MatchRule)("rule_" & rule.ComputeHash(), rule)
        Next
        AppConfig.CacheEntries = New SortedArrayMap(Of String, RuleBasedFileWatcher)(GraphicsResources.OrdinalStringSorter)
        Dim main As New AppCore()
        main.LoadRules()
        Try
            Threading.Thread.Sleep(500)
            For i As Integer = 0 To 3
                File.WriteAllText(Path.Combine(sources(i), "a.txt"), "a")
            Next
            Dim link As String = Path.Combine(destinations(2), "a.LNK")
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(destinations(0), "a.txt")) AndAlso File.Exists(Path.Combine(destinations(1), "a.txt")) AndAlso File.Exists(link)))
            Assert.True(WaitFor(Function() Not File.Exists(Path.Combine(sources(0), "a.txt"))))
            Assert.True(File.Exists(Path.Combine(sources(1), "a.txt")))
            Assert.True(File.Exists(Path.Combine(sources(2), "a.txt")))
            Dim target As String = Nothing
            ' The link can be seen before all of it is written.
            Assert.True(WaitFor(Function() New lib_shortcut().TryGetTarget(link, target)))
            Assert.Equal(Path.Combine(sources(2), "a.txt"), target.Replace("\"c, "/"c))
            ' The rule that does not hold leaves its file, also after the others' batches.
            Threading.Thread.Sleep(2000)
            Assert.True(File.Exists(Path.Combine(sources(3), "a.txt")))
            Assert.Empty(Directory.GetFileSystemEntries(destinations(3)))
        Finally
            main.ncz()
            main.Dispose()
        End Try
    End Sub

    ' The settings window stores a rule as "rule_" & ComputeHash: rules that differ in mode, pattern,
    ' hours or places must not share a key, or adding one overwrites the other.
    <Fact>
    Public Sub DifferentRulesGetDifferentKeys()
        Dim rules() As MatchRule = {
            New MatchRule(0, "/s", "/d", 28800, 61200), New MatchRule(0, "/s", "/d", 32400, 61200), New MatchRule(1, "/s", "/d", 28800, 61200),
            New MatchRule(0, "/s", "/d", New Regex("\.txt$")), New MatchRule(0, "/s", "/d", New Regex("\.doc$")), New MatchRule(2, "/s", "/d", New Regex("\.txt$")),
            New MatchRule(0, "/s", "/d", CByte(227)), New MatchRule(0, "/s", "/d", CByte(229)), New MatchRule(1, "/s", "/d", CByte(227))}
        Assert.Equal(rules.Length, rules.Select(Function(r) r.ComputeHash()).Distinct().Count())
    End Sub

    ' A batch that ends with nothing queued: a file deleted, or moved away by the rule itself.
    <Fact>
    Public Sub ABatchLeftEmptyByADeleteDoesNothing()
        AppConfig.ActiveFlags = 2
        Dim watcher As New RuleBasedFileWatcher()
        watcher.SetRule("r", New MatchRule(0, NewFolder(), NewFolder(), CByte(255)))
        watcher.OnCreated("a.txt")
        watcher.OnDeleted("a.txt")
        watcher.OnFinished()
    End Sub

    ' Hours that pass midnight (from later than to): the rule holds outside the span between them.
    <Fact>
    Public Sub OvernightHoursHoldOutsideTheDaySpan()
        NameHelper.F1()
        Dim t As Integer = API.hrs()
        Dim source As String = NewFolder(), inside As String = NewFolder(), outside As String = NewFolder()
        Dim watcher As New RuleBasedFileWatcher()
        watcher.SetRule("in", New MatchRule(1, source, inside, t - 60, t - 120))
        watcher.SetRule("out", New MatchRule(1, source, outside, t + 3600, t - 3600))
        watcher.Start(NameHelper.ZCb(source))
        Try
            Threading.Thread.Sleep(500)
            File.WriteAllText(Path.Combine(source, "a.txt"), "a")
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(inside, "a.txt"))))
            Threading.Thread.Sleep(1000)
            Assert.Empty(Directory.GetFileSystemEntries(outside))
        Finally
            watcher.Dispose()
        End Try
    End Sub

    ' The rule dialog saves its folders expanded (FileHelper.EM), so it must accept what expands to
    ' a folder: a variable, or the relative form rules are stored in with relative paths on.
    <Fact>
    Public Sub RuleDialogAcceptsAFolderGivenThroughAVariable()
        Init()
        Environment.SetEnvironmentVariable("RULETEST_SRC", NewFolder())
        Environment.SetEnvironmentVariable("RULETEST_DST", NewFolder())
        Dim dialog As New dialogFileFolderRule(New MatchRule(0, "%RULETEST_SRC%", "%RULETEST_DST%", New Regex("\.txt$")))
        dialog.Show()
        dialog.Controls.OfType(Of Controls.ActionsList)().First().Controls.OfType(Of Windows.Forms.Button)().First(Function(b) b.Text = "OK").PerformClick()
        Assert.Equal(Windows.Forms.DialogResult.OK, dialog.DialogResult)
        dialog.Dispose()
    End Sub

    ' The same folder as monitored and destination folder is refused, as the browse buttons refuse it.
    <Fact>
    Public Sub RuleDialogRefusesTheSameFolderTwice()
        Init()
        Dim folder As String = NewFolder()
        Dim dialog As New dialogFileFolderRule(New MatchRule(0, folder, folder, New Regex("\.txt$")))
        dialog.Show()
        dialog.Controls.OfType(Of Controls.ActionsList)().First().Controls.OfType(Of Windows.Forms.Button)().First(Function(b) b.Text = "OK").PerformClick()
        Assert.NotEqual(Windows.Forms.DialogResult.OK, dialog.DialogResult)
        dialog.Dispose()
    End Sub
End Class
