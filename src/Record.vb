Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Threading

''' <summary>
''' One tile of a place window: a file, or the base of the folder and media tiles. Fields are read
''' and written under the record's gate (aR/rR to read, aRW/rRW to write). uM counts the threads
''' that use the record; Dispose makes it negative, and the last user out runs ResetState.
''' </summary>
Friend Class Record : Implements MediaUtil.IMediaSource

	''' <summary>Key in the owner's RecordList (KeyIndex); fixed while the record is listed.</summary>
	Friend key As Integer
	''' <summary>File name within the place's folder; RecordList looks records up by it.</summary>
	Friend AK As String
	''' <summary>Full path the tile loads from. A6 is the path it opens; a rename sets A6 first.</summary>
	Friend E0, A6 As String
	''' <summary>Name shown under the tile.</summary>
	Friend CHJ As String
	''' <summary>Upper-case extension, empty when the name has none.</summary>
	Friend HZ As String = String.Empty
	''' <summary>True for a folder tile.</summary>
	Friend MN As Boolean
	''' <summary>File count (folders) and size in bytes.</summary>
	Friend J1 As UInteger, J2 As ULong
	''' <summary>Content kind: 1 audio, 2 video, 3 mixed media, 4 images, 7 documents, 0 other.</summary>
	Friend Q5 As UInteger
	Friend nm As Byte
	''' <summary>FG: the picture is the shared image of the extension (never disposed here).</summary>
	Friend FG As Boolean
	''' <summary>CFQ: the tile opens in a viewer or player of its own. CFT: that viewer is running.</summary>
	Friend CFQ, CFT As Boolean
	''' <summary>Overlay state: 0 idle, 1 selected, 2 playing, 3 ready to view, 4 open.</summary>
	Friend VI As Integer
	''' <summary>Picture state: 0 none, 1 loaded but not sized for the tile, 2 CFW drawn as it is, 3 CFN drawn.</summary>
	Friend iM As Integer
	''' <summary>CFW the picture as loaded (ii its info), CFN its copy scaled to CFD x CFK.</summary>
	Friend CFW, CFN As Image
	Friend CFK, CFD As Integer
	Friend ii As ImageInfo
	''' <summary>CHM: the file changed since the picture loaded. CHQ: the picture was loaded once.</summary>
	Friend CHM, CHQ As Boolean
	''' <summary>True while the tile lies outside the visible part of its window: no repaint is asked for.</summary>
	Friend CFP As Boolean
	''' <summary>The place window that shows the tile.</summary>
	Friend CT As PlaceSorter
	''' <summary>Users of the record; negative once disposed.</summary>
	Friend uM As Integer

	''' <summary>Last write time (UTC file time) and the tick of the last opening, for sorting.</summary>
	Friend _written As Long, _used As Long
	Private _flags As UInteger
	Private ReadOnly _gate As New ReadWriteGate()

	Public Sub New(ByVal flags As UInteger, ByVal kind As Integer)
		_flags = flags : Q5 = CUInt(kind)
	End Sub

	''' <summary>
	''' Fills the names from a path. folder marks a folder tile.
	''' </summary>
	Friend Sub SetPath(ByVal path As String, ByVal folder As Boolean)
		E0 = path : A6 = path
		Dim slash As Integer = path.LastIndexOf("\"c)
		AK = path.Substring(slash + 1)
		If folder Then
			MN = True : HZ = String.Empty : CHJ = AK
		Else
			' Shortcuts show their name without the extension.
			HZ = If(NameHelper.CMK(path), String.Empty)
			CHJ = If(HZ Is "LNK" OrElse HZ = "URL", AK.Substring(0, AK.Length - 4), AK)
		End If
		Try
			If folder Then
				_written = IO.Directory.GetLastWriteTimeUtc(path).ToFileTimeUtc()
			Else
				Dim info As New IO.FileInfo(path)
				_written = info.LastWriteTimeUtc.ToFileTimeUtc() : J2 = CULng(info.Length)
			End If
		Catch
		End Try
	End Sub

#Region "Lifetime and locks"
	''' <summary>Takes a use of the record; False (and no use taken) once it is disposed.</summary>
	Friend Function ilm() As Boolean
		If Interlocked.Increment(uM) > 0 Then Return True
		dln()
		Return False
	End Function
	''' <summary>Gives a use back; True when the record is disposed and the caller must stop.</summary>
	Friend Function dlm() As Boolean
		Dim count As Integer = Interlocked.Decrement(uM)
		If count >= 0 Then Return False
		If count = Integer.MinValue Then ResetState()
		Return True
	End Function
	''' <summary>Gives a use back.</summary>
	Friend Sub dln()
		If Interlocked.Decrement(uM) = Integer.MinValue Then ResetState()
	End Sub
	''' <summary>True (and the use given back) when the record is disposed; else the use is kept.</summary>
	Friend Function dly() As Boolean
		If uM >= 0 Then Return False
		dln()
		Return True
	End Function
	''' <summary>Marks the record as opened now (the U sort key).</summary>
	Friend Sub mmm()
		_used = DateTime.UtcNow.Ticks
	End Sub
	''' <summary>Ends the record: the last user out runs ResetState.</summary>
	Friend Sub Dispose()
		Dim count As Integer = uM
		Do
			If count < 0 Then Return
			Dim seen As Integer = Interlocked.CompareExchange(uM, count + Integer.MinValue, count)
			If seen = count Then Exit Do
			count = seen
		Loop
		If count = 0 Then ResetState()
	End Sub

	Friend Sub aR()
		_gate.EnterRead()
	End Sub
	Friend Sub rR()
		_gate.ExitRead()
	End Sub
	Friend Sub aRW()
		_gate.EnterWrite()
	End Sub
	Friend Sub rRW()
		_gate.ExitWrite()
	End Sub
#End Region

#Region "Picture"
	''' <summary>The tile's layout changed (new tile size or font).</summary>
	Protected Overridable Sub Advance()
	End Sub
	''' <summary>The window's flags changed.</summary>
	Friend Overridable Sub ApplyFlags(ByVal t As UInteger)
		_flags = t
	End Sub
	''' <summary>
	''' Draws the picture into the tile's image box (CT.CCI, CT.CCJ, Q6 x Q8), centred
	''' horizontally and standing on the box's bottom.
	''' </summary>
	Friend Overridable Sub DrawImage(ByVal canvas As Graphics, ByVal highlighted As Boolean, ByRef modeSet As Boolean)
		Dim state As Integer = iM
		If state < 2 Then Return
		Dim sorter As PlaceSorter = CT
		Dim picture As Image, w, h As Integer
		If state = 3 Then
			picture = CFN : w = CFD : h = CFK
		Else
			picture = CFW : w = ii.Width : h = ii.Height
		End If
		If picture Is Nothing Then Return
		If Not modeSet AndAlso (highlighted OrElse ii.HasAlpha) Then
			modeSet = True
			canvas.CompositingMode = CompositingMode.SourceOver
		End If
		Dim x As Integer = sorter.CCI + ((sorter.Q6 - w) >> 1), y As Integer = sorter.CCJ + sorter.Q8 - h
		If state = 2 AndAlso FG Then
			' Shared pictures are drawn by other threads too.
			SyncLock picture
				canvas.DrawImage(picture, x, y, w, h)
			End SyncLock
		Else
			canvas.DrawImage(picture, x, y, w, h)
		End If
	End Sub
	''' <summary>Drops the pictures and the viewer state; runs once, when the last user leaves a disposed record.</summary>
	Protected Overridable Sub ResetState()
		Dim old As Image = Interlocked.Exchange(Of Image)(CFN, Nothing)
		If old IsNot Nothing Then old.Dispose()
		old = Interlocked.Exchange(Of Image)(CFW, Nothing)
		If old IsNot Nothing AndAlso Not FG Then old.Dispose()
		iM = 0
	End Sub
	''' <summary>
	''' The file changed: the picture is loaded again at once. True when there is one to draw.
	''' </summary>
	Friend Overridable Function MarkStale() As Boolean
		CHM = True
		Return LoadFromPath()
	End Function
	''' <summary>
	''' Loads the thumbnail (or the shared image of the extension) and sizes it for the tile. True
	''' when there is a picture to draw.
	''' </summary>
	Friend Overridable Function LoadFromPath() As Boolean
		CHQ = True : CHM = False
		Dim path As String = E0, isShared As Boolean
		Dim picture As Image = Nothing
		Try
			picture = ThumbnailCache.GetItemImage(path, If(HZ.Length = 0, Nothing, HZ), isShared)
		Catch ex As Exception
			If Not API.eR(ex) Then Throw
		End Try
		If picture Is Nothing Then Return False
		aRW()
		Try
			Dim old As Image = CFN : CFN = Nothing
			If old IsNot Nothing Then old.Dispose()
			old = CFW
			If old IsNot Nothing AndAlso Not FG Then old.Dispose()
			CFW = picture : FG = isShared
			ii = If(TypeOf picture.Tag Is ImageInfo, DirectCast(picture.Tag, ImageInfo), New ImageInfo(picture))
			iM = 1
			If CT IsNot Nothing Then ResetThumbnail()
		Finally
			rRW()
		End Try
		Return True
	End Function
	''' <summary>True when the picture must be loaded (LoadFromPath) or sized again (ResetThumbnail).</summary>
	Friend Overridable Function ShouldRefresh() As Boolean
		Advance()
		Select Case iM
			Case 0
				Return CHM OrElse Not CHQ
			Case 1
				Return True
			Case 2
				If CHM Then Return True
				If ii.Width > CT.Q6 OrElse ii.Height > CT.Q8 Then iM = 1 : Return True
				Return False
			Case Else
				If CHM Then Return True
				' The scaled copy fits the present box only when one side touches it.
				If CFD > CT.Q6 OrElse CFK > CT.Q8 Then iM = 1 : Return True
				If CFD <> CT.Q6 AndAlso CFK <> CT.Q8 Then iM = 1 : Return True
				Return False
		End Select
	End Function
	''' <summary>
	''' Sizes the loaded picture for the tile's image box: a picture that fits is drawn as it is
	''' (state 2), a larger one through a scaled copy (state 3).
	''' </summary>
	Friend Overridable Sub ResetThumbnail()
		Dim picture As Image = CFW
		If picture Is Nothing Then Return
		Dim boxW As Integer = CT.Q6, boxH As Integer = CT.Q8
		Dim w As Integer = ii.Width, h As Integer = ii.Height
		If w <= boxW AndAlso h <= boxH Then
			Dim old As Image = Interlocked.Exchange(Of Image)(CFN, Nothing)
			If old IsNot Nothing Then old.Dispose()
			iM = 2 : Return
		End If
		' Fits the longer side: 200 x 100 in a 96 box gives 96 x 48.
		If w * boxH > h * boxW Then
			h = Math.Max(1, h * boxW \ w) : w = boxW
		Else
			w = Math.Max(1, w * boxH \ h) : h = boxH
		End If
		Dim scaled As Image = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
		Try
			Using gr As Graphics = Graphics.FromImage(scaled)
				gr.CompositingMode = CompositingMode.SourceCopy
				gr.InterpolationMode = InterpolationMode.HighQualityBicubic
				If FG Then
					SyncLock picture
						gr.DrawImage(picture, 0, 0, w, h)
					End SyncLock
				Else
					gr.DrawImage(picture, 0, 0, w, h)
				End If
			End Using
		Catch
			scaled.Dispose()
			Throw
		End Try
		scaled = Interlocked.Exchange(Of Image)(CFN, scaled)
		If scaled IsNot Nothing Then scaled.Dispose()
		CFD = w : CFK = h : iM = 3
	End Sub
#End Region

#Region "Opening"
	''' <summary>What a player plays: the path and the shown name.</summary>
	Friend Overridable Function GetSource() As Object Implements MediaUtil.IMediaSource.GetSource
		If ilm() Then
			aR() : Dim path As String = E0, name As String = CHJ : rR()
			If Not dlm() Then Return New API.CountedSlot(Of String, String)(path, name)
		End If
		Return Nothing
	End Function
	''' <summary>The monitor the tile's window is on; players and viewers open there.</summary>
	Friend Overridable Function GetSourceInfo() As SystemMonitor.ScreenLayout.MonitorRect Implements MediaUtil.IMediaSource.GetSourceInfo
		Dim sorter As PlaceSorter = CT, name As String = Nothing
		Return SystemMonitor.CurrentLayout.FindMonitorByRect(sorter._left, sorter._top, sorter._width, sorter._height, name)
	End Function
	''' <summary>Opens the tile's own viewer or player (tiles with CFQ).</summary>
	Friend Overridable Sub OpenViewer()
	End Sub
	''' <summary>The tile became the selected one.</summary>
	Friend Overridable Sub MarkReady()
	End Sub
	''' <summary>The tile is no longer the selected one.</summary>
	Friend Overridable Sub ResetReady()
	End Sub
	''' <summary>False while the tile's own viewer or player runs.</summary>
	Friend Overridable Function CanOpen() As Boolean
		Return True
	End Function
	''' <summary>Opens the given files with this tile (a program or folder they were dropped on).</summary>
	Friend Overridable Function TryOpenFiles(ParamArray files() As String) As Boolean
		Return False
	End Function
	''' <summary>Opens the file through the shell. The caller took a use (ilm); it is given back here.</summary>
	Friend Overridable Function TryOpenDefault() As Boolean
		Me.mmm() : aR() : Dim target As String = A6 : rR() : If (dlm()) Then Return False
		ShellLauncher.OpenFile(target, Nothing) : Return True
	End Function
	''' <summary>As TryOpenDefault, as another user.</summary>
	Friend Overridable Function TryOpenWithCredentials(ByVal c As dialogCredentials) As Boolean
		Me.mmm() : aR() : Dim target As String = A6 : rR() : If (dlm()) Then Return False
		ShellLauncher.OpenFile(target, c) : Return True
	End Function
#End Region

#Region "Sort keys"
	' Each returns negative, zero or positive as Me sorts before, with or after b. Ties fall back
	' to the name, so the order is total.

	''' <summary>By name, numbers in names compared by value.</summary>
	Friend Function szN(ByVal b As Record) As Integer
		Return API.lOc(CHJ, b.CHJ)
	End Function
	''' <summary>By size.</summary>
	Friend Function szS(ByVal b As Record) As Integer
		If J2 <> b.J2 Then Return If(J2 > b.J2, 1, -1)
		Return szN(b)
	End Function
	''' <summary>By file count (folders).</summary>
	Friend Function szC(ByVal b As Record) As Integer
		If J1 <> b.J1 Then Return If(J1 > b.J1, 1, -1)
		Return szN(b)
	End Function
	''' <summary>By last change.</summary>
	Friend Function szL(ByVal b As Record) As Integer
		If _written <> b._written Then Return If(_written > b._written, 1, -1)
		Return szN(b)
	End Function
	''' <summary>By extension.</summary>
	Friend Function szE(ByVal b As Record) As Integer
		Dim result As Integer = String.CompareOrdinal(HZ, b.HZ)
		If result <> 0 Then Return result
		Return szN(b)
	End Function
	''' <summary>Folders first, then by name.</summary>
	Friend Function szF(ByVal b As Record) As Integer
		If MN <> b.MN Then Return If(MN, -1, 1)
		Return szN(b)
	End Function
	''' <summary>By last opening.</summary>
	Friend Function szU(ByVal b As Record) As Integer
		If _used <> b._used Then Return If(_used > b._used, 1, -1)
		Return szN(b)
	End Function
	''' <summary>By content kind.</summary>
	Friend Function szB(ByVal b As Record) As Integer
		If Q5 <> b.Q5 Then Return If(Q5 > b.Q5, 1, -1)
		Return szN(b)
	End Function
	''' <summary>By name as written, case and digits compared by code.</summary>
	Friend Function szR(ByVal b As Record) As Integer
		Dim result As Integer = String.CompareOrdinal(AK, b.AK)
		If result <> 0 Then Return result
		Return szN(b)
	End Function
#End Region

End Class
