Imports System.Reflection

' J11, J12: the settings window. Its add, list and option paths are private and reached as the
' window's own menu handlers reach them, on a window that is made but not shown.
Public Class SettingsTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private Shared Function Invoke(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    Private Shared _ready As Boolean

    ' What Startup.Run and AppCore's start set up before the settings window is made.
    Private Shared Function OpenStore() As lib_database
        If Not _ready Then
            _ready = True
            GraphicsResources.InitializeCultureInfo()
            DynamicMemoryCopy.BuildCopyDelegates()
            SystemMonitor.DetectOsVersion()
            NameHelper.F1()
            If AppConfig.Database Is Nothing Then AppConfig.Database = New lib_database("np", False)
            Localizer.LoadLanguage()
            SystemMonitor.InitializeDisplay()
            mDPI.ComputeScales()
            GraphicsResources.InitializeSolidBrushes()
            GraphicsResources.InitializeGraphicsResources()
            FontMetricsHelper.Initialize()
            SystemMonitor.InitializeSystemState()
            TrayIconFactory.InitializePaths()
        End If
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
End Class
