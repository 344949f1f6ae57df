' What Startup.Run and the main window's start set up before any window of the program is made,
' done once for the whole test run.
Friend Module ProgramStart

    Private _ready As Boolean

    Friend Sub Init()
        ' A test may close the store: the next one opens it again, as Run does.
        If _ready AndAlso AppConfig.Database Is Nothing Then AppConfig.Database = New lib_database("np", False)
        If _ready Then Return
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
        ThumbnailCache.InitializeCaches()
        TrayIconFactory.InitializePaths()
        If AppConfig.DH8 Is Nothing Then AppConfig.DH8 = New lib_shortcut()
        If AppConfig.SH Is Nothing Then AppConfig.SH = New lib_shell_queries()
        If AppConfig.ImageInfoCache Is Nothing Then AppConfig.ImageInfoCache = New SortedArrayMap(Of String, PlaceRecord)(GraphicsResources.OrdinalStringSorter)
    End Sub
End Module
