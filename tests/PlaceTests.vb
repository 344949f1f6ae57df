Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

' The place window as the main window opens it (PlaceSorter.Open on a PlaceRecord), its
' tiles following the folder (FileChangeTracker → CreateShortcut), and the rules the tiles rest on:
' the sort keys, the default name and the folder tile's count and mosaic.
Public Class PlaceTests

    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "place" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Sub SaveImage(ByVal file As String, ByVal w As Integer, ByVal h As Integer)
        Using picture As New Drawing.Bitmap(w, h)
            Using gr As Drawing.Graphics = Drawing.Graphics.FromImage(picture)
                gr.Clear(Drawing.Color.SteelBlue)
            End Using
            Using stream As New FileStream(file, FileMode.Create)
                picture.Save(stream, Drawing.Imaging.ImageFormat.Png)
            End Using
        End Using
    End Sub

    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 10000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            If condition() Then Return True
            Thread.Sleep(50)
        Loop While watch.ElapsedMilliseconds < ms
        Return condition()
    End Function

    ' The names of the tiles in the window's display order.
    Private Shared Function Shown(ByVal window As PlaceSorter) As String()
        Dim order As Object = GetType(PlaceSorter).GetField("_order", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window)
        Dim keys() As Integer = DirectCast(order.GetType().GetField("_items", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(order), Integer())
        Dim count As Integer = window.Items.Count
        Return keys.Take(count).Select(Function(k) window.Items.KeyIndex(k).CHJ).ToArray()
    End Function

    Private Shared Function Tile(ByVal window As PlaceSorter, ByVal name As String) As Record
        Return window.Items.Values.Take(window.Items.Count).FirstOrDefault(Function(r) r IsNot Nothing AndAlso r.CHJ = name)
    End Function

    ' The open form of type T, if one is open; the places' threads add and remove theirs meanwhile.
    Private Shared Function OpenForm(Of T As Form)() As T
        SyncLock Application.OpenForms
            Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
        End SyncLock
    End Function

    ' A left click (WM_LBUTTONDOWN, WM_LBUTTONUP) on the window's first tile, delivered on its
    ' thread as its loop does; called on that thread.
    Private Shared Sub ClickFirstTile(ByVal window As PlaceSorter)
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim tileBounds As MethodInfo = GetType(PlaceSorter).GetMethod("TileBounds", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim at As Drawing.Point = DirectCast(tileBounds.Invoke(window, New Object() {0}), Drawing.Rectangle).Location + New Drawing.Size(10, 10)
        Dim lParam As New IntPtr(at.Y << 16 Or at.X)
        wndProc.Invoke(window, New Object() {Message.Create(window.Handle, &H201, New IntPtr(1), lParam)})
        wndProc.Invoke(window, New Object() {Message.Create(window.Handle, &H202, IntPtr.Zero, lParam)})
    End Sub

    ' Opens the window of a place on folder with a stored sort key (0, folder order, is the default),
    ' as the main window does.
    Private Shared Function OpenPlace(ByVal folder As String, ByVal sortKey As Integer) As PlaceRecord
        Dim record As New PlaceRecord(HashUtil.CompactHash(folder), folder)
        AppConfig.Database.SetValue(Of Integer)("sort_" & record.id, sortKey)
        SyncLock AppConfig.ImageInfoCache
            AppConfig.ImageInfoCache.Add(record.id, record)
        End SyncLock
        PlaceRecord.sz = PlaceWindowBase._activeCount + 1
        PlaceSorter.Open(record)
        Return record
    End Function

    Private Shared Sub ClosePlace(ByVal record As PlaceRecord)
        Dim window As PlaceSorter = record.ZC
        window.BeginInvoke(New MethodInvoker(AddressOf window.Close))
        ' A window not yet gone keeps its place: one still loading (a slow test) lays itself out
        ' among the places before it closes, and finds none but itself.
        If Not WaitFor(Function() record.ZC Is Nothing, 5000) Then Return
        SyncLock AppConfig.ImageInfoCache
            AppConfig.ImageInfoCache.Remove(record.id)
        End SyncLock
    End Sub

    ' A rename as mv -f does it: onto a taken name, replacing the file under it.
    Private Declare Ansi Function rename Lib "libc" (ByVal oldPath As String, ByVal newPath As String) As Integer

    ' A place opens its window on its own thread, one tile a file or folder in the stored
    ' order (here by name, descending), the folder tile with its count and mosaic; a file made,
    ' renamed and deleted from outside is followed within seconds.
    <Fact>
    Public Sub PlaceWindowShowsItsFolderAndFollowsChangesFromOutside()
        Init()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "a.txt"), "a")
        SaveImage(Path.Combine(folder, "b.png"), 40, 30)
        Directory.CreateDirectory(Path.Combine(folder, "Sub"))
        SaveImage(Path.Combine(folder, "Sub", "p1.png"), 200, 100)
        File.WriteAllText(Path.Combine(folder, "Sub", "n.txt"), "n")
        Dim record As PlaceRecord = OpenPlace(folder, -1), window As PlaceSorter = record.ZC
        Try
            Assert.True(WaitFor(Function() window.IsHandleCreated AndAlso window.Items.Count = 3), "tiles")
            Assert.Equal(New String() {"Sub", "b.png", "a.txt"}, Shown(window))
            Dim folderTile As Record = Tile(window, "Sub")
            Assert.True(WaitFor(Function() folderTile.J1 = 2UI AndAlso folderTile.iM >= 2), "count and mosaic")

            File.WriteAllText(Path.Combine(folder, "c.txt"), "c")
            File.Move(Path.Combine(folder, "a.txt"), Path.Combine(folder, "z.txt"))
            File.Delete(Path.Combine(folder, "b.png"))
            Assert.True(WaitFor(Function() String.Join("|", Shown(window)) = "z.txt|Sub|c.txt"), String.Join("|", Shown(window)))
        Finally
            ClosePlace(record)
        End Try
    End Sub

    ' A rename onto a taken name from the window's own rename (ShellFileOps.Rename) is refused,
    ' as by Windows' shell, and both files stay; one from outside replaces the file under the name and
    ' leaves one tile of it; a hidden file made while the place is open gets no tile, as at load.
    <Fact>
    Public Sub RenamesOntoTakenNamesAndHiddenFilesLeaveTheTilesOfALoad()
        Init()
        Dim folder As String = NewFolder()
        For Each name As String In {"m1.txt", "m2.txt", "x1.txt", "x2.txt"}
            File.WriteAllText(Path.Combine(folder, name), name)
        Next
        Dim record As PlaceRecord = OpenPlace(folder, 1), window As PlaceSorter = record.ZC
        Try
            Assert.True(WaitFor(Function() window.IsHandleCreated AndAlso window.Items.Count = 4), "tiles")
            Thread.Sleep(500)   ' the folder watcher starts on a worker of its own
            ShellFileOps.Rename(folder & "\m1.txt", folder & "\m2.txt", False, False)
            Assert.Equal("m1.txt", File.ReadAllText(Path.Combine(folder, "m1.txt")))
            Assert.Equal("m2.txt", File.ReadAllText(Path.Combine(folder, "m2.txt")))
            Assert.Equal(0, rename(Path.Combine(folder, "x1.txt"), Path.Combine(folder, "x2.txt")))
            File.WriteAllText(Path.Combine(folder, ".hidden_note.txt"), "h")
            File.WriteAllText(Path.Combine(folder, "z.txt"), "z")
            Assert.True(WaitFor(Function() String.Join("|", Shown(window)) = "m1.txt|m2.txt|x2.txt|z.txt"), String.Join("|", Shown(window)))
        Finally
            ClosePlace(record)
        End Try
    End Sub

    ' A place whose stored key is similarity (10) is sorted by similarity when it loads, in the
    ' order that choosing it gives; choosing folder order (0) then gives the folder's order at once.
    <Fact>
    Public Sub StoredSimilarityAppliesAtLoadAndFolderOrderAtOnce()
        Init()
        Dim folder As String = NewFolder()
        For Each name As String In {"apple_pie", "zebra_run", "apple_tart", "zebra_walk", "mango_cake", "mango_drink"}
            File.WriteAllText(Path.Combine(folder, name & ".txt"), name.Replace("_", " "))
        Next
        Dim listed() As String = New DirectoryInfo(folder).GetFileSystemInfos().Select(Function(f) f.Name).ToArray()
        Dim record As PlaceRecord = OpenPlace(folder, 10), window As PlaceSorter = record.ZC
        Dim sortBy As MethodInfo = GetType(PlaceSorter).GetMethod("SetSort", BindingFlags.NonPublic Or BindingFlags.Instance)
        Try
            Assert.True(WaitFor(Function() window.IsHandleCreated AndAlso window.Items.Count = 6 AndAlso Not Shown(window).SequenceEqual(listed)), "sorted at load")
            Dim atLoad() As String = Shown(window)
            window.Invoke(New MethodInvoker(Sub() sortBy.Invoke(window, New Object() {10, False})))
            Assert.Equal(atLoad, Shown(window))
            window.Invoke(New MethodInvoker(Sub() sortBy.Invoke(window, New Object() {0, False})))
            Assert.Equal(listed, Shown(window))
        Finally
            ClosePlace(record)
        End Try
    End Sub

    ' While a place's similarity dialog shows (at start, as the other places open), only that
    ' place takes no input; another place, a window of another thread, stays enabled.
    <Fact>
    Public Sub SimilarityDialogDisablesOnlyItsOwnPlace()
        Init()
        Dim other As PlaceRecord = OpenPlace(NewFolder(), 0), folder As String = NewFolder()
        For index As Integer = 1 To 30
            File.WriteAllText(Path.Combine(folder, index & ".txt"), "word " & index)
        Next
        Dim record As PlaceRecord = OpenPlace(folder, 10)
        Dim isEnabled As MethodInfo = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("IsEnabled", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim enabled As Func(Of PlaceRecord, Boolean) = Function(place) CBool(isEnabled.Invoke(Nothing, New Object() {place.ZC.Handle}))
        Try
            Assert.True(WaitFor(Function() other.ZC.IsHandleCreated), "other place shown")
            Assert.True(WaitFor(Function() OpenForm(Of dialogSorting)() IsNot Nothing), "dialog shown")
            Assert.False(enabled(record))
            Assert.True(enabled(other))
        Finally
            ClosePlace(record) : ClosePlace(other)
        End Try
    End Sub

    ' Mono still hands a disabled window its mouse messages; a click on a tile of the place under
    ' its similarity dialog, delivered on the place's thread as its loop does, selects nothing, as
    ' on Windows. Once the dialog has closed, the place has the keys again and the same click selects
    ' the tile.
    <Fact>
    Public Sub SimilarityDialogKeepsClicksFromItsOwnPlace()
        Init()
        Dim folder As String = NewFolder()
        For index As Integer = 1 To 400
            File.WriteAllText(Path.Combine(folder, index & ".txt"), "word " & index & " other " & (index Mod 7))
        Next
        Dim record As PlaceRecord = OpenPlace(folder, 10), window As PlaceSorter = record.ZC
        Dim isEnabled As MethodInfo = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("IsEnabled", BindingFlags.Static Or BindingFlags.NonPublic)
        ' A click on the first tile; True when the place was under its dialog.
        Dim click As Func(Of Boolean) = Function()
                                            Dim disabled As Boolean
                                            window.Invoke(New MethodInvoker(Sub()
                                                                                disabled = Not CBool(isEnabled.Invoke(Nothing, New Object() {window.Handle}))
                                                                                ClickFirstTile(window)
                                                                            End Sub))
                                            Return disabled
                                        End Function
        Try
            Assert.True(WaitFor(Function() window.IsHandleCreated AndAlso Not CBool(isEnabled.Invoke(Nothing, New Object() {window.Handle}))), "dialog shown")
            Assert.True(click(), "under its dialog")
            Assert.Equal(-1, window.Z2fc)
            Assert.True(WaitFor(Function() CBool(isEnabled.Invoke(Nothing, New Object() {window.Handle})), 60000), "dialog closed")
            Assert.True(WaitFor(Function() window.Focused), "place has the keys")
            Assert.False(click())
            Assert.NotEqual(-1, window.Z2fc)
        Finally
            ClosePlace(record)
        End Try
    End Sub

    ' A place clicked while another place's similarity dialog shows keeps the keys when that
    ' dialog closes by itself, as on Windows: the sorted place does not take them back.
    <Fact>
    Public Sub SimilarityDialogLeavesTheKeysWithAPlaceClickedMeanwhile()
        Init()
        Dim folder As String = NewFolder(), otherFolder As String = NewFolder()
        For index As Integer = 1 To 400
            File.WriteAllText(Path.Combine(folder, index & ".txt"), "word " & index & " other " & (index Mod 7))
        Next
        File.WriteAllText(Path.Combine(otherFolder, "d1.txt"), "d1")
        Dim otherRecord As PlaceRecord = OpenPlace(otherFolder, 0), other As PlaceSorter = otherRecord.ZC, record As PlaceRecord = Nothing
        Dim dialog As Func(Of dialogSorting) = AddressOf OpenForm(Of dialogSorting)
        Try
            Assert.True(WaitFor(Function() other.IsHandleCreated AndAlso other.Items.Count = 1), "tile")
            record = OpenPlace(folder, 10)
            Assert.True(WaitFor(Function() dialog() IsNot Nothing AndAlso dialog().ContainsFocus), "dialog has the keys")
            other.Invoke(New MethodInvoker(Sub() ClickFirstTile(other)))
            Assert.True(other.Focused, "clicked place has the keys")
            Assert.True(WaitFor(Function() dialog() Is Nothing, 60000), "dialog closed")
            Assert.False(WaitFor(Function() record.ZC.Focused, 2000), "sorted place took the keys")
            Assert.True(other.Focused)
        Finally
            ClosePlace(otherRecord)
            If record IsNot Nothing Then ClosePlace(record)
        End Try
    End Sub

    ' The rename box closed with Esc gives the place the keyboard again, so its keys act with no
    ' click (the box's caller asks for the place's foreground, as F2 on a tile does); so does the
    ' place's rename dialog, opened by a double-click on its header.
    <Fact>
    Public Sub RenameBoxAndDialogClosedWithEscGiveThePlaceItsKeysAgain()
        Init()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "a.txt"), "a")
        Dim record As PlaceRecord = OpenPlace(folder, 0)
        Dim window As PlaceSorter = record.ZC
        Dim box As Func(Of Form) = Function()
                                       SyncLock Application.OpenForms
                                           Return Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "RenameForm")
                                       End SyncLock
                                   End Function
        Try
            Assert.True(WaitFor(Function() window.IsHandleCreated AndAlso window.Items.Count = 1), "tile")
            ' The box blocks its caller until it closes.
            Dim caller As New Thread(Sub()
                                         Dim dialog As New dialogRenameElement() With {.ResultName = "a.txt"}
                                         dialog.ShowDialog(window.Handle, New Drawing.Rectangle(100, 100, 120, 20))
                                     End Sub)
            caller.Start()
            Assert.True(WaitFor(Function() box() IsNot Nothing AndAlso box().ContainsFocus AndAlso Not window.Focused), "box has the keys")
            ' Esc reaches the box's text box as a posted key (WM_KEYDOWN, VK_ESCAPE).
            API.PostMessage(box().Controls(0).Handle, &H100UI, New IntPtr(Keys.Escape), IntPtr.Zero)
            Assert.True(caller.Join(10000), "box closed")
            Assert.True(WaitFor(Function() window.Focused), "place has the keys")
            API.PostMessage(window.Handle, &H203UI, New IntPtr(1), New IntPtr(5 << 16 Or 20))
            API.PostMessage(window.Handle, &H202UI, IntPtr.Zero, New IntPtr(5 << 16 Or 20))
            Dim renameDialog As Func(Of dialogRenameContainer) = AddressOf OpenForm(Of dialogRenameContainer)
            Assert.True(WaitFor(Function() renameDialog() IsNot Nothing AndAlso renameDialog().ContainsFocus), "dialog has the keys")
            API.PostMessage(renameDialog().NameBox.Handle, &H100UI, New IntPtr(Keys.Escape), IntPtr.Zero)
            Assert.True(WaitFor(Function() renameDialog() Is Nothing AndAlso window.Focused), "place has the keys after its dialog")
        Finally
            ClosePlace(record)
        End Try
    End Sub

    ' Files dropped on the window (DragEnter then DragDrop with FileDrop paths, as Windows Forms
    ' delivers a drop) are copied into the place's folder, and their tile appears.
    <Fact>
    Public Sub FileDroppedOnTheWindowIsCopiedIn()
        Init()
        Dim folder As String = NewFolder(), outside As String = NewFolder()
        Dim dropped As String = Path.Combine(outside, "dropped.txt")
        File.WriteAllText(dropped, "d")
        Dim record As PlaceRecord = OpenPlace(folder, 0), window As PlaceSorter = record.ZC
        Try
            Assert.True(WaitFor(Function() window.IsHandleCreated AndAlso window.Bounds.Width > 0), "shown")
            Thread.Sleep(500)   ' the folder watcher starts on a worker of its own
            Dim target As IDropTarget = window
            Dim data As New DataObject(DataFormats.FileDrop, New String() {dropped})
            window.Invoke(New MethodInvoker(Sub()
                                                Dim e As New DragEventArgs(data, 0, 10, 10, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)
                                                target.OnDragEnter(e)
                                                target.OnDragDrop(New DragEventArgs(data, 0, 10, 10, e.AllowedEffect, e.Effect))
                                            End Sub))
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(folder, "dropped.txt")) AndAlso Tile(window, "dropped.txt") IsNot Nothing), "copied in")
            Assert.True(File.Exists(dropped))
        Finally
            ClosePlace(record)
        End Try
    End Sub

    ' The sort keys (dcs 1 to 9) each order by their own value and fall back to the name, which
    ' compares numbers by value and ignores case.
    <Fact>
    Public Sub TileKeysOrderByTheirValueThenByName()
        Init()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "File10.txt"), "1234567890")
        File.WriteAllText(Path.Combine(folder, "file2.txt"), "12")
        File.WriteAllText(Path.Combine(folder, "b.doc"), "12")
        Directory.CreateDirectory(Path.Combine(folder, "z"))
        Dim make As Func(Of String, Record) = Function(name)
                                                  Dim isFolder As Boolean = Directory.Exists(Path.Combine(folder, name))
                                                  Dim r As Record = If(isFolder, New fini_directory(), New Record(0UI, 0))
                                                  r.SetPath(folder & "\" & name, isFolder)
                                                  Return r
                                              End Function
        Dim ten As Record = make("File10.txt"), two As Record = make("file2.txt"), doc As Record = make("b.doc"), sub1 As Record = make("z")
        Assert.True(two.szN(ten) < 0 AndAlso ten.szN(two) > 0)       ' 2 before 10, case aside
        Assert.True(doc.szS(two) < 0 AndAlso two.szS(ten) < 0)       ' same size: by name
        Assert.True(doc.szE(ten) < 0 AndAlso two.szE(ten) < 0)       ' DOC before TXT, then by name
        Assert.True(sub1.szF(doc) < 0 AndAlso doc.szF(sub1) > 0)     ' folders first
        Assert.True(ten.szR(two) < 0)                                ' as written: "F" before "f"
        two.mmm()
        Assert.True(ten.szU(two) < 0)                                ' opened last sorts last
    End Sub

    ' zqr: a place's default name is the last part of its folder.
    <Fact>
    Public Sub DefaultPlaceNameIsTheFoldersLastPart()
        Assert.Equal("Games", PlaceSorter.zqr("C:\Users\Ann\Games"))
        Assert.Equal("Games", PlaceSorter.zqr("C:\Users\Ann\Games\"))
        Assert.Equal("D:", PlaceSorter.zqr("D:\"))
        Assert.Equal("place", PlaceSorter.zqr("/tmp/x/place"))
        Assert.Equal(String.Empty, PlaceSorter.zqr(Nothing))
    End Sub

    ' The folder tile: the recursive count takes in subfolders; an empty folder has no mosaic; one
    ' with files gets its mosaic drawn as made (state 2). With plain watching (not "eds") a file
    ' that leaves count and size alike, an empty file and a file with content are all followed,
    ' and the tile stays readable.
    <Fact>
    Public Sub FolderTileCountsAndMosaicFollowTheFolder()
        Init()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "f1.txt"), "1")
        SaveImage(Path.Combine(folder, "f2.png"), 30, 30)
        Directory.CreateDirectory(Path.Combine(folder, "deeper"))
        File.WriteAllText(Path.Combine(folder, "deeper", "g1.txt"), "g")
        Dim count As UInteger, size As ULong
        Assert.False(NativeFileEnumerator.CountFilesRecursive(folder, count, size))
        Assert.Equal(3UI, count)
        ' Two subfolders: the first one entered stands for both, the top level's files count once.
        Dim two As String = NewFolder()
        File.WriteAllText(Path.Combine(two, "f1.txt"), "1") : File.WriteAllText(Path.Combine(two, "f2.txt"), "2")
        For Each name As String In {"a", "b"}
            Directory.CreateDirectory(Path.Combine(two, name)) : File.WriteAllText(Path.Combine(two, name, "g.txt"), "g")
        Next
        count = 0
        Assert.True(NativeFileEnumerator.CountFilesRecursive(two, count, size))
        Assert.Equal(4UI, count)

        Dim owner As New PlaceSorter(New PlaceRecord(HashUtil.CompactHash(folder), folder))
        Dim empty As New fini_directory() With {.CT = owner}
        Directory.CreateDirectory(Path.Combine(folder, "empty"))
        empty.SetPath(folder & "\empty", True)
        Assert.False(empty.LoadFromPath())
        Assert.Equal(0, empty.iM)

        Dim locked As Boolean = AppConfig.IsLocked
        AppConfig.IsLocked = False
        Dim tile As New fini_directory() With {.CT = owner}, share As New fini_directory() With {.CT = owner}
        Try
            tile.SetPath(folder & "\deeper", True)
            Assert.True(tile.LoadFromPath())
            Assert.Equal(2, tile.iM)
            Assert.True(WaitFor(Function() tile.J1 = 1UI), "first count")
            Thread.Sleep(300)
            File.SetLastWriteTimeUtc(Path.Combine(folder, "deeper", "g1.txt"), DateTime.UtcNow.AddMinutes(-5))
            Thread.Sleep(2600)
            File.WriteAllText(Path.Combine(folder, "deeper", "empty.txt"), "")
            Assert.True(WaitFor(Function() tile.J1 = 2UI), "empty file")
            File.WriteAllText(Path.Combine(folder, "deeper", "g2.txt"), "gg")
            Assert.True(WaitFor(Function() tile.J1 = 3UI), "file with content")
            Dim reader As Task = Task.Run(Sub()
                                              tile.aR() : tile.rR()
                                          End Sub)
            Assert.True(reader.Wait(2000), "readable")
            tile.Dispose()
            Assert.True(WaitFor(Function() tile.iM = 0 AndAlso tile.CFW Is Nothing), "released")

            ' A share's folder ("//" first) is watched through session changes; one that comes while
            ' the share is there leaves the tile to be released as before.
            share.SetPath("/" & folder & "\deeper", True)
            Assert.True(share.LoadFromPath())
            Assert.True(WaitFor(Function() share.J1 = 3UI), "share counted")
            Thread.Sleep(300)
            SystemMonitor.RaiseSessionChanged()
            share.Dispose()
            Assert.True(WaitFor(Function() share.iM = 0 AndAlso share.CFW Is Nothing), "share released")
        Finally
            AppConfig.IsLocked = locked
            tile.Dispose() : empty.Dispose() : share.Dispose()
        End Try
    End Sub
    ' A folder tile's watcher draws the text page of a changed file under the tile's gate, while
    ' the place paints the tile under the paint lock: a paint waiting for the gate gives the paint
    ' lock back, so the page is drawn and neither waits for ever.
    <Fact>
    Public Sub PaintWaitingForAFolderTileLetsItsTextPageBeDrawn()
        Init()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(folder, "Sub"))
        File.WriteAllText(Path.Combine(folder, "Sub", "n.txt"), "n")
        Dim record As PlaceRecord = OpenPlace(folder, 0), window As PlaceSorter = record.ZC
        Try
            Assert.True(WaitFor(Function() window.IsHandleCreated AndAlso window.Items.Count = 1), "tile")
            Dim folderTile As Record = Tile(window, "Sub")
            Assert.True(WaitFor(Function() folderTile.J1 = 1UI AndAlso folderTile.iM >= 2), "count and mosaic")
            Dim gate As Object = GetType(Record).GetField("_gate", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(folderTile)
            Dim state As FieldInfo = gate.GetType().GetField("_state", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim page As Task(Of Drawing.Image) = Nothing
            folderTile.aRW()
            Try
                window.BeginInvoke(New MethodInvoker(AddressOf window.Refresh))
                ' A reader waiting at the gate: the place's paint.
                Assert.True(WaitFor(Function() CInt(state.GetValue(gate)) > Integer.MinValue), "paint waiting")
                page = Task.Run(Function() TXT.RenderTextPage("more", 100, 141))
                Assert.True(page.Wait(5000), "text page drawn")
            Finally
                folderTile.rRW()
            End Try
            page.Result.Dispose()
        Finally
            ClosePlace(record)
        End Try
    End Sub
    ' A folder tile of images opens the image viewer on the folder's images through the
    ' window's own open (double-click, Enter), also once its watcher runs with "eds" (the change
    ' records), whose start gave back a use twice, so the tile never opened again.
    <Fact>
    Public Sub FolderTileOfImagesOpensTheViewerOnItsImages()
        Init()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(folder, "Pics"))
        SaveImage(Path.Combine(folder, "Pics", "a.png"), 60, 40)
        SaveImage(Path.Combine(folder, "Pics", "b.png"), 60, 40)
        Dim locked As Boolean = AppConfig.IsLocked
        AppConfig.IsLocked = True
        Dim record As PlaceRecord = OpenPlace(folder, 0), window As PlaceSorter = record.ZC
        Dim viewerField As FieldInfo = GetType(fini_directory).GetField("_viewer", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim pics As Record = Nothing, viewer As Form = Nothing
        Try
            Assert.True(WaitFor(Function() window.IsHandleCreated AndAlso Tile(window, "Pics") IsNot Nothing), "tile")
            pics = Tile(window, "Pics")
            Assert.True(WaitFor(Function() pics.J1 = 2UI AndAlso pics.Q5 = 4UI AndAlso pics.CFQ), "count and kind")
            Thread.Sleep(500)   ' the watcher starts after the count
            Dim open As MethodInfo = GetType(PlaceSorter).GetMethod("OpenItem", BindingFlags.NonPublic Or BindingFlags.Instance)
            window.Invoke(New MethodInvoker(Sub() open.Invoke(window, New Object() {pics, False})))
            Assert.True(WaitFor(Function() viewerField.GetValue(pics) IsNot Nothing AndAlso DirectCast(viewerField.GetValue(pics), Form).IsHandleCreated), "viewer")
            viewer = DirectCast(viewerField.GetValue(pics), Form)
            Dim files As SortedFastList(Of String) = DirectCast(GetType(windowImageViewer).GetField("_files", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(viewer), SortedFastList(Of String))
            Assert.Equal(2, files.Count)
        Finally
            AppConfig.IsLocked = locked
            If viewer IsNot Nothing Then viewer.BeginInvoke(New MethodInvoker(AddressOf viewer.Close))
            WaitFor(Function() pics Is Nothing OrElse viewerField.GetValue(pics) Is Nothing, 5000)
            ClosePlace(record)
        End Try
    End Sub
End Class
