Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Threading

''' <summary>
''' The place window: one borderless window a place, one tile a file or folder of the place's
''' folder, in the order of _order (keys into Items). It runs on its own thread (Open), because
''' LayoutNewWindow waits for the other place windows. Tiles are drawn relative to their own
''' origin; the geometry fields below (CB0, CCI, CCJ, …) are those offsets.
''' </summary>
Partial Friend NotInheritable Class PlaceSorter

#Region "Tile geometry (read by the items)"
	''' <summary>Side of a tile's picture box; folder mosaics are made at mDPI.Height96Alt.</summary>
	Friend CB0 As Integer
	''' <summary>Picture box: left CCI, top CCJ, Q6 wide, Q8 high. TJ is the tile's width.</summary>
	Friend CCI, CCJ, Q6, Q8, TJ As Integer
	''' <summary>Folder tiles: folder picture CBB at (CCD, CCJ), mosaic at (CBY, CBZ).</summary>
	Friend CBB As Image, CCD, CBY, CBZ As Integer
	''' <summary>Count badge: top MMG (MMD for full-height pictures), left MMZ when wide or centred on MMP, right edge MMQ.</summary>
	Friend MMD, MMG, MMZ, MMP, MMQ As Integer
	''' <summary>Badge drawing: zsq a plain rounded badge (else z196 body with Z195/Z1f0 caps), CBT font, Z1e7 text brush, WZ font metrics.</summary>
	Friend zsq As Boolean = True, z196, Z195, Z1f0 As Image, CBT As Font, Z1e7 As Brush, WZ As FontMetricsHelper.PixelMetrics
	Private _tileHeight, _textHeight, _headerHeight As Integer
#End Region

	''' <summary>The place's records; Items.KeyIndex holds them by key.</summary>
	Friend Items As RecordList
	''' <summary>Key of the selected tile, -1 for none.</summary>
	Friend Z2fc As Integer = -1
	''' <summary>
	''' Sort key: 0 folder order, 1 name, 2 extension, 3 folders first, 4 last change, 5 last
	''' opened, 6 file count, 7 size, 8 kind, 9 name as written, 10 similarity.
	''' </summary>
	Friend dcs As Integer
	Private _descending As Boolean
	Private _order As ValueShiftList(Of Integer)
	Private _record As PlaceRecord
	Private _folder As String
	Private _watcher As FileChangeTracker
	Private _scroll, _columns As Integer
	Private _loadQueue As New Queue(Of Record), _queued As New HashSet(Of Record), _sortWhenLoaded As Boolean
	Private _loader As Thread
	Private _menu As Controls.ContextMenu
	Private _dragStart As Point, _dragMode As Integer, _dragBounds As Rectangle
	''' <summary>Under Mono: the place is disabled under its similarity dialog (see WndProc).</summary>
	Private _underDialog As Boolean
	Private _font As Font
	Private _background As Color = Color.FromArgb(96, 0, 0, 0)

	Public Sub New(ByVal record As PlaceRecord)
		MyBase.New(record)
		_record = record : _folder = record.F3
		Items = New RecordList()
		_order = New ValueShiftList(Of Integer)()
		FormBorderStyle = FormBorderStyle.None
		ShowInTaskbar = False
		StartPosition = FormStartPosition.Manual
		AllowDrop = True
		KeyPreview = True
		DoubleBuffered = True
		SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
		BackColor = Color.FromArgb(40, 40, 40)
		ForeColor = Color.White
		Icon = Startup.Icon
		Text = PlaceName()
		dcs = AppConfig.Database.GetOrDefault(Of Integer)("sort_" & _placeId, 0)
		If dcs < 0 Then dcs = -dcs : _descending = True
		SetGeometry()
		' The place sizes itself in pixels; Mono's autoscaling at load would only measure text
		' through pango on this window's thread, outside the paint lock.
		AutoScale = False
	End Sub

	''' <summary>
	''' Makes the window of a place on a thread of its own and runs it until it closes.
	''' </summary>
	Friend Shared Sub Open(ByVal record As PlaceRecord)
		' Mono's Form constructor measures text (its autoscale size) through pango, here while the
		' places already open paint: under the paint lock.
		Dim window As PlaceSorter
		SyncLock _paintLock : window = New PlaceSorter(record) : End SyncLock
		record.ZC = window
		' Under Mono a UI thread that reads the expose of another thread's window adds it to that window's
		' invalid areas while their owner may be clearing them to paint ("Collection was modified", or a
		' NullReferenceException for an area cleared under it, out of this loop): that expose is lost,
		' and the place's loop goes on.
		Dim t As New Thread(Sub()
			Do
				Try
					Application.Run(window) : Exit Do
				Catch ex As Exception When ex.StackTrace.Contains("Hwnd.AddInvalidArea")
				End Try
			Loop
		End Sub)
		t.IsBackground = True
		t.SetApartmentState(ApartmentState.STA)
		t.Start()
	End Sub

	''' <summary>
	''' Default name of a place: the last part of its folder ("C:\Users\Ann\Games" gives "Games",
	''' a drive root "D:\" gives "D:").
	''' </summary>
	Friend Shared Function zqr(ByVal folder As String) As String
		If folder Is Nothing Then Return String.Empty
		Dim path As String = folder.TrimEnd("\"c, "/"c)
		Dim slash As Integer = path.LastIndexOfAny(New Char() {"\"c, "/"c})
		If slash < 0 OrElse slash = path.Length - 1 Then Return If(path.Length = 0, folder, path)
		Return path.Substring(slash + 1)
	End Function

	Private Function PlaceName() As String
		Dim name As String = Nothing
		If Not AppConfig.Database.TryGetValue(Of String)("name_" & _placeId, name) OrElse String.IsNullOrEmpty(name) Then name = zqr(_placeName)
		Return name
	End Function

#Region "Geometry"
	Private Sub SetGeometry()
		CB0 = mDPI.Height96Alt
		Q6 = mDPI.Height96 : Q8 = mDPI.Height96Alt
		TJ = Q6 + (mDPI.Px10 << 1)
		CCI = (TJ - Q6) >> 1 : CCJ = mDPI.Px6
		CCD = CCI + ((Q6 - CB0) >> 1) : CBY = CCD : CBZ = CCJ
		MMQ = CCD + CB0 : MMG = CCJ + CB0 - mDPI.Px20 : MMD = MMG
		MMZ = MMQ - mDPI.Px32 - mDPI.Px4 : MMP = MMQ - mDPI.Px16 - mDPI.Px4
		_font = New Font(SystemFonts.MessageBoxFont.FontFamily, 9.0F, FontStyle.Regular, GraphicsUnit.Point)
		CBT = New Font(SystemFonts.MessageBoxFont.FontFamily, 7.5F, FontStyle.Bold, GraphicsUnit.Point)
		Z1e7 = Brushes.Black
		Try
			WZ = FontMetricsHelper.GetFontMetrics(CBT)
		Catch
			WZ = New FontMetricsHelper.PixelMetrics(mDPI.Px7, mDPI.Px12, mDPI.Px12)
		End Try
		If WZ.Width <= 0 Then WZ = New FontMetricsHelper.PixelMetrics(mDPI.Px7, mDPI.Px12, mDPI.Px12)
		_textHeight = (_font.Height << 1) + mDPI.Px2
		_tileHeight = CCJ + Q8 + mDPI.Px4 + _textHeight
		_headerHeight = _font.Height + mDPI.Px8
		' The folder picture under the mosaic: a plain translucent card.
		Dim card As New Bitmap(CB0, CB0, PixelFormat.Format32bppPArgb)
		Using gr As Graphics = Graphics.FromImage(card), path As New GraphicsPath()
			gr.SmoothingMode = SmoothingMode.AntiAlias
			GraphicsHelpers.AddRoundedRectangle(path, CB0 - 1, CB0 - 1, CSng(mDPI.ScaledFloat6), CSng(mDPI.ScaledFloat3))
			Using fill As New SolidBrush(Color.FromArgb(80, 255, 220, 120)), edge As New Pen(Color.FromArgb(160, 255, 220, 120))
				gr.FillPath(fill, path) : gr.DrawPath(edge, path)
			End Using
		End Using
		CBB = card
	End Sub

	Protected Friend Overrides Sub PrepareLayout()
		_minWidth = TJ + (mDPI.Px6 << 1)
		_minHeight = _headerHeight + _tileHeight + mDPI.Px6
	End Sub

	''' <summary>Four tiles a row.</summary>
	Protected Friend Overrides Function GetPreferredWidth() As Integer
		Return TJ * 4 + (mDPI.Px6 << 1)
	End Function

	Protected Friend Overrides Sub ApplySize(ByVal w As Integer, ByVal h As Integer)
		_width = w : _height = h
		SetBoundsCore(_left, _top, w, h, BoundsSpecified.Size)
	End Sub

	Private Function ColumnCount() As Integer
		Return Math.Max(1, (ClientSize.Width - (mDPI.Px6 << 1)) \ TJ)
	End Function

	''' <summary>Tile rectangle in client coordinates of the tile at display position index.</summary>
	Private Function TileBounds(ByVal index As Integer) As Rectangle
		Dim columns As Integer = ColumnCount()
		Dim x As Integer = mDPI.Px6 + (index Mod columns) * TJ
		If Localizer.RTL Then x = ClientSize.Width - x - TJ
		Return New Rectangle(x, _headerHeight + (index \ columns) * _tileHeight - _scroll, TJ, _tileHeight)
	End Function

	Private Function IndexAt(ByVal p As Point) As Integer
		Dim count As Integer = _order.Count
		For index As Integer = 0 To count - 1
			If TileBounds(index).Contains(p) Then Return index
		Next
		Return -1
	End Function

	Private Function MaxScroll() As Integer
		Dim rows As Integer = (_order.Count + ColumnCount() - 1) \ ColumnCount()
		Return Math.Max(0, _headerHeight + rows * _tileHeight + mDPI.Px6 - ClientSize.Height)
	End Function

	Private Sub ScrollBy(ByVal delta As Integer)
		Dim value As Integer = Math.Max(0, Math.Min(MaxScroll(), _scroll + delta))
		If value <> _scroll Then _scroll = value : Invalidate()
	End Sub

	Private Sub EnsureVisible(ByVal index As Integer)
		Dim bounds As Rectangle = TileBounds(index)
		If bounds.Top < _headerHeight Then
			ScrollBy(bounds.Top - _headerHeight)
		ElseIf bounds.Bottom > ClientSize.Height Then
			ScrollBy(bounds.Bottom - ClientSize.Height)
		End If
	End Sub
#End Region

#Region "Start and end"
	Protected Overrides Sub OnLoadCore(ByVal e As EventArgs)
		MyBase.OnLoadCore(e)
		LayoutNewWindow()
		_left = Left : _top = Top : _width = Width : _height = Height
		_loader = New Thread(AddressOf LoadPictures)
		_loader.IsBackground = True : _loader.Priority = ThreadPriority.BelowNormal
		_loader.Start()
		LoadFolder()
		_watcher = New FileChangeTracker(Me)
		_watcher.Start(_folder)
		' Showing focuses the window, and Mono makes its X input context then outside its Xlib lock
		' while the other UI threads filter their events through the same input method (starts
		' crashed in XCreateIC or hung there): the context is made here, under the lock.
		SyncLock Global.AldaRix.Controls.TextBoxes.XlibLockedTarget.XlibLock : Focus() : End SyncLock
		' Under Mono the UI threads of the places share one X connection, and a first expose read by
		' another thread waits for this window's next event: a repaint is asked for once it is up.
		Dim repaint As New System.Windows.Forms.Timer() With {.Interval = 1000}
		AddHandler repaint.Tick, Sub()
									 repaint.Dispose()
									 Invalidate()
								 End Sub
		repaint.Start()
	End Sub

	Protected Overrides Sub OnShutdown()
		ExitLayout()
		Dim watcher As FileChangeTracker = Interlocked.Exchange(_watcher, Nothing)
		If watcher IsNot Nothing Then watcher.Dispose()
		SyncLock _loadQueue
			_loadQueue.Clear() : _queued.Clear()
			_loader = Nothing
			Monitor.PulseAll(_loadQueue)
		End SyncLock
		Dim records() As Record = Items.Values
		For index As Integer = Items.Count - 1 To 0 Step -1
			If records(index) IsNot Nothing Then records(index).Dispose()
		Next
		If _record.ZC Is Me Then _record.ZC = Nothing
	End Sub

	''' <summary>The folder's entries in the order the folder gives them; Nothing when it can't be read.</summary>
	Private Function FolderEntries() As IO.FileSystemInfo()
		Try
			Return New IO.DirectoryInfo(_folder).GetFileSystemInfos()
		Catch ex As Exception
			If Not API.eR(ex) Then Throw
			Return Nothing
		End Try
	End Function

	Private Sub LoadFolder()
		Dim entries() As IO.FileSystemInfo = FolderEntries()
		If entries Is Nothing Then Return
		For Each entry As IO.FileSystemInfo In entries
			If (entry.Attributes And (IO.FileAttributes.Hidden Or IO.FileAttributes.System)) = 0 Then AddRecord(entry.Name)
		Next
		SortOrder()
		' A stored similarity order compares the tiles' pictures: LoadPictures starts it once they are loaded.
		If dcs = 10 Then
			SyncLock _loadQueue
				_sortWhenLoaded = True : Monitor.Pulse(_loadQueue)
			End SyncLock
		End If
	End Sub

	''' <summary>The item class for a name: folders, images, audio and video have their own tiles.</summary>
	Private Function AddRecord(ByVal name As String) As Record
		Dim path As String = _folder.TrimEnd("\"c, "/"c) & "\" & name
		Dim item As Record, folder As Boolean = IO.Directory.Exists(path)
		If folder Then
			item = New fini_directory()
		Else
			Select Case If(NameHelper.CMK(path), String.Empty)
				Case "BMP", "GIF", "JPG", "JPEG", "PNG", "TIF", "TIFF", "ICO", "WMF"
					item = New fini_image()
				Case "MP3", "WMA", "WAV", "OGG", "M4A", "MID", "MIDI", "FLAC"
					item = New fini_audio()
				Case "AVI", "MPG", "MPEG", "MP4", "MKV", "MOV", "WMV", "FLV", "WEBM"
					item = New fini_media()
				Case Else
					item = New Record(0UI, 0)
			End Select
		End If
		item.SetPath(path, folder)
		item.CT = Me
		Items.Add(item)
		_order.Add(item.key)
		QueueLoad(item)
		Return item
	End Function

	''' <summary>True when name is in the folder and neither hidden nor system, the entries LoadFolder shows.</summary>
	Private Function Listed(ByVal name As String) As Boolean
		Try
			Return (IO.File.GetAttributes(_folder.TrimEnd("\"c, "/"c) & "\" & name) And (IO.FileAttributes.Hidden Or IO.FileAttributes.System)) = 0
		Catch ex As Exception
			If Not API.eR(ex) Then Throw
			Return False
		End Try
	End Function

	Private Sub RemoveRecord(ByVal name As String)
		Dim item As Record = Nothing
		If Items.Remove(name, item) Then
			_order.Remove(item.key)
			If Z2fc = item.key Then Z2fc = -1
			item.Dispose()
		End If
	End Sub
#End Region

#Region "Pictures"
	Private Sub QueueLoad(ByVal item As Record)
		' A tile waits in the queue once, so a folder tile's LoadFromPath (which starts its
		' watcher) runs once.
		SyncLock _loadQueue
			If Not _queued.Add(item) Then Return
			_loadQueue.Enqueue(item)
			Monitor.Pulse(_loadQueue)
		End SyncLock
	End Sub

	''' <summary>Loader thread: loads or re-sizes the pictures of queued tiles, then repaints them.</summary>
	Private Sub LoadPictures()
		Dim item As Record
		Do
			SyncLock _loadQueue
				Do While _loadQueue.Count = 0
					If _loader Is Nothing Then Return
					If _sortWhenLoaded Then
						_sortWhenLoaded = False
						Try
							BeginInvoke(New MethodInvoker(AddressOf SortBySimilarity))
						Catch ex As InvalidOperationException
						End Try
					End If
					Monitor.Wait(_loadQueue)
				Loop
				If _loader Is Nothing Then Return
				item = _loadQueue.Dequeue()
				_queued.Remove(item)
			End SyncLock
			If item.ilm() Then
				Dim drawn As Boolean
				Try
					If item.iM = 1 AndAlso Not item.CHM Then
						item.ResetThumbnail() : drawn = True
					Else
						drawn = item.LoadFromPath()
					End If
				Catch ex As Exception
					If Not API.eR(ex) Then Throw
				End Try
				If Not item.dlm() AndAlso drawn Then H6(item.key)
			End If
		Loop
	End Sub

	''' <summary>Repaints the tile of key; any thread.</summary>
	Friend Sub H6(ByVal key As Integer)
		If Not IsHandleCreated OrElse _state <> StateRunning Then Return
		Try
			BeginInvoke(New Action(Of Integer)(AddressOf InvalidateTile), key)
		Catch ex As InvalidOperationException
		End Try
	End Sub

	Private Sub InvalidateTile(ByVal key As Integer)
		Dim index As Integer = _order.IndexOf(key)
		If index >= 0 Then Invalidate(TileBounds(index))
	End Sub

	Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
		e.Graphics.Clear(BackColor)
	End Sub

	' libgdiplus draws text through pango, which is not safe from several threads at once: the places,
	' each on a thread of its own, paint one at a time, and the loader threads draw their text under
	' the same lock.
	Friend Shared ReadOnly _paintLock As New Object()

	' Under the paint lock, which WndProc takes for the whole WM_PAINT.
	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		PaintTiles(e)
	End Sub

	Private Sub PaintTiles(ByVal e As PaintEventArgs)
		Dim gr As Graphics = e.Graphics
		gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
		Dim keys() As Integer = _order._items, count As Integer = _order.Count
		Dim records() As Record = Items.KeyIndex
		Dim textFormat As New StringFormat(StringFormatFlags.LineLimit) With {.Alignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter}
		For index As Integer = 0 To count - 1
			Dim bounds As Rectangle = TileBounds(index)
			If bounds.Bottom <= _headerHeight OrElse bounds.Top >= ClientSize.Height Then
				Dim hidden As Record = records(keys(index))
				If hidden IsNot Nothing Then hidden.CFP = True
				Continue For
			End If
			If Not bounds.IntersectsWith(e.ClipRectangle) Then Continue For
			Dim item As Record = records(keys(index))
			If item Is Nothing Then Continue For
			item.CFP = False
			Dim selected As Boolean = item.key = Z2fc
			If selected Then
				Using fill As New SolidBrush(Color.FromArgb(70, 120, 170, 255))
					gr.FillRectangle(fill, bounds.X + 1, bounds.Y + 1, bounds.Width - 2, bounds.Height - 2)
				End Using
			End If
			Dim state As GraphicsState = gr.Save()
			Try
				gr.SetClip(Rectangle.Intersect(bounds, New Rectangle(0, _headerHeight, ClientSize.Width, ClientSize.Height)))
				gr.TranslateTransform(bounds.X, bounds.Y)
				Dim modeSet As Boolean
				If item.ShouldRefresh() Then QueueLoad(item)
				' Lock order: a tile's gate, then the paint lock (a folder tile's watcher draws its text
				' pages under both), so the gate is awaited with the paint lock given back, as often as
				' this thread holds it (the paint, and the loop under the similarity dialog).
				Dim held As Integer = 0
				Do While Monitor.IsEntered(_paintLock) : Monitor.Exit(_paintLock) : held += 1 : Loop
				item.aR()
				For hold As Integer = 1 To held : Monitor.Enter(_paintLock) : Next
				Try
					item.DrawImage(gr, selected, modeSet)
				Finally
					item.rR()
				End Try
				gr.CompositingMode = CompositingMode.SourceOver
				gr.DrawString(item.CHJ, _font, Brushes.White, New RectangleF(mDPI.Px2, CCJ + Q8 + mDPI.Px4, TJ - mDPI.Px4, _textHeight), textFormat)
			Finally
				gr.Restore(state)
			End Try
		Next
		textFormat.Dispose()
		' Header: the place's name.
		Using fill As New SolidBrush(Color.FromArgb(60, 60, 60))
			gr.FillRectangle(fill, 0, 0, ClientSize.Width, _headerHeight)
		End Using
		TextRenderer.DrawText(gr, Text, _font, New Rectangle(mDPI.Px6, 0, ClientSize.Width - mDPI.Px12, _headerHeight), Color.White, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
		' Scroll position and the size grip.
		Dim range As Integer = MaxScroll()
		If range > 0 Then
			Dim track As Integer = ClientSize.Height - _headerHeight
			Dim thumb As Integer = Math.Max(mDPI.Px16, track * track \ (track + range))
			gr.FillRectangle(Brushes.Gray, ClientSize.Width - mDPI.Px4, _headerHeight + (track - thumb) * _scroll \ range, mDPI.Px3, thumb)
		End If
		gr.FillPolygon(Brushes.Gray, New Point() {New Point(ClientSize.Width, ClientSize.Height - mDPI.Px10), New Point(ClientSize.Width, ClientSize.Height), New Point(ClientSize.Width - mDPI.Px10, ClientSize.Height)})
	End Sub

	Protected Overrides Sub OnResize(ByVal e As EventArgs)
		MyBase.OnResize(e)
		If _columns <> ColumnCount() Then
			_columns = ColumnCount()
			Dim records() As Record = Items.Values
			For index As Integer = Items.Count - 1 To 0 Step -1
				records(index).ApplyFlags(16384UI)
			Next
		End If
		ScrollBy(0)
		Invalidate()
	End Sub
#End Region

#Region "Sorting"
	''' <summary>Sorts again by the present key; any thread.</summary>
	Friend Sub rrz()
		If Not IsHandleCreated OrElse _state <> StateRunning Then Return
		Try
			BeginInvoke(New MethodInvoker(AddressOf SortAndPaint))
		Catch ex As InvalidOperationException
		End Try
	End Sub

	Private Sub SortAndPaint()
		SortOrder() : Invalidate()
	End Sub

	Private Sub SortOrder()
		Dim comparer As IComparer(Of Integer)
		Select Case dcs
			Case 1 : comparer = If(_descending, CType(New ReverseSortByN(Me), IComparer(Of Integer)), New SortByN(Me))
			Case 2 : comparer = If(_descending, CType(New ReverseSortByE(Me), IComparer(Of Integer)), New SortByE(Me))
			Case 3 : comparer = If(_descending, CType(New ReverseSortByF(Me), IComparer(Of Integer)), New SortByF(Me))
			Case 4 : comparer = If(_descending, CType(New ReverseSortByL(Me), IComparer(Of Integer)), New SortByL(Me))
			Case 5 : comparer = If(_descending, CType(New ReverseSortByU(Me), IComparer(Of Integer)), New SortByU(Me))
			Case 6 : comparer = If(_descending, CType(New ReverseSortByC(Me), IComparer(Of Integer)), New SortByC(Me))
			Case 7 : comparer = If(_descending, CType(New ReverseSortByS(Me), IComparer(Of Integer)), New SortByS(Me))
			Case 8 : comparer = If(_descending, CType(New ReverseSortByB(Me), IComparer(Of Integer)), New SortByB(Me))
			Case 9 : comparer = If(_descending, CType(New ReverseSortByR(Me), IComparer(Of Integer)), New SortByR(Me))
			Case 0
				' Folder order: the order the folder gives its entries, as LoadFolder adds them.
				Dim entries() As IO.FileSystemInfo = FolderEntries()
				If entries Is Nothing Then Return
				Dim rank As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
				For Each entry As IO.FileSystemInfo In entries
					rank(entry.Name) = rank.Count
				Next
				Dim records() As Record = Items.KeyIndex
				Dim at As Func(Of Integer, Integer) = Function(key) If(rank.ContainsKey(records(key).AK), rank(records(key).AK), Integer.MaxValue)
				comparer = Collections.Generic.Comparer(Of Integer).Create(Function(a, b) at(a).CompareTo(at(b)))
			Case Else : Return
		End Select
		Array.Sort(Of Integer)(_order._items, 0, _order.Count, comparer)
	End Sub

	Private Sub SetSort(ByVal kind As Integer, ByVal descending As Boolean)
		dcs = kind : _descending = descending
		AppConfig.Database.SetValue(Of Integer)("sort_" & _placeId, If(descending, -kind, kind))
		If kind = 10 Then SortBySimilarity() Else SortAndPaint()
	End Sub

	''' <summary>Similarity order, worked out on a thread while dialogSorting shows the progress.</summary>
	Private Sub SortBySimilarity()
		Dim keys As New ValueShiftList(Of Integer)(_order.Count)
		For index As Integer = 0 To _order.Count - 1
			keys.Add(_order._items(index))
		Next
		Dim descending As Boolean = _descending
		' The dialog lays out and measures its text as it is made and given its texts, on this thread
		' while the other places paint: under the paint lock (pango is not safe from several threads).
		Dim dialog As dialogSorting
		SyncLock _paintLock
			dialog = New dialogSorting()
			dialog._header.Text = Localizer.Translate("Sorting by similarity")
			dialog._linkTarget = _folder
			dialog.DetailsLink.Text = _folder
		End SyncLock
		Using dialog
			Dim started As New EventSignal(False)
			Dim worker As New Thread(Sub()
										 SimilaritySorter.Sort(descending, dialog, Items, keys, started)
										 ' Exit may have shut the dialog down under the sort (its handlers gone): there is
										 ' nothing left to close then, and the fault must not end the process before the store is saved.
										 Try
											 dialog.MarkComplete()
										 Catch ex As Exception When dialog._state <= StateStopping
										 End Try
									 End Sub)
			worker.IsBackground = True : worker.Priority = ThreadPriority.BelowNormal
			worker.Start()
			' The dialog copies the progress range once, when it shows; Sort stores it before this is set.
			started.WaitOne()
			If Type.GetType("Mono.Runtime") Is Nothing Then
				dialog.ShowDialog(Me)
			Else
				' Mono's ShowDialog disables, and enables again, the forms of every thread, reading the
				' list of open forms outside its lock while the other places' threads add theirs. As on
				' Windows, the dialog disables only its own thread's window, this place's, and runs on
				' the place's loop.
				Dim enable As Reflection.MethodInfo = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("EnableWindow", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
				enable.Invoke(Nothing, New Object() {Handle, False}) : _underDialog = True
				' Showing focuses the dialog, and Mono makes its X input context then outside its Xlib
				' lock (see OnLoadCore): it is shown under that lock, taken after the paint lock as its
				' link's handle takes them.
				SyncLock _paintLock
					SyncLock Global.AldaRix.Controls.TextBoxes.XlibLockedTarget.XlibLock : dialog.Show(Me) : End SyncLock
				End SyncLock
				' As on Windows, the owner is active again only where the dialog still had the keys when it
				' closed: a window the user activated meanwhile keeps them.
				Dim hadKeys As Boolean
				AddHandler dialog.FormClosed, Sub() hadKeys = dialog.ContainsFocus
				' The dialog's paints hide and show Mono's caret (see WndProc): its messages run under the paint lock.
				Do While dialog.Visible
					SyncLock _paintLock : Application.DoEvents() : End SyncLock : Thread.Sleep(15)
				Loop
				_underDialog = False
				' A place closed meanwhile (Exit) has no window left to enable.
				If IsHandleCreated Then enable.Invoke(Nothing, New Object() {Handle, True}) : If hadKeys Then API.SetForegroundWindow(_handle)
			End If
			worker.Join()
		End Using
		If keys.Count = _order.Count Then
			_order.Clear()
			For index As Integer = 0 To keys.Count - 1
				_order.Add(keys._items(index))
			Next
		End If
		Invalidate()
	End Sub
#End Region

#Region "Following the folder"
	''' <summary>
	''' From the folder watcher: names changed, created and deleted, and renames old → new. The
	''' lists are taken over and emptied here; the tiles follow on the window's thread.
	''' </summary>
	Friend Sub CreateShortcut(ByVal changed As SortedFastList(Of String), ByVal created As SortedFastList(Of String), ByVal deleted As SortedFastList(Of String), ByVal renames As SortedArrayMap(Of String, String)) Implements IShortcutCreator.CreateShortcut
		Dim changedNames() As String = TakeAll(changed), createdNames() As String = TakeAll(created), deletedNames() As String = TakeAll(deleted)
		Dim oldNames(renames.Count - 1) As String, newNames(renames.Count - 1) As String
		Array.Copy(renames.Keys, oldNames, oldNames.Length) : Array.Copy(renames.Values, newNames, newNames.Length)
		renames.Clear()
		If Not IsHandleCreated OrElse _state <> StateRunning Then Return
		Try
			BeginInvoke(New MethodInvoker(Sub() ApplyChanges(changedNames, createdNames, deletedNames, oldNames, newNames)))
		Catch ex As InvalidOperationException
		End Try
	End Sub

	Private Shared Function TakeAll(ByVal list As SortedFastList(Of String)) As String()
		Dim names(list.Count - 1) As String
		Array.Copy(list._items, names, names.Length)
		list.Clear()
		Return names
	End Function

	Private Sub ApplyChanges(ByVal changed() As String, ByVal created() As String, ByVal deleted() As String, ByVal oldNames() As String, ByVal newNames() As String)
		Dim item As Record = Nothing
		For Each name As String In deleted
			RemoveRecord(name)
		Next
		For index As Integer = 0 To oldNames.Length - 1
			If Items.TryGetValue(oldNames(index), item) Then
				Dim oldPath As String = item.E0
				' A rename onto a taken name replaces the file under it.
				RemoveRecord(oldNames(index)) : RemoveRecord(newNames(index))
				If Listed(newNames(index)) Then ThumbnailCache.RenameCacheEntry(oldPath, AddRecord(newNames(index)).E0)
			ElseIf Not Items.TryGetValue(newNames(index), item) AndAlso Listed(newNames(index)) Then
				AddRecord(newNames(index))
			End If
		Next
		For Each name As String In created
			If Not Items.TryGetValue(name, item) AndAlso Listed(name) Then AddRecord(name)
		Next
		For Each name As String In changed
			' Folder tiles follow their contents through their own watcher.
			If Items.TryGetValue(name, item) AndAlso Not item.MN Then
				item.SetPath(item.E0, False)
				item.CHM = True : QueueLoad(item)
			End If
		Next
		SortOrder()
		ScrollBy(0)
		Invalidate()
	End Sub
#End Region

#Region "Commands"
	Private Function Selected() As Record
		If Z2fc < 0 OrElse Z2fc >= Items.KeyIndex.Length Then Return Nothing
		Return Items.KeyIndex(Z2fc)
	End Function

	Private Sub SelectIndex(ByVal index As Integer)
		Dim previous As Record = Selected()
		Dim item As Record = Nothing
		If index >= 0 AndAlso index < _order.Count Then item = Items.KeyIndex(_order._items(index))
		If previous Is item Then Return
		If previous IsNot Nothing Then previous.ResetReady() : H6(previous.key)
		If item Is Nothing Then
			Z2fc = -1
		Else
			Z2fc = item.key : item.MarkReady() : EnsureVisible(index) : H6(item.key)
		End If
	End Sub

	''' <summary>Tiles with a viewer of their own open in it; all others through the shell.</summary>
	Private Sub OpenItem(ByVal item As Record, ByVal withShell As Boolean)
		If item Is Nothing Then Return
		If Not withShell AndAlso item.CFQ Then
			' A running viewer or player is signalled by OpenViewer (CanOpen is False then).
			item.CanOpen() : item.OpenViewer()
			H6(item.key)
		ElseIf item.ilm() Then
			item.TryOpenDefault()
		End If
	End Sub

	Private Sub RenameItem(ByVal item As Record)
		If item Is Nothing Then Return
		Dim index As Integer = _order.IndexOf(item.key)
		If index < 0 Then Return
		Dim bounds As Rectangle = TileBounds(index)
		bounds = RectangleToScreen(New Rectangle(bounds.X, bounds.Y + CCJ + Q8, bounds.Width, _textHeight + mDPI.Px4))
		Dim dialog As New dialogRenameElement()
		dialog.ResultName = item.AK
		If dialog.ShowDialog(_handle, bounds) = DialogResult.OK AndAlso Not String.Equals(dialog.ResultName, item.AK) Then
			Dim target As String = _folder.TrimEnd("\"c, "/"c) & "\" & dialog.ResultName
			ShellFileOps.Rename(item.E0, target, False, False)
		End If
	End Sub

	Private Sub DeleteItem(ByVal item As Record)
		If item Is Nothing Then Return
		ShellFileOps.Delete(item.E0, False, True)
	End Sub

	Private Sub RenamePlace()
		Using dialog As New dialogRenameContainer()
			Dim name As String = PlaceName()
			dialog._originalName = name
			dialog.NameBox.Text = name
			Dim answer As DialogResult = dialog.ShowDialog(Me)
			' As on Windows, the owner is active again when its dialog closes, so the next key reaches the place.
			API.SetForegroundWindow(_handle)
			Select Case answer
				Case DialogResult.Yes
					AppConfig.Database.SetValue(Of String)("name_" & _placeId, dialog.NameBox.Text)
				Case DialogResult.No
					AppConfig.Database.Remove("name_" & _placeId)
				Case Else
					Return
			End Select
		End Using
		Text = PlaceName()
		Invalidate(New Rectangle(0, 0, ClientSize.Width, _headerHeight))
	End Sub

	Private Sub ShowMenu(ByVal at As Point)
		If _menu IsNot Nothing Then _menu.Dispose()
		_menu = New Controls.ContextMenu()
		Dim item As Record = Selected()
		If item IsNot Nothing Then
			_menu.MenuItems.Add(Localizer.Translate("&Open"), Sub() OpenItem(item, True))
			If item.CFQ Then _menu.MenuItems.Add(If(item.Q5 = 4UI, Localizer.Translate("&View"), Localizer.Translate("&Play")), Sub() OpenItem(item, False))
			_menu.MenuItems.Add(Localizer.Translate("Re&name"), Sub() RenameItem(item))
			_menu.MenuItems.Add(Localizer.Translate("&Delete"), Sub() DeleteItem(item))
			_menu.MenuItems.Add("-")
		End If
		Dim sortMenu As MenuItem = _menu.MenuItems.Add(Localizer.Translate("&Sort by"))
		Dim names() As String = {"Folder order", "Name", "Type", "Folders first", "Date modified", "Last opened", "File count", "Size", "Kind", "Name as written", "Similarity"}
		For kind As Integer = 0 To names.Length - 1
			Dim chosen As Integer = kind
			Dim entry As MenuItem = sortMenu.MenuItems.Add(Localizer.Translate(names(kind)), Sub() SetSort(chosen, _descending AndAlso chosen <> 0))
			entry.RadioCheck = True : entry.Checked = (dcs = kind)
		Next
		sortMenu.MenuItems.Add("-")
		Dim reverse As MenuItem = sortMenu.MenuItems.Add(Localizer.Translate("Descending"), Sub() SetSort(dcs, Not _descending))
		reverse.Checked = _descending
		_menu.MenuItems.Add(Localizer.Translate("&Rename container..."), Sub() RenamePlace())
		_menu.MenuItems.Add(Localizer.Translate("Open &folder"), Sub() ShellLauncher.OpenFile(_folder, Nothing))
		' The menu takes a point on the screen, as TrackPopupMenuEx does.
		_menu.Show(Me, PointToScreen(at))
	End Sub
#End Region

#Region "Mouse, keys and drops"
	Private Const DragNone As Integer = 0, DragMove As Integer = 1, DragSize As Integer = 2

	''' <summary>
	''' Mono hands a disabled window its mouse and key messages still, and the loop under the similarity
	''' dialog dispatches them: the place drops them there, as Windows gives a disabled window none.
	''' Mono hides and shows its one caret around every paint, on whatever thread, while a text box on
	''' another thread may destroy it: the whole paint (WM_PAINT) is under the paint lock, under which
	''' the text boxes' messages run (see TextBoxes.XlibLockedTarget).
	''' </summary>
	Protected Overrides Sub WndProc(ByRef m As Message)
		If _underDialog AndAlso (m.Msg >= &H100 AndAlso m.Msg <= &H109 OrElse m.Msg >= &H200 AndAlso m.Msg <= &H20E) Then Return
		If m.Msg <> &HF Then MyBase.WndProc(m) : Return
		SyncLock _paintLock : MyBase.WndProc(m) : End SyncLock
	End Sub

	Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
		MyBase.OnMouseDown(e)
		Focus()
		Dim index As Integer = If(e.Y >= _headerHeight, IndexAt(e.Location), -1)
		If e.Button = MouseButtons.Left AndAlso index < 0 Then
			' The header and empty space move the window; the bottom right corner sizes it.
			_dragMode = If(e.X >= ClientSize.Width - mDPI.Px12 AndAlso e.Y >= ClientSize.Height - mDPI.Px12, DragSize, DragMove)
			_dragStart = Control.MousePosition : _dragBounds = Bounds
			Capture = True
		End If
		SelectIndex(index)
	End Sub

	Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
		MyBase.OnMouseMove(e)
		If _dragMode = DragNone Then
			Cursor = If(e.X >= ClientSize.Width - mDPI.Px12 AndAlso e.Y >= ClientSize.Height - mDPI.Px12, Cursors.SizeNWSE, Cursors.Default)
			Return
		End If
		Dim dx As Integer = Control.MousePosition.X - _dragStart.X, dy As Integer = Control.MousePosition.Y - _dragStart.Y
		If _dragMode = DragMove Then
			Location = New Point(_dragBounds.X + dx, _dragBounds.Y + dy)
		Else
			Size = New Size(Math.Max(_minWidth, _dragBounds.Width + dx), Math.Max(_minHeight, _dragBounds.Height + dy))
		End If
	End Sub

	Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
		MyBase.OnMouseUp(e)
		If _dragMode <> DragNone Then
			_dragMode = DragNone : Capture = False
			If Bounds <> _dragBounds Then
				_left = Left : _top = Top : _width = Width : _height = Height
				SaveLocation()
			End If
		ElseIf (e.Button And Not Control.MouseButtons And MouseButtons.Right) <> 0 Then
			' The released button is the one no longer held: Mono adds to e.Button a button whose release a
			' closing menu took (a right click then came as Left+Right, and with Right left over every left click did).
			ShowMenu(e.Location)
		End If
	End Sub

	Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
		MyBase.OnMouseDoubleClick(e)
		If e.Button = MouseButtons.Left AndAlso e.Y >= _headerHeight Then
			Dim index As Integer = IndexAt(e.Location)
			If index >= 0 Then OpenItem(Items.KeyIndex(_order._items(index)), False)
		ElseIf e.Button = MouseButtons.Left Then
			RenamePlace()
		End If
	End Sub

	Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
		MyBase.OnMouseWheel(e)
		ScrollBy(-e.Delta * _tileHeight \ 240)
	End Sub

	Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
		MyBase.OnKeyDown(e)
		Dim index As Integer = If(Z2fc < 0, -1, _order.IndexOf(Z2fc))
		Dim columns As Integer = ColumnCount()
		Select Case e.KeyCode
			Case Keys.Left : SelectIndex(Math.Max(0, index - 1))
			Case Keys.Right : SelectIndex(Math.Min(_order.Count - 1, index + 1))
			Case Keys.Up : SelectIndex(Math.Max(0, index - columns))
			Case Keys.Down : SelectIndex(If(index < 0, 0, Math.Min(_order.Count - 1, index + columns)))
			Case Keys.Home : SelectIndex(0)
			Case Keys.End : SelectIndex(_order.Count - 1)
			Case Keys.PageDown : ScrollBy(ClientSize.Height - _headerHeight)
			Case Keys.PageUp : ScrollBy(_headerHeight - ClientSize.Height)
			Case Keys.Enter : OpenItem(Selected(), e.Shift)
			Case Keys.F2 : RenameItem(Selected())
			Case Keys.Delete : DeleteItem(Selected())
			Case Keys.Apps : ShowMenu(New Point(mDPI.Px10, _headerHeight))
			Case Else : Return
		End Select
		e.Handled = True
	End Sub

	Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
		MyBase.OnDragEnter(e)
		OnDragOver(e)
	End Sub

	''' <summary>Dropped files are copied in; with Shift they are moved.</summary>
	Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
		If e.Data.GetDataPresent(DataFormats.FileDrop) Then
			e.Effect = If((e.KeyState And 4) = 4 AndAlso (e.AllowedEffect And DragDropEffects.Move) <> 0, DragDropEffects.Move, DragDropEffects.Copy)
		Else
			e.Effect = DragDropEffects.None
		End If
	End Sub

	Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
		MyBase.OnDragDrop(e)
		Dim files() As String = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
		If files Is Nothing OrElse files.Length = 0 Then Return
		If e.Effect = DragDropEffects.Move Then
			ShellFileOps.Move(files, _folder, False, True)
		Else
			ShellFileOps.Copy(files, _folder, False, True)
		End If
	End Sub
#End Region

#Region "Slots"
	''' <summary>True when the tile at display position index passes filter.</summary>
	Friend Overrides Function TryFindSlot(ByVal action As ShellLauncher.IPathAction, ByVal index As Integer, ByVal filter As AppConfig.Funct(Of Record, Boolean)) As Boolean
		If index < 0 OrElse index >= _order.Count Then Return False
		Dim item As Record = Items.KeyIndex(_order._items(index))
		Return item IsNot Nothing AndAlso (filter Is Nothing OrElse filter(item))
	End Function
	''' <summary>True when a tile at display position index or later passes filter.</summary>
	Friend Overrides Function TryFindSlotFrom(ByVal action As ShellLauncher.IPathAction, ByVal index As Integer, ByVal filter As AppConfig.Funct(Of Record, Boolean)) As Boolean
		For position As Integer = Math.Max(0, index) To _order.Count - 1
			If TryFindSlot(action, position, filter) Then Return True
		Next
		Return False
	End Function
	''' <summary>Moves index to the next display position; False past the last tile.</summary>
	Friend Overrides Function TryNextSlot(ByRef index As Integer) As Boolean
		If index + 1 >= _order.Count Then Return False
		index += 1
		Return True
	End Function
#End Region

End Class
