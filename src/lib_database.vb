' Keeps a string-keyed map of typed values, loads it from a file when constructed and writes it
' back in the background after changes. The members here read under the read side of one shared
' gate and change under its write side. The changing members release the lock first and only then
' ask _saveTimer to schedule Save. Save takes the read side, groups the storable values by type
' code and writes them as binary records, or deletes the file when none can be stored. The
' constructor picks a reader by the file's first byte: those binary records, length-prefixed
' string pairs, or key|value text lines, with text values turned into numbers, Booleans,
' rectangles or match rules by AddParsed.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' The base map gets GraphicsResources.OrdinalStringSorter in the constructor and stores each value
''' as Object; the generic getters below test the stored type on the way out and report a miss
''' rather than convert.
''' </summary>
Friend NotInheritable Class lib_database
    Inherits SortedArrayMap(Of String, Object)
    Implements IDisposable
    ''' <summary>
    ''' Built in the constructor around Save with 180000UI; the changing members call CreateTimer on
    ''' it after releasing the write lock, and ReleaseResources swaps it for Nothing and disposes
    ''' it.
    ''' </summary>
    Private _saveTimer As QueueTimer
    ''' <summary>
    ''' Set from the constructor's name and cleared by ReleaseResources; Save either writes the file
    ''' at this path or deletes it.
    ''' </summary>
    Private _filePath As String
    Private ReadOnly _gate As New ReadWriteGate()
    ''' <summary>
    ''' The first byte of the file chooses the reader in the constructor: 125 means the binary
    ''' records Save writes, 124 means length-prefixed key/value strings, and any other positive
    ''' byte is taken as the first character of key|value text. Save writes FORMAT_BINARY as its
    ''' first byte.
    ''' </summary>
    Private Const FORMAT_TEXT_V2 As Integer = 124
    Private Const FORMAT_BINARY As Integer = 125
    Private Const FORMAT_BINARY_CURRENT As Integer = 125
    ''' <summary>
    ''' One type code per record. The same code serves a single value and an array of that type; the
    ''' count written before the code tells them apart, as WriteArrayHeader and the constructor
    ''' show.
    ''' </summary>
    Private Const DDM_BYTE As Byte = 0
    Private Const DDM_BOOL As Byte = 1
    Private Const DDM_INT16 As Byte = 2
    Private Const DDM_INT32 As Byte = 3
    Private Const DDM_INT64 As Byte = 4
    Private Const DDM_DOUBLE As Byte = 5
    Private Const DDM_STRING As Byte = 6
    Private Const DDM_RECT As Byte = 7
    Private Const DDM_REGEX As Byte = 8
    Private Const DDM_MATCHRULE As Byte = 30
    Private Const DDM_LOOKUPKEY As Byte = 31
    Private Const DDM_SHIFTLIST As Byte = 32
    Private Const DDM_SINGLE As Byte = 34
    ''' <summary>
    ''' These are not value types but width markers: after a zero count byte they announce a UInt16
    ''' or Int32 element count, which is followed by the real type code.
    ''' </summary>
    Private Const DDM_LENGTH16 As Byte = 71
    Private Const DDM_LENGTH32 As Byte = 72
    Private Const DDM_UINT16 As Byte = 35
    Private Const DDM_UINT32 As Byte = 36
    Private Const DDM_UINT64 As Byte = 37

    ' The read/write lock is the one ReadWriteGate (search.vb), which Record uses too; these
    ' members keep their names. The lock is not re-entrant: entering either side again on the
    ' same thread while holding it blocks forever.
    Friend Sub EnterWriteLock()
        _gate.EnterWrite()
    End Sub
    Friend Sub EnterReadLock()
        _gate.EnterRead()
    End Sub
    ''' <summary>
    ''' Returns False instead of waiting when the read side cannot be taken; Save uses this for
    ''' every mode except -1.
    ''' </summary>
    Friend Function TryEnterReadLock() As Boolean
        Return _gate.TryEnterRead()
    End Function
    Friend Sub ExitWriteLock()
        _gate.ExitWrite()
    End Sub
    Friend Sub ExitReadLock()
        _gate.ExitRead()
    End Sub

    ''' <summary>
    ''' Schedules a save the same way the changing members do, for a caller that changed data
    ''' without going through them; it takes no lock.
    ''' </summary>
    Friend Sub MarkChanged()
        _saveTimer.CreateTimer()
    End Sub

    ''' <summary>
    ''' Clearing an empty map returns from inside the Try, so the Finally still releases the lock
    ''' but no save is scheduled.
    ''' </summary>
    Friend Overrides Sub Clear()
        EnterWriteLock()
        Try
            If Count = 0 Then Return
            MyBase.Clear()
        Finally
            ExitWriteLock()
        End Try
        ' Reached only when entries were removed; the timer is asked after the lock has been
        ' released.
        _saveTimer.CreateTimer()
    End Sub

    Friend Overrides Function ContainsKey(key As String) As Boolean
        EnterReadLock()
        Try
            Return MyBase.ContainsKey(key)
        Finally
            ExitReadLock()
        End Try
    End Function
    ''' <summary>
    ''' Returns False without scheduling a save when the key is not present; Replace below follows
    ''' the same pattern and passes on whatever MyBase.Replace reports.
    ''' </summary>
    Friend Overrides Function Remove(key As String) As Boolean
        EnterWriteLock()
        Try
            If MyBase.Remove(key) Then Else Return False
        Finally
            ExitWriteLock()
        End Try
        _saveTimer.CreateTimer()
        Return True
    End Function
    Friend Overrides Function Replace(key As String, replacement As String) As Boolean
        EnterWriteLock()
        Try
            If MyBase.Replace(key, replacement) Then Else Return False
        Finally
            ExitWriteLock()
        End Try
        _saveTimer.CreateTimer()
        Return True
    End Function
    ''' <summary>
    ''' Adds or overwrites through the base indexer under the write lock, then schedules a save even
    ''' when the new value equals the old one; SetIfChanged is the variant that compares first.
    ''' </summary>
    Public Sub SetValue(Of t)(key As String, value As t)
        EnterWriteLock()
        Try
            Me.Item(key) = value
        Finally
            ExitWriteLock()
        End Try
        _saveTimer.CreateTimer()
    End Sub

    ''' <summary>
    ''' Collects entries whose key starts with prefix under ordinal comparison and whose value is of
    ''' type t, keyed by the rest of the key. Returns Nothing, not an empty map, when the map is
    ''' empty or nothing matches, so callers must test for Nothing.
    ''' </summary>
    Public Function GetByPrefix(Of t)(prefix As String) As SortedArrayMap(Of String, t)
        EnterReadLock()
        Dim result As SortedArrayMap(Of String, t) = Nothing
        Try
            Dim i As Integer = Count
            If i > 0 Then
                Dim compare As CompareInfo
                Dim prefixLength As Integer
                Dim key As String
                Dim value As Object
                Dim allValues As Object()
                Dim allKeys As String() = Keys
                allValues = Values
                compare = GraphicsResources.InvariantCompareInfo
                prefixLength = prefix.Length
                Do While i > 0
                    i -= 1
                    key = allKeys(i)
                    If compare.IsPrefix(key, prefix, CompareOptions.Ordinal) Then
                        value = allValues(i)
                        ' Entries whose value has another type are skipped, so a prefix shared by
                        ' values of several types yields only the t ones.
                        If TypeOf value Is t Then
                            If result Is Nothing Then result = New SortedArrayMap(Of String, t)(GraphicsResources.OrdinalStringSorter)
                            ' The prefix is cut off the key: with prefix "win." the key "win.left"
                            ' is stored as "left", and a key equal to the prefix becomes "".
                            result.Add(key.Substring(prefixLength, key.Length - prefixLength), DirectCast(value, t))
                        End If
                    End If
                Loop
            End If
        Finally
            ExitReadLock()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the full matching keys, not stripped, in the reverse of the map's index order
    ''' because the walk runs from the last index down. Values of any type count, and like
    ''' GetByPrefix it returns Nothing when no key matches.
    ''' </summary>
    Public Function GetKeysWithPrefix(prefix As String) As FastList(Of String)
        EnterReadLock()
        Dim result As FastList(Of String) = Nothing
        Try
            Dim i As Integer = Count
            If i > 0 Then
                Dim compare As CompareInfo
                Dim prefixLength As Integer
                Dim key As String
                Dim allValues As Object()
                Dim allKeys As String() = Keys
                allValues = Values
                compare = GraphicsResources.InvariantCompareInfo
                prefixLength = prefix.Length
                Do While i > 0
                    i -= 1
                    key = allKeys(i)
                    If compare.IsPrefix(key, prefix, CompareOptions.Ordinal) Then
                        If result Is Nothing Then result = New FastList(Of String)()
                        result.Add(key)
                    End If
                Loop
            End If
        Finally
            ExitReadLock()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reports False both for a missing key and for a stored value that is not a t, and value is
    ''' then left as the caller passed it. Only the lookup runs under the read lock; the type test
    ''' works on the fetched reference.
    ''' </summary>
    Public Overloads Function TryGetValue(Of t)(key As String, <Runtime.InteropServices.Out()> ByRef value As t) As Boolean
        EnterReadLock()
        Dim stored As Object = Nothing
        Try
            If Not MyBase.TryGetValue(key, stored) Then Return False
        Finally
            ExitReadLock()
        End Try
        If TypeOf stored Is t Then
            value = DirectCast(stored, t)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gives defaultValue for a missing key and also for a value of another type, so
    ''' GetOrDefault(Of Integer) on a key holding the Long 5 returns defaultValue, not 5.
    ''' </summary>
    Public Function GetOrDefault(Of t)(key As String, defaultValue As t) As t
        EnterReadLock()
        Dim stored As Object = Nothing
        Try
            If Not TryGetValue(Of Object)(key, stored) Then Return defaultValue
        Finally
            ExitReadLock()
        End Try
        If TypeOf stored Is t Then
            Return DirectCast(stored, t)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Stores value, schedules a save and returns True when the key is missing or holds
    ''' compareValue (a missing key counts as compareValue); otherwise writes nothing and returns
    ''' False. The read and the write take separate locks, so the pair is not atomic.
    ''' </summary>
    Friend Function SetIfChanged(Of t As IEquatable(Of t))(key As String, value As t, compareValue As t) As Boolean
        EnterReadLock()
        Dim stored As Object = Nothing
        Dim found As Boolean
        Try
            found = TryGetValue(Of Object)(key, stored)
        Finally
            ExitReadLock()
        End Try
        ' A stored value of another type is not compared at all and gets overwritten, so a key
        ' holding the String "1" is replaced whatever compareValue is.
        If found AndAlso TypeOf stored Is t Then
            If Not DirectCast(stored, t).Equals(compareValue) Then
                Return False
            End If
        End If
        SetValue(Of t)(key, value)
        Return True
    End Function

    ''' <summary>
    ''' Deletes each entry whose key starts with prefix (ordinal) under one write lock and schedules
    ''' a single save if the count dropped. An empty prefix matches every key and so empties the
    ''' map. Returns False on an empty map or when nothing matched.
    ''' </summary>
    Public Function RemoveByPrefix(prefix As String) As Boolean
        EnterWriteLock()
        Dim originalCount, i As Integer
        Try
            i = Count
            If i = 0 Then Return False
            Dim allKeys As String()
            Dim compare As CompareInfo = GraphicsResources.InvariantCompareInfo
            allKeys = Keys
            originalCount = i
            ' Walking down from the last index means RemoveAt(i) only shifts entries above i,
            ' which have already been checked, so allKeys at smaller indexes still names the entry
            ' being tested.
            Do While i > 0
                i -= 1
                If compare.IsPrefix(allKeys(i), prefix, CompareOptions.Ordinal) Then
                    RemoveAt(i)
                End If
            Loop
            i = Count
        Finally
            ExitWriteLock()
        End Try
        ' Comparing the count before and after is how the method learns whether anything was
        ' removed, since RemoveAt gives no result here.
        If originalCount <> i Then
            _saveTimer.CreateTimer()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same as RemoveByPrefix but matches the end of the key: suffix ".tmp" removes "a.tmp" and
    ''' "b.tmp" but keeps "tmp.a", and an empty suffix matches every key.
    ''' </summary>
    Public Function RemoveBySuffix(suffix As String) As Boolean
        EnterWriteLock()
        Dim originalCount, i As Integer
        Try
            i = Count
            If i = 0 Then Return False
            Dim allKeys As String()
            Dim compare As CompareInfo = GraphicsResources.InvariantCompareInfo
            allKeys = Keys
            originalCount = i
            Do While i > 0
                i -= 1
                If compare.IsSuffix(allKeys(i), suffix, CompareOptions.Ordinal) Then
                    RemoveAt(i)
                End If
            Loop
            i = Count
        Finally
            ExitWriteLock()
        End Try
        If originalCount <> i Then
            _saveTimer.CreateTimer()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Header layout as written. Counts 1 to 255 are one count byte followed by the type code.
    ''' Larger counts and 0 are a zero byte, a 16- or 32-bit width marker, the count, then the type
    ''' code, so 300 items are written as 0, DDM_LENGTH16, UInt16 300 and the code, the order the
    ''' reader takes.
    ''' </summary>
    Private Shared Sub WriteArrayHeader(writer As BinaryDataWriter, length As Integer, typeCode As Byte)
        If length <= 255 AndAlso length > 0 Then
            writer.wByte(CByte(length))
            writer.wByte(typeCode)
        Else
            ' A zero count byte followed straight by a type code is how single values are written,
            ' so an empty array cannot use the short form and must go through a width marker with
            ' count 0.
            writer.wByte(0)
            ' For example 70000 items become 0, DDM_LENGTH32, Int32 70000 and the code, while 0
            ' items become 0, DDM_LENGTH16, UInt16 0 and the code.
            If length > 65535 Then
                writer.wByte(DDM_LENGTH32)
                writer.WriteInt32(length)
                writer.wByte(typeCode)
            Else
                writer.wByte(DDM_LENGTH16)
                writer.WriteUInt16(CUShort(length))
                writer.wByte(typeCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the storable entries to _filePath and returns True, or False when the lock was busy
    ''' or anything threw. Mode -1 waits for the read lock; any other mode gives up at once if the
    ''' lock cannot be taken, leaving the file as it was. Works in two passes: classify values and
    ''' collect their indexes, then write the records.
    ''' </summary>
    Private Function Save(mode As Integer) As Boolean
        Dim itemCount As Integer
        If mode = -1 Then
            EnterReadLock()
        ElseIf Not TryEnterReadLock() Then
            Return False
        End If
        Dim result As Boolean
        Try
            Dim written As Boolean
            Dim index As Integer = Count
            If index > 0 Then
                index -= 1
                ' Both arrays are sized to Count, and itemCount counts the values that got a type
                ' code; entries of other types are left out of the file.
                Dim typeCodes(index) As Byte
                Dim itemIndexes(index) As Integer
                Dim value As Object
                Do
                    ' The first pass walks from the last index down. The code chosen here only
                    ' orders the records; the second pass picks the type code to write again from
                    ' the value itself.
                    value = Values(index)
                    If TypeOf value Is String OrElse TypeOf value Is String() Then
                        typeCodes(itemCount) = DDM_STRING
                    ElseIf TypeOf value Is ShiftList(Of String) Then
                        typeCodes(itemCount) = DDM_SHIFTLIST
                    ElseIf TypeOf value Is Boolean OrElse TypeOf value Is Boolean() Then
                        typeCodes(itemCount) = DDM_BOOL
                    ElseIf TypeOf value Is Rectangle OrElse TypeOf value Is Rectangle() Then
                        typeCodes(itemCount) = DDM_RECT
                    ElseIf TypeOf value Is Regex Then
                        typeCodes(itemCount) = DDM_REGEX
                    ElseIf TypeOf value Is Double OrElse TypeOf value Is Double() Then
                        typeCodes(itemCount) = DDM_DOUBLE
                    ElseIf TypeOf value Is Single OrElse TypeOf value Is Single() Then
                        typeCodes(itemCount) = DDM_SINGLE
                    ElseIf TypeOf value Is Integer OrElse TypeOf value Is Integer() Then
                        typeCodes(itemCount) = DDM_INT32
                    ElseIf TypeOf value Is Long OrElse TypeOf value Is Long() Then
                        typeCodes(itemCount) = DDM_INT64
                    ElseIf TypeOf value Is Short OrElse TypeOf value Is Short() Then
                        typeCodes(itemCount) = DDM_INT16
                    ElseIf TypeOf value Is UInteger OrElse TypeOf value Is UInteger() Then
                        typeCodes(itemCount) = DDM_UINT32
                    ElseIf TypeOf value Is ULong OrElse TypeOf value Is ULong() Then
                        typeCodes(itemCount) = DDM_UINT64
                    ElseIf TypeOf value Is UShort OrElse TypeOf value Is UShort() Then
                        typeCodes(itemCount) = DDM_UINT16
                    ElseIf TypeOf value Is Byte OrElse TypeOf value Is Byte() Then
                        typeCodes(itemCount) = DDM_BYTE
                    ElseIf TypeOf value Is LookupKey Then
                        typeCodes(itemCount) = DDM_LOOKUPKEY
                    ElseIf TypeOf value Is MatchRule Then
                        typeCodes(itemCount) = DDM_MATCHRULE
                    Else
                        ' Unsupported values get no slot. Continue Do in this bottom-tested loop
                        ' jumps to the Loop While test, so this decrement is what moves past the
                        ' entry.
                        index -= 1
                        Continue Do
                    End If
                    itemIndexes(itemCount) = index
                    itemCount += 1
                    index -= 1
                Loop While index >= 0
                If itemCount <> 0 Then
                    ' Sorts the first itemCount codes and carries the item indexes along, so the
                    ' records come out grouped by ascending type code, bytes (0) first and UInt64
                    ' values (37) last.
                    Array.Sort(Of Byte, Integer)(typeCodes, itemIndexes, 0, itemCount, Nothing)
                    Dim pos As Integer
                    Dim buffer As New FileHelper.MemoryBuffer(262144L)
                    Try
                        Dim writer As New BinaryDataWriter(buffer)
                        ' The file is the FORMAT_BINARY byte followed by one record per stored
                        ' value; the constructor stops at the first key read that reports the end
                        ' of data.
                        writer.wByte(FORMAT_BINARY)
                        index = 0
                        Do
                            _sortState = itemIndexes(index)
                            index += 1
                            value = Values(_sortState)
                            ' Each record starts with its key via wStr32, then either 0, the code
                            ' and one value, or an array header from WriteArrayHeader and the
                            ' elements.
                            writer.wStr32(Keys(_sortState))
                            If TypeOf value Is Boolean Then
                                writer.wByte(0)
                                writer.wByte(DDM_BOOL)
                                writer.wBool(DirectCast(value, Boolean))
                            ElseIf TypeOf value Is Single Then
                                writer.wByte(0)
                                writer.wByte(DDM_SINGLE)
                                writer.WriteSingle(DirectCast(value, Single))
                            ElseIf TypeOf value Is Double Then
                                writer.wByte(0)
                                writer.wByte(DDM_DOUBLE)
                                writer.WriteDouble(DirectCast(value, Double))
                            ElseIf TypeOf value Is Integer Then
                                writer.wByte(0)
                                writer.wByte(DDM_INT32)
                                writer.WriteInt32(DirectCast(value, Integer))
                            ElseIf TypeOf value Is UInteger Then
                                writer.wByte(0)
                                writer.wByte(DDM_UINT32)
                                writer.WriteUInt32(DirectCast(value, UInteger))
                            ElseIf TypeOf value Is Long Then
                                writer.wByte(0)
                                writer.wByte(DDM_INT64)
                                writer.WriteInt64(DirectCast(value, Long))
                            ElseIf TypeOf value Is ULong Then
                                writer.wByte(0)
                                writer.wByte(DDM_UINT64)
                                writer.WriteUInt64(DirectCast(value, ULong))
                            ElseIf TypeOf value Is Short Then
                                writer.wByte(0)
                                writer.wByte(DDM_INT16)
                                writer.WriteInt16(DirectCast(value, Short))
                            ElseIf TypeOf value Is UShort Then
                                writer.wByte(0)
                                writer.wByte(DDM_UINT16)
                                writer.WriteUInt16(DirectCast(value, UShort))
                            ElseIf TypeOf value Is Byte Then
                                writer.wByte(0)
                                writer.wByte(DDM_BYTE)
                                writer.wByte(DirectCast(value, Byte))
                            ElseIf TypeOf value Is Rectangle Then
                                writer.wByte(0)
                                writer.wByte(DDM_RECT)
                                writer.wRect(DirectCast(value, Rectangle))
                            Else
                                ' Scalar numbers, Booleans and rectangles are handled above; from
                                ' here on the branches handle strings, the array types and the
                                ' object types.
                                Dim text As String = TryCast(value, String)
                                If text IsNot Nothing Then
                                    writer.wByte(0)
                                    writer.wByte(DDM_STRING)
                                    writer.wStr32(text)
                                Else
                                    Dim length As Integer
                                    Dim strings As String() = TryCast(value, String())
                                    If strings IsNot Nothing Then
                                        length = strings.Length
                                        ' String arrays and ShiftLists share the element encoding,
                                        ' one wStr32 per item, and differ only in the type code.
                                        WriteArrayHeader(writer, length, DDM_STRING)
                                        For pos = 0 To length - 1
                                            writer.wStr32(strings(pos))
                                        Next
                                    ElseIf TypeOf value Is ShiftList(Of String) Then
                                        length = DirectCast(value, ShiftList(Of String)).Count
                                        WriteArrayHeader(writer, length, DDM_SHIFTLIST)
                                        For pos = 0 To length - 1
                                            ' Elements are read straight from the list's _items
                                            ' storage, up to its Count.
                                            writer.wStr32(DirectCast(value, ShiftList(Of String))._items(pos))
                                        Next
                                    ElseIf TypeOf value Is Boolean() Then
                                        Dim bools As Boolean() = DirectCast(value, Boolean())
                                        length = bools.Length
                                        WriteArrayHeader(writer, length, DDM_BOOL)
                                        For pos = 0 To length - 1
                                            writer.wBool(bools(pos))
                                        Next
                                    ElseIf TypeOf value Is Regex Then
                                        writer.wByte(0)
                                        writer.wByte(DDM_REGEX)
                                        writer.WriteRegex(DirectCast(value, Regex))
                                    ElseIf TypeOf value Is Single() Then
                                        Dim singles As Single() = DirectCast(value, Single())
                                        length = singles.Length
                                        WriteArrayHeader(writer, length, DDM_SINGLE)
                                        For pos = 0 To length - 1
                                            writer.WriteSingle(singles(pos))
                                        Next
                                    ElseIf TypeOf value Is Double() Then
                                        Dim doubles As Double() = DirectCast(value, Double())
                                        length = doubles.Length
                                        WriteArrayHeader(writer, length, DDM_DOUBLE)
                                        For pos = 0 To length - 1
                                            writer.WriteDouble(doubles(pos))
                                        Next
                                    ElseIf value.GetType() Is GetType(Integer()) Then
                                        ' GetType, not TypeOf: TypeOf also takes a UInteger() as an Integer() (and
                                        ' the like for Long and Short), and unsigned arrays would come back signed.
                                        Dim ints As Integer() = DirectCast(value, Integer())
                                        length = ints.Length
                                        WriteArrayHeader(writer, length, DDM_INT32)
                                        For pos = 0 To length - 1
                                            writer.WriteInt32(ints(pos))
                                        Next
                                    ElseIf value.GetType() Is GetType(Long()) Then
                                        Dim longs As Long() = DirectCast(value, Long())
                                        length = longs.Length
                                        WriteArrayHeader(writer, length, DDM_INT64)
                                        For pos = 0 To length - 1
                                            writer.WriteInt64(longs(pos))
                                        Next
                                    ElseIf value.GetType() Is GetType(UInteger()) Then
                                        Dim uints As UInteger() = DirectCast(value, UInteger())
                                        length = uints.Length
                                        WriteArrayHeader(writer, length, DDM_UINT32)
                                        For pos = 0 To length - 1
                                            writer.WriteUInt32(uints(pos))
                                        Next
                                    ElseIf value.GetType() Is GetType(Short()) Then
                                        ' Short, UShort, ULong and Rectangle arrays are written too, as the reader
                                        ' takes them.
                                        Dim shorts As Short() = DirectCast(value, Short())
                                        length = shorts.Length
                                        WriteArrayHeader(writer, length, DDM_INT16)
                                        For pos = 0 To length - 1
                                            writer.WriteInt16(shorts(pos))
                                        Next
                                    ElseIf value.GetType() Is GetType(UShort()) Then
                                        Dim ushorts As UShort() = DirectCast(value, UShort())
                                        length = ushorts.Length
                                        WriteArrayHeader(writer, length, DDM_UINT16)
                                        For pos = 0 To length - 1
                                            writer.WriteUInt16(ushorts(pos))
                                        Next
                                    ElseIf value.GetType() Is GetType(ULong()) Then
                                        Dim ulongs As ULong() = DirectCast(value, ULong())
                                        length = ulongs.Length
                                        WriteArrayHeader(writer, length, DDM_UINT64)
                                        For pos = 0 To length - 1
                                            writer.WriteUInt64(ulongs(pos))
                                        Next
                                    ElseIf TypeOf value Is Rectangle() Then
                                        Dim rects As Rectangle() = DirectCast(value, Rectangle())
                                        length = rects.Length
                                        WriteArrayHeader(writer, length, DDM_RECT)
                                        For pos = 0 To length - 1
                                            writer.wRect(rects(pos))
                                        Next
                                    ElseIf TypeOf value Is Byte() Then
                                        Dim bytes As Byte() = DirectCast(value, Byte())
                                        ' Byte arrays are written as the header followed by the
                                        ' raw bytes in one call; the reader takes them back with
                                        ' one ReadBytesOfLength.
                                        pos = bytes.Length
                                        WriteArrayHeader(writer, pos, DDM_BYTE)
                                        writer.WriteRawBytes(bytes, pos)
                                    ElseIf TypeOf value Is LookupKey Then
                                        writer.wByte(0)
                                        writer.wByte(DDM_LOOKUPKEY)
                                        writer.WriteRectSpec(DirectCast(value, LookupKey))
                                    Else
                                        writer.wByte(0)
                                        writer.wByte(DDM_MATCHRULE)
                                        writer.WriteValueSpec(DirectCast(value, MatchRule))
                                    End If
                                End If
                            End If
                        Loop While index < itemCount
                        ' The whole file is built in the memory buffer and handed to FileHelper.KW
                        ' only after every record is written, so an exception while writing
                        ' records leaves the file untouched and Save returns False.
                        FileHelper.KW(_filePath, buffer)
                    Finally
                        buffer.Dispose()
                    End Try
                    written = True
                End If
            End If
            ' With no storable entries, including an empty map, the file is deleted instead of
            ' being written.
            If Not written Then
                ShellFileOps.Delete(_filePath, True, False)
            End If
            result = True
        Catch ex As Exception
            result = False
        Finally
            ExitReadLock()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Turns one text value from the text formats into a typed value and adds it under key. The
    ''' first comma decides the path: none means number, Boolean or string; a first comma at index 0
    ''' or 1, as in "5,6,7,8", keeps the text as a string; a later one tries a Rectangle or
    ''' MatchRule. Text that fits no rule is stored as the original string.
    ''' </summary>
    Private Sub AddParsed(key As String, text As String)
        Dim pos As Integer
        Dim value As Object = text
        pos = text.IndexOf(","c)
        Dim number As Double
        Dim upper As String
        Dim parts As String()
        Dim first, second As Integer
        If pos < 2 Then
            If pos = -1 Then
                ' Double.TryParse here uses the current culture, so which decimal separator is
                ' accepted depends on it.
                If Double.TryParse(text, number) Then
                    ' Whole numbers take the smallest of three types: "7" becomes Byte 7, "-7" and
                    ' "300" become Integer, "5000000000" becomes Long.
                    If number Mod 1.0 = 0.0 Then
                        If number >= 0.0 AndAlso number <= 255.0 Then
                            value = CByte(number)
                        ElseIf number >= Integer.MinValue AndAlso number <= Integer.MaxValue Then
                            value = CInt(number)
                        Else
                            value = CLng(number)
                        End If
                    ElseIf number >= Single.MinValue AndAlso number <= Single.MaxValue Then
                        value = CSng(number)
                    Else
                        value = number
                    End If
                Else
                    ' Text without a comma that is not a number may still be True or False.
                    upper = GraphicsResources.InvariantTextInfo.ToUpper(text)
                    ' "true", "True" and "TRUE" all become Boolean True; other words stay strings.
                    If upper.Equals("TRUE") Then
                        value = True
                    ElseIf upper.Equals("FALSE") Then
                        value = False
                    End If
                End If
            End If
        Else
            Dim source As String = text
            Dim third, fourth As Integer
            Dim pattern As Regex
            Dim separators(0) As Char
            separators(0) = ","c
            ' Only 4 to 6 comma-separated parts are considered; the first two must be integers,
            ' and with 5 or 6 parts the second must also fit a byte (0 to 255), since it becomes
            ' the MatchRule's byte.
            parts = source.Split(separators)
            pos = parts.Length
            If pos >= 4 AndAlso pos <= 6 Then
                If Integer.TryParse(parts(0), first) AndAlso Integer.TryParse(parts(1), second) AndAlso (pos = 4 OrElse second >= 0 AndAlso second <= 255) Then
                    If Integer.TryParse(parts(2), third) AndAlso Integer.TryParse(parts(3), fourth) Then
                        ' Four integer parts give a Rectangle: "10,20,300,40" becomes
                        ' Rectangle(10, 20, 300, 40). Five or six parts whose third and fourth are
                        ' integers stay strings.
                        If pos = 4 Then
                            Dim rect As New Rectangle(first, second, third, fourth)
                            value = rect
                        End If
                    ElseIf pos > 4 AndAlso Integer.TryParse(parts(4), third) Then
                        If pos = 6 AndAlso Integer.TryParse(parts(5), fourth) Then
                            value = New MatchRule(Convert.ToByte(second), parts(2), parts(3), third, fourth)
                        End If
                    ElseIf pos = 5 Then
                        pattern = New Regex(parts(4), RegexOptions.None)
                        value = New MatchRule(CByte(second), parts(2), parts(3), pattern)
                    End If
                End If
            End If
        End If
        ' Add goes straight to the map without a lock; the readers that call AddParsed run inside
        ' the constructor's write lock.
        Add(key, value)
    End Sub

    ''' <summary>
    ''' Reads the format-124 body: rStr32 key and value strings in turn until a key read reports the
    ''' end (0). A value that cannot be read, or a key read with any result other than 0 or 1,
    ''' throws InvalidDataException after the pairs read so far have been added.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub ReadStringPairs(reader As BinaryDataReader)
        Dim key As String = Nothing
        Dim status As Integer
        Dim text As String = Nothing
        Do
            status = reader.rStr32(key)
            If status = 1 Then
                If reader.rStr32(text) <> 1 Then
                    Exit Do
                End If
                AddParsed(key, text)
            Else
                If status <> 0 Then
                    Exit Do
                End If
                Return
            End If
        Loop
        Throw New IO.InvalidDataException()
    End Sub

    ''' <summary>
    ''' Reads key|value lines. A line is a non-empty key up to the first '|', then a non-empty value
    ''' up to CR or LF; the value may itself contain '|'. Any run of CR and LF separates lines. For
    ''' example "a|1" CRLF "b|x" CRLF adds Byte 1 under "a" and the string "x" under "b".
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub ReadPipeText(reader As BinaryDataReader)
        Dim ch As Char
        ' Rewind comes first because the constructor has already read the first byte to pick the
        ' format, and in this format that byte belongs to the first key.
        reader.Rewind()
        Dim buffer As New CharBuffer(32)
        Do
            Dim keyName As String
            Dim status As Integer = reader.rChar8(ch)
            If status = 1 Then
                Select Case ch
                    ' A line break before any '|' means a line without a separator, which leaves
                    ' the loop and throws.
                    Case ControlChars.Lf, ControlChars.Cr
                        Exit Do
                End Select
                While True
                    If ch <> "|"c Then
                        buffer.Append(ch)
                        Continue Do
                    End If
                    ' A '|' with no key characters before it, such as a line starting "|x", is
                    ' rejected.
                    If buffer.Length > 0 Then
                        keyName = buffer.ToString()
                        buffer.Clear()
                        Do
                            status = reader.rChar8(ch)
                            If status <> 1 Then
                                Exit Do
                            End If
                            If ch = ControlChars.Lf OrElse ch = ControlChars.Cr Then
                                Exit Do
                            End If
                            buffer.Append(ch)
                        Loop
                        If status <> 1 Then
                            ' At the end of the data, a final line "key|" with nothing after the
                            ' '|' ends reading without adding that key, while a last value not
                            ' followed by a line break throws.
                            If status = 0 AndAlso buffer.Length = 0 Then
                                Return
                            End If
                            Exit While
                        End If
                        ' A line break right after the '|', an empty value, is rejected.
                        If buffer.Length <= 0 Then
                            Exit While
                        End If
                        AddParsed(keyName, buffer.ToString())
                        buffer.Clear()
                        ' Skips the line break characters; the first other character goes back
                        ' into the While as the start of the next key, and end of data here is the
                        ' normal finish.
                        Do
                            status = reader.rChar8(ch)
                            If status <> 1 Then
                                Exit Do
                            End If
                            If ch <> ControlChars.Lf AndAlso ch <> ControlChars.Cr Then
                                Continue While
                            End If
                        Loop
                        If status = 0 Then
                            Return
                        End If
                        Exit While
                    End If
                    Exit While
                End While
            ElseIf status = 0 AndAlso buffer.Length = 0 Then
                Return
            End If
            Exit Do
        Loop
        Throw New IO.InvalidDataException()
    End Sub

    ''' <summary>
    ''' Shows a localized Abort/Retry/Ignore prompt about the unreadable database and returns the
    ''' button chosen; the constructor decides what each answer does.
    ''' </summary>
    Private Shared Function AskOnReadError() As MsgBoxResult
        Return MsgBox(Localizer.Translate("Database could not have been read."), Localizer.LayoutStyle Or (MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Critical Or MsgBoxStyle.Question), Localizer.Translate("Database Initialization Error"))
    End Function

    ''' <summary>
    ''' Opens the file and fills the map, retrying while the user picks Retry. A missing file leaves
    ''' the map empty with no prompt. Loading runs under the write lock; the binary reader finishes
    ''' by returning straight out of the constructor at the end of data, with both Finally blocks
    ''' releasing the lock and closing the stream.
    ''' </summary>
    Friend Sub New(name As String, Optional isFullPath As Boolean = False)
        MyBase.New(GraphicsResources.OrdinalStringSorter)
        Dim key As String = Nothing
        Dim typeCode As Byte, lengthByte As Byte
        Dim boolValue As Boolean
        Dim doubleValue As Double
        Dim singleValue As Single
        Dim shortValue As Short
        Dim longValue As Long
        Dim ushortValue As UShort
        Dim uintValue As UInteger
        Dim ulongValue As ULong
        Dim stringValue As String = Nothing
        Dim rectValue As Rectangle
        Dim regexValue As Regex = Nothing
        Dim ruleValue As MatchRule = Nothing
        Dim lookupValue As LookupKey = Nothing
        Dim length16 As UShort
        Dim byteArray As Byte() = Nothing
        ' The timer is created before loading, so Save is bound even when loading fails and the
        ' user picks Ignore. Loading calls Add rather than the changing members above, so it
        ' schedules no save.
        _saveTimer = New QueueTimer(New AppConfig.Funct(Of Integer, Boolean)(AddressOf Save), 180000UI)
        ' A bare name becomes NameHelper.F5 & name & ".dat". With isFullPath the name is used as
        ' given.
        name = If(isFullPath, name, NameHelper.F5 & name & ".dat")
        _filePath = name
        ' Each pass opens the file again; entries added before a failure are not removed before
        ' the next pass, and after Ignore they stay in the map.
        Do
            Dim answer As MsgBoxResult
            Try
                Dim stream As IO.Stream = FileHelper.tw(name)
                Try
                    Dim number As Integer
                    Dim reader As New BinaryDataReader(stream)
                    ' rrByte's result picks the format; a value of 0 or less loads nothing and
                    ' reaches the throw after the stream is closed, which leads to the prompt.
                    number = reader.rrByte()
                    If number > 0 Then
                        EnterWriteLock()
                        Try
                            If number = FORMAT_BINARY Then
                                Do
                                    ' An rStr32 result of 0 ends the data and returns, -1 throws,
                                    ' and 1 means a key was read and its record follows.
                                    Select Case reader.rStr32(key)
                                        Case 0
                                            Return
                                        Case -1
                                            Throw New IO.InvalidDataException()
                                        Case 1
                                            If reader.rByte(lengthByte) <> 1 Then Throw New IO.InvalidDataException()
                                            If reader.rByte(typeCode) <> 1 Then Throw New IO.InvalidDataException()
                                            ' With a count byte of 0, the code read is either a
                                            ' single value's type, read at once, or a width marker
                                            ' whose count comes before the real type code.
                                            If lengthByte = 0 Then
                                                Select Case typeCode
                                                    Case DDM_BOOL
                                                        If 1 <> reader.rBool(boolValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, boolValue)
                                                        Continue Do
                                                    Case DDM_BYTE
                                                        If 1 <> reader.rByte(lengthByte) Then Throw New IO.InvalidDataException()
                                                        Add(key, lengthByte)
                                                        Continue Do
                                                    Case DDM_DOUBLE
                                                        If 1 <> reader.ReadDouble(doubleValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, doubleValue)
                                                        Continue Do
                                                    Case DDM_SINGLE
                                                        If 1 <> reader.ReadSingle(singleValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, singleValue)
                                                        Continue Do
                                                    Case DDM_INT16
                                                        If 1 <> reader.ReadInt16(shortValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, shortValue)
                                                        Continue Do
                                                    Case DDM_INT32
                                                        If 1 <> reader.ReadInt32(number) Then Throw New IO.InvalidDataException()
                                                        Add(key, number)
                                                        Continue Do
                                                    Case DDM_INT64
                                                        If 1 <> reader.ReadInt64(longValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, longValue)
                                                        Continue Do
                                                    Case DDM_UINT16
                                                        If 1 <> reader.ReadUInt16(ushortValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, ushortValue)
                                                        Continue Do
                                                    Case DDM_UINT32
                                                        If 1 <> reader.ReadUInt32(uintValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, uintValue)
                                                        Continue Do
                                                    Case DDM_UINT64
                                                        If 1 <> reader.ReadUInt64(ulongValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, ulongValue)
                                                        Continue Do
                                                    Case DDM_STRING
                                                        If 1 <> reader.rStr32(stringValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, stringValue)
                                                        Continue Do
                                                    Case DDM_RECT
                                                        If 1 <> reader.rRect(rectValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, rectValue)
                                                        Continue Do
                                                    Case DDM_REGEX
                                                        If 1 <> reader.ReadRegex(regexValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, regexValue)
                                                        Continue Do
                                                    Case DDM_MATCHRULE
                                                        If 1 <> reader.ReadValueSpec(ruleValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, ruleValue)
                                                        Continue Do
                                                    Case DDM_LOOKUPKEY
                                                        If 1 <> reader.rDE3(lookupValue) Then Throw New IO.InvalidDataException()
                                                        Add(key, lookupValue)
                                                        Continue Do
                                                    ' The UInt16 count is copied into number, which then
                                                    ' serves as the element count below; the same
                                                    ' variable held the format byte earlier and becomes
                                                    ' the loop index later.
                                                    Case DDM_LENGTH16
                                                        If reader.ReadUInt16(length16) <> 1 Then Throw New IO.InvalidDataException()
                                                        number = length16
                                                    Case DDM_LENGTH32
                                                        If reader.ReadInt32(number) <> 1 Then Throw New IO.InvalidDataException()
                                                    Case Else
                                                        Throw New IO.InvalidDataException()
                                                End Select
                                                ' An extended count of 0 is an empty array.
                                                If Not (number >= 0 AndAlso reader.rByte(typeCode) = 1) Then
                                                    Throw New IO.InvalidDataException()
                                                End If
                                            Else
                                                ' A count byte from 1 to 255 is the element count
                                                ' itself, and the code already read is the element
                                                ' type.
                                                number = lengthByte
                                            End If
                                            ' A count of 0 gives bound -1, so the arrays below are
                                            ' empty and their loops do not run.
                                            Dim bound As Integer = number - 1
                                            Select Case typeCode
                                                Case DDM_BOOL
                                                    Dim bools(bound) As Boolean
                                                    ' Read from index 0 up; the first failed read throws.
                                                    For number = 0 To bound
                                                        If reader.rBool(bools(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, bools)
                                                Case DDM_BYTE
                                                    ' Byte arrays are read in one call for the whole
                                                    ' count, matching the single WriteRawBytes in Save.
                                                    If 1 <> reader.ReadBytesOfLength(number, byteArray) Then Throw New IO.InvalidDataException()
                                                    Add(key, byteArray)
                                                Case DDM_SINGLE
                                                    Dim singles(bound) As Single
                                                    For number = 0 To bound
                                                        If reader.ReadSingle(singles(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, singles)
                                                Case DDM_DOUBLE
                                                    Dim doubles(bound) As Double
                                                    For number = 0 To bound
                                                        If reader.ReadDouble(doubles(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, doubles)
                                                Case DDM_INT16
                                                    Dim shorts(bound) As Short
                                                    For number = 0 To bound
                                                        If reader.ReadInt16(shorts(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, shorts)
                                                Case DDM_INT32
                                                    Dim ints(bound) As Integer
                                                    For number = 0 To bound
                                                        If reader.ReadInt32(ints(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, ints)
                                                Case DDM_INT64
                                                    Dim longs(bound) As Long
                                                    For number = 0 To bound
                                                        If reader.ReadInt64(longs(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, longs)
                                                Case DDM_UINT16
                                                    Dim ushorts(bound) As UShort
                                                    For number = 0 To bound
                                                        If reader.ReadUInt16(ushorts(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, ushorts)
                                                Case DDM_UINT32
                                                    Dim uints(bound) As UInteger
                                                    For number = 0 To bound
                                                        If reader.ReadUInt32(uints(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, uints)
                                                Case DDM_UINT64
                                                    Dim ulongs(bound) As ULong
                                                    For number = 0 To bound
                                                        If reader.ReadUInt64(ulongs(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, ulongs)
                                                Case DDM_STRING
                                                    Dim strings(bound) As String
                                                    For number = 0 To bound
                                                        If reader.rStr32(strings(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, strings)
                                                ' A ShiftList is rebuilt from a String array read
                                                ' the same way as DDM_STRING.
                                                Case DDM_SHIFTLIST
                                                    Dim listItems(bound) As String
                                                    For number = 0 To bound
                                                        If reader.rStr32(listItems(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, New ShiftList(Of String)(listItems))
                                                Case DDM_RECT
                                                    Dim rects(bound) As Rectangle
                                                    For number = 0 To bound
                                                        If reader.rRect(rects(number)) <> 1 Then Throw New IO.InvalidDataException()
                                                    Next
                                                    Add(key, rects)
                                                ' Regex, MatchRule and LookupKey are stored only as
                                                ' single values, so an array header with their
                                                ' codes, or any unknown code, is invalid data.
                                                Case Else
                                                    Throw New IO.InvalidDataException()
                                            End Select
                                    End Select
                                Loop
                            End If
                            ' Reached only for format 124 and the pipe text, as the binary loop
                            ' above leaves only by Return or Throw. Exit Do here ends the retry
                            ' loop after both Finally blocks run.
                            If number = FORMAT_TEXT_V2 Then
                                ReadStringPairs(reader)
                                Exit Do
                            End If
                            ' Any other positive first byte is read as key|value text.
                            ReadPipeText(reader)
                            Exit Do
                        Finally
                            ExitWriteLock()
                        End Try
                    End If
                Finally
                    stream.Close()
                End Try
                ' Only reached when the first byte was 0 or less, sending control to the prompt
                ' below.
                Throw New IO.InvalidDataException()
            Catch ex As Exception
                ' A missing file is not an error: the map starts empty and no prompt is shown.
                ' Retry reopens the file, Ignore keeps what was loaded, and any other answer
                ' rethrows so construction fails.
                If Not TypeOf ex Is IO.FileNotFoundException Then
                    answer = AskOnReadError()
                    If answer = MsgBoxResult.Retry Then
                        Continue Do
                    End If
                    If answer <> MsgBoxResult.Ignore Then
                        Throw
                    End If
                End If
                Exit Do
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Stops saving and drops the path. Interlocked.Exchange hands the timer to a single caller, so
    ''' later or concurrent calls do nothing. The changing members call _saveTimer, which is Nothing
    ''' afterwards, so they belong before this call.
    ''' </summary>
    Friend Sub ReleaseResources()
        Dim timer As QueueTimer = Interlocked.Exchange(Of QueueTimer)(_saveTimer, Nothing)
        If timer IsNot Nothing Then
            timer.Dispose()
            _filePath = Nothing
            GC.SuppressFinalize(Me)
        End If
    End Sub

    ''' <summary>
    ''' Private, so it is reachable only through IDisposable; it does exactly what ReleaseResources
    ''' does.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        Me.ReleaseResources()
    End Sub
End Class
