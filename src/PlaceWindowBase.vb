' Places each place window on screen and remembers where it was. Positions are stored per place in
' AppConfig.Database as offsets from a monitor's work area, under three keys: screen layout plus
' active name, screen layout alone, and monitor. The restore methods read those keys in that order
' of preference. When nothing is stored, LayoutNewWindow cascades the new window across monitors
' so it does not overlap windows already placed. Windows laid out at the same time take turns
' through a shared monitor gate and shared counters, so each one sees the final bounds of the
' windows placed before it.
Imports System.Threading

Friend MustInherit Class PlaceWindowBase : Inherits StatefulForm

	''' <summary>
	''' Count of windows whose _busyState is nonzero, shared by all instances.
	''' </summary>
	Friend Shared _activeCount As Integer
	''' <summary>
	''' Count of windows blocked in LayoutNewWindow waiting for their turn; it is changed only while
	''' _layoutLock is held.
	''' </summary>
	Private Shared _waitingCount As Integer

	Friend _placeId, _placeName As String
	Friend _left, _top, _width, _height As Integer, _minWidth, _minHeight As Integer, _deferSizing As Boolean
	''' <summary>
	''' 0 while the window is neither placed nor being laid out, 1 after EnterLayout, and 2 once
	''' LayoutNewWindow has chosen its spot. Layout scans of other windows count any nonzero value
	''' as a window whose bounds matter.
	''' </summary>
	Protected _busyState As Integer

	Protected Friend MustOverride Sub ApplySize(ByVal w As Integer, ByVal h As Integer)
	Protected Friend MustOverride Sub PrepareLayout()
	Protected Friend MustOverride Function GetPreferredWidth() As Integer
	Friend MustOverride Function TryFindSlot(ByVal action As ShellLauncher.IPathAction, ByVal index As Integer, ByVal filter As AppConfig.Funct(Of Record, Boolean)) As Boolean
	Friend MustOverride Function TryFindSlotFrom(ByVal action As ShellLauncher.IPathAction, ByVal index As Integer, ByVal filter As AppConfig.Funct(Of Record, Boolean)) As Boolean
	Friend MustOverride Function TryNextSlot(ByRef index As Integer) As Boolean

	Private Shared _layoutLock As Integer() = New Integer(0) {}

	Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
		Get
			Return True
		End Get
	End Property
	Friend Sub New(ByVal record As PlaceRecord)
		_placeId = record.id : _placeName = record.F3
	End Sub

	Private Sub PulseWaiters()
		Dim gate As Integer() = _layoutLock
		' Enter blocks until the gate is free. A waiter releases the gate only inside Wait,
		' so it is already waiting when the pulse is sent.
		Monitor.Enter(gate)
		Try
			If _waitingCount > 0 Then Monitor.Pulse(gate)
		Finally
			Monitor.Exit(gate)
		End Try
	End Sub
	Private Sub EnterLayout()
		' Exchange makes the count change once per transition from 0. The pulse fires when active
		' plus waiting windows reach PlaceRecord.sz, which is the total that waiters test. For
		' example, with sz 4, one active window plus three waiting ones makes 4 and wakes one
		' waiter.
		If Interlocked.Exchange(_busyState, 1) = 0 AndAlso Interlocked.Increment(_activeCount) + _waitingCount = PlaceRecord.sz AndAlso _waitingCount > 0 Then PulseWaiters()
	End Sub
	Friend Sub ExitLayout()
		' Undoes EnterLayout once. A pulse lets a waiter check its condition again.
		If Interlocked.Exchange(_busyState, 0) <> 0 AndAlso Interlocked.Decrement(_activeCount) + _waitingCount >= PlaceRecord.sz AndAlso _waitingCount > 0 Then PulseWaiters()
	End Sub
	''' <summary>
	''' Stores the bounds as offsets from the work area of the monitor the window lies on. For
	''' example, _left 1930 on a monitor with WorkLeft 1920 gives dx 10.
	''' </summary>
	Protected Sub SaveLocation(ByVal layout As SystemMonitor.ScreenLayout, ByVal name As String)
		Dim display As SystemMonitor.ScreenLayout.MonitorRect, key As String
		Dim db As lib_database = AppConfig.Database
		Dim prefix As String = _placeId & "_"
		Dim monitorName As String = Nothing
		display = layout.FindMonitorByRect(_left, _top, _width, _height, monitorName)
		Dim dx, dy As Integer, entry As LookupKey, recent As ShiftList(Of String)

		' Off the primary monitor, that monitor's name moves to the front of the place's recently
		' used list under the "p" key. If the name is already first, the write is skipped.
		If display IsNot layout.PrimaryMonitor Then
			key = prefix & "p"
			recent = db.GetOrDefault(Of ShiftList(Of String))(key, Nothing)

			If recent Is Nothing Then
				recent = New ShiftList(Of String)()
				recent.Add(monitorName)
			Else
				If String.Equals(recent._items(0), monitorName) Then GoTo l0
				recent.Remove(monitorName)
				recent.Insert(0, monitorName)
			End If

			db.SetValue(Of ShiftList(Of String))(key, recent)
		End If
l0:
		key = layout.FullKey
		dx = _left - display.WorkLeft
		dy = _top - display.WorkTop
		entry = New LookupKey(monitorName, dx, dy, _width, _height)
		' These three writes match the three lookups of TryRestoreSaved and TryRestoreAnywhere.
		db.SetValue(Of LookupKey)(prefix & key & name, entry)
		db.SetValue(Of LookupKey)(prefix & key, entry)
		db.SetValue(Of Rectangle)(prefix & monitorName & display.DeviceName, New Rectangle(dx, dy, _width, _height))
	End Sub
	Protected Sub SaveLocation()
		SaveLocation(SystemMonitor.CurrentLayout, AppConfig.ActiveName)
	End Sub
	Private Sub MoveTo(ByVal x As Integer, ByVal y As Integer)
		If _left <> x OrElse _top <> y Then
			_left = x : _top = y
			API.SetWindowPos(_handle, IntPtr.Zero, x, y, 0, 0, &H241DUI)
		End If
	End Sub
	''' <summary>
	''' Sizes are raised to the minimums first. With _deferSizing, the size is left to ApplySize.
	''' Without it, every field is set and EnterLayout marks the window busy before the bounds are
	''' applied.
	''' </summary>
	Private Sub MoveTo(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
		If w < _minWidth Then w = _minWidth
		If h < _minHeight Then h = _minHeight
		If _deferSizing Then
			If _left <> x OrElse _top <> y Then
				_left = x : _top = y

				If _width <> w OrElse _height <> h Then
					API.SetWindowPos(_handle, IntPtr.Zero, x, y, w, h, &H241CUI)
				Else
					API.SetWindowPos(_handle, IntPtr.Zero, x, y, 0, 0, &H241DUI)
					Return
				End If
			ElseIf _width = w AndAlso _height = h Then
				Return
			End If

			ApplySize(w, h)
		Else
			_left = x : _top = y : _width = w : _height = h : EnterLayout() : SetBoundsCore(x, y, w, h, BoundsSpecified.All)
		End If
	End Sub
	''' <summary>
	''' Fails if nothing is stored for this layout and name, or if the saved monitor is no longer in
	''' the layout.
	''' </summary>
	Protected Function TryRestoreSaved(ByVal layout As SystemMonitor.ScreenLayout, ByVal name As String) As Boolean
		Dim key As LookupKey = Nothing, display As SystemMonitor.ScreenLayout.MonitorRect = Nothing

		If AppConfig.Database.TryGetValue(Of LookupKey)(_placeId & "_" & layout.FullKey & name, key) AndAlso layout.TryGetMonitorByName(key.Label, display) Then
			MoveTo(display.WorkLeft + key.Primary, display.WorkTop + key.Secondary, key.Tertiary, key.Quaternary)
			Return True
		End If

		Return False
	End Function
	Protected Function TryRestoreAnywhere(ByVal layout As SystemMonitor.ScreenLayout) As Boolean
		Dim display As SystemMonitor.ScreenLayout.MonitorRect = Nothing
		Dim prefix As String = _placeId & "_", key As LookupKey = Nothing

		If AppConfig.Database.TryGetValue(Of LookupKey)(prefix & layout.FullKey, key) AndAlso layout.TryGetMonitorByName(key.Label, display) Then
			MoveTo(display.WorkLeft + key.Primary, display.WorkTop + key.Secondary, key.Tertiary, key.Quaternary)
		Else
			Dim bounds As Rectangle
			Dim recent As ShiftList(Of String) = Nothing

			' With no entry for the layout, it tries the recently used monitors from first to last
			' and takes the first one present that has a stored rectangle. Next it tries the
			' rectangle stored under "PRM" plus the primary's device name. If neither exists, the
			' method returns False.
			If AppConfig.Database.TryGetValue(Of ShiftList(Of String))(prefix & "p", recent) Then
				Dim count As Integer = recent.Count

				If count > 0 Then
					Dim names As String() = recent._items
					For index As Integer = 0 To count - 1
						Dim name As String = names(index)
						If layout.TryGetMonitorByName(name, display) AndAlso AppConfig.Database.TryGetValue(Of Rectangle)(prefix & name & display.DeviceName, bounds) Then GoTo l0
					Next
				End If
			End If

			display = layout.PrimaryMonitor

			If Not AppConfig.Database.TryGetValue(Of Rectangle)(prefix & "PRM" & display.DeviceName, bounds) Then Return False
l0:
			MoveTo(display.WorkLeft + bounds.X, display.WorkTop + bounds.Y, bounds.Width, bounds.Height)
		End If

		Return True
	End Function
	Protected Sub SnapToScreen(ByVal oldLayout As SystemMonitor.ScreenLayout, ByVal newLayout As SystemMonitor.ScreenLayout)
		Dim monitorName As String = Nothing
		Dim current As SystemMonitor.ScreenLayout.MonitorRect = oldLayout.FindMonitorByRect(_left, _top, _width, _height, monitorName)
		Dim target As SystemMonitor.ScreenLayout.MonitorRect = Nothing

		' The window goes to the new primary if it was on the primary or if its monitor is gone.
		If current Is oldLayout.PrimaryMonitor OrElse Not newLayout.TryGetMonitorByName(monitorName, target) Then target = newLayout.PrimaryMonitor

		If target <> current Then
			If target.WorkWidth = current.WorkWidth AndAlso target.WorkHeight = current.WorkHeight Then
				MoveTo(target.WorkLeft + (_left - current.WorkLeft), target.WorkTop + (_top - current.WorkTop))
			Else
				' On a work area of a different size, each axis keeps the distance to whichever
				' work edge is nearer. For example, with a work area from 0 to 1920, _left 1500
				' and width 300, nearGap is 1500 and farGap is 120. On a target spanning 1920 to
				' 3200, the new left is 3200 - 120 - 300 = 2780.
				Dim nearGap As Integer = _left - current.WorkLeft, farGap As Integer = _left + _width, edge As Integer = current.WorkRight

				farGap = If(farGap > edge, farGap - edge, edge - farGap)
				Dim newLeft As Integer = If(nearGap < farGap, target.WorkLeft + nearGap, target.WorkRight - farGap - _width)

				nearGap = _top - current.WorkTop
				farGap = _top + _height
				edge = current.WorkBottom
				farGap = If(farGap > edge, farGap - edge, edge - farGap)
				Dim newTop As Integer = If(nearGap < farGap, target.WorkTop + nearGap, target.WorkBottom - farGap - _height)

				MoveTo(newLeft, newTop)
			End If
		End If
	End Sub

	Protected Sub LayoutNewWindow()
		Dim monitorIndex As Integer, index As Integer
		Dim overlapped As Boolean, hasLeft As Boolean, hasTop As Boolean

		PrepareLayout()

		Dim layout As SystemMonitor.ScreenLayout = SystemMonitor.CurrentLayout

		If Not TryRestoreSaved(layout, AppConfig.ActiveName) AndAlso Not TryRestoreAnywhere(layout) Then
			Dim otherBottom, startTop, startLeft, candBottom, candRight As Integer
			Dim display As SystemMonitor.ScreenLayout.MonitorRect
			Dim cache As SortedArrayMap(Of String, PlaceRecord)
			Dim rowLeft, bestLeft, bestTop As Integer
			Dim other As PlaceWindowBase
			Dim rowRight, count As Integer
			Dim gap As Integer = mDPI.Px10
			display = layout.PrimaryMonitor
			Dim gate As Integer()
			Dim otherRight, winHeight As Integer
			Dim current As SystemMonitor.ScreenLayout

			Dim winWidth As Integer = GetPreferredWidth()
			_width = winWidth
			winHeight = _minHeight
			_height = winHeight

			startTop = display.WorkTop + gap
			bestTop = startTop
			Dim candTop As Integer = startTop
			_top = candTop
			startLeft = display.WorkLeft + gap
			rowLeft = startLeft
			bestLeft = startLeft
			Dim candLeft As Integer = startLeft
			_left = candLeft
			candRight = startLeft + winWidth + gap
			rowRight = candRight
			candBottom = bestTop + winHeight + gap

			cache = AppConfig.ImageInfoCache
			gate = _layoutLock

			Monitor.Enter(gate)
			Try
				Dim waiting As Integer = Interlocked.Increment(_waitingCount)
				Try
					' It proceeds only when every window that is not active is waiting here; for
					' example, sz 5 with 2 active needs 3 waiters. Until then this thread waits at
					' l9.
					If waiting <> PlaceRecord.sz - _activeCount Then GoTo l9
l0:
					Monitor.Enter(cache)
					Try
						Dim records As PlaceRecord() = cache.Values
						count = cache.Count

						If PlaceRecord.sz - _activeCount = _waitingCount Then
							' Windows are placed in cache order. If any window before this one is
							' still idle, this one passes the pulse on and waits again, so the
							' earlier window lays out first.
							Do
								other = records(index).ZC

								If other Is Me Then Exit Do

								If other IsNot Nothing AndAlso other._busyState = 0 Then
									If _waitingCount > 0 Then Monitor.Pulse(gate)
									index = 0
									GoTo l9
								End If

								index += 1
							Loop

							index = 0
l1:
							other = records(index).ZC

							' Tests the candidate, padded by gap on the right and bottom, against
							' each placed window padded the same way. A window at exactly the
							' candidate position always counts as overlapping.
							If other IsNot Me AndAlso other IsNot Nothing AndAlso other._busyState <> 0 Then
								If other._left = candLeft AndAlso other._top = candTop Then
									otherRight = other._left + other._width + gap
									otherBottom = other._top + other._height + gap
								Else
									If other._left >= candRight OrElse other._top >= candBottom Then GoTo l3
									otherRight = other._left + other._width + gap
									If otherRight <= candLeft Then GoTo l3
									otherBottom = other._top + other._height + gap
									If otherBottom <= candTop Then GoTo l3
								End If

								overlapped = True

								' Across the overlapping windows, bestTop keeps the smallest
								' bottom edge that still leaves room for this window's height, and
								' bestLeft keeps the smallest right edge that leaves room for its
								' width.
								If hasTop Then
									If otherBottom >= bestTop Then GoTo l2
								Else
									If otherBottom + winHeight > display.WorkBottom Then GoTo l2
									hasTop = True
								End If

								bestTop = otherBottom
l2:
								If hasLeft Then
									If otherRight >= bestLeft Then GoTo l3
								Else
									If otherRight + winWidth > display.WorkRight Then GoTo l3
									hasLeft = True
								End If

								bestLeft = otherRight
							End If
l3:
							index += 1
							If index < count Then GoTo l1
							' After an overlap, the search tries the next column in the row, then
							' a new row, then the next monitor, and rescans all windows after each
							' move.
							If Not overlapped Then GoTo l10

							If hasLeft Then
								hasLeft = False
								candRight = bestLeft + winWidth + gap
								candLeft = bestLeft
								GoTo l5
							End If

							If Not hasTop Then GoTo l6

							hasTop = False
							candRight = rowRight
							bestLeft = rowLeft
							candTop = bestTop
							candBottom = bestTop + winHeight + gap
l4:
							_top = candTop
							candLeft = rowLeft
l5:
							_left = candLeft
							overlapped = False
							index = 0
							GoTo l1
l6:
							' If the screen layout changed, the search restarts on the new
							' primary. Otherwise it steps through SortedMonitors, and once they
							' are exhausted it falls back to the first candidate.
							current = SystemMonitor.CurrentLayout

							If current IsNot layout Then
								layout = current : display = current.PrimaryMonitor : monitorIndex = 0
							Else
								If monitorIndex >= layout.MonitorCount Then GoTo l7
								display = layout.SortedMonitors(monitorIndex)
								monitorIndex += 1
							End If

							candTop = display.WorkTop + gap
							candLeft = display.WorkLeft + gap
							rowLeft = candLeft
							bestLeft = rowLeft
							candRight = candLeft + winWidth + gap
							rowRight = candRight
							candBottom = candTop + winHeight + gap
							GoTo l4
l7:
							candLeft = startLeft : _left = candLeft
							candTop = startTop : _top = candTop
							GoTo l10
						End If
					Finally
						Monitor.Exit(cache)
					End Try
l9:
					Do While Monitor.Wait(gate, -1, False)
						If PlaceRecord.sz - _activeCount = _waitingCount Then GoTo l0
					Loop
				Finally
					' Runs on every exit from the search. It marks the window placed, moves it
					' from waiting to active and wakes the next waiter when the totals match.
					_busyState = 2

					If Interlocked.Increment(_activeCount) + Interlocked.Decrement(_waitingCount) = PlaceRecord.sz AndAlso _waitingCount > 0 Then Monitor.Pulse(gate)
				End Try
			Finally
				Monitor.Exit(gate)
			End Try
l10:
			' Applied after both locks are released. Other windows' scans read the fields set
			' above, so they already see this position.
			SetBoundsCore(candLeft, candTop, winWidth, winHeight, BoundsSpecified.All)
		End If
	End Sub
End Class
