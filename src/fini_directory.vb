Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Folder tile. Keeps a sample of up to nine file stamps for the mosaic, J1 as the file count and
''' J2 as the total size, and runs a background watcher whose state is in _watchState.
''' </summary>
Friend NotInheritable Class fini_directory : Inherits fini_counter : Implements MediaUtil.IPlaybackListener

 Private _viewer As StatefulForm
 Private _fileCount As Integer
 Private _pathKind As Integer
 Private _countIncomplete As Boolean
 ''' <summary>
 ''' Holds at most 9 stamps (indices 0 to 8). ApplyChangeDelta treats a count of 9 as a full sample
 ''' that may hide more files.
 ''' </summary>
 Private _files(8) As NativeFileEnumerator.FileStamp
 Private _player As MediaUtil.PlaybackController
 Private Const NotifyFilter As Integer = 23
 Private _worker As WorkerThreadBase
 Private _desktopHandler As SystemMonitor.DesktopChangedEventHandler
 Private _sessionHandler As SystemMonitor.SessionChangedEventHandler
 ''' <summary>
 ''' 0 after reset, 1 when counted but not watching, 2 when watching. Both watch loops leave as soon
 ''' as this is no longer 2.
 ''' </summary>
 Private _watchState As Integer
 ''' <summary>
 ''' Holds the handle the watcher waits on. StopWatching briefly swaps in AppConfig.NativeInfo as a
 ''' marker.
 ''' </summary>
 Private _waitHandle As API.HandleHolder
 Private Const ViewIdle As Integer = 0
 Private Const ViewSelected As Integer = 1
 Private Const ViewPlaying As Integer = 2
 Private Const ViewReady As Integer = 3
 Private Const ViewOpen As Integer = 4

 ''' <summary>
 ''' Must stay sorted ascending with exactly 39 entries, parallel to _extensionKinds; the search in
 ''' AnalyzeContents depends on both. Three-character codes fit in 24 bits, so they sort before the
 ''' four-character ones.
 ''' </summary>
 Private Shared _extensionCodes As Integer() = New Integer() {
  4281929, 4345168, 4476739, 4607062, 4671814, 4801359, 4870215, 5059649,
  5065558, 5066582, 5066803, 5066804, 5066823, 5194823, 5194832, 5194835,
  5194836, 5195591, 5198401, 5260358, 5262919, 5263444, 5264196, 5395526,
  5461575, 5718358, 5721409, 5721414, 5784390, 5786707, 1146045272, 1246774599,
  1296647241, 1297106247, 1347441752, 1414088262, 1464156749, 1464156752, 1481397080}

 ''' <summary>
 ''' Kind 0 to 4 for the code at the same position; each kind indexes counts in AnalyzeContents.
 ''' </summary>
 Private Shared _extensionKinds As Integer() = New Integer() {
  3, 0, 4, 3, 0, 1, 0, 2,
  3, 3, 2, 3, 3, 4, 4, 4,
  4, 2, 1, 4, 0, 4, 1, 4,
  1, 2, 2, 0, 1, 4, 4, 0,
  2, 3, 4, 0, 3, 1, 4}

 Public Sub New()
  MN = True
 End Sub
 ' --------------------------------------------------
 Private Sub OnSystemChanged()
  ' Runs on desktop or session changes. It restarts watching when the path is available again and
  ' stops it when it is not.
  If (ilm()) Then
   aR() : Dim path As String = E0 : rR()
   Dim available As Boolean
   Do
    If (dlm()) Then Return
    available = NameHelper.ZDE(path)
    If (Not ilm()) Then Return

    aR() : Dim current As String = E0 : rR()
    If (path Is current) Then Exit Do
    path = current
   Loop

   If (available) Then
    ' Only the 1 to 2 transition starts a worker, so two events arriving together cannot start two
    ' watchers.
    If (Interlocked.CompareExchange(_watchState, 2, 1) = 1) Then
     Dim worker As ParameterizedWorker(Of WorkerThreadBase) : worker = New ParameterizedWorker(Of WorkerThreadBase)(AddressOf RestartWatch)
     worker.Start(worker, ThreadPriority.Lowest)
    End If
   Else
    If (dly()) Then Return
    ' Only a 2 to 1 transition stops the watcher.
    If (Interlocked.CompareExchange(_watchState, 1, 2) = 2) Then StopWatching()
   End If
   dln()
  End If
 End Sub
 ''' <summary>
 ''' Moves the sampled paths from the old root E0 to A6. For example, with old root "C:\A" and new
 ''' root "D:\B", "C:\A\x.jpg" becomes "D:\B\x.jpg".
 ''' </summary>
 Friend Sub RebasePaths()
  Dim index As Integer = _fileCount
  If (index > 0) Then
   Dim newRoot As String
   Dim comparer As CompareInfo
   Dim oldRoot As String
   Dim files As NativeFileEnumerator.FileStamp() = xlFiles()
   oldRoot = E0
   Dim newPath As String
   Dim rootLength As Integer = oldRoot.Length
   comparer = GraphicsResources.InvariantCompareInfo
   newRoot = A6

   Do While (index > 0) : index -= 1
    Dim oldPath As String
    Dim slot As Integer = index
    oldPath = files(slot).Path

    ' Ordinal prefix match. Stamps not under the old root are left as they are.
    If (comparer.IsPrefix(oldPath, oldRoot, CompareOptions.Ordinal)) Then
     newPath = newRoot + oldPath.Substring(rootLength, oldPath.Length - rootLength)
     ' Keeps the cached thumbnail reachable under the new path.
     ThumbnailCache.RenameCacheEntry(oldPath, newPath)
     files(slot).Path = newPath
    End If
   Loop
  End If
 End Sub
 Private Function xlFiles() As NativeFileEnumerator.FileStamp()
  Return _files
 End Function
 ' --------------------------------------------------------
 Private Function RefreshFileList() As Boolean
  ' Returns True only when the sample changed. On first load, finding any files counts as a
  ' change.
  If (_fileCount = 0) Then
   _fileCount = NativeFileEnumerator.MA(E0, _files) : Return (_fileCount > 0)
  End If

  Dim count As Integer, fresh(8) As NativeFileEnumerator.FileStamp
  count = NativeFileEnumerator.MA(E0, fresh)

  If (count = 0) Then
   ' An empty folder drops the stale stamps.
   Array.Clear(_files, 0, 9) : _fileCount = 0
  Else
   ' With an equal count, stamps are compared from last to first; any difference replaces the
   ' whole array.
   If (count = _fileCount) Then
    Do
     count -= 1
     If (Not (_files(count) = fresh(count))) Then GoTo _changed
    Loop While (count > 0)
    Return False
   End If
   _fileCount = count
_changed:
   _files = fresh
  End If

  Return True
 End Function

 ''' <summary>
 ''' Full recount. A False result makes the callers stop watching.
 ''' </summary>
 Private Function UpdateCounts(ByVal path As String, ByVal detailed As Boolean) As Boolean
  Dim fileCount As UInt32, totalSize As UInt64

  If (Not detailed) Then
   NativeFileEnumerator.CountFilesAndSize(path, fileCount, totalSize)
  Else
   ' When the recursive count returns True, the total is marked incomplete; the plain count always
   ' clears that mark.
   detailed = NativeFileEnumerator.CountFilesRecursive(path, fileCount, totalSize)
  End If

  If (ilm()) Then
   With CT
    aRW() : _countIncomplete = detailed

    If (fileCount <> J1) Then
     ' Count dropped to zero: both counters and the thumbnail are cleared.
     If (fileCount = 0UI) Then
      J1 = 0UI
      J2 = 0UL
      If (ClearThumbnail() AndAlso Not CFP) Then
       rRW() : If (dlm()) Then Return False
       .H6(key)
      Else
       rRW() : If (dlm()) Then Return False
      End If
     Else
      J1 = fileCount

      If (totalSize <> J2) Then
       J2 = totalSize
       If (ReloadThumbnailAndCounter() AndAlso Not CFP) Then
        rRW() : If (dlm()) Then Return False
        .H6(key)
       Else
        rRW() : If (dlm()) Then Return False
       End If
      Else
       UpdateCounterText()
       If (Not CFP) Then
        rRW() : If (dlm()) Then Return False
        .H6(key)
       Else
        rRW() : If (dlm()) Then Return False
       End If
       ' Only the count text changed here, so rrz is needed only when dcs is 6. Either way True
       ' keeps the watching going.
       If (.dcs <> 6) Then Return True
       .rrz()
       Return True
      End If
     End If

     ' The count changed, so both dcs 6 and 7 need rrz.
     Select Case (.dcs)
      Case 6, 7
       .rrz()
     End Select
     Return True
    End If

    ' Count unchanged: only a size change needs work, and it affects only dcs 7.
    ' The write lock and the use are given back before returning.
    If (totalSize = J2) Then rRW() : Return Not dlm()
    J2 = totalSize
    If (ReloadThumbnail() AndAlso Not CFP) Then
     rRW() : If (dlm()) Then Return False
     .H6(key)
    Else
     rRW() : If (dlm()) Then Return False
    End If
    If (.dcs = 7) Then .rrz()
   End With
   Return True
  End If
  Return False
 End Function

 ''' <summary>
 ''' Called by the notification watcher after a quiet period; False ends its loop.
 ''' </summary>
 Private Function RefreshAfterChange() As Boolean
  aR() : Dim path As String = E0 : Dim detailed As Boolean = UseDetailedWatch() : rR()
  If (dlm()) Then Return False
  If (_watchState <> 2) Then Return False
  If (Not UpdateCounts(path, detailed)) Then Return False

  Return True
 End Function
 ''' <summary>
 ''' Applies the net add/remove count from WatchChanges without a full recount.
 ''' </summary>
 Private Function ApplyChangeDelta(ByVal delta As Integer) As Boolean
  Dim sizeChanged As Boolean, countChanged As Boolean
  Dim totalSize As UInt64
  Dim modified As Boolean

  With CT : aRW()

   modified = ReloadThumbnail()
   ' ---------------------------------------------
   Dim count As Integer = _fileCount

   If (count = 0) Then
    If (J1 > 0UI) Then
     J1 = 0UI : countChanged = True
     _countIncomplete = False
     If (J2 > 0UL) Then J2 = 0UL : sizeChanged = True
     GoTo _update
    Else
     rRW() : Return (Not dlm())
    End If
   End If

   ' ------------------------------------------
   Dim previous As UInt64 = J1
   Dim offset As Integer

   ' A removal larger than the current count leaves the count unchanged instead of wrapping the
   ' unsigned counter.
   If (delta < 0 AndAlso CLng(J1) < -delta) Then offset = 0 Else offset = delta

   Dim refreshText As Boolean
   Dim estimated As UInt32 = CUInt(CLng(previous) + offset)
   Dim files As NativeFileEnumerator.FileStamp() = _files
   Dim index As Integer = count

   Do While (index > 0)
    index = index - 1
    totalSize = totalSize + files(index).Size
   Loop

   ' When the sample holds at least as many files as the estimate, the sample wins. A full sample
   ' of 9 may still hide files, so it stays marked incomplete.
   If (count >= estimated) Then
    estimated = CUInt(count)
    If (count = 9) Then GoTo _partial
    refreshText = Not _countIncomplete
    _countIncomplete = False
    GoTo _counted
   End If
   ' Sizes are known only for the sample, so the total is scaled. For example, 9 files totalling
   ' 900 bytes with an estimate of 22 gives 2200.
   totalSize = totalSize * estimated \ CULng(count)
_partial:
   ' Scaled or partial totals are shown with "?".
   refreshText = _countIncomplete
   _countIncomplete = True
_counted:
   ' ------------------------------------------
   If (J1 <> estimated) Then
    J1 = estimated
    countChanged = True
    Dim flag As Integer = If(refreshText OrElse countChanged, 1, 0)
    refreshText = (flag <> 0)
   End If
   If (J2 <> totalSize) Then J2 = totalSize : sizeChanged = True
   If (refreshText) Then UpdateCounterText() : modified = True
   ' ------------------------------------------
_update:
   If (modified AndAlso Not CFP) Then
    rRW() : If (dlm()) Then Return False
    .H6(key)
   Else
    rRW() : If (dlm()) Then Return False
   End If

   ' When dcs is 6, rrz follows a count change; when 7, a size change.
   Select Case (.dcs)
    Case 6
     If (countChanged) Then .rrz()
    Case 7
     If (sizeChanged) Then .rrz()
   End Select
  End With

  Return True
 End Function
 ' --------------------------------------------------------
 Private Sub StopWatching()
  ' From the watcher thread itself this does nothing; that thread leaves its loop once _watchState
  ' changes.
  Dim worker As WorkerThreadBase : worker = _worker : If (worker Is Nothing OrElse worker.IsWorkerThreadCurrent()) Then Exit Sub
  Dim previous As API.HandleHolder
  Dim marker As API.HandleHolder = AppConfig.NativeInfo
  ' Swapping in the marker and signalling wakes the waiting watcher.
  previous = Interlocked.Exchange(Of API.HandleHolder)(_waitHandle, marker)
  Try
   If (previous IsNot Nothing AndAlso previous IsNot marker) Then previous.s()
  Finally
   ' Exactly one side closes the handle. If the watcher's Finally already took the marker, it
   ' skipped the close and this call closes it. If the handle is restored first, the watcher
   ' closes it.
   If (previous IsNot Nothing AndAlso previous IsNot marker AndAlso Interlocked.CompareExchange(Of API.HandleHolder)(_waitHandle, previous, marker) IsNot marker) Then previous.c()
  End Try

  worker.StopWorker()
 End Sub
 ''' <summary>
 ''' Recursive counting and the change-record watcher are used when AppConfig.IsLocked, or for
 ''' _pathKind 7 and 10.
 ''' </summary>
 Private Function UseDetailedWatch() As Boolean
  If (Not AppConfig.IsLocked AndAlso _pathKind <> 10 AndAlso _pathKind <> 7) Then Return False
  Return True
 End Function
 ' --------------------------------------------------------
 Private Sub RestartWatch(worker As WorkerThreadBase)
  ' Recounts first, then rereads E0 because the path may have changed during the count, then
  ' blocks in a watch loop.
  If (ilm()) Then
   aR()
   Dim path As String
   Dim detailed As Boolean = UseDetailedWatch()
   path = E0
   rR()
   If (Not dlm() AndAlso UpdateCounts(path, detailed) AndAlso ilm()) Then

    aR() : path = E0 : rR()

    If (Not dlm()) Then
     _worker = worker
     If (detailed) Then WatchChanges(path) Else WatchNotifications(path)
    End If
   End If
  End If
 End Sub
 ''' <summary>
 ''' Initial count on the worker thread. Handlers are added only on the first 1 to 2 transition, and
 ''' exactly one per path kind, matching the single removal in ResetState.
 ''' </summary>
 Private Sub StartWatch(slot As API.CountedSlot(Of String, WorkerThreadBase))
  If (ilm()) Then

   Dim path As String : path = slot.a
   Dim detailed As Boolean = UseDetailedWatch(), fileCount As UInt32, totalSize As UInt64

   If (Not detailed) Then
    NativeFileEnumerator.CountFilesAndSize(path, fileCount, totalSize)
   ElseIf (NativeFileEnumerator.CountFilesRecursive(path, fileCount, totalSize)) Then
    aRW() : _countIncomplete = True : GoTo _locked
   End If

   aRW()
_locked:
   With CT

    Dim notify As Boolean, refresh As Boolean

    If (fileCount > 0UI) Then
     notify = Not CFP
     J1 = fileCount
     UpdateCounterText()
     If (totalSize > 0UL) Then
      J2 = totalSize
      If (.dcs = 7) Then refresh = True
     ElseIf (.dcs = 6) Then
      refresh = True
     End If
    End If

    ' State becomes 1 only after the counters are published.
    rRW() : _watchState = 1

    If (Not dlm()) Then
     If (notify) Then .H6(key)

     If (refresh) Then .rrz()
     _worker = slot.b

     If (Interlocked.CompareExchange(_watchState, 2, 1) = 1) Then
      Select Case _pathKind
       Case 7, 10
        Dim sessionHandler As New SystemMonitor.SessionChangedEventHandler(AddressOf OnSystemChanged)
        _sessionHandler = sessionHandler
        AddHandler SystemMonitor.SessionChanged, sessionHandler
       Case 5, 8, 9
        Dim desktopHandler As New SystemMonitor.DesktopChangedEventHandler(AddressOf OnSystemChanged)
        _desktopHandler = desktopHandler
        AddHandler SystemMonitor.DesktopChanged, desktopHandler
      End Select
      If (detailed) Then WatchChanges(path) Else WatchNotifications(path)
     End If

    End If
   End With
  End If
 End Sub
 ''' <summary>
 ''' The first wait has no timeout. After that, the notification is re-armed and waited on in 2000
 ''' ms steps until WaitForSingleObject returns 258, its timeout result, so a burst of changes
 ''' causes one recount.
 ''' </summary>
 Private Sub WatchNotifications(e As String)
  Try

   Dim handle As IntPtr : handle = API.fFCN(FileHelper.aNr(e), 1, NotifyFilter)
   Try
    If (handle = AppConfig.InvalidHandleValue) Then Exit Try

    ' Published so StopWatching can signal this wait.
    _waitHandle = New API.ThreadHandle(handle)
    ' Checked after publishing, so a stop issued earlier is not missed.
    If (_watchState <> 2) Then Exit Try

    Dim result As Integer
_wait:
    If (API.WaitForSingleObject(handle, -1) = 0 AndAlso _watchState = 2) Then
     Do
      If (Not API.fCN(handle)) Then Exit Try
      result = API.WaitForSingleObject(handle, 2000)
      If (result <> 0) Then Exit Do
      If (_watchState <> 2 OrElse uM < 0) Then Exit Try
     Loop

     If (result = 258 AndAlso _watchState = 2 AndAlso ilm() AndAlso RefreshAfterChange()) Then
      If (API.fCN(handle)) Then GoTo _wait
      dlm()
     End If
    End If

   Finally
    ' Not closed while StopWatching holds the marker; see StopWatching.
    If (handle <> AppConfig.InvalidHandleValue) AndAlso (Interlocked.Exchange(Of API.HandleHolder)(_waitHandle, Nothing) IsNot AppConfig.NativeInfo) Then API.CloseHandle(handle)
   End Try

  Finally
   _worker = Nothing : Interlocked.CompareExchange(_watchState, 1, 2)
  End Try
 End Sub
 ''' <summary>
 ''' The event record and the 1048-byte buffer stay pinned for the whole loop, because their
 ''' addresses are passed to API.rd and must not move.
 ''' </summary>
 Private Sub WatchChanges(e As String)
  Dim overlapped As API.EventRecord
  Dim lastLength As Integer, offset As Integer, delta As Integer
  Try

   Dim dirHandle As IntPtr : dirHandle = FileHelper.HX(e)
   Try
    If (dirHandle = AppConfig.InvalidHandleValue) Then Exit Try

    Dim eventHandle As IntPtr
    eventHandle = API.cE(IntPtr.Zero, False, False, IntPtr.Zero)

    Try
     If (eventHandle = IntPtr.Zero) Then Exit Try
     overlapped.e = eventHandle
     Dim overlappedPin As GCHandle : overlappedPin = GCHandle.Alloc(overlapped, GCHandleType.Pinned)

     Try
      Const BufferSize As Integer = 1048
      Dim buffer() As Byte : ReDim buffer(BufferSize - 1)

      Dim bufferPin As GCHandle : bufferPin = GCHandle.Alloc(buffer, GCHandleType.Pinned)
      Try
       Dim bufferPtr As IntPtr
       Dim overlappedPtr As IntPtr : overlappedPtr = overlappedPin.AddrOfPinnedObject()
       bufferPtr = bufferPin.AddrOfPinnedObject()
       ' StartWatch and RestartWatch have already given back the use, so it is only tested here, not
       ' given back again; a second give-back would leave uM at -1 and ilm() failing from then on.
       If (uM < 0) Then Exit Try
       If (Not API.rd(dirHandle, bufferPtr, BufferSize, 1, NotifyFilter, IntPtr.Zero, overlappedPtr, IntPtr.Zero)) Then Exit Try
       ' ----------------------------------------------------------------------------------
       Dim action As Byte
       Dim lastAction As Byte = 255
       Dim nameLength As Integer, nameStart As Integer, nextOffset As Integer
       Dim previous() As Byte : ReDim previous(BufferSize - 1)

       _waitHandle = New API.ThreadHandle(eventHandle)

       If (_watchState <> 2) Then Exit Try
       Do
        If (API.WaitForSingleObject(eventHandle, -1) <> 0 OrElse _watchState <> 2 OrElse uM < 0) Then Exit Do
        Dim waitResult As Integer
        Do
         ' Record layout as read: next-entry offset at 0 (0 ends the batch), action at byte 4,
         ' name length at 8, name from 12.
         nextOffset = BitConverter.ToInt32(buffer, offset)
         action = buffer(offset + 4)

         Select Case (action)
          ' Actions 1 and 2 are the only ones counted, as +1 and -1.
          Case 1, 2
           nameStart = offset + 12
           nameLength = BitConverter.ToInt32(buffer, offset + 8)
           If (action = lastAction AndAlso lastLength = nameLength) Then
            lastLength += nameStart - 1
            Do
             If (buffer(lastLength) <> previous(lastLength)) Then Exit Do
             If (lastLength <= nameStart) Then GoTo _next
             lastLength -= 1
            Loop
           End If
           Array.Copy(buffer, nameStart, previous, 0, nameLength)
           lastLength = nameLength
           If (action = 1) Then
            ' Saturates at the Integer limits instead of overflowing.
            If (delta < Integer.MaxValue) Then delta += 1
           ElseIf (delta > Integer.MinValue) Then
            delta -= 1
           End If
         End Select
         lastAction = action
_next:
         If (nextOffset <> 0) Then
          offset += nextOffset
         Else
          offset = 0
          ' Batch consumed: the read is re-armed and the wait is up to 2000 ms. A further event
          ' continues the batch; the timeout (258) applies the summed delta once.
          If (Not API.rd(dirHandle, bufferPtr, BufferSize, 1, NotifyFilter, IntPtr.Zero, overlappedPtr, IntPtr.Zero)) Then Exit Try
          waitResult = API.WaitForSingleObject(eventHandle, 2000)
          If (waitResult <> 0) Then Exit Do
          If (_watchState <> 2 OrElse uM < 0) Then Exit Try
         End If
        Loop

        If (waitResult <> 258 OrElse _watchState <> 2 OrElse Not ilm() OrElse Not ApplyChangeDelta(delta)) Then Exit Do
        ' Reset only after a batch was applied.
        delta = 0
       Loop
      Finally : bufferPin.Free()
      End Try
     Finally : overlappedPin.Free()
     End Try

    Finally
     If (eventHandle <> IntPtr.Zero) AndAlso (Interlocked.Exchange(Of API.HandleHolder)(_waitHandle, Nothing) IsNot AppConfig.NativeInfo) Then API.CloseHandle(eventHandle)
    End Try

   Finally : If (dirHandle <> AppConfig.InvalidHandleValue) Then API.CloseHandle(dirHandle)
   End Try

  Finally : _worker = Nothing : Interlocked.CompareExchange(_watchState, 1, 2)
  End Try
 End Sub
 ''' <summary>
 ''' modeSet records that SourceOver is already set during this paint, so the mode is switched at
 ''' most once.
 ''' </summary>
 Friend Overrides Sub DrawImage(ByVal canvas As Graphics, ByVal highlighted As Boolean, ByRef modeSet As Boolean)
  If (highlighted AndAlso Not modeSet) Then
   modeSet = True
   canvas.CompositingMode = CompositingMode.SourceOver
  End If
  Dim sorter As PlaceSorter = Me.CT
  canvas.DrawImage(sorter.CBB, sorter.CCD, sorter.CCJ)

  Dim state As Integer : state = iM
  If (state > 1) Then
   If (Not modeSet AndAlso ii.HasAlpha) Then
    modeSet = True
    canvas.CompositingMode = CompositingMode.SourceOver
   End If

   ' State 3 draws the rescaled copy; state 2 draws the base mosaic.
   canvas.DrawImage(If((state > 2), CFN, CFW), sorter.CBY, sorter.CBZ)

  End If

  Me.DrawCounter(canvas, modeSet)
 End Sub

 ''' <summary>
 ''' Guesses the folder kind from sampled extensions by majority, then builds the mosaic.
 ''' </summary>
 Private Sub AnalyzeContents()
  Dim codes As Integer(), files As NativeFileEnumerator.FileStamp(), index As Integer
  Dim counts(4) As UInt32
  Dim remaining As Integer = _fileCount
  files = _files
  codes = _extensionCodes
  Dim kinds As Integer() = _extensionKinds
  Dim ext As String
  Dim code As Integer

  Do While (remaining > 0) : remaining -= 1
   ext = files(remaining).Extension
   If (ext IsNot Nothing) Then
    index = ext.Length
    If (index = 3 OrElse index = 4) Then
     ' The low byte of each character is packed most significant first: three characters give 24
     ' bits, and a fourth is shifted in.
     code = ((255 And AscW(ext(0))) << 16) Or ((255 And AscW(ext(1))) << 8) Or (255 And AscW(ext(2)))
     If (index = 4) Then code = (code << 8) Or (255 And AscW(ext(3)))
     ' Branchless binary search. A code below codes(32) starts at 0 and can reach 31 through steps
     ' of 16, 8, 4, 2, 1. One at or above starts at 7 and can reach 38, the last index.
     index = (1 + (((code - codes(32)) And Integer.MinValue) >> 31)) * 7
     index += (1 + (((code - codes(index + 16)) And Integer.MinValue) >> 31)) << 4
     index += (1 + (((code - codes(index + 8)) And Integer.MinValue) >> 31)) << 3
     index += (1 + (((code - codes(index + 4)) And Integer.MinValue) >> 31)) << 2
     index += (1 + (((code - codes(index + 2)) And Integer.MinValue) >> 31)) << 1
     index += 1 + (((code - codes(index + 1)) And Integer.MinValue) >> 31)

     ' Only exact matches are counted; other extensions are ignored.
     If (codes(index) = code) Then counts(kinds(index)) += 1UI
    End If
   End If
  Loop

  ' Kind 0 also counts as kind 1. counts(0) alone then decides CFQ for Q5 = 4.
  counts(1) += counts(0)

  ' Q5 up to 3 starts playback; 4 opens the image viewer.
  If (counts(2) <> 0UI AndAlso counts(2) > counts(1) AndAlso counts(2) > counts(3) AndAlso counts(2) > counts(4)) Then
   Q5 = 1
   CFQ = True
  ElseIf (counts(1) > counts(2) AndAlso counts(1) > counts(2) AndAlso counts(1) > counts(3) AndAlso counts(1) > counts(4)) Then
   Q5 = 4
   CFQ = (counts(0) <> 0UI)
  ElseIf (counts(3) > counts(1) AndAlso counts(3) > counts(2) AndAlso counts(3) > counts(4)) Then
   Q5 = 2
   CFQ = True
  ElseIf (counts(3) + counts(2) > counts(4)) Then
   Q5 = 3
   CFQ = True
  ElseIf (counts(4) > counts(1) AndAlso counts(4) > counts(2) AndAlso counts(4) > counts(3)) Then
   Q5 = 7 : CFQ = False
  Else
   Q5 = 0 : CFQ = False
  End If
  ' --------------------------------------
  ' The mosaic it replaces is disposed, as is a scaled copy in RenderScaled.
  Dim previous As Image = Interlocked.Exchange(Of Image)(CFW, ThumbnailCache.ComposeMosaic(mDPI.Height96Alt, _fileCount, _files))
  If (previous IsNot Nothing) Then previous.Dispose()
  ii = DirectCast(CFW.Tag, ImageInfo)
  CFK = Me.CT.CB0
  ' The mosaic is composed at mDPI.Height96Alt; a scaled copy is rendered only when the tile side
  ' differs.
  If (CFK <> mDPI.Height96Alt) Then RenderScaled() Else iM = 2
 End Sub
 Private Function ClearThumbnail() As Boolean
  CFQ = False
  Dim state As Integer = iM
  Dim oldImage As Image = Nothing
  If (state >= 2) Then
   If (state = 3) Then
    Try
     ' Exchanged out before disposal, so the field never holds a disposed image.
     oldImage = Interlocked.Exchange(Of Image)(CFN, Nothing)
    Finally
     If (oldImage IsNot Nothing) Then oldImage.Dispose()
    End Try
   End If
   Try
    oldImage = Interlocked.Exchange(Of Image)(CFW, Nothing)
   Finally
    If (oldImage IsNot Nothing) Then oldImage.Dispose()
   End Try
   iM = 0
   ReleaseImage()
   Return True
  End If
  Return ReleaseImage()
 End Function
 ''' <summary>
 ''' True when the sample changed and the thumbnail was rebuilt or cleared.
 ''' </summary>
 Private Function ReloadThumbnail() As Boolean
  If (RefreshFileList()) Then
   If (_fileCount > 0) Then AnalyzeContents() : Return True
   Return ClearThumbnail()
  End If
  Return False
 End Function
 Private Function ReloadThumbnailAndCounter() As Boolean
  If (RefreshFileList()) Then
   ' Unlike ReloadThumbnail, this refreshes the counter text and returns True even when the sample
   ' is unchanged.
   If (_fileCount > 0) Then AnalyzeContents() Else Return ClearThumbnail()
  End If
  UpdateCounterText() : Return True
 End Function
 ' -------------------------------FUNCTIONS---------------------------------------
 Friend Overrides Function TryOpenFiles(ParamArray files() As String) As Boolean
  Dim result As Boolean
  Return result
 End Function
 Friend Overrides Function TryOpenDefault() As Boolean
  Me.mmm() : aR() : Dim target As String = A6 : rR() : If (dlm()) Then Return False
  ShellLauncher.OpenFile(target, Nothing) : Return True
 End Function
 Friend Overrides Function TryOpenWithCredentials(ByVal c As dialogCredentials) As Boolean
  Me.mmm() : aR() : Dim target As String = A6 : rR() : If (dlm()) Then Return False
  ShellLauncher.OpenFile(target, c) : Return True
 End Function
 Private Sub UpdateCounterText()
  ' "?" marks a partial or estimated count.
  CounterText = If(_countIncomplete, String.Concat(J1.ToString(Nothing, Nothing), "?"), J1.ToString(Nothing, Nothing))
  _drawState = 2
 End Sub
 ''' <summary>
 ''' True asks for a re-render at the current tile size.
 ''' </summary>
 Friend Overrides Function ShouldRefresh() As Boolean
  Advance()
  Dim state As Integer = iM
  Dim oldImage As Image = Nothing
  If (state = 3) Then
   state = CT.CB0
   ' Same side as the last render, so the scaled copy is kept.
   If (state = CFK) Then Return False

   Try
    oldImage = Interlocked.Exchange(Of Image)(CFN, Nothing)
   Finally
    If (oldImage IsNot Nothing) Then oldImage.Dispose()
   End Try
   If (state <> mDPI.Height96Alt) Then GoTo _rescale
   iM = 2 : Return False
  End If
  If (state <> 2) Then GoTo _other
  If (CT.CB0 = mDPI.Height96Alt) Then Return False
_rescale:
  iM = 1 : Return True
_other:
  If (state = 1) Then
   If (CT.CB0 <> mDPI.Height96Alt) Then Return True
  Else
   If (Not CHM AndAlso CHQ) Then Return False
   Return True
  End If
  Return False
 End Function

 ''' <summary>
 ''' If drawing fails, the new bitmap is disposed and the exception rethrown, leaving CFN and iM
 ''' unchanged.
 ''' </summary>
 Private Sub RenderScaled()
  Dim scaled As Image
  Dim side As Integer : side = CFK
  scaled = New Bitmap(side, side, PixelFormat.Format32bppPArgb)
  Try
   With Graphics.FromImage(scaled)
    Try
     .CompositingMode = CompositingMode.SourceCopy
     .CompositingQuality = CompositingQuality.HighSpeed : .InterpolationMode = InterpolationMode.HighQualityBicubic
     .DrawImage(CFW, 0, 0, side, side)
    Finally : .Dispose()
    End Try
   End With
  Catch
   If (scaled IsNot CFN) Then scaled.Dispose()
   Throw
  End Try
  scaled = Interlocked.Exchange(Of Image)(CFN, scaled) : iM = 3
  If (scaled IsNot Nothing) Then scaled.Dispose()
 End Sub
 Friend Overrides Sub ResetThumbnail()
  CFK = CT.CB0 : RenderScaled()
 End Sub
 Friend Overrides Function MarkStale() As Boolean
  CHM = True : Return False
 End Function
 ''' <summary>
 ''' Counting and watching run on a worker. The sample and mosaic load here, and True is returned
 ''' only when files were found.
 ''' </summary>
 Friend Overrides Function LoadFromPath() As Boolean
  CHQ = True : CHM = False
  Dim path As String : path = E0 : _pathKind = NameHelper.IST(path)

  If (ilm()) Then
   Dim worker As ParameterizedWorker(Of API.CountedSlot(Of String, WorkerThreadBase)) = New ParameterizedWorker(Of API.CountedSlot(Of String, WorkerThreadBase))(AddressOf StartWatch)
   worker.Start(New API.CountedSlot(Of String, WorkerThreadBase)(path, worker), ThreadPriority.Lowest)
   ' The use taken above is given back, so a closed window's folder tiles are reset and stop
   ' watching.
   dln()

   _fileCount = NativeFileEnumerator.MA(path, _files) : If (_fileCount > 0) Then AnalyzeContents() : Return True
  End If

  Return False
 End Function
 Friend Overrides Function GetSource() As Object
  If (ilm()) Then
   aR() : Dim path As String = E0 : rR()
   If (Not dlm()) Then Return path
  End If
  Return Nothing
 End Function
 ' --------------------------------------------------------
 Friend Sub OnPlaybackStarted() Implements MediaUtil.IPlaybackListener.OnPlaybackStarted
  If (Not ilm()) Then Exit Sub

  Me.mmm()

  CFQ = True : VI = ViewPlaying
  If (dlm()) Then Exit Sub
  CT.H6(key)
 End Sub
 Friend Sub OnPlaybackEnded() Implements MediaUtil.IPlaybackListener.OnPlaybackEnded
  If (ilm()) Then
   ' Returns to selected only while this tile is still CT.Z2fc.
   If (CT.Z2fc = key) Then VI = ViewSelected Else VI = ViewIdle
   If (Not dlm()) Then CT.H6(key)
  End If

  ' Cleared so the next OpenViewer creates a new controller.
  _player = Nothing
 End Sub
 Friend Sub OnPlaybackFailed() Implements MediaUtil.IPlaybackListener.OnPlaybackFailed
  If (ilm()) Then
   VI = ViewIdle
   If (Not dlm()) Then CT.H6(key)
  End If
  _player = Nothing
 End Sub
 ' --------------------------------------------------------
 Private Sub ShowDirectoryViewer()
  Dim dirPath As String, kind As UInt32
  Dim viewer As StatefulForm = Nothing
  Try

   Me.mmm() : aR() : dirPath = E0 : kind = Q5 : rR()

   Try
    Try
     Select Case (kind)
      Case 4UI : viewer = windowImageViewer.OpenFromList(dirPath, CT)
      ' Only kind 4 has a viewer; other kinds return, and the Finally still clears CFT.
      Case Else : Return
     End Select

     _viewer = viewer : viewer.ShowDialog(Nothing)
     Return

    Finally
     If (viewer IsNot Nothing) Then
      _viewer = Nothing
      viewer.Dispose()
     End If
    End Try

   Catch ex As Exception
    CFQ = False
    ' Exceptions accepted by API.eR are swallowed; all others propagate.
    If (API.eR(ex)) Then Exit Sub
    Throw
   End Try

  Finally

   If (Not dly()) Then

    ' Cleared on every exit, so the viewer can be opened again.
    CFT = False

    If (CT.Z2fc = key) Then
     dln()
    ElseIf (Not dlm()) Then
     VI = ViewIdle : CT.H6(key)
    End If

   End If

  End Try
 End Sub
 ''' <summary>
 ''' CFT stops a second launcher thread. Opening while a viewer is shown asks that viewer to
 ''' release.
 ''' </summary>
 Private Sub OpenDirectoryViewer()
  If (Not ilm()) Then Exit Sub

  Dim current As StatefulForm : current = _viewer

  If (current Is Nothing) Then
   If (Not CFT) Then
    CFT = True
    Dim launcher As New InvokerThread(AddressOf ShowDirectoryViewer) : launcher.Start(ThreadPriority.Lowest)
    Return
   End If
  Else : current.RequestRelease()
  End If

  dln()

 End Sub
 Private Sub StartPlayback()
  ' An existing controller is signalled rather than starting a second one.
  If (_player IsNot Nothing) Then
   _player.Signal()
  Else
   CFT = True : CFQ = False : _player = New MediaUtil.PlaybackController(Me)
  End If
 End Sub
 Friend Overrides Sub OpenViewer()
  ' Q5 up to 3 is set by AnalyzeContents or fini_media for playback; 4 opens the image viewer.
  If (Q5 <= 3UI) Then StartPlayback() Else OpenDirectoryViewer()
 End Sub

 Friend Overrides Sub MarkReady()
  If (Q5 <= 3UI) Then
   If (VI <> ViewPlaying) Then VI = ViewSelected
  ElseIf (Not CFT) Then
   VI = ViewReady
  End If
 End Sub
 Friend Overrides Sub ResetReady()
  If (Q5 <= 3UI) Then
   ' Neither a playing tile nor an open viewer is reset here.
   If (VI = ViewPlaying) Then Exit Sub
  Else : If (CFT) Then Exit Sub
  End If
  VI = ViewIdle
 End Sub
 Friend Overrides Function CanOpen() As Boolean
  If (Q5 <= 3UI) Then
   If (VI = ViewPlaying) Then Return False
  Else : If (CFT) Then Return False
  End If
  VI = ViewIdle : Return True
 End Function
 ' --------------------------------------------------------
 Protected Overrides Sub ResetState()
  Dim player As MediaUtil.PlaybackController
  ' The exchange makes the stop and the handler removal run only once per start.
  If (Interlocked.Exchange(_watchState, 0) <> 0) Then

   StopWatching()
   Dim desktopHandler As SystemMonitor.DesktopChangedEventHandler = _desktopHandler
   If (desktopHandler IsNot Nothing) Then
    RemoveHandler SystemMonitor.DesktopChanged, desktopHandler
   Else
    Dim sessionHandler As SystemMonitor.SessionChangedEventHandler = _sessionHandler
    If (sessionHandler IsNot Nothing) Then RemoveHandler SystemMonitor.SessionChanged, sessionHandler
   End If
  End If

  ' Exchanged out, so this reset shuts a given controller down at most once.
  player = Interlocked.Exchange(Of MediaUtil.PlaybackController)(_player, Nothing)
  If (player IsNot Nothing) Then player.Shutdown()
  ' The base reset releases the badge and the mosaic.
  MyBase.ResetState()
 End Sub
 ' -------------------------------------------------------
End Class
