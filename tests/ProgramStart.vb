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
        ' A fatal error ends the program once its report's dialog is answered, and nobody answers it in a
        ' test run: the run ends with it, failed, and prints what the report holds.
        Dim watcher As New Threading.Thread(Sub()
                                                 Do Until Startup.CrashState = Startup.StatusFatal : Threading.Thread.Sleep(100) : Loop
                                                 Dim report As FastList(Of Exception) = DirectCast(GetType(Startup).GetField("_exceptions", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), FastList(Of Exception))
                                                 Dim waited As Integer = 0
                                                 Do While report.Count = 0 AndAlso waited < 2000 : Threading.Thread.Sleep(50) : waited += 50 : Loop
                                                 Console.Error.WriteLine("Fatal error, the run ends:" & vbLf & String.Join(vbLf, report._items.Take(report.Count)))
                                                 Environment.Exit(1)
                                             End Sub) With {.IsBackground = True}
        watcher.Start()
    End Sub
End Module
