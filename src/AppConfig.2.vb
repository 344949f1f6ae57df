Partial Friend Module AppConfig

' -------------------------------------------------------------
' Resouces
' -------------------------------------------------------------

Friend Database As lib_database, MusicTags As lib_tags_music, ActiveFlags As Byte

''' <summary>
''' The comma continuation declares three shared, mutable module fields.
''' </summary>
Friend ActiveName As String, ItemCount As Integer,
 Priority As Integer

''' <summary>
''' These ReadOnly fields have no initializer here, so they hold whatever the rest of AppConfig
''' assigns, or zero.
''' </summary>
Friend ReadOnly NativeInfo As API.HandleHolder
Friend ReadOnly ProcAddress1 As IntPtr
Friend ReadOnly ProcAddress2 As IntPtr
Friend ReadOnly ProcAddress3 As IntPtr
Friend ReadOnly ProcAddress4 As IntPtr
Friend ReadOnly ProcAddress5 As IntPtr
Friend ReadOnly ProcAddress6 As IntPtr
Friend ReadOnly ProcAddress7 As IntPtr
Friend ReadOnly ProcAddress8 As IntPtr
Friend ReadOnly ProcAddress9 As IntPtr
Friend ReadOnly ProcAddress10 As IntPtr
''' <summary>
''' Byte count given to GlobalAlloc for the path buffers in lib_shortcut.TryLoadValue.
''' </summary>
Friend ReadOnly PathBufferBytes As IntPtr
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
