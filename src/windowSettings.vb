' Runs the settings popup that lists desktop places and file rules in one categorized list, lets
' the user add, edit and remove them, and packs a theme folder into one XML file. OnShown fills
' the list from the cached place records and watcher rules. Each row it or the add methods create
' also goes into _iconQueue, which a low-priority worker running LoadIcons drains to attach
' thumbnails; both threads take the Monitor lock on _iconQueue and on ItemList.Categories around
' their changes. Changes are written to AppConfig.Database and passed to Startup.ActiveWindow
' through CN6 or LoadRules so they take effect at once. The window closes when it loses focus
' unless _dialogOpen is set, so each handler that opens a dialog sets it first and clears it in
' Finally.
Imports System.IO
Imports System.Threading

Partial Friend NotInheritable Class windowSettings

    ''' <summary>
    ''' WithEvents lets the Handles clauses on the Click handlers below bind to these menu items.
    ''' </summary>
    Private WithEvents AddPlaceMenuItem As MenuItem
    Private WithEvents AddRuleMenuItem As MenuItem
    Private WithEvents RemovePlaceMenuItem As MenuItem
    Private WithEvents RemoveRuleMenuItem As MenuItem
    Private WithEvents PlacePropertiesMenuItem As MenuItem
    Private WithEvents EditRuleMenuItem As MenuItem
    Private WithEvents UpdatesMenuItem As MenuItem
    Private WithEvents PackThemeMenuItem As MenuItem
    Private WithEvents RelativePathsMenuItem As MenuItem
    Private WithEvents PortabilityMenuItem As MenuItem
    Private WithEvents ClearCacheMenuItem As MenuItem
    Private WithEvents AdvancedSettingsMenuItem As MenuItem
    Private WithEvents WindowOptionMenuItem As MenuItem
    Private _separatorItem As MenuItem
    Private _separatorItem1 As MenuItem
    Private _separatorItem2 As MenuItem
    Private _separatorItem3 As MenuItem
    Private _separatorItem4 As MenuItem
    Private _separatorItem5 As MenuItem
    Private _separatorItem6 As MenuItem
    Private _separatorItem7 As MenuItem
    ''' <summary>
    ''' Popups picked by ShowItemMenu and ShowMenuAt: _addMenu when no row is selected, _placeMenu
    ''' or _ruleMenu for a selected row of that category, and _optionsMenu for MenuButton.
    ''' OnShutdown disposes all four and sets them to Nothing.
    ''' </summary>
    Private _addMenu As Controls.ContextMenu
    Private _placeMenu As Controls.ContextMenu
    Private _ruleMenu As Controls.ContextMenu
    Private _optionsMenu As Controls.ContextMenu
    ''' <summary>
    ''' At most one of these is True at a time. ItemList_CategorySelected and
    ''' ItemList_SelectionCleared keep them in step with which of PropertiesButton and FilterButton
    ''' is visible, and ShowItemMenu and RemoveSelected branch on them.
    ''' </summary>
    Private _placeSelected, _ruleSelected As Boolean
    ''' <summary>
    ''' True while a modal dialog or message box from this window is up, so OnDeactivate does not
    ''' close the window when focus moves to that dialog.
    ''' </summary>
    Private _dialogOpen As Boolean
    ''' <summary>
    ''' Makes OnShown fill the list and start the worker only the first time the window is shown.
    ''' </summary>
    Private _shownOnce As Boolean
    ''' <summary>
    ''' Cached copy of WindowOptionMenuItem.Checked. It is refreshed from Startup.ActiveWindow.aa
    ''' each time MenuButton opens the options menu, and WindowOptionMenuItem_Click sends its
    ''' inverse to COT.
    ''' </summary>
    Private _windowOptionChecked As Boolean
    ''' <summary>
    ''' Key for the next list row in either category. It only grows, so ids stay unique after rows
    ''' are removed, and LoadIcons can still find a row by the id it was queued with.
    ''' </summary>
    Private _nextItemId As Integer
    ''' <summary>
    ''' Runs LoadIcons on its own thread at the lowest priority, started once from OnShown and
    ''' stopped from OnShutdown.
    ''' </summary>
    Private _iconLoader As InvokerThread
    ''' <summary>
    ''' Holds (row id, category, path) entries waiting for thumbnails. The same object is the lock
    ''' and wait target shared by the UI thread and the LoadIcons worker.
    ''' </summary>
    Private _iconQueue As ParallelStack(Of Integer, String, String)
    ''' <summary>
    ''' Invoked on the UI thread by LoadIcons after a quiet spell in which new icons were attached.
    ''' </summary>
    Private _iconsLoadedCallback As MethodInvoker
    ''' <summary>
    ''' _openFolderOnStart makes OnShown post AddPlace(0). _rulesChanged and _placesChanged record
    ''' that this window changed the stored rules or places.
    ''' </summary>
    Friend _openFolderOnStart, _rulesChanged, _placesChanged As Boolean
    ''' <summary>
    ''' What RefreshWindow invokes on the UI thread when SystemMonitor raises AeroStateChanged.
    ''' </summary>
    Private _refreshCallback As MethodInvoker
    Private Const LargeSpacing As Integer = 20
    Private Const SmallSpacing As Integer = 12

    ''' <summary>
    ''' Handles two messages itself. WM_SETCURSOR always gets the arrow cursor and is not passed on.
    ''' WM_NCCALCSIZE is swallowed when OsVersionIndex is 6 and composition is on, which is the same
    ''' case in which PositionWindow extends the frame. Every other message goes to the base
    ''' WndProc.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case &H20 ' WM_SETCURSOR
                ' Returning without calling MyBase keeps default handling from setting a different
                ' cursor over any part of the window.
                API.SetCursor(SystemMonitor.ArrowCursor)
            Case &H83 ' WM_NCCALCSIZE
                ' Outside the one case that exits here, the base class computes the nonclient area
                ' as usual.
                If SystemMonitor.OsVersionIndex = 6 Then
                    If SystemMonitor.CompositionOn Then
                        Exit Sub
                    End If
                End If
                MyBase.WndProc(m)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' The extended style is assigned rather than combined, so any extended bits chosen by
            ' the base class are dropped. The RTL value is the LTR value &H88 with extra high bits
            ' added, so both layouts keep the same base bits.
            Dim cpm As CreateParams = MyBase.CreateParams
            If Localizer.RTL Then
                cpm.ExStyle = &H500088
            Else
                cpm.ExStyle = &H88
            End If
            Return cpm
        End Get
    End Property

    ''' <summary>
    ''' Marks a place as scheduled or unscheduled from the display-time dialog. Yes sets Kind to 4,
    ''' the value AddPlaceItem gives scheduled places. No clears it to 0, but only if it was 4. Any
    ''' other result changes nothing. Errors are swallowed.
    ''' </summary>
    Private Sub ShowPlaceProperties() Handles PropertiesButton.Click
        ' Finally resets the flag even when the empty Catch swallows an error from the dialog.
        _dialogOpen = True
        Try
            ' Works only when the list reports a selection. The selected item is assumed to be a
            ' place, because its Tag is read as the place id string.
            If ItemList.HasSelection() Then
                Dim det As Controls.CategorizedListview.ListItem = ItemList.SelectedItem
                Using dlo As New dialogPlaceTime(CStr(det.Tag))
                    ' The place title is cut to 100 characters before the translated suffix is
                    ' added, so a long name cannot push the suffix out of the caption.
                    dlo.Text = TextTruncator.TruncateText(det.Title, 100) + " " + Localizer.Translate("Display Properties")
                    Select Case dlo.ShowDialog(Me)
                        Case Windows.Forms.DialogResult.Yes
                            ' Yes marks the places as changed even when Kind was already 4. No
                            ' marks them only when it actually clears a 4. The row is redrawn only
                            ' when Kind changes.
                            _placesChanged = True
                            If det.Kind <> 4 Then
                                det.Kind = 4
                                ItemList.RedrawSelected()
                            End If
                        Case Windows.Forms.DialogResult.No
                            If det.Kind = 4 Then
                                det.Kind = 0
                                _placesChanged = True
                                ItemList.RedrawSelected()
                            End If
                    End Select
                    ' A change shows at once: the main window tests the places' conditions again.
                    If dlo.DialogResult <> Windows.Forms.DialogResult.Cancel Then Startup.ActiveWindow.CN6()
                End Using
            End If
        Catch
        Finally
            _dialogOpen = False
        End Try
    End Sub

    Private Sub PlacePropertiesMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles PlacePropertiesMenuItem.Click
        ShowPlaceProperties()
    End Sub

    ''' <summary>
    ''' The comparison is an exact, case-sensitive String.Equals on Info. Callers must first convert
    ''' the path to the same form (Z5a when relative paths are on), or duplicates slip through.
    ''' </summary>
    Private Function IsPlaceListed(ByVal location As String) As Boolean
        ' Linear scan over every place row, so each call costs time in proportion to the number of
        ' places.
        For Each ct As Controls.CategorizedListview.ListItem In ItemList.Categories("Places").Values
            If ct.Info.Equals(location) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Lets the user pick a folder and adds it as a place of the given kind. When
    ''' AppConfig.IsLoaded is on, the path is converted with Z5a first, which matches the form
    ''' AddPlaceItem stores in Info, so IsPlaceListed compares like with like. The row id is
    ''' HashUtil.CompactHash of that converted path.
    ''' </summary>
    Private Sub AddPlace(ByVal kind As Byte)
        _dialogOpen = True
        Try
            ' One dialog object serves every pass of the retry loop.
            Dim dlo As New dialogFolderBrowse
            dlo.Description = Localizer.Translate("Select location to be displayed on the desktop.")
            Do
                ' Passing _handle as owner keeps the browser modal to this window.
                Select Case dlo.ShowDialog(_handle)
                    Case Windows.Forms.DialogResult.OK
                        Dim location As String
                        If AppConfig.IsLoaded Then
                            location = NameHelper.Z5a(dlo.SelectedPath)
                        Else
                            location = dlo.SelectedPath
                        End If
                        ' A path that is already listed falls through to the Loop While prompt.
                        ' Yes shows the browser again, and No ends the method.
                        If Not IsPlaceListed(location) Then
                            ' The lock is held while the row is added, the list is rebuilt and the
                            ' worker is pulsed. LoadIcons can resume only after Monitor.Exit, when
                            ' the row and its queue entry are both in place.
                            Monitor.Enter(_iconQueue)
                            Try
                                ' With store True, AddPlaceItem writes the fld_ and type_ entries.
                                ' With scheduled False, the row starts with Kind 0 whatever kind
                                ' is.
                                AddPlaceItem(HashUtil.CompactHash(location), location, False, kind, True)
                                ItemList.D7()
                                Monitor.PulseAll(_iconQueue)
                            Finally
                                Monitor.Exit(_iconQueue)
                            End Try
                            ' The new place shows on the desktop at once.
                            Startup.ActiveWindow.CN6()
                            ' Exit Sub skips the Loop While test, so the duplicate prompt appears
                            ' only when the pick was already listed.
                            Exit Sub
                        End If
                    ' Cancel or any other dialog result leaves without a prompt, and Finally
                    ' clears _dialogOpen.
                    Case Else
                        Exit Sub
                End Select
            Loop While MsgBox(Localizer.Translate("Location is already displayed on the desktop.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Select other location?"), Localizer.LayoutStyle Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, Localizer.Translate("Location Already Displayed")) = MsgBoxResult.Yes
        Finally
            _dialogOpen = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds one place row and queues it for a thumbnail. Tag holds id, Info holds the display
    ''' form of the path, and Kind becomes 4 only when scheduled is True. The title comes from the
    ''' stored "name_" + id entry, or from PlaceSorter.zqr of the location when that entry is
    ''' absent. Both callers hold the _iconQueue lock, since _iconQueue.Add runs here while the
    ''' worker may be popping.
    ''' </summary>
    Private Sub AddPlaceItem(ByVal id As String, ByVal location As String, ByVal scheduled As Boolean, Optional ByVal kind As Byte = 0, Optional ByVal store As Boolean = False)
        Dim det As New Controls.CategorizedListview.ListItem(Nothing, Nothing, Nothing, 0, Nothing, Nothing)
        If AppConfig.IsLoaded Then
            det.Info = NameHelper.Z5a(location)
            det.Subtitle = API.LTR(det.Info)
        Else
            det.Info = location
            det.Subtitle = API.LTR(location)
        End If
        det.Tag = id
        If scheduled Then
            det.Kind = 4
        End If
        With AppConfig.Database
            If Not .TryGetValue(Of String)("name_" & id, det.Title) Then
                det.Title = PlaceSorter.zqr(location)
            End If
            ' The row and its queue entry share _nextItemId, which is how LoadIcons finds this row
            ' later.
            ItemList.Categories("Places").Add(_nextItemId, det)
            ' The queue receives the location as passed in, not the converted Info form.
            _iconQueue.Add(_nextItemId, "Places", location)
            ' The id advances only after both uses, so the row and its queue entry keep the same
            ' key.
            _nextItemId += 1
            ' OnShown passes store False when it loads existing records. AddPlace passes True so
            ' that a new place is persisted and _placesChanged is set.
            If store Then
                ' The stored path is location as passed in. AddPlace has already converted it with
                ' Z5a when relative paths are on.
                .SetValue(Of String)("fld_" & id, location)
                .SetValue(Of Byte)("type_" & id, kind)
                _placesChanged = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' Worker loop run by _iconLoader. It pops entries under the _iconQueue lock, builds each
    ''' thumbnail outside that lock, and attaches the image under the ItemList.Categories lock. When
    ''' the queue runs dry after at least one image was attached, it waits up to 100 ms for more
    ''' work and, if none comes, calls _iconsLoadedCallback through Invoke, so the UI is told once
    ''' per burst. It returns when _state is not 2, and any exception ends it silently.
    ''' </summary>
    Private Sub LoadIcons()
        Dim location, category As String
        Dim icn As Image
        Dim id As Integer
        Dim ct As Controls.CategorizedListview.ListItem
        Dim loaded As Boolean
        Try
            Monitor.Enter(_iconQueue)
            While True
                If _iconQueue.Pop(id, category, location) Then
                    ' The lock is released before TryCreateMosaic, so the UI thread can add or
                    ' remove queue entries while a thumbnail is built.
                    Monitor.Exit(_iconQueue)
                    ' If the row was removed while its thumbnail was being built, TryGetValue
                    ' fails and the image is not attached. ItemList.Categories is locked because the UI
                    ' thread reads the same rows.
                    If ThumbnailCache.TryCreateMosaic(location, mDPI.Px32, icn) Then
                        Monitor.Enter(ItemList.Categories)
                        If ItemList.Categories(category).TryGetValue(id, ct) Then
                            ct.icon = icn
                            loaded = True
                        End If
                        Monitor.Exit(ItemList.Categories)
                    End If
                    ' The lock is taken again before the next Pop, because every path through the
                    ' loop expects to hold it at the top.
                    Monitor.Enter(_iconQueue)
                ElseIf loaded Then
                    ' _state other than 2 ends the worker. It is checked before waiting and again
                    ' after a timed-out wait.
                    If _state <> 2 Then
                        Exit Sub
                    End If
                    ' Monitor.Wait releases _iconQueue while waiting and takes it again before
                    ' returning. A True result means a pulse came in, and the loop pops again
                    ' while still holding the lock.
                    If Not Monitor.Wait(_iconQueue, 100, False) Then
                        ' The lock is dropped before Invoke because Invoke blocks until the UI
                        ' thread runs the callback. The UI thread may itself be waiting on
                        ' _iconQueue, so holding the lock here would deadlock.
                        Monitor.Exit(_iconQueue)
                        If _state <> 2 Then
                            Exit Sub
                        End If
                        ' loaded is cleared first, so the next dry spell waits without a time
                        ' limit unless more icons are attached.
                        loaded = False
                        Invoke(_iconsLoadedCallback)
                        Monitor.Enter(_iconQueue)
                    End If
                Else
                    ' With no new icons there is nothing to report, so the worker sleeps until
                    ' OnShown, AddPlace, AddRule or EditRule pulses the queue.
                    If Not Monitor.Wait(_iconQueue, -1, False) Then
                        Exit Sub
                    End If
                End If
            End While
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets the window style for the current composition state, then fixes the window size and
    ''' places the window near the cursor, next to the rectangle returned by ZL, or in a work-area
    ''' corner, depending on OsVersionIndex and the taskbar edge. The style is written through
    ''' API.Sl32 with index -16. The frame is extended only in the OsVersionIndex 6 case with
    ''' composition on.
    ''' </summary>
    Private Sub PositionWindow()
        If SystemMonitor.OsVersionIndex = 6 Then
            If SystemMonitor.CompositionOn Then
                API.Sl32(_handle, -16, &H80C40000)
                ' If ExtendFrame fails, execution falls out of the If chain to the fallback Sl32
                ' call below, which replaces the style just set.
                If DesktopWindowManager.ExtendFrame(_handle, 1, 0, 0, 0) Then
                    GoTo Placement
                End If
            End If
        ElseIf SystemMonitor.CompositionSupported Then
            ' OsVersionIndex 1 takes this style even when composition is off.
            If SystemMonitor.CompositionOn OrElse SystemMonitor.OsVersionIndex = 1 Then
                API.Sl32(_handle, -16, &H80840000)
                GoTo Placement
            End If
        End If
        ' Fallback style for every case that did not jump to Placement.
        API.Sl32(_handle, -16, &H80800000)
Placement:
        Dim wndSize As Size = Size
        ' Pinning MinimumSize and MaximumSize to the current Size stops the window from being
        ' resized.
        MinimumSize = wndSize
        MaximumSize = wndSize
        Dim wd As Integer = wndSize.Width
        Dim hgt As Integer = wndSize.Height
        Dim workLeft, workTop, workWidth, workHeight, workRight, workBottom As Integer
        Dim scrLeft, scrTop, scrRight, scrBottom, scrWidth, scrHeight As Integer
        With SystemMonitor.CurrentLayout.PrimaryMonitor
            workLeft = .WorkLeft
            workTop = .WorkTop
            workWidth = .WorkWidth
            workHeight = .WorkHeight
            workRight = .WorkRight
            workBottom = .WorkBottom
            scrLeft = .Left
            scrTop = .Top
            scrRight = .Right
            scrBottom = .Bottom
            scrWidth = .Width
            scrHeight = .Height
        End With
        Dim taskbarSide As AnchorStyles
        ' The taskbar edge is inferred from which work-area dimension is smaller than the screen.
        ' For a 1920x1080 screen with a 1920x1040 work area starting at top 0, the result is
        ' Bottom; with the work area starting at top 40, it is Top. When the widths differ, a work
        ' area that starts at the screen's left gives Right. A work area the full size of the
        ' screen gives None.
        If scrWidth = workWidth Then
            If scrHeight = workHeight Then
                taskbarSide = AnchorStyles.None
            ElseIf scrTop = workTop Then
                taskbarSide = AnchorStyles.Bottom
            Else
                taskbarSide = AnchorStyles.Top
            End If
        Else
            If scrLeft = workLeft Then
                taskbarSide = AnchorStyles.Right
            Else
                taskbarSide = AnchorStyles.Left
            End If
        End If
        Dim ix, iy As Integer
        ' On OsVersionIndex 1 the window is placed by the cursor. Its bottom-right corner goes to
        ' the cursor for a bottom, right or absent taskbar, its top-right corner for a top
        ' taskbar, and its bottom-left corner for a left taskbar. It is then kept within the
        ' screen bounds.
        If SystemMonitor.OsVersionIndex = 1 Then
            Dim cursorPos As API.NativePoint
            ' The default placement is for a failed GetCursorPos.
            If Not API.GetCursorPos(cursorPos) Then
                GoTo DefaultPlacement
            End If
            Select Case taskbarSide
                Case AnchorStyles.None, AnchorStyles.Bottom, AnchorStyles.Right
                    ' With the cursor at (1900, 1060) and a 300x400 window, the result is (1600,
                    ' 660). Only the left and top screen edges are clamped in this case.
                    ix = cursorPos.a - wd
                    iy = cursorPos.b - hgt
                    If ix < scrLeft Then
                        ix = scrLeft
                    End If
                    ' Exit Select skips the top clamp when iy is already on screen.
                    If iy >= scrTop Then
                        Exit Select
                    End If
                    iy = scrTop
                Case AnchorStyles.Top
                    ix = cursorPos.a - wd
                    If ix < scrLeft Then
                        ix = scrLeft
                    End If
                    ' A top taskbar is clamped against the screen bottom, not workBottom.
                    If cursorPos.b <= scrBottom Then
                        iy = cursorPos.b
                    Else
                        iy = scrBottom - hgt
                    End If
                Case AnchorStyles.Left
                    iy = cursorPos.b - hgt
                    If cursorPos.a > scrRight Then
                        ix = scrRight - wd
                    Else
                        ix = cursorPos.a
                    End If
                    If iy < scrTop Then
                        iy = scrTop
                    End If
            End Select
            ' This path skips the work-area clamp below and is limited only by the screen checks
            ' above.
            GoTo SetPosition
        End If
        ' Under composition with OsVersionIndex below 6, the work area shrinks by Px8 on each
        ' side, Px16 in total per dimension. Both the corner placement and the final clamp then
        ' keep that gap from the edges.
        If SystemMonitor.CompositionOn AndAlso SystemMonitor.OsVersionIndex < 6 Then
            workLeft += mDPI.Px8
            workTop += mDPI.Px8
            workRight -= mDPI.Px8
            workBottom -= mDPI.Px8
            workWidth -= mDPI.Px16
            workHeight -= mDPI.Px16
        End If
        Dim rc As API.NativeRect
        ' Placement next to rc is used only when ZL returns True (it found the tray icon) and rc
        ' lies strictly inside the primary screen bounds. Otherwise the default corner placement is
        ' used.
        If Startup.ActiveWindow.ZL(rc) AndAlso rc.Left > scrLeft AndAlso rc.Right < scrRight AndAlso rc.Top > scrTop AndAlso rc.Bottom < scrBottom Then
            GoTo NearRect
        End If
' Corner placement: bottom-right for a bottom, right or absent taskbar, top-right for a top
' taskbar, and bottom-left for a left taskbar.
DefaultPlacement:
        Select Case taskbarSide
            Case AnchorStyles.None, AnchorStyles.Bottom
                ix = workRight - wd
                iy = workBottom - hgt
            Case AnchorStyles.Top
                ix = workRight - wd
                iy = workTop
            Case AnchorStyles.Right
                ix = workRight - wd
                iy = workBottom - hgt
            Case AnchorStyles.Left
                ix = workLeft
                iy = workBottom - hgt
        End Select
        ' Corner positions already lie inside the work area, so the clamp below is skipped.
        GoTo SetPosition
NearRect:
        ' Centres the window horizontally on rc. For rc.Left 1700, rc width 24 and window width
        ' 300, the result is 1700 + 12 - 150 = 1562.
        ix = rc.Left + (rc.Width() >> 1) - (wd >> 1)
        Select Case taskbarSide
            Case AnchorStyles.None, AnchorStyles.Bottom
                ' For a bottom or absent taskbar the window sits directly above rc. For a top
                ' taskbar it sits directly below rc.
                iy = rc.Top - hgt
            Case AnchorStyles.Top
                iy = rc.Bottom
            Case AnchorStyles.Left
                iy = rc.Top - hgt
                If rc.Right < workLeft Then
                    ' When rc lies wholly outside the work area on the taskbar side, the window
                    ' drops by Px46 from its spot above rc.
                    iy += mDPI.Px46
                End If
            Case AnchorStyles.Right
                iy = rc.Top - hgt
                If rc.Left > workRight Then
                    iy += mDPI.Px46
                End If
        End Select
        ' Keeps the window inside the possibly shrunk work area. Because of ElseIf, a window wider
        ' or taller than the area is aligned to the right or bottom edge and may extend past the
        ' left or top.
        If ix + wd > workRight Then
            ix = workRight - wd
        ElseIf ix < workLeft Then
            ix = workLeft
        End If
        If iy + hgt > workBottom Then
            iy = workBottom - hgt
        ElseIf iy < workTop Then
            iy = workTop
        End If
SetPosition:
        ' Under Mono SetWindowPos does not move a form; its own Location does.
        Location = New Point(ix, iy)
        API.SetWindowPos(_handle, IntPtr.Zero, ix, iy, 0, 0, 9317UI)
    End Sub

    ''' <summary>
    ''' Public so it can be attached to SystemMonitor.AeroStateChanged. Invoke runs _refreshCallback
    ''' on the UI thread and blocks the raising thread until the callback finishes.
    ''' </summary>
    Public Sub RefreshWindow()
        Invoke(_refreshCallback)
    End Sub

    ''' <summary>
    ''' On the first show only, starts the icon worker, brings the window to the foreground, and
    ''' fills the list: one place row per cached PlaceRecord and one rule row per rule of each
    ''' RuleBasedFileWatcher. The _iconQueue lock is held across the whole fill, so the worker
    ''' cannot pop until every row exists. Any exception during the fill is swallowed, and the list
    ''' keeps whatever rows were added before it.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        If _shownOnce Then
            Exit Sub
        End If
        _shownOnce = True
        ' Whichever thread takes _iconQueue first, the worker ends up either blocked on
        ' Monitor.Enter or waiting for the pulse sent at the end, so no queued entry is missed.
        _iconLoader = New InvokerThread(New MethodInvoker(AddressOf LoadIcons))
        _iconLoader.Start(ThreadPriority.Lowest)
        API.SetForegroundWindow(_handle)
        Dim places As SortedArrayMap(Of String, PlaceRecord) = AppConfig.ImageInfoCache
        Dim watchers As SortedArrayMap(Of String, RuleBasedFileWatcher) = AppConfig.CacheEntries
        ' Locks are taken in the order _iconQueue, then places, then watchers; other code that
        ' holds several of them together has to keep that order.
        Monitor.Enter(_iconQueue)
        Try
            Dim l As Integer
            Monitor.Enter(places)
            Try
                l = places.Count
                If l > 0 Then
                    Dim records() As PlaceRecord = places.Values
                    For g As Integer = 0 To l - 1
                        Dim dt As PlaceRecord = records(g)
                        ' A record counts as scheduled when U3 or JA is set or EP is not 255, and
                        ' scheduled rows get Kind 4. store is False because these entries are
                        ' already in the cache.
                        AddPlaceItem(dt.id, dt.F3, dt.U3 OrElse dt.JA OrElse dt.EP <> 255, dt.type, False)
                    Next
                End If
            Finally
                Monitor.Exit(places)
            End Try
            Monitor.Enter(watchers)
            Try
                l = watchers.Count
                If l > 0 Then
                    Dim j As Integer = 0
                    Dim items() As RuleBasedFileWatcher = watchers.Values
                    ' The l > 0 guard keeps this Do ... Loop While, which runs its body before
                    ' testing, from indexing an empty array.
                    Do
                        With items(j).Rules
                            Dim st As Integer = .Count
                            Dim ruleKeys() As String = .Keys
                            Dim ruleValues() As MatchRule = .Values
                            For k As Integer = 0 To st - 1
                                AddRuleItem(ruleKeys(k), ruleValues(k))
                            Next
                        End With
                        j += 1
                    Loop While j < l
                End If
            Finally
                Monitor.Exit(watchers)
            End Try
            ' The list is rebuilt once after all rows are added, not once per row.
            ItemList.D7()
            ' _size is read under the lock so the pulse is skipped when nothing was queued.
            If _iconQueue._size <> 0 Then
                Monitor.PulseAll(_iconQueue)
            End If
        Catch
        Finally
            Monitor.Exit(_iconQueue)
        End Try
        ' The folder browser for a first place opens only after the list is fully shown. It is
        ' posted, since under Mono a dialog opened from within OnShown leaves the window taking no
        ' clicks after it.
        If _openFolderOnStart Then
            BeginInvoke(New MethodInvoker(Sub() AddPlace(0)))
        End If
    End Sub

    ''' <summary>
    ''' Positions the window before the base load runs. From OsVersionIndex 2 up, it subscribes
    ''' RefreshWindow to AeroStateChanged. OnShutdown removes the handler under the same test, so
    ''' the two tests must stay in step.
    ''' </summary>
    Protected Overrides Sub OnLoadCore(ByVal e As EventArgs)
        PositionWindow()
        If SystemMonitor.OsVersionIndex >= 2 Then
            AddHandler SystemMonitor.AeroStateChanged, AddressOf RefreshWindow
        End If
        MyBase.OnLoadCore(e)
    End Sub

    ''' <summary>
    ''' Turns a count of seconds into h:mm and drops leftover seconds. For example, 30600 gives 510
    ''' minutes, which is 8 hours and 30 minutes, so "8:30"; 3660 gives "1:01". Hours are not
    ''' wrapped at 24.
    ''' </summary>
    Private Shared Function FormatTime(ByVal m As Integer) As String
        m \= 60
        Dim h As Integer = m \ 60
        m -= h * 60
        If m < 10 Then
            Return h.ToString + ":0" + m.ToString
        End If
        Return h.ToString + ":" + m.ToString
    End Function

    ''' <summary>
    ''' Stored in Tag of every rule row. Key is the hash used in the "rule_" + Key database entry,
    ''' and Rule is the rule shown in that row.
    ''' </summary>
    Private Structure RuleEntry
        Friend Key As String
        Friend Rule As MatchRule
        Public Sub New(ByVal entryKey As String, ByVal entryRule As MatchRule)
            Me.Key = entryKey
            Me.Rule = entryRule
        End Sub
    End Structure

    ''' <summary>
    ''' The RuleEntry in Tag is what EditRule, RemoveSelected and RelativePathsMenuItem_Click read
    ''' back to find the row's "rule_" entry.
    ''' </summary>
    Private Shared Sub SetRuleItem(ByVal k As String, ByVal rule As MatchRule, ByVal mi As Controls.CategorizedListview.ListItem)
        mi.Tag = New RuleEntry(k, rule)
        DescribeRule(rule, mi)
    End Sub

    ''' <summary>
    ''' Sets the row's caption (Title), icon index (Kind) and subtitle (Subtitle) from the rule. Modes other
    ''' than 0 to 2 leave Title and Kind as they were, so the placeholder replacement then works on the
    ''' previous caption.
    ''' </summary>
    Private Shared Sub DescribeRule(ByVal rule As MatchRule, ByVal mi As Controls.CategorizedListview.ListItem)
        Select Case rule.Mode
            Case 0
                mi.Title = Localizer.Translate("Move from ~f to ~t")
                mi.Kind = 1
            Case 1
                mi.Title = Localizer.Translate("Copy from ~f to ~t")
                mi.Kind = 3
            Case 2
                mi.Title = Localizer.Translate("Link from ~f to ~t")
                mi.Kind = 2
        End Select
        ' Each path passes through NameHelper.ZGM and is cut to 15 characters before it replaces
        ' ~f or ~t, which keeps titles short.
        mi.Title = mi.Title.Replace("~f", TextTruncator.TruncateText(NameHelper.ZGM(rule.Primary), 15)).Replace("~t", TextTruncator.TruncateText(NameHelper.ZGM(rule.Secondary), 15))
        ' Kind picks the subtitle: 0 gives a time window, 1 a name pattern, and 2 a set of
        ' location flags. Any other kind keeps the previous subtitle.
        Select Case rule.Kind
            Case 0
                If Not rule.IsSwapped Then
                    mi.Subtitle = Localizer.Translate("From ~s to ~e")
                Else
                    mi.Subtitle = Localizer.Translate("Not between ~s and ~e")
                End If
                ' MinValue and MaxValue go through FormatTime, so they are read as seconds.
                ' IsSwapped switches the wording to the complement of the range.
                mi.Subtitle = mi.Subtitle.Replace("~s", FormatTime(rule.MinValue)).Replace("~e", FormatTime(rule.MaxValue))
            Case 1
                mi.Subtitle = Localizer.Translate("When name matches ~p").Replace("~p", rule.Pattern.ToString)
            Case 2
                ' The captions tie bit 2 to home, 4 to work, 8 to on the move and 16 to remote
                ' session; all five low bits together (31) give Always. For example, 18 (16 + 2)
                ' gives "While at home or remote session".
                If (rule.Checksum And 31) = 31 Then
                    mi.Subtitle = Localizer.Translate("Always")
                ElseIf (rule.Checksum And 16) = 16 Then
                    If (rule.Checksum And 2) = 2 Then
                        If (rule.Checksum And 8) = 8 Then
                            mi.Subtitle = Localizer.Translate("While at home, on the move or remote session")
                        ElseIf (rule.Checksum And 4) = 4 Then
                            mi.Subtitle = Localizer.Translate("While at home, work or remote session")
                        Else
                            mi.Subtitle = Localizer.Translate("While at home or remote session")
                        End If
                    ElseIf (rule.Checksum And 8) = 8 Then
                        If (rule.Checksum And 4) = 4 Then
                            mi.Subtitle = Localizer.Translate("While at work, on the move or remote session")
                        Else
                            mi.Subtitle = Localizer.Translate("While on the move or remote session")
                        End If
                    Else
                        mi.Subtitle = Localizer.Translate("While at work or remote session")
                    End If
                ElseIf (rule.Checksum And 2) = 2 Then
                    If (rule.Checksum And 8) = 8 Then
                        If (rule.Checksum And 4) = 4 Then
                            mi.Subtitle = Localizer.Translate("While at home, work or on the move")
                        Else
                            mi.Subtitle = Localizer.Translate("While at home or on the move")
                        End If
                    ElseIf (rule.Checksum And 4) = 4 Then
                        mi.Subtitle = Localizer.Translate("While at home or work")
                    Else
                        mi.Subtitle = Localizer.Translate("While at home")
                    End If
                ElseIf (rule.Checksum And 8) = 8 Then
                    If (rule.Checksum And 4) = 4 Then
                        mi.Subtitle = Localizer.Translate("While at work or on the move")
                    Else
                        mi.Subtitle = Localizer.Translate("While on the move")
                    End If
                Else
                    mi.Subtitle = Localizer.Translate("While at work")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Follows the same pattern as AddPlaceItem: the row and its queue entry share _nextItemId, and
    ''' every caller holds the _iconQueue lock. Rule rows are queued with rule.PrimaryKey as the
    ''' thumbnail source.
    ''' </summary>
    Private Sub AddRuleItem(ByVal i As String, ByVal rule As MatchRule)
        Dim mi As New Controls.CategorizedListview.ListItem(Nothing, Nothing, Nothing, 0, Nothing, Nothing)
        SetRuleItem(i, rule, mi)
        ItemList.Categories("Rules").Add(_nextItemId, mi)
        _iconQueue.Add(_nextItemId, "Rules", rule.PrimaryKey)
        _nextItemId += 1
    End Sub

    ''' <summary>
    ''' Shows the rule dialog for the selected row. If the result differs, the old "rule_" entry is
    ''' removed and the new rule is stored under its own ComputeHash, because the key is derived
    ''' from the rule's content. Active rules are reloaded, and the row's Tag and captions are
    ''' rewritten. The thumbnail is requeued only when PrimaryKey changed.
    ''' </summary>
    Private Sub EditRule() Handles FilterButton.Click
        _dialogOpen = True
        Try
            ' The selected item is assumed to be a rule, because its Tag is cast to RuleEntry.
            If ItemList.HasSelection() Then
                Dim entry As RuleEntry = CType(ItemList.SelectedItem.Tag, RuleEntry)
                Dim mo As MatchRule
                Using wo As New dialogFileFolderRule(entry.Rule)
                    Select Case wo.ShowDialog(Me)
                        Case Windows.Forms.DialogResult.OK
                            mo = wo.BuildRule()
                        Case Else
                            ' Exit Sub inside Try still runs Finally, so _dialogOpen is cleared on
                            ' cancel.
                            Exit Sub
                    End Select
                End Using
                ' An unchanged rule writes nothing and leaves _rulesChanged as it was.
                If entry.Rule = mo Then
                    Exit Sub
                End If
                With AppConfig.Database
                    .Remove("rule_" & entry.Key)
                    Dim ar As String = mo.ComputeHash()
                    .SetValue(Of MatchRule)("rule_" & ar, mo)
                    _rulesChanged = True
                    Startup.ActiveWindow.LoadRules() ' The edited rule runs at once.
                    ' The row gets the new hash in its Tag, so later edits and removals use the
                    ' new key.
                    SetRuleItem(ar, mo, ItemList.SelectedItem)
                    If mo.PrimaryKey.Equals(entry.Rule.PrimaryKey) Then
                        ItemList.RedrawSelected()
                        Exit Sub
                    End If
                    Monitor.Enter(_iconQueue)
                    ' When the row's entry is no longer in the queue, its thumbnail has already
                    ' been handled, so the old image is disposed and the row is queued again for
                    ' the new path.
                    If Not _iconQueue.remove(ItemList.SelectedId) Then
                        With ItemList.SelectedItem
                            If .icon IsNot Nothing Then
                                .icon.Dispose()
                                .icon = Nothing
                            End If
                        End With
                        _iconQueue.Add(ItemList.SelectedId, "Rules", mo.Primary)
                        Monitor.PulseAll(_iconQueue)
                    End If
                    Monitor.Exit(_iconQueue)
                End With
                ItemList.RedrawSelected()
            End If
        Finally
            _dialogOpen = False
        End Try
    End Sub

    Private Sub EditRuleMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles EditRuleMenuItem.Click
        EditRule()
    End Sub

    ''' <summary>
    ''' Stores a new rule from the dialog under "rule_" plus its ComputeHash, reloads active rules,
    ''' then adds its row under the _iconQueue lock.
    ''' </summary>
    Private Sub AddRule()
        _dialogOpen = True
        Try
            Dim mo As MatchRule
            Using wo As New dialogFileFolderRule(Nothing)
                Select Case wo.ShowDialog(Me)
                    Case Windows.Forms.DialogResult.OK
                        mo = wo.BuildRule()
                    Case Else
                        Exit Sub
                End Select
            End Using
            Dim id As String = mo.ComputeHash()
            AppConfig.Database.SetValue(Of MatchRule)("rule_" & id, mo)
            _rulesChanged = True
            Startup.ActiveWindow.LoadRules() ' The new rule runs at once.
            Monitor.Enter(_iconQueue)
            Try
                AddRuleItem(id, mo)
                ItemList.D7()
                ' Pulse wakes one waiter, which is enough because LoadIcons is the only method
                ' here that waits on _iconQueue.
                Monitor.Pulse(_iconQueue)
            Finally
                Monitor.Exit(_iconQueue)
            End Try
        Finally
            _dialogOpen = False
        End Try
    End Sub

    Private Sub AddRuleMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles AddRuleMenuItem.Click
        AddRule()
    End Sub

    ''' <summary>
    ''' Opens popup at a point Px12 inside the top-left corner of control g. MapWindowPoints
    ''' converts the client point to screen coordinates, and a result of 0 is taken as failure, so
    ''' no menu is shown.
    ''' </summary>
    Private Sub ShowMenuAt(ByVal popup As Controls.ContextMenu, ByVal g As Control)
        Dim py As New API.NativePoint(mDPI.Px12, mDPI.Px12)
        If API.MapWindowPoints(g.Handle, IntPtr.Zero, py, 1UI) = 0 Then
            Exit Sub
        End If
        popup.Show(g, py.a, py.b)
    End Sub

    Private Sub AddButton_Click() Handles AddButton.Click
        ShowMenuAt(_addMenu, AddButton)
    End Sub

    ''' <summary>
    ''' Syncs the check mark from Startup.ActiveWindow.aa before showing the options menu.
    ''' WindowOptionMenuItem is touched only when the cached state differs.
    ''' </summary>
    Private Sub MenuButton_Click() Handles MenuButton.Click
        If Startup.ActiveWindow.aa Then
            If Not _windowOptionChecked Then
                _windowOptionChecked = True
                WindowOptionMenuItem.Checked = True
            End If
        ElseIf _windowOptionChecked Then
            _windowOptionChecked = False
            WindowOptionMenuItem.Checked = False
        End If
        ShowMenuAt(_optionsMenu, MenuButton)
    End Sub

    Private Sub UpdatesMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles UpdatesMenuItem.Click
        ' AppCore.dp9 acts as a single-instance flag. Interlocked.Exchange sets it to 1 and
        ' returns the old value, so a second click while the updates dialog is open returns at
        ' once. Finally sets it back to 0.
        If Interlocked.Exchange(AppCore.dp9, 1) <> 0 Then
            Exit Sub
        End If
        _dialogOpen = True
        Try
            Using dftu As New dialogUpdates
                dftu.ShowDialog(Me)
            End Using
        Finally
            AppCore.dp9 = 0
            _dialogOpen = False
        End Try
    End Sub

    Private Sub WindowOptionMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles WindowOptionMenuItem.Click
        ' Passes the opposite of the last synced state, so the item works as a toggle. Its check
        ' mark is refreshed the next time MenuButton is clicked.
        Startup.ActiveWindow.COT(Not _windowOptionChecked)
    End Sub

    ''' <summary>
    ''' Flips AppConfig.IsLoaded, rewrites every place and rule path into the new form, and saves
    ''' the flag as "urp". Places found in AppConfig.ImageInfoCache are converted from the record's
    ''' F3, and the result goes into UY and fld_. Places without a record convert their own Info,
    ''' using FileHelper.EM to return to the absolute form. Rules convert PrimaryKey and
    ''' SecondaryKey into Primary and Secondary. Only entries whose text changes are written, and
    ''' the list is rebuilt only if something changed.
    ''' </summary>
    Private Sub RelativePathsMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles RelativePathsMenuItem.Click
        ' The flag is flipped first, so every IsLoaded test below sees the new mode.
        AppConfig.IsLoaded = Not AppConfig.IsLoaded
        Dim wv As Boolean
        Dim places As SortedArrayMap(Of String, PlaceRecord) = AppConfig.ImageInfoCache
        Monitor.Enter(places)
        Try
            For Each item As Controls.CategorizedListview.ListItem In ItemList.Categories("Places").Values
                Dim key As String = CStr(item.Tag)
                Dim bx As PlaceRecord
                If places.TryGetValue(key, bx) Then
                    Dim location As String
                    If AppConfig.IsLoaded Then
                        location = NameHelper.Z5a(bx.F3)
                    Else
                        location = bx.F3
                    End If
                    ' UY holds the form last stored for the record. Comparing against it skips
                    ' rewriting entries that already match.
                    If Not location.Equals(bx.UY) Then
                        bx.UY = location
                        item.Info = location
                        item.Subtitle = API.LTR(location)
                        AppConfig.Database.SetValue(Of String)("fld_" & bx.id, location)
                        wv = True
                    End If
                Else
                    Dim location As String
                    If AppConfig.IsLoaded Then
                        location = NameHelper.Z5a(item.Info)
                    Else
                        location = FileHelper.EM(item.Info)
                    End If
                    ' The absolute form is EM of the stored one.
                    If Not location.Equals(item.Info) Then
                        item.Info = location
                        item.Subtitle = API.LTR(location)
                        AppConfig.Database.SetValue(Of String)("fld_" & CStr(item.Tag), location)
                        wv = True
                    End If
                End If
            Next
        Finally
            Monitor.Exit(places)
        End Try
        For Each item As Controls.CategorizedListview.ListItem In ItemList.Categories("Rules").Values
            ' RuleEntry is a structure, so entry is a copy of the Tag value. The changed paths are
            ' read from entry.Rule when it is saved and described.
            Dim entry As RuleEntry = CType(item.Tag, RuleEntry)
            With entry.Rule
                Dim newPrimary As String
                Dim newSecondary As String
                If AppConfig.IsLoaded Then
                    newPrimary = NameHelper.Z5a(.PrimaryKey)
                    newSecondary = NameHelper.Z5a(.SecondaryKey)
                Else
                    newPrimary = .PrimaryKey
                    newSecondary = .SecondaryKey
                End If
                If newPrimary.Equals(.Primary) Then
                    If Not newSecondary.Equals(.Secondary) Then
                        .Secondary = newSecondary
                    Else
                        ' Continue For skips the save and the redescription when neither path
                        ' changes.
                        Continue For
                    End If
                Else
                    .Primary = newPrimary
                    If Not newSecondary.Equals(.Secondary) Then
                        .Secondary = newSecondary
                    End If
                End If
                wv = True
                AppConfig.Database.SetValue(Of MatchRule)("rule_" & entry.Key, entry.Rule)
                _rulesChanged = True
                DescribeRule(entry.Rule, item)
            End With
        Next
        ' The mode is saved and the check mark updated even when no path changed.
        AppConfig.Database.SetValue(Of Boolean)("urp", AppConfig.IsLoaded)
        RelativePathsMenuItem.Checked = AppConfig.IsLoaded
        If wv Then
            ItemList.D7()
        End If
    End Sub

    Private Sub ClearCacheMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles ClearCacheMenuItem.Click
        ' Same _dialogOpen guard as the other dialog handlers, so the modal dialog does not close
        ' this window.
        _dialogOpen = True
        Try
            Using dlg As New dialogClearCache
                dlg.ShowDialog(Me)
            End Using
        Finally
            _dialogOpen = False
        End Try
    End Sub

    Private Sub AddPlaceMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles AddPlaceMenuItem.Click
        AddPlace(0)
    End Sub

    Private Sub HelpButton_Click() Handles HelpButton.Click
        Startup.ActiveWindow.ooh()
    End Sub

    ''' <summary>
    ''' Deleting a place removes its own key, every "*_" + key and key + "_*" entry, and its ".dat"
    ''' file under NameHelper.F5. Deleting a rule removes only its "rule_" entry. RemoveSelected is called even
    ''' when nothing is selected.
    ''' </summary>
    Private Sub RemoveSelected() Handles ItemList.DeleteRequested
        If ItemList.HasSelection() Then
            With AppConfig.Database
                ' The rule branch reloads active rules so the deleted rule stops at once. Rule
                ' removal leaves no other entries or files behind.
                If _ruleSelected Then
                    Dim entry As RuleEntry = CType(ItemList.SelectedItem.Tag, RuleEntry)
                    .Remove("rule_" & entry.Key)
                    _rulesChanged = True
                    Startup.ActiveWindow.LoadRules()
                ElseIf _placeSelected Then
                    Dim key As String = CStr(ItemList.SelectedItem.Tag)
                    .Remove(key)
                    .RemoveBySuffix("_" & key)
                    .RemoveByPrefix(key & "_")
                    ShellFileOps.Delete(NameHelper.F5 & key & ".dat", True, True)
                    _placesChanged = True
                    Startup.ActiveWindow.CN6() ' The removed place leaves the desktop at once.
                End If
            End With
        End If
        ' The row is removed from the list whichever branch ran above.
        ItemList.RemoveSelected()
    End Sub

    Private Sub RemoveMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles RemovePlaceMenuItem.Click, RemoveRuleMenuItem.Click
        RemoveSelected()
    End Sub

    Private Sub PortabilityMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles PortabilityMenuItem.Click
        ' Same single-instance guard as UpdatesMenuItem_Click, using its own flag AppCore.dp10.
        If Interlocked.Exchange(AppCore.dp10, 1) <> 0 Then
            Exit Sub
        End If
        _dialogOpen = True
        Try
            Using dlg As New dialogPortabilityLocal
                dlg.ShowDialog(Me)
            End Using
        Finally
            AppCore.dp10 = 0
            _dialogOpen = False
        End Try
    End Sub

    Private Sub AdvancedSettingsMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles AdvancedSettingsMenuItem.Click
        _dialogOpen = True
        Try
            Using dlg As New dialogAdvancedSettings
                dlg.ShowDialog(Me)
            End Using
        Finally
            _dialogOpen = False
        End Try
    End Sub

    ''' <summary>
    ''' Checks a theme folder and packs its config.xml fields and bitmaps into one XML buffer, then
    ''' saves it where the user chooses; the last folder is remembered under "ptd". Each failed
    ''' check shows a RetryCancel box. Retry goes to SelectFolder for a missing folder and to
    ''' CheckFolder for every other problem, so files can be fixed in place and checked again;
    ''' Cancel leaves. name (2 to 100 characters), author, margins and background.png are required;
    ''' optional fields are checked only when present.
    ''' </summary>
    Private Sub PackThemeMenuItem_Click(ByVal s As Object, ByVal e As EventArgs) Handles PackThemeMenuItem.Click
        Dim themeFolder As String = Nothing
        _dialogOpen = True
        Try
            ' A stored folder that no longer exists is dropped, so the browser opens without a
            ' preset path. Any error reading the setting is swallowed.
            If AppConfig.Database.TryGetValue(Of String)("ptd", themeFolder) Then
                If Not FileHelper.K5(themeFolder) Then
                    themeFolder = Nothing
                End If
            End If
        Catch
        End Try
        Try
' SelectFolder is reached again only from the missing-directory prompt, and each pass builds a new
' browser.
SelectFolder:
            Dim themeName As String
            Dim browser As New dialogFolderBrowse
            If themeFolder IsNot Nothing AndAlso themeFolder.Length > 0 Then
                browser.SelectedPath = themeFolder
            End If
            browser.Description = Localizer.Translate("Select main directory containing theme data to pack.")
            If Not browser.ShowDialog(_handle) = Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            ' File names are appended to themeFolder below by plain concatenation, so the form
            ' returned by ZCb is what those paths are built on.
            Dim value As String = NameHelper.ZCb(browser.SelectedPath)
            If Not value.Equals(themeFolder) Then
                themeFolder = value
                AppConfig.Database.SetValue(Of String)("ptd", themeFolder)
            End If
CheckFolder:
            If Not FileHelper.K5(themeFolder) Then
                If MsgBox(Localizer.Translate("Directory does not exist."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                    GoTo SelectFolder
                Else
                    Exit Sub
                End If
            End If
            ' KZ reads config.xml into value and returns a count, and zero or less is treated as a
            ' missing file.
            If FileHelper.KZ(themeFolder + "config.xml", value) <= 0 Then
                If MsgBox(Localizer.Translate("Configuration file does not exist."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                    GoTo CheckFolder
                Else
                    Exit Sub
                End If
            End If
            ' ExtractTags maps each tag name in config.xml to its text. Each accepted value is
            ' copied into buffer wrapped in the same tag, in the fixed order of the checks below.
            Dim tags As SortedArrayMap(Of String, String) = HtmlText.ExtractTags(value)
            ' Font sizes are parsed in the invariant culture (a theme's "7.5"), not the user's.
            Dim fontSize As Single
            Dim parsedSize As Integer
            Dim buffer As New CharBuffer(4096)
            If tags.TryGetValue("name", themeName) Then
                Dim ot As Integer = themeName.Length
                ' The length test is on the raw text, so names of 2 to 100 characters pass.
                If ot < 2 Then
                    If MsgBox(Localizer.Translate("Too short theme name."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                If ot > 100 Then
                    If MsgBox(Localizer.Translate("Too long theme name."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                buffer.Append("<name>")
                buffer.Append(themeName)
                buffer.Append("</name>")
            Else
                If MsgBox(Localizer.Translate("Missing name field."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                    GoTo CheckFolder
                Else
                    Exit Sub
                End If
            End If
            If tags.TryGetValue("author", value) Then
                buffer.Append("<author>")
                buffer.Append(value)
                buffer.Append("</author>")
            Else
                If MsgBox(Localizer.Translate("Missing theme author field."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                    GoTo CheckFolder
                Else
                    Exit Sub
                End If
            End If
            If tags.TryGetValue("margins", value) Then
                If value.Length = 0 Then
                    If MsgBox(Localizer.Translate("Too short margins value."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                ' API.ValueChecker.qm must accept the margins text with 100 as its limit; an empty
                ' value has already been rejected above.
                If Not API.ValueChecker.qm(value, 100) Then
                    If MsgBox(Localizer.Translate("Invalid margins."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                buffer.Append("<margins>")
                buffer.Append(value)
                buffer.Append("</margins>")
            Else
                If MsgBox(Localizer.Translate("Missing margins field."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                    GoTo CheckFolder
                Else
                    Exit Sub
                End If
            End If
            ' contentMargins is optional, but when present it is checked the same way as margins.
            If tags.TryGetValue("contentMargins", value) Then
                If value.Length = 0 Then
                    If MsgBox(Localizer.Translate("Too short content margins value."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                If Not API.ValueChecker.qm(value, 100) Then
                    If MsgBox(Localizer.Translate("Invalid content margins."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                buffer.Append("<contentMargins>")
                buffer.Append(value)
                buffer.Append("</contentMargins>")
            End If
            If tags.TryGetValue("backgroundDrawingMode", value) Then
                ' Only tile, stretch and stretchInside pass; any other mode stops packing.
                Select Case value
                    Case "tile", "stretch", "stretchInside"
                    Case Else
                        If MsgBox(Localizer.Translate("Unrecognised background drawing mode."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                            GoTo CheckFolder
                        Else
                            Exit Sub
                        End If
                End Select
                buffer.Append("<backgroundDrawingMode>")
                buffer.Append(value)
                buffer.Append("</backgroundDrawingMode>")
            End If
            If tags.TryGetValue("itemFontSize", value) Then
                If Not Single.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, fontSize) Then
                    If MsgBox(Localizer.Translate("Invalid item font size value."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                ' A dot in the text selects the point range; otherwise the pixel range applies.
                ' "7.5" is a point size and must lie in 4.5 to 12. "9" is pixels and must lie in 6
                ' to 16. "13.0" fails even though it parses.
                If value.Contains(".") Then
                    If Not (fontSize >= 4.5F AndAlso fontSize <= 12.0F) Then
                        If MsgBox(Localizer.Translate("Item font size must be within the range ~w and ~h pt.").Replace("~w", "4.5").Replace("~h", "12.0"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                            GoTo CheckFolder
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    If Not (fontSize >= 6.0F AndAlso fontSize <= 16.0F) Then
                        If MsgBox(Localizer.Translate("Item font size must be within the range ~w and ~h px.").Replace("~w", "6.0").Replace("~h", "16"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                            GoTo CheckFolder
                        Else
                            Exit Sub
                        End If
                    End If
                End If
                buffer.Append("<itemFontSize>")
                buffer.Append(value)
                buffer.Append("</itemFontSize>")
            End If
            If tags.TryGetValue("itemFont", value) Then
                buffer.Append("<itemFont>")
                buffer.Append(value)
                buffer.Append("</itemFont>")
            End If
            If tags.TryGetValue("headerSize", value) Then
                ' headerSize only has to parse as an integer, and no range is applied to it.
                If Not Integer.TryParse(value, parsedSize) Then
                    If MsgBox(Localizer.Translate("Invalid header size value."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                buffer.Append("<headerSize>")
                buffer.Append(value)
                buffer.Append("</headerSize>")
            End If
            If tags.TryGetValue("headerFontSize", value) Then
                If Not Single.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, fontSize) Then
                    If MsgBox(Localizer.Translate("Invalid header font size value."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
                ' Same dot rule as itemFontSize: points must lie in 4.5 to 15, and pixels in 6 to
                ' 20.
                If value.Contains(".") Then
                    If Not (fontSize >= 4.5F AndAlso fontSize <= 15.0F) Then
                        If MsgBox(Localizer.Translate("Header font size must be within the range ~w and ~h pt.").Replace("~w", "4.5").Replace("~h", "15.0"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                            GoTo CheckFolder
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    If Not (fontSize >= 6.0F AndAlso fontSize <= 20.0F) Then
                        If MsgBox(Localizer.Translate("Header font size must be within the range ~w and ~h px.").Replace("~w", "6").Replace("~h", "20"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                            GoTo CheckFolder
                        Else
                            Exit Sub
                        End If
                    End If
                End If
                buffer.Append("<headerFontSize>")
                buffer.Append(value)
                buffer.Append("</headerFontSize>")
            End If
            If tags.TryGetValue("headerFont", value) Then
                buffer.Append("<headerFont>")
                buffer.Append(value)
                buffer.Append("</headerFont>")
            End If
            If tags.TryGetValue("headerFontColor", value) Then
                ' A present headerFontColor must pass ColorHelper.IsHexColorString; an absent one
                ' is allowed.
                If ColorHelper.IsHexColorString(value) Then
                    buffer.Append("<headerFontColor>")
                    buffer.Append(value)
                    buffer.Append("</headerFontColor>")
                Else
                    If MsgBox(Localizer.Translate("Invalid header font color format."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                End If
            End If
            ' As the messages here show, FileHelper.bm returns 0 when the bitmap size is not a
            ' multiple of the given cell and -1 when the file is missing. Other results let
            ' packing go on with the bitmap added to buffer under the given tag. The background is
            ' required, and every later step runs only on its success path.
            Select Case FileHelper.bm(themeFolder + "background.png", "background", buffer, 324, 324)
                Case 0
                    If MsgBox(Localizer.Translate("Invalid background bitmap size.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Should be multiple of ~w x ~h px.").Replace("~w", "324").Replace("~h", "324"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                Case -1
                    If MsgBox(Localizer.Translate("Missing container background bitmap."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                        GoTo CheckFolder
                    Else
                        Exit Sub
                    End If
                Case Else
                    ' For the selection, folder and scrollbar bitmaps, only a wrong size stops
                    ' packing; a missing file is accepted.
                    If 0 = FileHelper.bm(themeFolder + "selection.png", "selection", buffer, 150, 150) Then
                        If MsgBox(Localizer.Translate("Invalid selection bitmap size.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Should be multiple of ~w x ~h px.").Replace("~w", "150").Replace("~h", "150"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                            GoTo CheckFolder
                        Else
                            Exit Sub
                        End If
                    End If
                    ' A counter bitmap that is present (result 1) makes counterFontColor required
                    ' and counterFontSize and counterFont optional. A missing counter skips all
                    ' three fields.
                    Select Case FileHelper.bm(themeFolder + "counter.png", "counter", buffer, 23, 23)
                        Case 1
                            If tags.TryGetValue("counterFontColor", value) Then
                                If ColorHelper.IsHexColorString(value) Then
                                    buffer.Append("<counterFontColor>")
                                    buffer.Append(value)
                                    buffer.Append("</counterFontColor>")
                                Else
                                    If MsgBox(Localizer.Translate("Invalid counter font color format."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                        GoTo CheckFolder
                                    Else
                                        Exit Sub
                                    End If
                                End If
                            Else
                                If MsgBox(Localizer.Translate("Missing counter font color."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                    GoTo CheckFolder
                                Else
                                    Exit Sub
                                End If
                            End If
                            If tags.TryGetValue("counterFontSize", value) Then
                                If Not Single.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, fontSize) Then
                                    If MsgBox(Localizer.Translate("Invalid counter font size value."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                        GoTo CheckFolder
                                    Else
                                        Exit Sub
                                    End If
                                End If
                                ' Same dot rule for the counter: points must lie in 4.5 to 10.5,
                                ' and pixels in 6 to 14.
                                If value.Contains(".") Then
                                    If Not (fontSize >= 4.5F AndAlso fontSize <= 10.5F) Then
                                        If MsgBox(Localizer.Translate("Counter font size must be within the range ~w and ~h pt.").Replace("~w", "4.5").Replace("~h", "10.5"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                            GoTo CheckFolder
                                        Else
                                            Exit Sub
                                        End If
                                    End If
                                Else
                                    If Not (fontSize >= 6.0F AndAlso fontSize <= 14.0F) Then
                                        If MsgBox(Localizer.Translate("Counter font size must be within the range ~w and ~h px.").Replace("~w", "6").Replace("~h", "14"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                            GoTo CheckFolder
                                        Else
                                            Exit Sub
                                        End If
                                    End If
                                End If
                                buffer.Append("<counterFontSize>")
                                buffer.Append(value)
                                buffer.Append("</counterFontSize>")
                            End If
                            If tags.TryGetValue("counterFont", value) Then
                                buffer.Append("<counterFont>")
                                buffer.Append(value)
                                buffer.Append("</counterFont>")
                            End If
                        Case 0
                            If MsgBox(Localizer.Translate("Invalid counter bitmap size.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Should be multiple of ~w x ~h px.").Replace("~w", "23").Replace("~h", "23"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                GoTo CheckFolder
                            Else
                                Exit Sub
                            End If
                    End Select
                    If 0 = FileHelper.bm(themeFolder + "folder.png", "folder", buffer, 96, 96) Then
                        If MsgBox(Localizer.Translate("Invalid folder bitmap size.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Should be multiple of ~w x ~h px.").Replace("~w", "96").Replace("~h", "96"), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                            GoTo CheckFolder
                        Else
                            Exit Sub
                        End If
                    End If
                    If 0 = FileHelper.bm(themeFolder + "scrollbar.png", "scrollbar", buffer, 8, 62) Then
                        If MsgBox(Localizer.Translate("Invalid scrollbar bitmap size.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Should be multiple of ~w x ~h px.").Replace("~w", 8.ToString).Replace("~h", 62.ToString), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                            GoTo CheckFolder
                        Else
                            Exit Sub
                        End If
                    End If
                    ' When the button preview is present, buttonPlay and buttonStop are checked
                    ' too. Without a preview, those two are not read.
                    Select Case FileHelper.bm(themeFolder + "buttonPreview.png", "buttonPreview", buffer, 32, 32)
                        Case 0
                            If MsgBox(Localizer.Translate("Invalid button preview bitmap size.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Should be multiple of ~w x ~h px.").Replace("~w", 32.ToString).Replace("~h", 32.ToString), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                GoTo CheckFolder
                            Else
                                Exit Sub
                            End If
                        Case 1
                            If 0 = FileHelper.bm(themeFolder + "buttonPlay.png", "buttonPlay", buffer, 32, 32) Then
                                If MsgBox(Localizer.Translate("Invalid play button bitmap size.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Should be multiple of ~w x ~h px.").Replace("~w", 32.ToString).Replace("~h", 32.ToString), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                    GoTo CheckFolder
                                Else
                                    Exit Sub
                                End If
                            End If
                            If 0 = FileHelper.bm(themeFolder + "buttonStop.png", "buttonStop", buffer, 32, 32) Then
                                If MsgBox(Localizer.Translate("Invalid button stop bitmap size.") + ControlChars.NewLine + ControlChars.NewLine + Localizer.Translate("Should be multiple of ~w x ~h px.").Replace("~w", 32.ToString).Replace("~h", 32.ToString), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                    GoTo CheckFolder
                                Else
                                    Exit Sub
                                End If
                            End If
                    End Select
                    Using sto As New SaveFileDialog
                        sto.OverwritePrompt = True
                        sto.DefaultExt = "xml"
                        sto.CreatePrompt = False
                        sto.SupportMultiDottedExtensions = False
                        ' Characters invalid in file names are removed from the theme name to form
                        ' the suggested file name. If none remain, a translated default is used.
                        Dim gl As Char() = Path.GetInvalidFileNameChars()
                        For Each ixl As Char In gl
                            themeName = themeName.Replace(CStr(ixl), String.Empty)
                        Next
                        If themeName Is Nothing OrElse themeName.Length = 0 Then
                            themeName = Localizer.Translate("Generated theme")
                        End If
                        sto.FileName = themeName
                        sto.Filter = "XML theme package|*.xml"
                        If sto.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                            Dim tl As String = sto.FileName
                            Try
                                ' The buffer's bytes go to the chosen file. A write failure offers
                                ' Retry, which runs the checks again from CheckFolder; Cancel ends
                                ' without further steps.
                                FileHelper.KW(tl, buffer.GetBytes)
                            Catch
                                If MsgBox(Localizer.Translate("File could not be written."), Localizer.LayoutStyle Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure")) = MsgBoxResult.Retry Then
                                    GoTo CheckFolder
                                End If
                            End Try
                        End If
                    End Using
            End Select
        Catch
            ' Any other exception ends packing with one general message, and Finally still clears
            ' _dialogOpen.
            MsgBox(Localizer.Translate("Unknown error occurred preventing theme packing."), Localizer.LayoutStyle Or MsgBoxStyle.Critical, Localizer.Translate("Packing Failure"))
        Finally
            _dialogOpen = False
        End Try
    End Sub

    Protected Overrides Sub OnDeactivate(ByVal e As EventArgs)
        MyBase.OnDeactivate(e)
        ' Each dialog handler sets _dialogOpen around ShowDialog. Without that, the dialog taking
        ' focus would close this window under it.
        If Not _dialogOpen Then
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Undoes OnLoadCore's subscription under the same OsVersionIndex test. It stops the icon
    ''' worker unless shutdown is running on that worker's own thread. The four popup menus are
    ''' disposed, and the Finally sets them to Nothing even if a Dispose throws.
    ''' </summary>
    Protected Overrides Sub OnShutdown()
        If SystemMonitor.OsVersionIndex >= 2 Then
            RemoveHandler SystemMonitor.AeroStateChanged, AddressOf RefreshWindow
        End If
        Dim loader As InvokerThread = _iconLoader
        If loader IsNot Nothing AndAlso Not loader.IsWorkerThreadCurrent() Then
            loader.StopWorker()
        End If
        Try
            If _addMenu IsNot Nothing Then
                _addMenu.Dispose()
            End If
            If _ruleMenu IsNot Nothing Then
                _ruleMenu.Dispose()
            End If
            If _placeMenu IsNot Nothing Then
                _placeMenu.Dispose()
            End If
            If _optionsMenu IsNot Nothing Then
                _optionsMenu.Dispose()
            End If
        Finally
            _addMenu = Nothing
            _ruleMenu = Nothing
            _placeMenu = Nothing
            _optionsMenu = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Any category other than "Rules" counts as a place. Work is done only when the kind of
    ''' selection changes, so picking another row of the same category leaves the buttons as they
    ''' are.
    ''' </summary>
    Private Sub ItemList_CategorySelected(ByVal category As String, ByVal id As Integer) Handles ItemList.ItemSelected
        Select Case category
            Case "Rules"
                If Not _ruleSelected Then
                    If _placeSelected Then
                        _placeSelected = False
                        PropertiesButton.Visible = False
                    End If
                    _ruleSelected = True
                    FilterButton.Visible = True
                End If
            Case Else
                If Not _placeSelected Then
                    If _ruleSelected Then
                        _ruleSelected = False
                        FilterButton.Visible = False
                    End If
                    _placeSelected = True
                    PropertiesButton.Visible = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The place flag is tested before the rule flag. With neither set, a right-click opens the add
    ''' menu.
    ''' </summary>
    Private Sub ShowItemMenu(ByVal x As Integer, ByVal y As Integer) Handles ItemList.ContextMenuRequested
        Dim popup As Controls.ContextMenu
        If _placeSelected Then
            popup = _placeMenu
        ElseIf _ruleSelected Then
            popup = _ruleMenu
        Else
            popup = _addMenu
        End If
        popup.Show(ItemList, x, y)
    End Sub

    Private Sub ItemList_SelectionCleared() Handles ItemList.SelectionCleared
        ' At most one flag is set, so clearing the first one found and returning is enough.
        If _placeSelected Then
            _placeSelected = False
            PropertiesButton.Visible = False
            Exit Sub
        End If
        If _ruleSelected Then
            _ruleSelected = False
            FilterButton.Visible = False
            Exit Sub
        End If
    End Sub
End Class
