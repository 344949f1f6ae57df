Imports System.Reflection
Imports System.Windows.Forms

' The portable copy. The settings window's copy dialog is driven as its Create button drives
' it; the copy's first-run dialog is answered as a user answers it, while NameHelper.F2 waits.
Public Class PortableTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private Shared Function NewFolder(ByVal name As String) As String
        Dim p As String = Path.Combine(Path.GetTempPath(), "portable_" & Guid.NewGuid().ToString("N"), name)
        Directory.CreateDirectory(p)
        Return p
    End Function

    Private Shared Function Pump(ByVal done As Func(Of Boolean)) As Boolean
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until done()
            If watch.ElapsedMilliseconds > 15000 Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ' A running program with two places and a rule between them makes a copy: the program, its
    ' store with "mgc", the places' folders below Places\Containers\ and the stored paths and the
    ' rule rewritten to them.
    <Fact>
    Public Sub CopyCarriesPlacesAndRuleRewritten()
        Init()
        Dim oldData As String = NameHelper.F5, oldLanguages As String = NameHelper.C1E
        Dim placeA As String = NewFolder("Alpha"), placeB As String = NewFolder("Beta")
        File.WriteAllText(Path.Combine(placeA, "a.txt"), "a")
        Directory.CreateDirectory(Path.Combine(placeA, "sub"))
        File.WriteAllText(Path.Combine(placeA, "sub", "s.txt"), "s")
        File.WriteAllText(Path.Combine(placeB, ".hidden"), "h")
        Dim destination As String = NewFolder("Copy")
        Try
            NameHelper.F5 = NameHelper.ZCb(NewFolder("Data"))
            NameHelper.C1E = NameHelper.F5 & "Languages\"
            Dim db As New lib_database("np", False)
            db.SetValue(Of String)("fld_a", placeA)
            db.SetValue(Of String)("fld_b", placeB)
            db.SetValue(Of MatchRule)("rule_r", New MatchRule(0, placeA, placeB, New Text.RegularExpressions.Regex("\.txt$")))
            DirectCast(db, IDisposable).Dispose()

            Using dialog As New dialogPortabilityLocal()
                dialog.Show()
                ' Create follows the typed path, each time it changes.
                dialog.DestinationBox.Text = ""
                Assert.False(dialog.CreateButton.Enabled, "Create is disabled with no path")
                dialog.DestinationBox.Text = destination
                Assert.True(dialog.CreateButton.Enabled, "Create is enabled again with a path")
                dialog.GetType().GetMethod("StartCopy", Flags).Invoke(dialog, Nothing)
                Dim state As FieldInfo = dialog.GetType().GetField("copyState", Flags)
                Assert.True(Pump(Function() CInt(state.GetValue(dialog)) >= 6))
                Assert.Equal(6, CInt(state.GetValue(dialog)))
            End Using

            Assert.True(File.Exists(Path.Combine(destination, "AldaRix.exe")))
            Assert.True(File.Exists(Path.Combine(destination, "AldaRix.exe.config")))
            Dim copy As New lib_database(Path.Combine(destination, "Places", "np.dat"), True)
            Try
                Assert.True(copy.GetOrDefault(Of Boolean)("mgc", False))
                Assert.Equal("Places\Containers\Alpha\", copy.GetOrDefault(Of String)("fld_a", Nothing))
                Assert.Equal("Places\Containers\Beta\", copy.GetOrDefault(Of String)("fld_b", Nothing))
                Dim rule As MatchRule = copy.GetOrDefault(Of MatchRule)("rule_r", Nothing)
                Assert.Equal("Places\Containers\Alpha\", rule.Primary)
                Assert.Equal("Places\Containers\Beta\", rule.Secondary)
            Finally
                DirectCast(copy, IDisposable).Dispose()
            End Try
            Dim containers As String = Path.Combine(destination, "Places", "Containers")
            Assert.Equal("s", File.ReadAllText(Path.Combine(containers, "Alpha", "sub", "s.txt")))
            Assert.True(File.Exists(Path.Combine(containers, "Alpha", "a.txt")))
            Assert.True(File.Exists(Path.Combine(containers, "Beta", ".hidden")))
        Finally
            NameHelper.F5 = oldData
            NameHelper.C1E = oldLanguages
        End Try
    End Sub

    ' Installing a copy locally can be cancelled with its button while the copy runs: what was copied
    ' is removed and no auto-start entry is written.
    <Fact>
    Public Sub CancelledLocalInstallLeavesNothingBehind()
        Init()
        Dim oldData As String = NameHelper.F5, oldProfile As String = NameHelper.ZRD
        Dim oldP6 As String = NameHelper.zP6, oldP8 As String = NameHelper.zP8
        Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
        Try
            NameHelper.F5 = NameHelper.ZCb(NewFolder("Places"))
            NameHelper.ZRD = NameHelper.ZCb(NewFolder("Profile"))
            NameHelper.zP6 = NameHelper.ZCb(NewFolder("Programs"))
            NameHelper.zP8 = NameHelper.zP6
            ' A place to copy holds the copy until the dialog's thread takes its progress.
            Dim db As New lib_database("np", False)
            db.SetValue(Of String)("fld_a", "Places\Containers\Alpha\")
            DirectCast(db, IDisposable).Dispose()
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RunKey).DeleteValue("AldaRix", False)

            Using dialog As New dialogPortabilityPortable()
                dialog.Show()
                dialog.CreateLocalRadio.Checked = True
                dialog.AutoStartCheck.Checked = True
                dialog.ActionButton.PerformClick()
                Assert.True(dialog.ActionButton.Enabled, "Cancel is enabled while the copy runs")
                dialog.ActionButton.PerformClick()
                Assert.True(Pump(Function() dialog._state3 >= 6))
                Assert.Equal(7, dialog._state3)
            End Using
            Assert.False(Directory.Exists(NameHelper.zP6 & "AldaRix\"), "the cancelled program copy is removed")
            Assert.False(Directory.Exists(NameHelper.ZRD & ".AldaRix\"), "the cancelled data copy is removed")
            Assert.Null(Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RunKey).GetValue("AldaRix"))
        Finally
            NameHelper.F5 = oldData : NameHelper.ZRD = oldProfile
            NameHelper.zP6 = oldP6 : NameHelper.zP8 = oldP8
        End Try
    End Sub

    ' The data folder: Places\ beside the program makes it portable; without it the data is in the
    ' user profile and the program counts as installed (autostart offered).
    <Fact>
    Public Sub DataFolderIsPlacesBesideTheProgramOnlyWhenThere()
        Init()
        Dim places As String = Path.Combine(Path.GetDirectoryName(GetType(AppCore).Assembly.Location), "Places")
        Try
            Directory.CreateDirectory(places)
            NameHelper.F1()
            Assert.Equal(NameHelper.ZDN(NameHelper.CXO) & "Places\", NameHelper.F5)
            Assert.False(NameHelper.dx)
            Directory.Delete(places, True)
            NameHelper.F1()
            Assert.Equal(NameHelper.ZRD & ".AldaRix\", NameHelper.F5)
            Assert.True(NameHelper.dx)
        Finally
            If Directory.Exists(places) Then Directory.Delete(places, True)
            NameHelper.F1()
        End Try
    End Sub

    ' The first run of a copy ("mgc"): keeping it portable clears "mgc" and goes on to the main
    ' window; a local copy that fails (program files folder not writable) shows its failure, can be
    ' closed, and asks again next time.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub FirstRunChoiceDecidesWhetherItAsksAgain(ByVal installFails As Boolean)
        Init()
        Dim live As lib_database = AppConfig.Database
        Dim oldP6 As String = NameHelper.zP6, oldP8 As String = NameHelper.zP8
        Dim store As New lib_database(Path.Combine(NewFolder("Store"), "np.dat"), True)
        Dim seen As Integer = -1
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Dim own As Threading.Thread = Threading.Thread.CurrentThread
        Dim answer As EventHandler =
            Sub(s, e)
                ' Under Mono, Idle is raised on every UI thread (place windows left open change the open
                ' forms meanwhile): only this thread, the dialog's, answers it.
                If Threading.Thread.CurrentThread IsNot own Then Return
                Dim dialog As dialogPortabilityPortable = Application.OpenForms.OfType(Of dialogPortabilityPortable)().FirstOrDefault()
                If dialog Is Nothing OrElse Not dialog.IsHandleCreated Then Return
                If watch.ElapsedMilliseconds > 15000 Then
                    ' Hung: closed so that the test fails instead of waiting.
                    dialog._state3 = 5
                    dialog.Close()
                    Return
                End If
                Select Case dialog._state3
                    Case 0
                        dialog.CreateLocalRadio.Checked = installFails
                        dialog.PortableRadio.Checked = Not installFails
                        dialog.GetType().GetMethod("PerformAction", Flags).Invoke(dialog, Nothing)
                    Case Is >= 6
                        seen = dialog._state3
                        dialog.GetType().GetMethod("PerformAction", Flags).Invoke(dialog, Nothing)
                End Select
            End Sub
        Try
            store.SetValue(Of Boolean)("mgc", True)
            AppConfig.Database = store
            NameHelper.zP6 = "/proc/none\"
            NameHelper.zP8 = "/proc/none\"
            AddHandler Application.Idle, answer
            Dim timer As New Timer() With {.Interval = 50, .Enabled = True}
            AddHandler timer.Tick, answer
            Try
                Assert.True(NameHelper.F2())
            Finally
                timer.Dispose()
                RemoveHandler Application.Idle, answer
            End Try
            Assert.Equal(installFails, store.GetOrDefault(Of Boolean)("mgc", False))
            If installFails Then Assert.Equal(8, seen)
        Finally
            AppConfig.Database = live
            NameHelper.zP6 = oldP6
            NameHelper.zP8 = oldP8
            DirectCast(store, IDisposable).Dispose()
        End Try
    End Sub
End Class
