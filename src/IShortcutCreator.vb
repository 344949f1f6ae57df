''' <summary>
''' Takes paths, targets and titles as SortedFastList, plus a string property map.
''' </summary>
Friend Interface IShortcutCreator
    Sub CreateShortcut(paths As SortedFastList(Of String), targets As SortedFastList(Of String), titles As SortedFastList(Of String), properties As SortedArrayMap(Of String, String))
End Interface
