Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

' The settings window. Its add, list and option paths are private and reached as the
' window's own menu handlers reach them, on a window that is made but not shown.
Public Class SettingsTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private Shared Function Invoke(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    ' What Startup.Run and AppCore's start set up before the settings window is made.
    Private Shared Function OpenStore() As lib_database
        Init()
        AppConfig.ImageInfoCache = New SortedArrayMap(Of String, PlaceRecord)(GraphicsResources.OrdinalStringSorter)
        AppConfig.IsLoaded = False
        Return AppConfig.Database
    End Function

    ' Adding a place stores "fld_<id>" and "type_<id>", lists the row, and the same folder counts as
    ' listed, which is what makes AddPlace refuse it.
    <Fact>
    Public Sub AddedPlaceIsStoredAndRefusedTwice()
        Dim db As lib_database = OpenStore()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "place_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Using window As New windowSettings()
            Dim id As String = HashUtil.CompactHash(folder)
            Assert.False(CBool(Invoke(window, "IsPlaceListed", folder)))
            Invoke(window, "AddPlaceItem", id, folder, False, CByte(3), True)
            Assert.Equal(folder, db.GetOrDefault(Of String)("fld_" & id, Nothing))
            Assert.Equal(CByte(3), db.GetOrDefault(Of Byte)("type_" & id, 0))
            Assert.True(window._placesChanged)
            Assert.True(CBool(Invoke(window, "IsPlaceListed", folder)))
            Assert.False(CBool(Invoke(window, "IsPlaceListed", folder & "2")))
        End Using
    End Sub

    ' The relative paths option: a place inside the program's folder is stored, listed and compared
    ' in the relative form while "urp" is on, and in the absolute form again when it is turned off;
    ' places added while the window is open (not yet in the main window's map) too.
    <Fact>
    Public Sub RelativePathsToggleRewritesEveryPlace()
        Dim db As lib_database = OpenStore()
        Dim folder As String = NameHelper.ZDN(NameHelper.CXO) & "Places" & Path.DirectorySeparatorChar & Guid.NewGuid().ToString("N")
        Dim id As String = HashUtil.CompactHash(folder)
        Using window As New windowSettings()
            Invoke(window, "AddPlaceItem", id, folder, False, CByte(0), True)
            Invoke(window, "RelativePathsMenuItem_Click", Nothing, EventArgs.Empty)
            Dim relative As String = NameHelper.Z5a(folder)
            Assert.NotEqual(folder, relative)
            Assert.True(db.GetOrDefault(Of Boolean)("urp", False))
            Assert.Equal(relative, db.GetOrDefault(Of String)("fld_" & id, Nothing))
            Assert.True(CBool(Invoke(window, "IsPlaceListed", relative)))

            Invoke(window, "RelativePathsMenuItem_Click", Nothing, EventArgs.Empty)
            Assert.False(db.GetOrDefault(Of Boolean)("urp", True))
            Assert.Equal(folder, db.GetOrDefault(Of String)("fld_" & id, Nothing))
            Assert.True(CBool(Invoke(window, "IsPlaceListed", folder)))
        End Using
    End Sub

    ' Add place as the menu starts it: the listed folder typed with a trailing "/" counts as listed,
    ' "Select other location?" Yes shows the same browser again, and the other folder is added.
    <Fact>
    Public Sub DuplicateAsksAgainAndTheOtherFolderIsAdded()
        Dim live As lib_database = OpenStore()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "place_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder) : Directory.CreateDirectory(folder & "b")
        ' A store of its own, for the main window that the new place is shown through.
        AppConfig.Database = New lib_database(Path.Combine(folder, "np.dat"), True)
        Dim typed As New Queue(Of String)({folder & "/", folder & "b"})
        Dim main As New AppCore(), previous As AppCore = Startup.ActiveWindow
        Dim timer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                       If TypeOf f Is dialogFolderBrowse AndAlso f.Visible AndAlso typed.Count > 0 Then
                                           DirectCast(GetType(dialogFolderBrowse).GetField("_PathBox", Flags).GetValue(f), TextBox).Text = typed.Dequeue()
                                           DirectCast(GetType(dialogFolderBrowse).GetField("_OkButton", Flags).GetValue(f), Button).PerformClick()
                                       ElseIf f.Text = Localizer.Translate("Location Already Displayed") Then
                                           f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()
                                       End If
                                   Next
                               End Sub
        Startup.ActiveWindow = main
        ' Both places show at no location, so at home (where the main window's start puts the program)
        ' the main window opens no place window for them.
        AppConfig.ActiveFlags = 2
        AppConfig.Database.SetValue(Of Byte)("place_" & HashUtil.CompactHash(folder), 0)
        AppConfig.Database.SetValue(Of Byte)("place_" & HashUtil.CompactHash(folder & "b"), 0)
        Try
            Using window As New windowSettings()
                Invoke(window, "AddPlaceItem", HashUtil.CompactHash(folder), folder, False, CByte(0), True)
                timer.Start()
                Invoke(window, "AddPlace", CByte(0))
                Assert.Equal(0, typed.Count)
                Assert.Equal(2, window.ItemList.Categories("Places").Count)
                Assert.True(CBool(Invoke(window, "IsPlaceListed", folder & "b")))
            End Using
        Finally
            timer.Dispose()
            Startup.ActiveWindow = previous
            main.ncz()
            main.Dispose()
            DirectCast(AppConfig.Database, IDisposable).Dispose()
            AppConfig.Database = live
        End Try
    End Sub

    ' Advanced options: a box turned on and back off again leaves nothing to save, so OK is off.
    <Fact>
    Public Sub AdvancedOptionTurnedBackLeavesOkOff()
        OpenStore()
        Using dialog As New dialogAdvancedSettings()
            dialog.Show()
            dialog.ProcessLargeFilesBox.Checked = Not dialog.ProcessLargeFilesBox.Checked
            Assert.True(dialog.OkButton.Enabled)
            dialog.ProcessLargeFilesBox.Checked = Not dialog.ProcessLargeFilesBox.Checked
            Assert.False(dialog.OkButton.Enabled, "OK stays enabled with every box back as loaded")
        End Using
    End Sub

    ' Pack theme takes headerFontColor and counterFontColor only in hex digits (0-9, a-f, A-F).
    <Fact>
    Public Sub ThemeColourTakesOnlyHexDigits()
        Assert.False(ColorHelper.IsHexColorString("#ZZ00GG"))
        Assert.True(ColorHelper.IsHexColorString("#0aF9bC"))
    End Sub

    ' Inverting the hour range selects its complement; a range ending at midnight (24) inverts to
    ' one that starts at 0.
    <Fact>
    Public Sub InvertedHourRangeIsTheComplement()
        OpenStore()
        Using selector As New Controls.HourspanSelector()
            selector.SetRange(9, 17)
            Invoke(selector, "InvertSelection", Nothing, EventArgs.Empty)
            Assert.Equal(17, selector.StartHour)
            Assert.Equal(9, selector.EndHour)

            selector.SetRange(18, 24)
            Invoke(selector, "InvertSelection", Nothing, EventArgs.Empty)
            Assert.Equal(0, selector.StartHour)
            Assert.Equal(18, selector.EndHour)

            ' Right to left, where the range's end is its left column: the same inversion draws.
            selector.Size = New Drawing.Size(241, 20)
            Invoke(selector, "CreateBuffer")
            Localizer.RTL = True
            Try
                selector.SetRange(9, 24)
                Invoke(selector, "InvertSelection", Nothing, EventArgs.Empty)
                Assert.Equal(9, selector.EndHour)
            Finally
                Localizer.RTL = False
            End Try
        End Using
    End Sub

    ' A span dragged past either end of the bar by more than a day stays within the day and draws.
    <Fact>
    Public Sub FlickedSpanStaysWithinTheDay()
        OpenStore()
        Using selector As New Controls.HourspanSelector()
            selector.Size = New Drawing.Size(241, 20)
            Invoke(selector, "CreateBuffer")
            selector.SetRange(9, 17)
            For Each x As Integer In {-5000, 5000}
                Dim inside As Integer = ((selector.StartHour + 1) Mod 24) * 10 + 5
                Invoke(selector, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, inside, 5, 0))
                Invoke(selector, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, inside, 5, 0))
                Invoke(selector, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, x, 5, 0))
                Invoke(selector, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x, 5, 0))
                Assert.InRange(selector.StartHour, 0, 23)
                Assert.Equal(8, (selector.EndHour - selector.StartHour + 24) Mod 24)
            Next
            Assert.Equal(19, selector.StartHour)

            ' A press in the gap of a span past midnight (22 to 2) moves nothing.
            selector.SetRange(22, 2)
            Invoke(selector, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 105, 5, 0))
            Invoke(selector, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 105, 5, 0))
            Invoke(selector, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 145, 5, 0))
            Invoke(selector, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 145, 5, 0))
            Assert.Equal({22, 2}, {selector.StartHour, selector.EndHour})
        End Using
    End Sub

    ' A removed row goes with its data, whichever row the pointer last passed over.
    <Fact>
    Public Sub RemovedRowLeavesTheList()
        OpenStore()
        Using list As New Controls.CategorizedListview()
            list.AddCategory("Places")
            Dim second As New Controls.CategorizedListview.ListItem("b")
            list.Categories("Places").Add(0, New Controls.CategorizedListview.ListItem("a"))
            list.Categories("Places").Add(1, second)
            list.SelectedId = 1 : list.SelectedItem = second
            list.RemoveSelected()
            Assert.False(list.Categories("Places").ContainsKey(1))
            Assert.True(list.Categories("Places").ContainsKey(0))
            Assert.False(list.HasSelection())
        End Using
    End Sub

    ' The bar's full travel, as far as a user can move it, is the list's: its end shows the last
    ' row, and the list at its end puts the bar there.
    <Fact>
    Public Sub ScrollBarTravelCoversTheWholeList()
        OpenStore()
        Using list As New Controls.CategorizedListview()
            list.AddCategory("Places")
            For id As Integer = 0 To 9
                list.Categories("Places").Add(id, New Controls.CategorizedListview.ListItem(CStr(id)))
            Next
            list.Size = New Drawing.Size(200, 60)
            list.D7()
            Dim bar As Controls.CategorizedListview.ListScrollBar = list.VerticalBar
            Dim userEnd As Integer = bar.Maximum - bar.LargeChange + 1
            Invoke(bar, "OnScroll", New ScrollEventArgs(ScrollEventType.ThumbPosition, userEnd))
            Dim field As FieldInfo = GetType(Controls.CategorizedListview).GetField("scrollOffset", Flags)
            Assert.Equal(GetType(Controls.CategorizedListview).GetField("maxOffset", Flags).GetValue(list), field.GetValue(list))
            ' As the list sets it: under the Xlib lock, since a place still closing reads the connection.
            SyncLock Controls.TextBoxes.XlibLockedTarget.XlibLock : bar.Value = 0 : End SyncLock
            list.D7()
            Assert.Equal(userEnd, bar.Value)
        End Using
    End Sub

    ' A press made while one of the window's menus is open reaches the control that Mono's menu
    ' tracking finds under it (GetRealChildAtPoint, the form's hidden scroll bars first): on the
    ' list's bar and on the foot of the button bar it moves no hidden bar's thumb, which Mono would
    ' move outside the Xlib lock (here it is pressed under it, as a failure must not hang the run).
    <Fact>
    Public Sub PressPassedOnByAnOpenMenuMovesNoHiddenScrollBar()
        OpenStore()
        Using window As New windowSettings()
            ' With a handle, the layout puts the hidden bars at the form's edges, as showing does.
            Assert.NotEqual(IntPtr.Zero, window.Handle) : window.PerformLayout()
            Dim size As Drawing.Size = window.ClientSize
            For Each point As Drawing.Point In {New Drawing.Point(size.Width - 8, size.Height \ 2), New Drawing.Point(20, size.Height - 4)}
                Dim screen As Drawing.Point = window.PointToScreen(point)
                Dim target As Control = DirectCast(GetType(Control).GetMethod("GetRealChildAtPoint", Flags).Invoke(window, New Object() {screen}), Control)
                Dim local As Drawing.Point = target.PointToClient(screen)
                For Each msg As Integer In {&H201, &H202}
                    Dim m As Message = Message.Create(target.Handle, msg, New IntPtr(If(msg = &H201, 1, 0)), New IntPtr((local.Y << 16) Or local.X))
                    SyncLock Controls.TextBoxes.XlibLockedTarget.XlibLock : Invoke(target, "WndProc", m) : End SyncLock
                Next
            Next
            Assert.Equal(0, window.VerticalScroll.Value)
            Assert.Equal(0, window.HorizontalScroll.Value)
        End Using
    End Sub

    ' Fills the rule dialog that the window opens (source, destination, name pattern) and presses its
    ' OK button, as a user would, once it shows.
    Private Shared Function FillRuleDialog(ByVal source As String, ByVal destination As String, ByVal pattern As String) As Windows.Forms.Timer
        Dim timer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As dialogFileFolderRule = Application.OpenForms.OfType(Of dialogFileFolderRule)().FirstOrDefault()
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   For Each field As String() In {New String() {"SourceBox", source}, New String() {"DestinationBox", destination}, New String() {"PatternBox", pattern}}
                                       DirectCast(GetType(dialogFileFolderRule).GetField("_" & field(0), Flags).GetValue(dialog), Control).Text = field(1)
                                   Next
                                   DirectCast(GetType(dialogFileFolderRule).GetField("_OkButton", Flags).GetValue(dialog), Button).PerformClick()
                               End Sub
        timer.Start()
        Return timer
    End Function

    Private Shared Function Arrives(ByVal file As String) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(10)
        Do Until IO.File.Exists(file) OrElse DateTime.Now > until
            Threading.Thread.Sleep(100)
        Loop
        Return IO.File.Exists(file)
    End Function

    ' A rule added through the window's own add path is stored as "rule_" and its key, listed, and
    ' runs at once; edited, it moves to its new key and runs with the new pattern at once.
    <Fact>
    Public Sub RuleAddedOrEditedInTheWindowIsStoredAndRunsAtOnce()
        Dim db As lib_database = OpenStore()
        Dim source As String = Path.Combine(Path.GetTempPath(), "rs_" & Guid.NewGuid().ToString("N"))
        Dim destination As String = source & "_to"
        Directory.CreateDirectory(source) : Directory.CreateDirectory(destination)
        AppConfig.CacheEntries = New SortedArrayMap(Of String, RuleBasedFileWatcher)(GraphicsResources.OrdinalStringSorter)
        Dim main As New AppCore(), previous As AppCore = Startup.ActiveWindow
        Startup.ActiveWindow = main
        Try
            Using window As New windowSettings(), fill As Windows.Forms.Timer = FillRuleDialog(source, destination, "\.txt$")
                Invoke(window, "AddRule")
                Dim key As String = New MatchRule(0, source, destination, New Regex("\.txt$")).ComputeHash()
                Assert.NotNull(db.GetOrDefault(Of MatchRule)("rule_" & key, Nothing))
                Assert.Equal(1, window.ItemList.Categories("Rules").Count)
                ' The move rule's row (Kind 1) shows the list's arrow badge, which must not be blank.
                Assert.Equal(CByte(1), window.ItemList.Categories("Rules").Values(0).Kind)
                Dim badge As Drawing.Bitmap = DirectCast(GetType(Controls.CategorizedListview).GetField("kindImage1", Flags).GetValue(window.ItemList), Drawing.Bitmap)
                Assert.True(Enumerable.Range(0, badge.Width * badge.Height).Any(Function(i) badge.GetPixel(i Mod badge.Width, i \ badge.Width).A > 0), "The move rule's badge is blank")
                Threading.Thread.Sleep(500) ' The watcher starts on its own thread.
                File.WriteAllText(Path.Combine(source, "a.txt"), "a")
                Assert.True(Arrives(Path.Combine(destination, "a.txt")))

                window.ItemList.SelectedId = window.ItemList.Categories("Rules").Keys(0)
                window.ItemList.SelectedItem = window.ItemList.Categories("Rules").Values(0)
                Using edit As Windows.Forms.Timer = FillRuleDialog(source, destination, "\.dat$")
                    Invoke(window, "EditRule")
                End Using
                Dim edited As String = New MatchRule(0, source, destination, New Regex("\.dat$")).ComputeHash()
                Assert.Null(db.GetOrDefault(Of MatchRule)("rule_" & key, Nothing))
                Assert.NotNull(db.GetOrDefault(Of MatchRule)("rule_" & edited, Nothing))
                Threading.Thread.Sleep(500)
                File.WriteAllText(Path.Combine(source, "b.dat"), "b")
                Assert.True(Arrives(Path.Combine(destination, "b.dat")))
                db.Remove("rule_" & edited)
            End Using
        Finally
            Startup.ActiveWindow = previous
            main.ncz()
            main.Dispose()
        End Try
    End Sub
End Class
