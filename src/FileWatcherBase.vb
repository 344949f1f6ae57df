Imports AldaRix.API.DW, System.Drawing.Imaging, System.Drawing.Drawing2D, System.Threading.Thread, System.Threading.Timeout, System.Threading.Interlocked, System.Threading.ThreadPriority, System.Threading.Monitor
Imports System.Runtime.InteropServices
''' <summary>
''' Watches one folder with two threads. A reader thread fills an 8192-byte pinned buffer with
''' change records, and a consumer thread decodes them and calls the abstract handlers. _state is 0
''' when disposed, 1 when started but not reading, and 2 while reading.
''' </summary>
Friend MustInherit Class FileWatcherBase
    Implements IDisposable
    Protected Const PollIntervalMs As Integer = 1000
    Protected Const ReadAheadBytes As Integer = 8
    Protected Const MaxRetries As Integer = 2
    Protected Const HalfBufferSize As Integer = 2048
    Protected Const BufferSize As Integer = 8192
    Protected Const BufferMask As Integer = 8191
    ''' <summary>
    ''' Once the filled part reaches 6144 bytes, three quarters of the buffer, both threads
    ''' synchronise and reading restarts at offset 0.
    ''' </summary>
    Protected Const FlushThreshold As Integer = 6144
    Private _state As Integer
    Private _endOffset As Integer
    Private _readOffset As Integer
    Private _readHandle As API.HandleHolder
    Private _worker As WorkerThreadBase
    Protected Path As String
    Private _desktopHandler As SystemMonitor.DesktopChangedEventHandler
    Private _sessionHandler As SystemMonitor.SessionChangedEventHandler
    Protected MustOverride Sub ResetState()
    Protected Friend MustOverride Sub OnCreated(name As String)
    Protected Friend MustOverride Function OnChanged(name As String) As Boolean
    Protected Friend MustOverride Function OnRenamed(oldName As String, newName As String) As Boolean
    Protected Friend MustOverride Sub OnDeleted(name As String)
    Protected Friend MustOverride Sub OnFinished()
    Private Sub OnEnvironmentChanged()
        If NameHelper.ZDE(Path) Then
            ' A restart happens only from state 1, so a reader that is already running is not
            ' doubled. WatchRestart does not subscribe again.
            If Threading.Interlocked.CompareExchange(_state, 2, 1) = 1 Then
                Dim a As New ParameterizedWorker(Of WorkerThreadBase)(AddressOf WatchRestart)
                a.Start(a, Threading.ThreadPriority.Lowest)
            End If
        ElseIf Threading.Interlocked.CompareExchange(_state, 2, 2) = 2 Then
            StopWatching()
        End If
    End Sub
    Friend Sub Start(folderPath As String)
        _state = 1
        Path = folderPath
        Dim a As New ParameterizedWorker(Of WorkerThreadBase)(AddressOf WatchStart)
        a.Start(a, Threading.ThreadPriority.Lowest)
    End Sub
    ''' <summary>
    ''' If Dispose ran before this worker started, _state is 0 and nothing is subscribed or read.
    ''' </summary>
    Private Sub WatchStart(t As WorkerThreadBase)
        _worker = t
        If Threading.Interlocked.CompareExchange(_state, 2, 1) = 1 Then
            ' At most one of the two events is ever subscribed, and Unsubscribe relies on that.
            Select Case NameHelper.IST(Path)
                Case 7, 10
                    Dim a As New SystemMonitor.SessionChangedEventHandler(AddressOf OnEnvironmentChanged)
                    _sessionHandler = a
                    AddHandler SystemMonitor.SessionChanged, a
                Case 5, 8, 9
                    Dim b As New SystemMonitor.DesktopChangedEventHandler(AddressOf OnEnvironmentChanged)
                    _desktopHandler = b
                    AddHandler SystemMonitor.DesktopChanged, b
            End Select
            ReadChanges()
        End If
    End Sub
    Private Sub WatchRestart(t As WorkerThreadBase)
        _worker = t
        If _state = 2 Then ReadChanges()
    End Sub
    ''' <summary>
    ''' This is a no-op on the watcher's own worker thread. The marker placed in _readHandle tells
    ''' the cleanup in ReadChanges that the event handle is being used here.
    ''' </summary>
    Private Sub StopWatching()
        Dim worker As WorkerThreadBase = _worker
        If worker IsNot Nothing AndAlso Not worker.IsWorkerThreadCurrent() Then
            Dim marker As API.HandleHolder = AppConfig.NativeInfo
            Dim previous As API.HandleHolder = Threading.Interlocked.Exchange(Of API.HandleHolder)(_readHandle, marker)
            Try
                If previous IsNot Nothing AndAlso previous IsNot marker Then previous.s()
            Finally
                ' If ReadChanges cleared the slot while the marker was in it, it skipped
                ' CloseHandle, and previous.c() runs here instead. Otherwise previous is put back
                ' for ReadChanges to close.
                If previous IsNot Nothing AndAlso previous IsNot marker AndAlso Threading.Interlocked.CompareExchange(Of API.HandleHolder)(_readHandle, previous, marker) IsNot marker Then previous.c()
            End Try
            worker.StopWorker()
        End If
    End Sub
    ''' <summary>
    ''' Consumer thread. The buffer array doubles as the lock shared with ReadChanges. _readOffset
    ''' advances through Interlocked.Add because the reader compares it with its own write offset.
    ''' </summary>
    Private Sub ProcessEvents(buffer As Byte())
        Dim lastAction As Byte, lastName As String, changed As Boolean
        Threading.Monitor.Enter(buffer)
        Try
            ' Waits for the reader's first pulse, and stops if watching ended in the meantime.
            If Not Threading.Monitor.Wait(buffer, Threading.Timeout.Infinite, False) OrElse _state <> 2 Then Return
        Finally
            Threading.Monitor.Exit(buffer)
        End Try
        Do
            Dim action As Byte, length As Integer
            ' While less than the threshold is filled, this sleeps in one-second steps until
            ' _endOffset stops growing. A burst of changes is therefore handled as one batch that
            ' ends in a single OnFinished.
            If _endOffset < FlushThreshold Then
                Do
                    length = _endOffset
                    Threading.Thread.Sleep(PollIntervalMs)
                Loop While length <> _endOffset
            End If
            While True
                Dim name As String
                ' Each record holds the next-record offset at 0, the action byte at 4, the name
                ' byte length at 8 and the name from 12. An offset of 0 marks the last record,
                ' whose size is 12 plus the name length rounded up to 4; a 10-byte name gives 24.
                Dim entryLength As Integer = BitConverter.ToInt32(buffer, _readOffset)
                Dim isRename As Boolean = False, isEnd As Boolean = False
                action = buffer(_readOffset + 4)
                Do
                    length = BitConverter.ToInt32(buffer, _readOffset + 8)
                    If entryLength = 0 Then entryLength = 12 + ((length + 3) And -4)
                    name = TextEncodings.UnicodeEncoding.GetString(buffer, _readOffset + 12, length)
                    ' Skips a record identical to the previous one, and a change that directly
                    ' follows the create or rename of the same name.
                    If action = lastAction Then
                        If lastName = name Then Exit Do
                    ElseIf action = 3 AndAlso lastName = name Then
                        ' The change after a rename is consumed, and lastAction is cleared so that
                        ' a further change is not dropped as well.
                        If lastAction = 5 Then
                            If Threading.Interlocked.Add(_readOffset, entryLength) >= _endOffset Then isEnd = True : Exit Do
                            lastAction = 0
                            Continue While
                        ElseIf lastAction = 1 Then
                            Exit Do
                        End If
                    End If
                    Select Case action
                        Case 1
                            OnCreated(name)
                            changed = True
                        Case 3
                            If OnChanged(name) Then changed = True
                        Case 2
                            OnDeleted(name)
                            changed = True
                        ' Action 4 carries the old name and must be followed by action 5 with the
                        ' new one. An old name in the last record is dropped. If anything other
                        ' than 5 follows, the loop handles that record by its own action.
                        Case 4
                            If Threading.Interlocked.Add(_readOffset, entryLength) = _endOffset Then isEnd = True : Exit Do
                            action = buffer(_readOffset + 4)
                            If action = 5 Then isRename = True : Exit Do
                            entryLength = BitConverter.ToInt32(buffer, _readOffset)
                            Continue Do
                    End Select
                    Exit Do
                Loop
                If Not isEnd Then
                    If isRename Then
                        entryLength = BitConverter.ToInt32(buffer, _readOffset)
                        length = BitConverter.ToInt32(buffer, _readOffset + 8)
                        If entryLength = 0 Then entryLength = 12 + ((length + 3) And -4)
                        lastName = TextEncodings.UnicodeEncoding.GetString(buffer, _readOffset + 12, length)
                        If OnRenamed(name, lastName) Then changed = True
                        ' lastName now holds the new name, so a change record for it that follows
                        ' is skipped.
                        If Threading.Interlocked.Add(_readOffset, entryLength) < _endOffset Then
                            lastAction = 5
                            Continue While
                        End If
                    ElseIf Threading.Interlocked.Add(_readOffset, entryLength) < _endOffset Then
                        lastAction = action
                        lastName = name
                        Continue While
                    End If
                End If
                ' The inner loop ends only once every published record has been consumed.
                If _readOffset = _endOffset Then Exit While
            End While
            lastAction = 0
            lastName = Nothing
            ' OnFinished runs once per batch, and only if some handler reported a change.
            If changed Then
                changed = False
                OnFinished()
            End If
            Threading.Monitor.Enter(buffer)
            Try
                ' Past the threshold the reader waits for this pulse before rewinding both offsets
                ' to 0. When caught up, this thread waits for new records. Otherwise it loops
                ' straight into the records that arrived meanwhile.
                If _readOffset >= FlushThreshold Then
                    Threading.Monitor.Pulse(buffer)
                    If Not (Threading.Monitor.Wait(buffer, Threading.Timeout.Infinite, False) AndAlso _state = 2) Then Return
                ElseIf _endOffset = _readOffset Then
                    If Not Threading.Monitor.Wait(buffer, Threading.Timeout.Infinite, False) OrElse _state <> 2 Then Return
                End If
            Finally
                Threading.Monitor.Exit(buffer)
            End Try
        Loop
    End Sub
    Private Sub ReadChanges()
        Dim record As API.EventRecord
        Dim scanOffset As Integer, writeOffset As Integer
        ' The filter is read once, so a different NotifyFilter takes effect only on the next
        ' start.
        Dim filter As Integer = Me.NotifyFilter
        Try
            Dim dirHandle As IntPtr = FileHelper.HX(Path)
            Try
                If dirHandle <> AppConfig.InvalidHandleValue Then
                    Dim eventHandle As IntPtr = API.cE(IntPtr.Zero, False, False, IntPtr.Zero)
                    Try
                        If eventHandle <> IntPtr.Zero Then
                            record.e = eventHandle
                            ' The record and the buffer are pinned because their addresses are
                            ' handed to rd and written while this thread waits on eventHandle.
                            Dim recordHandle As GCHandle = GCHandle.Alloc(record, GCHandleType.Pinned)
                            Try
                                Dim buffer As Byte() = New Byte(BufferSize - 1) {}
                                Dim bufferHandle As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                                Try
                                    Dim bufferPtr As IntPtr = bufferHandle.AddrOfPinnedObject()
                                    Dim bufferAddress As Long = bufferPtr.ToInt64()
                                    Dim recordPtr As IntPtr = recordHandle.AddrOfPinnedObject()
                                    ' The consumer starts only after the first read succeeded. On
                                    ' failure nothing is watched and the finally blocks undo the
                                    ' setup.
                                    If API.rd(dirHandle, bufferPtr, BufferSize, 0, filter, IntPtr.Zero, recordPtr, IntPtr.Zero) Then
                                        Dim readLength As Integer = BufferSize
                                        Dim worker As New ParameterizedWorker(Of Byte())(AddressOf ProcessEvents)
                                        Try
                                            worker.Start(buffer, Threading.ThreadPriority.Lowest)
                                            ' This is published only now, so a StopWatching before
                                            ' this point just stops the worker.
                                            _readHandle = New API.ThreadHandle(eventHandle)
                                            If _state = 2 Then
                                                Do
                                                    ' Any wait result other than 0, or a state other
                                                    ' than 2, ends reading.
                                                    If API.WaitForSingleObject(eventHandle, -1) <> 0 OrElse _state <> 2 Then Exit Do
                                                    While True
                                                        ' Scans from the first record of the last read and
                                                        ' publishes _endOffset after each complete record,
                                                        ' so the consumer never reaches a record that is
                                                        ' only partly scanned.
                                                        Dim entryLength As Integer = BitConverter.ToInt32(buffer, scanOffset)
                                                        If entryLength = 0 Then
                                                            ' 8180 is 8192 minus the 12-byte record header;
                                                            ' beyond it no header fits.
                                                            If scanOffset > 8180 Then Exit While
                                                            entryLength = BitConverter.ToInt32(buffer, scanOffset + 8)
                                                            If entryLength > 0 Then
                                                                scanOffset += 12 + ((entryLength + 3) And -4)
                                                                ' A last record that would extend past 8192 bytes is
                                                                ' not published.
                                                                If scanOffset <= BufferSize Then _endOffset = scanOffset
                                                            End If
                                                            Exit While
                                                        End If
                                                        scanOffset += entryLength
                                                        If scanOffset > BufferSize Then Exit While
                                                        _endOffset = scanOffset
                                                    End While
                                                    If writeOffset < _endOffset Then
                                                        Dim restart As Boolean = False
                                                        ' The consumer is idle only when it has read
                                                        ' everything before this read, so it needs a pulse.
                                                        If writeOffset = _readOffset Then
                                                            Threading.Monitor.Enter(buffer)
                                                            Try
                                                                Threading.Monitor.Pulse(buffer)
                                                                ' At the threshold the next read restarts at 0. That
                                                                ' is allowed only after the consumer has drained the
                                                                ' buffer and pulsed back.
                                                                If _endOffset >= FlushThreshold Then
                                                                    If Not Threading.Monitor.Wait(buffer, Threading.Timeout.Infinite, False) Then Return
                                                                    restart = True
                                                                End If
                                                            Finally
                                                                Threading.Monitor.Exit(buffer)
                                                            End Try
                                                        ElseIf _endOffset >= FlushThreshold Then
                                                            Threading.Monitor.Enter(buffer)
                                                            Try
                                                                If Not Threading.Monitor.Wait(buffer, Threading.Timeout.Infinite, False) Then Return
                                                            Finally
                                                                Threading.Monitor.Exit(buffer)
                                                            End Try
                                                            restart = True
                                                        End If
                                                        If restart Then
                                                            _readOffset = 0
                                                            _endOffset = 0
                                                            writeOffset = 0
                                                            readLength = BufferSize
                                                        Else
                                                            ' Otherwise the next read appends after the
                                                            ' published records. With _endOffset at 2000 it gets
                                                            ' 8192 - 2000 = 6192 bytes.
                                                            writeOffset = _endOffset
                                                            readLength = BufferSize - writeOffset
                                                        End If
                                                    End If
                                                    scanOffset = writeOffset
                                                Loop While API.rd(dirHandle, New IntPtr(bufferAddress + writeOffset), readLength, 0, filter, IntPtr.Zero, recordPtr, IntPtr.Zero)
                                            End If
                                        Finally
                                            worker.StopWorker()
                                        End Try
                                    End If
                                Finally
                                    bufferHandle.Free()
                                End Try
                            Finally
                                recordHandle.Free()
                            End Try
                        End If
                    Finally
                        ' While StopWatching holds the marker in _readHandle, closing the handle
                        ' is left to it.
                        If eventHandle <> IntPtr.Zero AndAlso Threading.Interlocked.Exchange(Of API.HandleHolder)(_readHandle, Nothing) IsNot AppConfig.NativeInfo Then API.CloseHandle(eventHandle)
                    End Try
                End If
            Finally
                If dirHandle <> AppConfig.InvalidHandleValue Then API.CloseHandle(dirHandle)
            End Try
        Finally
            _worker = Nothing
            ' The state returns to 1 so an environment change can restart reading, while a
            ' disposed watcher stays at 0.
            Threading.Interlocked.CompareExchange(_state, 1, 2)
        End Try
    End Sub
    ''' <summary>
    ''' Only one handler was ever added, so the session handler is checked only when there is no
    ''' desktop handler.
    ''' </summary>
    Private Sub Unsubscribe()
        Dim a As SystemMonitor.DesktopChangedEventHandler = _desktopHandler
        If a IsNot Nothing Then
            RemoveHandler SystemMonitor.DesktopChanged, a
        Else
            Dim b As SystemMonitor.SessionChangedEventHandler = _sessionHandler
            If b IsNot Nothing Then RemoveHandler SystemMonitor.SessionChanged, b
        End If
        StopWatching()
    End Sub
    Friend Sub Dispose()
        ' The exchange makes the body run once, even under repeated or concurrent calls.
        If Threading.Interlocked.Exchange(_state, 0) <> 0 Then
            Unsubscribe()
            GC.SuppressFinalize(Me)
        End If
    End Sub
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Me.Dispose()
    End Sub
    Protected Overridable ReadOnly Property NotifyFilter As Integer
        Get
            Return 23
        End Get
    End Property
End Class
''' <summary>
''' Folds one batch of events into net sets. _temporary holds names first seen through creation
''' since the last report, so a name created and then deleted leaves _created but stays temporary.
''' </summary>
Friend NotInheritable Class FileChangeTracker : Inherits FileWatcherBase
    Private _creator As IShortcutCreator, _renamedKey As String
    Private _renames As New SortedArrayMap(Of String, String)(GraphicsResources.OrdinalStringSorter), _changed As New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter), _created As New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter)
    Private _temporary As New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter), _deleted As New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter)
    ''' <summary>
    ''' Changes to temporary names are ignored because those names are reported as created. A
    ''' repeated change returns False.
    ''' </summary>
    Protected Friend Overrides Function OnChanged(n As String) As Boolean
        If _temporary.Contains(n) OrElse Not _changed.TryAdd(n) Then Return False
        Return True
    End Function
    Protected Friend Overrides Function OnRenamed([oN] As String, nN As String) As Boolean
        ' The target name was deleted earlier in the batch, so the item under it is being
        ' replaced. The old name's rename or creation is dropped, and the target counts as created
        ' if it is temporary, or as changed otherwise.
        If _deleted.Remove(nN) Then
            If Not _renames.RemoveByValue([oN]) Then _created.Remove([oN])
            If _temporary.Contains(nN) Then Return _created.TryAdd(nN)
            If Not _changed.Replace([oN], nN) Then _changed.Add(nN)
        ElseIf _created.Replace([oN], nN) Then
            Return _temporary.Replace([oN], nN)
        Else
            If Not _renames.ReplaceValue([oN], nN) Then _renames.Add([oN], nN)
            If Not _changed.Replace([oN], nN) Then _changed.Add(nN)
        End If
        Return True
    End Function
    Protected Friend Overrides Sub OnCreated(n As String)
        ' Recreating a name deleted in this batch counts as created again for a temporary name,
        ' and as changed for a name that existed before.
        If _deleted.Remove(n) Then
            If _temporary.Contains(n) Then _created.AddIfMissing(n) Else _changed.AddIfMissing(n)
        ElseIf _created.TryAdd(n) Then
            _temporary.AddIfMissing(n)
        End If
    End Sub
    Protected Friend Overrides Sub OnDeleted(n As String)
        ' Deleting an item created in this batch cancels the creation. Deleting a rename target
        ' records its earlier name, from _renamedKey, as deleted.
        If Not _created.Remove(n) Then
            If _renames.RemoveByValueWithKey(n, _renamedKey) Then _changed.Remove(n) : _deleted.Add(_renamedKey) Else If _deleted.TryAdd(n) Then _changed.Remove(n)
        End If
    End Sub
    Protected Friend Overrides Sub OnFinished()
        ' _temporary is cleared only when a report is made. Otherwise its names stay temporary
        ' into the next batch.
        If _changed.Count <> 0 OrElse _created.Count <> 0 OrElse _deleted.Count <> 0 OrElse _renames.Count <> 0 Then _creator.CreateShortcut(_changed, _created, _deleted, _renames) : _temporary.Clear()
    End Sub
    Protected Overrides Sub ResetState()
        _renames = Nothing : _changed = Nothing : _created = Nothing : _deleted = Nothing : _creator = Nothing : _renamedKey = Nothing
    End Sub
    Friend Sub New(creator As IShortcutCreator)
        _creator = creator
    End Sub
End Class
