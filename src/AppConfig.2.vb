Partial Friend Module AppConfig

' -------------------------------------------------------------
' Resouces
' -------------------------------------------------------------

Friend Database As lib_database, MusicTags As lib_tags_music, ActiveFlags As Byte

''' <summary>
''' The shell query and shortcut caches (once lb.SH and lb.DH8), made by the main window's start.
''' </summary>
Friend SH As lib_shell_queries, DH8 As lib_shortcut

''' <summary>
''' The comma continuation declares three shared, mutable module fields. Priority is this process's
''' id, which Startup.Main writes into "npmem" for a second start to wait on (it was never set, so 0
''' was written).
''' </summary>
Friend ActiveName As String, ItemCount As Integer,
 Priority As Integer = Process.GetCurrentProcess().Id

''' <summary>
''' Constants the native calls take as IntPtr: InvalidHandleValue is INVALID_HANDLE_VALUE, 3 and 4 the
''' values 1 and 2 (ICON_BIG, TRUE, the timer's busy marks), 5 RT_ICON, 6 and 7 the byte sizes 4 and
''' 8, ResourceTypeGroupIcon RT_GROUP_ICON, ReplyBufferBytes a 1024-character reply buffer. NativeInfo is a marker no real handle
''' equals. The others stay zero.
''' </summary>
Friend ReadOnly NativeInfo As New API.HandleHolder()
Friend ReadOnly InvalidHandleValue As IntPtr = New IntPtr(-1)
Friend ReadOnly ProcAddress2 As IntPtr
Friend ReadOnly ProcAddress3 As IntPtr = New IntPtr(1)
Friend ReadOnly ProcAddress4 As IntPtr = New IntPtr(2)
Friend ReadOnly ProcAddress5 As IntPtr = New IntPtr(3)
Friend ReadOnly ProcAddress6 As IntPtr = New IntPtr(4)
Friend ReadOnly ProcAddress7 As IntPtr = New IntPtr(8)
Friend ReadOnly ResourceTypeGroupIcon As IntPtr = New IntPtr(14)
Friend ReadOnly ReplyBufferBytes As IntPtr = New IntPtr(2048)
Friend ReadOnly ProcAddress10 As IntPtr
''' <summary>
''' Byte count given to GlobalAlloc for the path buffers in lib_shortcut.TryLoadValue.
''' </summary>
Friend ReadOnly PathBufferBytes As IntPtr = New IntPtr(65536)
Friend ReadOnly ProcAddress11 As IntPtr
Friend ReadOnly ProcAddress12 As IntPtr

Friend CacheEntries As SortedArrayMap(Of String, RuleBasedFileWatcher)
Friend StringCache As SortedArrayMap(Of String, String)
Friend ImageInfoCache As SortedArrayMap(Of String, PlaceRecord)

Friend IsInitialized As Boolean
Friend IsLoaded As Boolean
Friend RetryAttempts As Integer
Friend IsBusy As Boolean
Friend IsDirty As Boolean
Friend IsLocked As Boolean
Friend IsSyncing As Boolean
Friend IsFullScreen As Boolean
Friend IsDebugMode As Boolean

End Module
