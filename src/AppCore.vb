Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' The main window. It stays out of sight (off screen, no taskbar button) while Startup.Run waits
''' in its ShowDialog, and owns what the program runs on: the caches and maps of AppConfig, the
''' places (AppConfig.ImageInfoCache, one window each while its conditions hold), the rule watchers
''' (AppConfig.CacheEntries), and the tray icon with its menu. The program ends through
''' Startup.Ezee, which calls ncc and ncz.
''' </summary>
Friend NotInheritable Class AppCore : Inherits FormBase

    ''' <summary>The main window's handle, for calls that need a window of the program.</summary>
    Friend Shared fh As IntPtr
    ''' <summary>Numbers of places (zcc) and rules (zcr) loaded, written into the crash report.</summary>
    Friend Shared zcc, zcr As Integer
    ''' <summary>1 while the updates dialog (dp9) or the portable copy dialog (dp10) is open.</summary>
    Friend Shared dp9, dp10 As Integer

    ''' <summary>The tray icon's callback message (WM_APP + 1).</summary>
    Private Const TrayMessage As Integer = &H8001
    Private Const WM_ENDSESSION As Integer = &H16
    Private Const WM_WTSSESSION_CHANGE As Integer = &H2B1
    ''' <summary>Locations of AppConfig.ActiveFlags: Home 2, Work 4, On the move 8, Remote session 16.</summary>
    Private Const LocationHome As Byte = 2, LocationWork As Byte = 4, LocationMoving As Byte = 8, LocationRemote As Byte = 16
    Private Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"

    Private Declare Unicode Function RegisterWindowMessageW Lib "user32.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal name As String) As Integer
    ''' <summary>The shell's "TaskbarCreated" message: the shell started again.</summary>
    Private Shared _taskbarCreated As Integer

    Private _tray As Controls.NotifyIcon
    Private _menu As Controls.ContextMenu
    Private WithEvents _settingsItem, _homeItem, _workItem, _movingItem, _lockItem, _exitItem As Controls.MenuItem
    Private _settings As windowSettings
    Private WithEvents _clock As Windows.Forms.Timer
    ''' <summary>The location chosen in the tray menu ("plc"); a remote session overrides it.</summary>
    Private _location As Byte
    Private ReadOnly _applyConditions As New MethodInvoker(AddressOf ApplyConditions)

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Location = New Point(-32000, -32000)
        Size = New Size(1, 1)
        Text = "AldaRix"
    End Sub

    ''' <summary>A tool window, so that it shows in no task switcher either.</summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim p As CreateParams = MyBase.CreateParams
            p.ExStyle = p.ExStyle Or &H80
            Return p
        End Get
    End Property

#Region "Start"
    Protected Overrides Sub OnLoadCore(ByVal e As EventArgs)
        MyBase.OnLoadCore(e)
        fh = Handle

        ' The stored settings the program reads.
        With AppConfig.Database
            AppConfig.RetryAttempts = .GetOrDefault(Of Integer)("lock", 0)
            AppConfig.IsDirty = .GetOrDefault(Of Boolean)("ifs", False)
            AppConfig.IsLocked = .GetOrDefault(Of Boolean)("eds", True)
            AppConfig.IsFullScreen = .GetOrDefault(Of Boolean)("tvi", False)
            AppConfig.IsDebugMode = .GetOrDefault(Of Boolean)("chb", True)
            AppConfig.IsLoaded = .GetOrDefault(Of Boolean)("urp", False)
            _location = .GetOrDefault(Of Byte)("plc", LocationHome)
        End With

        GraphicsResources.InitializeGraphicsResources()
        FontMetricsHelper.Initialize()
        SystemMonitor.InitializeSystemState()
        ThumbnailCache.InitializeCaches()
        TrayIconFactory.InitializePaths()

        AppConfig.DH8 = New lib_shortcut()
        AppConfig.SH = New lib_shell_queries()
        AppConfig.MusicTags = New lib_tags_music()
        AppConfig.ImageInfoCache = New SortedArrayMap(Of String, PlaceRecord)(GraphicsResources.OrdinalStringSorter)
        AppConfig.CacheEntries = New SortedArrayMap(Of String, RuleBasedFileWatcher)(GraphicsResources.OrdinalStringSorter)
        SetActiveFlags()

        BuildMenu()
        _taskbarCreated = RegisterWindowMessageW("TaskbarCreated")
        _tray = New Controls.NotifyIcon(Me, Startup.IconTray, "AldaRix", TrayMessage)
        AddHandler _tray.C71, AddressOf ShowMenu
        AddHandler _tray.C8A, AddressOf ShowMenu

        SystemMonitor.InstallCreateHook()
        ' From here on the crash report asks whether to save it.
        AppConfig.IsBusy = True

        LoadRules()
        LoadPlaces()
        UpdateCheck.Start()

        ' Hours of places are tested once a minute.
        _clock = New Windows.Forms.Timer()
        _clock.Interval = 60000
        _clock.Start()
        ' Showing focuses the window, and Mono makes its X input context then outside its Xlib lock,
        ' as the place windows' threads make theirs: the context is made here, under the lock.
        SyncLock Global.AldaRix.Controls.TextBoxes.XlibLockedTarget.XlibLock : Focus() : End SyncLock
    End Sub

    ''' <summary>
    ''' First run without places: the quick setup. A template's places come through CN6; "add
    ''' manually" goes on to the settings window, which opens the folder browser.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        If zcc <> 0 Then Return
        Dim result As DialogResult, autoStart As Boolean
        Using dialog As New dialogQuickSetup()
            result = dialog.ShowDialog()
            autoStart = dialog.AutoStartCheck.Checked
        End Using
        Select Case result
            Case DialogResult.Yes
                COT(autoStart)
            Case DialogResult.No
                COT(autoStart)
                OpenSettings(True)
        End Select
    End Sub
#End Region

#Region "Places and rules"
    ''' <summary>
    ''' Brings AppConfig.ImageInfoCache in step with the "fld_" entries of the store: new places are
    ''' added with their conditions, removed ones lose their window, kept ones read their
    ''' conditions again. Then the conditions decide which windows show.
    ''' </summary>
    Private Sub LoadPlaces()
        Dim db As lib_database = AppConfig.Database
        Dim stored As SortedArrayMap(Of String, String) = db.GetByPrefix(Of String)("fld_")
        Dim places As SortedArrayMap(Of String, PlaceRecord) = AppConfig.ImageInfoCache
        Dim record As PlaceRecord = Nothing, loaded As PlaceRecord
        Dim titles As Boolean
        Monitor.Enter(places)
        Try
            For index As Integer = places.Count - 1 To 0 Step -1
                If stored Is Nothing OrElse Not stored.ContainsKey(places.Keys(index)) Then
                    CloseWindow(places.Values(index))
                    places.RemoveAt(index)
                End If
            Next
            If stored IsNot Nothing Then
                For index As Integer = 0 To stored.Count - 1
                    loaded = PlaceRecord.Load(db, stored.Keys(index), stored.Values(index))
                    If places.TryGetValue(loaded.id, record) Then
                        record.UY = loaded.UY : record.F3 = loaded.F3 : record.type = loaded.type : record.EP = loaded.EP
                        record.U3 = loaded.U3 : record.zr = loaded.zr
                        record.JA = loaded.JA : record.KS = loaded.KS : record.KN = loaded.KN : record.C0J = loaded.C0J
                    Else
                        places.Add(loaded.id, loaded)
                    End If
                Next
            End If
            zcc = places.Count
            For index As Integer = 0 To places.Count - 1
                If places.Values(index).U3 Then titles = True
            Next
        Finally
            Monitor.Exit(places)
        End Try
        ' The foreground window's title is followed only while a place asks for it.
        SystemMonitor.SetForegroundHook(titles)
        ' Under Mono a modal loop disables the forms of every thread that are shown when it starts,
        ' and the main window's loop never ends: its places open once that loop runs.
        If IsHandleCreated Then BeginInvoke(_applyConditions) Else ApplyConditions()
    End Sub

    ''' <summary>
    ''' Every "rule_" entry joins the watcher of its source folder; the watchers are made anew and
    ''' started.
    ''' </summary>
    Friend Sub LoadRules()
        Dim stored As SortedArrayMap(Of String, MatchRule) = AppConfig.Database.GetByPrefix(Of MatchRule)("rule_")
        Dim watchers As SortedArrayMap(Of String, RuleBasedFileWatcher) = AppConfig.CacheEntries
        Dim watcher As RuleBasedFileWatcher = Nothing, rule As MatchRule
        Monitor.Enter(watchers)
        Try
            Do While watchers.PopValue(watcher)
                watcher.Dispose()
            Loop
            zcr = 0
            If stored IsNot Nothing Then
                For index As Integer = 0 To stored.Count - 1
                    rule = stored.Values(index)
                    If Not watchers.TryGetValue(rule.PrimaryKey, watcher) Then
                        watcher = New RuleBasedFileWatcher()
                        watchers.Add(rule.PrimaryKey, watcher)
                    End If
                    watcher.SetRule(stored.Keys(index), rule)
                    zcr += 1
                Next
                For index As Integer = 0 To watchers.Count - 1
                    watchers.Values(index).Start(watchers.Keys(index))
                Next
            End If
        Finally
            Monitor.Exit(watchers)
        End Try
    End Sub

    ''' <summary>
    ''' A place shows at the current location (AppConfig.ActiveFlags), within its hours, and while
    ''' the foreground window's title matches its pattern.
    ''' </summary>
    Friend Shared Function ShouldShow(ByVal record As PlaceRecord, ByVal hour As Integer, ByVal title As String) As Boolean
        Dim flags As Byte = AppConfig.ActiveFlags
        If (record.EP And flags) <> flags Then Return False
        If Not record.InHours(hour) Then Return False
        If record.U3 Then Return SystemMonitor.TrackingForeground AndAlso title IsNot Nothing AndAlso record.zr IsNot Nothing AndAlso record.zr.IsMatch(title)
        Return True
    End Function

    ''' <summary>
    ''' Opens the window of every place whose conditions hold and closes the others. PlaceRecord.sz
    ''' is the number of windows that lay themselves out together.
    ''' </summary>
    Private Sub ApplyConditions()
        Dim places As SortedArrayMap(Of String, PlaceRecord) = AppConfig.ImageInfoCache
        If places Is Nothing Then Return
        Dim hour As Integer = Date.Now.Hour, title As String = SystemMonitor.ActiveWindowTitle
        Dim opening As New List(Of PlaceRecord), shown As Integer, record As PlaceRecord
        Monitor.Enter(places)
        Try
            For index As Integer = 0 To places.Count - 1
                record = places.Values(index)
                If ShouldShow(record, hour, title) Then
                    shown += 1
                    If record.ZC Is Nothing Then opening.Add(record)
                Else
                    CloseWindow(record)
                End If
            Next
            PlaceRecord.sz = shown
            For Each record In opening
                PlaceSorter.Open(record)
            Next
        Finally
            Monitor.Exit(places)
        End Try
    End Sub

    Private Shared Sub CloseWindow(ByVal record As PlaceRecord)
        Dim window As PlaceSorter = record.ZC
        If window Is Nothing Then Return
        ' The window clears record.ZC itself when it has shut down (PlaceSorter.OnShutdown).
        Try
            window.BeginInvoke(New MethodInvoker(AddressOf window.Close))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>Tests the conditions of the places again; callable from any thread.</summary>
    Friend Shared Sub tm()
        Dim window As AppCore = Startup.ActiveWindow
        If window IsNot Nothing AndAlso window.IsHandleCreated Then window.BeginInvoke(window._applyConditions)
    End Sub

    ''' <summary>Composition changed: the open place windows are drawn again.</summary>
    Friend Shared Sub tr()
        Dim places As SortedArrayMap(Of String, PlaceRecord) = AppConfig.ImageInfoCache
        If places Is Nothing Then Return
        Monitor.Enter(places)
        Try
            For index As Integer = 0 To places.Count - 1
                Dim window As PlaceSorter = places.Values(index).ZC
                If window IsNot Nothing AndAlso window.IsHandleCreated Then window.BeginInvoke(New MethodInvoker(AddressOf window.Invalidate))
            Next
        Finally
            Monitor.Exit(places)
        End Try
    End Sub

    ''' <summary>The places of the quick setup's template: they are loaded and shown.</summary>
    Friend Sub CN6()
        LoadPlaces()
    End Sub

    Private Sub Clock_Tick(ByVal s As Object, ByVal e As EventArgs) Handles _clock.Tick
        ApplyConditions()
    End Sub
#End Region

#Region "Location"
    Private Sub SetActiveFlags()
        AppConfig.ActiveFlags = If(SystemMonitor.IsRemoteSession, LocationRemote, _location)
    End Sub

    Private Sub SetLocation(ByVal location As Byte)
        If _location <> location Then
            _location = location
            AppConfig.Database.SetValue(Of Byte)("plc", location)
        End If
        SetActiveFlags()
        ApplyConditions()
    End Sub

    Private Sub HomeItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles _homeItem.Click
        SetLocation(LocationHome)
    End Sub

    Private Sub WorkItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles _workItem.Click
        SetLocation(LocationWork)
    End Sub

    Private Sub MovingItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles _movingItem.Click
        SetLocation(LocationMoving)
    End Sub
#End Region

#Region "Tray icon and menu"
    Private Sub BuildMenu()
        _settingsItem = New Controls.MenuItem() With {.Text = Localizer.Translate("&Settings")}
        _homeItem = New Controls.MenuItem() With {.Text = Localizer.Translate("&Home"), .RadioCheck = True, .CheckedBitmap = TrayIconFactory.ColorHandleB}
        _workItem = New Controls.MenuItem() With {.Text = Localizer.Translate("&Work"), .RadioCheck = True, .CheckedBitmap = TrayIconFactory.ColorHandleF}
        _movingItem = New Controls.MenuItem() With {.Text = Localizer.Translate("On the &move"), .RadioCheck = True, .CheckedBitmap = TrayIconFactory.ColorHandleC}
        _lockItem = New Controls.MenuItem() With {.CheckedBitmap = TrayIconFactory.ColorHandleA}
        _exitItem = New Controls.MenuItem() With {.Text = Localizer.Translate("E&xit")}
        _menu = New Controls.ContextMenu()
        _menu.MenuItems.AddRange(New MenuItem() {_settingsItem, New MenuItem("-"), _homeItem, _workItem, _movingItem, New MenuItem("-"), _lockItem, New MenuItem("-"), _exitItem})
        If Localizer.RTL Then _menu.RightToLeft = RightToLeft.Yes
    End Sub

    ''' <summary>Opens the tray menu at the cursor, with the location and the lock shown as they are.</summary>
    Private Sub ShowMenu()
        Dim locked As Boolean = (AppConfig.RetryAttempts And 1894) = 1894
        Dim remote As Boolean = SystemMonitor.IsRemoteSession
        _homeItem.Checked = _location = LocationHome : _homeItem.Enabled = Not remote
        _workItem.Checked = _location = LocationWork : _workItem.Enabled = Not remote
        _movingItem.Checked = _location = LocationMoving : _movingItem.Enabled = Not remote
        _lockItem.Text = Localizer.Translate(If(locked, "Unlock access", "Lock access"))
        _lockItem.Checked = locked
        Dim p As Point = Control.MousePosition
        ' The window must be in the foreground, or the menu stays open after a click elsewhere.
        API.SetForegroundWindow(fh)
        _menu.Show(Me, p.X, p.Y)
    End Sub

    ''' <summary>The tray icon's rectangle on the screen; False when the shell does not tell it.</summary>
    Friend Function ZL(ByRef rect As API.NativeRect) As Boolean
        Return _tray IsNot Nothing AndAlso _tray.ZL(rect)
    End Function

    Private Sub SettingsItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles _settingsItem.Click
        ' A locked program asks for the passphrase first.
        If StateGate.AwaitAnswer() Then OpenSettings(False)
    End Sub

    Private Sub OpenSettings(ByVal addPlace As Boolean)
        If _settings IsNot Nothing AndAlso Not _settings.IsDisposed Then
            _settings.Activate()
            Return
        End If
        _settings = New windowSettings()
        _settings._openFolderOnStart = addPlace
        AddHandler _settings.FormClosed, AddressOf Settings_FormClosed
        _settings.Show()
    End Sub

    ''' <summary>What the settings window changed is loaded again.</summary>
    Private Sub Settings_FormClosed(ByVal s As Object, ByVal e As FormClosedEventArgs)
        Dim window As windowSettings = DirectCast(s, windowSettings)
        If _settings Is window Then _settings = Nothing
        If window._rulesChanged Then LoadRules()
        If window._placesChanged Then LoadPlaces()
    End Sub

    Private Sub LockItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles _lockItem.Click
        If (AppConfig.RetryAttempts And 1894) = 1894 Then
            StateGate.StartPrompt()
        Else
            StateGate.StartConfirmation()
        End If
    End Sub

    Private Sub ExitItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles _exitItem.Click
        Startup.Ezee(Startup.StatusSaved)
    End Sub
#End Region

#Region "Options of the settings window"
    ''' <summary>True while the program starts with Windows (its entry under the Run key).</summary>
    Friend ReadOnly Property aa As Boolean
        Get
            Try
                Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey, False)
                    Return key IsNot Nothing AndAlso key.GetValue("AldaRix") IsNot Nothing
                End Using
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>Starts the program with Windows (b True) or not.</summary>
    Friend Sub COT(ByVal b As Boolean)
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RunKey)
                If b Then
                    key.SetValue("AldaRix", """" & NameHelper.CXO & """", RegistryValueKind.String)
                Else
                    key.DeleteValue("AldaRix", False)
                End If
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>Help: the licence.</summary>
    Friend Sub ooh()
        Dim window As New windowLicense()
        window.Show()
    End Sub
#End Region

#Region "Messages and end"
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case TrayMessage
                ' Version 4 of the tray icon: the low word of lParam is the mouse or balloon event.
                If _tray IsNot Nothing Then _tray.WndProc(m.LParam.ToInt64() And &HFFFFL)
                Return
            Case WM_WTSSESSION_CHANGE
                ' 3 a remote connection, 4 its end, 1 the console connected again.
                Select Case m.WParam.ToInt32()
                    Case 3 : SystemMonitor.IsRemoteSession = True
                    Case 1, 4 : SystemMonitor.IsRemoteSession = False
                End Select
                SetActiveFlags()
                SystemMonitor.RaiseSessionChanged()
                ApplyConditions()
            Case WM_ENDSESSION
                ' Windows ends: everything is saved without asking anything.
                If m.WParam <> IntPtr.Zero Then Startup.Ezee(4)
            Case _taskbarCreated
                ' The tray icon adds itself again through ShellLauncher.DDT.
                If _taskbarCreated <> 0 Then ShellLauncher.OnTaskbarCreated()
        End Select
        MyBase.WndProc(m)
    End Sub

    ''' <summary>First step of the end (Startup.ReleaseAll): the tray icon and the clock go.</summary>
    Friend Sub ncc(ByVal h As IntPtr)
        If _clock IsNot Nothing Then _clock.Stop()
        Dim tray As Controls.NotifyIcon = Interlocked.Exchange(_tray, Nothing)
        If tray IsNot Nothing Then tray.GB()
    End Sub

    ''' <summary>After the windows were asked to close: the rule watchers stop.</summary>
    Friend Sub ncz()
        Dim watchers As SortedArrayMap(Of String, RuleBasedFileWatcher) = AppConfig.CacheEntries
        If watchers Is Nothing Then Return
        Dim watcher As RuleBasedFileWatcher = Nothing
        Monitor.Enter(watchers)
        Try
            Do While watchers.PopValue(watcher)
                watcher.Dispose()
            Loop
        Finally
            Monitor.Exit(watchers)
        End Try
    End Sub
#End Region

End Class
