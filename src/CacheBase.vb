Imports System.Threading

''' <summary>
''' Keeps a string-keyed cache of values that subclasses load and serialize, plus a list of keys
''' whose load failed, and persists both to a file named from FileBaseName. The constructor replays
''' the file's records. TryGet answers from memory, or loads a value once per key while other
''' callers of that key wait, then records the result. Changes made after a save go into pending
''' maps so Flush can append just them at savedLength. A change to a key already on disk sets
''' savedLength to 0, so the next Flush rewrites the whole file. Locks are taken on _entries before
''' lists.
''' </summary>
Friend MustInherit Class CacheBase(Of type)
    Implements IDisposable
    ''' <summary>
    ''' lists maps each key whose load failed to the stamp of that failure. loading holds the keys a
    ''' thread is loading now, and is also the monitor their waiters block on.
    ''' </summary>
    Private lists As SortedArrayMap(Of String, UInt64), loading As SortedFastList(Of String)
    ''' <summary>
    ''' Entries added since the last save, to be appended by the next incremental Flush; Nothing
    ''' when there are none.
    ''' </summary>
    Private changesP As SortedArrayMap(Of String, CacheBase(Of type).Slot)
    ''' <summary>
    ''' Failed keys recorded since the last save, appended the same way as changesP.
    ''' </summary>
    Private changesIDS As SortedArrayMap(Of String, UInt64)
    Protected _entries As SortedArrayMap(Of String, CacheBase(Of type).Slot)
    ''' <summary>
    ''' Length of the valid saved file contents, and the offset the next append starts at; 0 means
    ''' the next Flush writes every record.
    ''' </summary>
    Private savedLength As Long
    ''' <summary>
    ''' _created is the stamp of the value's last change and _touched of its last confirmation;
    ''' TryGet compares both against the caller's stamp.
    ''' </summary>
    Protected Structure Slot
        Friend _touched As UInt64, _created As UInt64, t As type
        Public Sub New(ByVal stamp As UInt64, ByRef value As type)
            Me._touched = stamp : Me._created = stamp : Me.t = value
        End Sub
    End Structure
    ''' <summary>
    ''' Writes each entry as tag byte 0, touched stamp, key and the subclass payload, then each
    ''' failed key as tag 3, stamp and key. A Nothing map writes nothing, so Flush can pass empty
    ''' pending maps. Only _touched is stored, so a reloaded slot gets it as its _created too.
    ''' </summary>
    Private Sub save(ByVal g As BinaryDataWriter, ByVal entries As SortedArrayMap(Of String, CacheBase(Of type).Slot), ByVal ids As SortedArrayMap(Of String, UInt64))
        Dim fcK As String(), fcL As Integer, fcM As Integer
        If entries IsNot Nothing Then
            fcL = entries.Count
            fcK = entries.Keys
            Dim fcV As CacheBase(Of type).Slot() = entries.Values
            Do While fcM < fcL
                g.wByte(0) : With fcV(fcM)
                    g.WriteUInt64(._touched) : g.wStr16(fcK(fcM)) : Me.WriteRecord(g, .t)
                End With
                fcM += 1
            Loop
        End If
        If ids IsNot Nothing Then
            fcL = ids.Count
            fcK = ids.Keys
            Dim fcN As UInt64() = ids.Values
            fcM = 0
            Do While fcM < fcL
                g.wByte(3) : g.WriteUInt64(fcN(fcM)) : g.wStr16(fcK(fcM)) : fcM += 1
            Loop
        End If
    End Sub
    Protected MustOverride ReadOnly Property FileBaseName() As String
    Protected MustOverride Function TryLoadValue(ByVal key As String, ByRef zt As type) As Boolean
    Protected MustOverride Function TryReadRecord(ByVal zs As BinaryDataReader, ByRef i As type) As Boolean
    Protected MustOverride Sub WriteRecord(ByVal zs As BinaryDataWriter, ByVal i As type)
    ''' <summary>
    ''' Cancels a pending save, takes both locks in the usual order, then empties memory and deletes
    ''' the file; savedLength 0 makes the next save a whole write.
    ''' </summary>
    Friend Sub Clear()
        saveTimer.CancelTimer()
        SyncLock _entries
            SyncLock lists
                _entries.Clear() : lists.Clear() : savedLength = 0
                changesP = Nothing : changesIDS = Nothing
                ShellFileOps.Delete(NameHelper.F5 & FileBaseName & ".dat", True, False)
            End SyncLock
        End SyncLock
    End Sub
    Public Sub New(ByVal c As Integer, ByVal b As Integer)
        ' c and b are initial capacities of the entry and failed-key maps; Flush is the timer's
        ' callback, and TryGet starts the timer after each lookup that reached a load.
        loading = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter) : saveTimer = New QueueTimer(AddressOf Flush, 600000UI)
        Dim entries As New SortedArrayMap(Of String, Slot)(GraphicsResources.OrdinalStringSorter, c)
        Dim ids As New SortedArrayMap(Of String, UInt64)(GraphicsResources.OrdinalStringSorter, b)
        Dim AI As IO.Stream = Nothing, opened As Boolean
        Try
            ' An exception accepted by API.eR leaves the cache empty instead of failing
            ' construction.
            AI = FileHelper.tw(NameHelper.F5 & FileBaseName & ".dat") : opened = True
        Catch ex As Exception
            If Not API.eR(ex) Then Throw
        End Try
        If opened Then
            Using AI
                Dim g As New BinaryDataReader(AI), value As type, key As String = Nothing, m As UInt64
                Do
                    ' Tag byte 0 is an entry and 3 a failed key; any other byte, or a record that
                    ' cannot be read whole, stops the replay.
                    Select Case g.rrByte()
                        Case 0 : If g.ReadUInt64(m) = 1 AndAlso g.rStr16(key) = 1 AndAlso TryReadRecord(g, value) Then entries.Add(key, New Slot(m, value)) Else Exit Do
                        Case 3 : If g.ReadUInt64(m) = 1 AndAlso g.rStr16(key) = 1 Then ids.Add(key, m) Else Exit Do
                        Case 1, 2 : Exit Do
                        Case Else : Exit Do
                    End Select
                    ' Advanced only after a complete record, so a torn record at the end stays
                    ' outside savedLength and the next append writes over it.
                    savedLength = AI.Position
                Loop
            End Using
        End If
        _entries = entries : lists = ids
    End Sub
    ''' <summary>
    ''' Waits up to t for each lock, and returns False if either is busy or any step throws; True
    ''' means the file was written. An incremental save writes only the pending maps at savedLength;
    ''' if that write fails, the buffer is emptied and the whole cache is written instead.
    ''' </summary>
    Private Function Flush(ByVal t As Integer) As Boolean
        Try
            If Monitor.TryEnter(_entries, t) Then
                Try
                    If Monitor.TryEnter(lists, t) Then
                        Try
                            Dim ga As New FileHelper.MemoryBuffer(1048576L)
                            Try
                                Dim g As New BinaryDataWriter(ga), full As Boolean = (savedLength = 0)
                                If Not full Then
                                    Try
                                        save(g, changesP, changesIDS)
                                    Finally
                                        ' Pending changes are dropped even when the append then
                                        ' fails, because the whole write that follows includes
                                        ' them.
                                        changesIDS = Nothing : changesP = Nothing
                                    End Try
                                    Try
                                        FileHelper.KW(NameHelper.F5 & FileBaseName & ".dat", savedLength, ga) : savedLength += ga.Length
                                    Catch
                                        savedLength = 0 : ga.SetLength(0) : full = True
                                    End Try
                                End If
                                If full Then
                                    ' Changes already in a whole write are dropped from pending, or the next
                                    ' save would append them again, after newer records of their keys.
                                    changesIDS = Nothing : changesP = Nothing
                                    save(g, _entries, lists)
                                    ' A whole write takes no offset, and savedLength becomes the
                                    ' buffer's length, so later appends follow it.
                                    FileHelper.KW(NameHelper.F5 & FileBaseName & ".dat", ga)
                                    savedLength = ga.Length
                                End If
                            Finally
                                ga.Close()
                            End Try
                            Return True
                        Finally
                            Monitor.Exit(lists)
                        End Try
                    End If
                Finally
                    Monitor.Exit(_entries)
                End Try
            End If
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Stores a value stamped 20000000 past API.gT(): if gT returns N, both _touched and _created
    ''' are N + 20000000, so TryGet treats it as fresh for any s up to that. A new key joins the
    ''' pending entries. Replacing a key stays incremental only if that key is still pending;
    ''' otherwise savedLength 0 forces a whole write instead of a second record for the key. Put
    ''' does not start the save timer.
    ''' </summary>
    Protected Sub Put(ByVal key As String, ByVal t As type)
        Dim map As SortedArrayMap(Of String, Slot) = _entries, pending As SortedArrayMap(Of String, Slot)
        Dim i As New Slot(API.gT() + 20000000UL, t), x As Integer
        SyncLock map
            x = map.IndexOf(key)
            If x >= 0 Then
                map.Values(x) = i
                If savedLength <> 0 Then
                    pending = changesP
                    If pending Is Nothing Then
                        savedLength = 0
                    Else
                        x = pending.IndexOf(key)
                        If x >= 0 Then pending.Values(x) = i Else savedLength = 0
                    End If
                End If
            Else
                map.Add(key, i)
                If savedLength <> 0 Then
                    pending = changesP
                    If pending Is Nothing Then
                        pending = New SortedArrayMap(Of String, Slot)(GraphicsResources.OrdinalStringSorter) : pending.Add(key, i) : changesP = pending
                    Else
                        pending(key) = i
                    End If
                End If
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns 1 when the value was created after stamp s, 2 when it existed by s, and 0 when there
    ''' is none; zt is set on 1 and 2. An entry touched before s, or a failure stamped at or before
    ''' s, is discarded and the value is loaded again through TryLoadValue. With s = 100, an entry
    ''' with _touched 150 and _created 80 returns 2 at once, and a failure stamped 120 returns 0
    ''' without loading.
    ''' </summary>
    Friend Function TryGet(ByVal key As String, ByRef zt As type, Optional ByVal s As UInt64 = 0) As Integer
        Dim result As Integer, x As Integer, z As CacheBase(Of type).Slot, iz As SortedArrayMap(Of String, UInt64)
        Dim waiting As SortedFastList(Of String), retry As Boolean
        Dim map As SortedArrayMap(Of String, Slot) = _entries
        Do
            retry = False
            Monitor.Enter(map)
            Try
                x = map.IndexOf(key)
                If x >= 0 Then
                    z = map.Values(x)
                    If z._touched >= s Then
                        zt = z.t : Return If(s < z._created, 1, 2)
                    End If
                    ' The stale entry is removed but kept in z, so the reload below can tell
                    ' whether the value changed.
                    map.RemoveAt(x)
                Else
                    iz = lists
                    SyncLock iz
                        x = iz.IndexOf(key)
                        If x >= 0 Then
                            If iz.Values(x) > s Then Return 0
                            iz.RemoveAt(x)
                        End If
                    End SyncLock
                End If
                ' Taking the loading lock while still holding the entries lock closes the gap in
                ' which another thread could finish a load between the lookup above and the check
                ' below.
                waiting = loading
                Monitor.Enter(waiting)
            Finally
                Monitor.Exit(map)
            End Try
            Try
                ' If another thread is loading this key, wait until the key leaves the set, then
                ' start over so that thread's result is read from the maps; otherwise this thread
                ' claims the key.
                If waiting.Contains(key) Then
                    Do While Monitor.Wait(waiting, -1, False)
                        If waiting.Contains(key) Then Continue Do
                        retry = True : Exit Do
                    Loop
                    If Not retry Then Return 0
                Else
                    waiting.Add(key)
                End If
            Finally
                Monitor.Exit(waiting)
            End Try
        Loop While retry
        Try
            Dim pending As SortedArrayMap(Of String, Slot)
            ' TryLoadValue runs with no lock held, so a slow load does not block lookups of other
            ' keys.
            If TryLoadValue(key, zt) Then
                Dim now As UInt64 = API.gT()
                ' The new stamp is the later of now and s, so a caller passing a future s sees the
                ' value as touched at s.
                If now > s Then s = now
                ' The default comparer uses IEquatable where the type has it (the shell cache holds Object).
                If x >= 0 AndAlso EqualityComparer(Of type).Default.Equals(zt, z.t) Then
                    result = 2
                Else
                    z._created = s : z.t = zt : result = 1
                End If
                z._touched = s
                If x >= 0 Then
                    SyncLock map
                        map.Add(key, z)
                        If savedLength <> 0 Then
                            pending = changesP
                            ' A key already on disk is not appended as a second record, since after a
                            ' restart the older one could be found; as in Put, the file is written whole.
                            If pending Is Nothing Then
                                savedLength = 0
                            Else
                                x = pending.IndexOf(key)
                                If x >= 0 Then pending.Values(x) = z Else savedLength = 0 : changesP = Nothing
                            End If
                        End If
                    End SyncLock
                Else
                    ' Under the lock the other paths take, so threads adding or sorting at once do not
                    ' lose or mismatch entries.
                    SyncLock map
                        map.Add(key, z)
                        If savedLength <> 0 Then
                            pending = changesP
                            If pending Is Nothing Then
                                pending = New SortedArrayMap(Of String, Slot)(GraphicsResources.OrdinalStringSorter) : changesP = pending
                            End If
                            pending.Add(key, z)
                        End If
                    End SyncLock
                End If
            Else
                ' A failed load is remembered with the current stamp: a failure at 500 makes
                ' TryGet with s = 400 return 0, while s = 500 loads again.
                Dim now As UInt64 = API.gT()
                iz = lists
                SyncLock iz
                    iz(key) = now
                    ' A key found before is on disk; appending would leave its old record in force.
                    If x >= 0 Then savedLength = 0
                    If savedLength <> 0 Then
                        Dim pendingIds As SortedArrayMap(Of String, UInt64) = changesIDS
                        If pendingIds Is Nothing Then
                            pendingIds = New SortedArrayMap(Of String, UInt64)(GraphicsResources.OrdinalStringSorter) : pendingIds.Add(key, now) : changesIDS = pendingIds
                        Else
                            pendingIds(key) = now
                        End If
                    End If
                End SyncLock
            End If
        Finally
            ' Runs on every path, including when TryLoadValue throws, so the key does not stay in
            ' the loading set.
            API.mpr(Of String)(waiting, key)
        End Try
        saveTimer.CreateTimer()
        Return result
    End Function
    ''' <summary>
    ''' Same result codes as TryGet, with the value discarded.
    ''' </summary>
    Friend Function GetStatus(ByVal key As String, Optional ByVal s As UInt64 = 0) As Integer
        Return TryGet(key, Nothing, s)
    End Function
    ''' <summary>
    ''' Called once from ReleaseAll after the timer is disposed; subclasses release their own
    ''' resources here.
    ''' </summary>
    Protected Friend Overridable Sub OnDisposing()
    End Sub
    Private Sub ReleaseAll(ByVal zc As QueueTimer)
        Try
            zc.Dispose() : Me.OnDisposing()
        Finally
            ' Cleared in Finally so the maps are dropped even if OnDisposing throws.
            lists = Nothing : loading = Nothing : _entries = Nothing : changesIDS = Nothing : changesP = Nothing
        End Try
    End Sub
    Private saveTimer As QueueTimer
    Friend Sub Close()
        ' Swapping the timer for Nothing lets only the first of concurrent Close or Dispose calls
        ' release anything.
        Dim g As QueueTimer = Interlocked.Exchange(Of QueueTimer)(saveTimer, Nothing)
        If g IsNot Nothing Then Me.ReleaseAll(g) : GC.SuppressFinalize(Me)
    End Sub
#Region " IDisposable Support "
    Private Sub _Dispose() Implements IDisposable.Dispose
        Me.Close()
    End Sub
#End Region
End Class
