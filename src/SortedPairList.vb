' Maps keys to values held in slots that also carry an unsigned counter a, in parallel key and
' slot arrays. Add appends unsorted. Each lookup reads _searchMode, where 0 means undecided, 1
' means a linear scan from the end, and -1 means a binary search after keys and slots were sorted
' together with the comparer. Remove and ReleaseValue decrement a positive counter instead of
' removing the entry.
Imports System.Runtime.CompilerServices

Friend NotInheritable Class SortedPairList(Of t As IEquatable(Of t), s)
    Private Keys() As t
    Private Values() As API.CountedSlot(Of UInteger, s)
    Private _maxIndex As Integer
    Private _searchMode As Integer
    Private Count As Integer
    Private _comparer As IComparer(Of t)

    Friend Sub Clear()
        Dim length As Integer = Count
        If length > 0 Then
            ' Only the used part is cleared and the capacity stays.
            Array.Clear(Values, 0, length)
            Array.Clear(Keys, 0, length)
            Count = 0
        End If
    End Sub

    Friend Sub AddSynchronized(ByVal k As t, ByVal AG As s)
        ' The plain methods take no lock, and even lookups may sort the arrays, so threads that
        ' share an instance must go through the Synchronized wrappers.
        SyncLock Me
            Add(k, AG)
        End SyncLock
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub Grow(ByVal i As Integer)
        i = API.cca(i)
        ReDim Preserve Values(i), Keys(i)
        _maxIndex = i
    End Sub

    Friend Sub Add(ByVal k As t, ByVal AG As s)
        Dim length As Integer = Count
        If length > _maxIndex Then Grow(length)
        Keys(length) = k : Values(length).b = AG : Count = length + 1
        ' Appending can break sort order, so the next lookup decides the search mode again and may
        ' sort everything again.
        _searchMode = 0
    End Sub

    Friend Function ReleaseValue(ByVal k As t, ByRef AG As s) As Integer
        Dim length As Integer = Count
        If length > 0 Then
            Dim keyArray() As t = Keys
            Dim index As Integer = _searchMode
            If index = 0 Then
                ' With 9 or more entries the arrays are sorted once and searched by binary search
                ' until the order changes. With 8 or fewer, the linear scan is used without
                ' sorting.
                If length > 8 Then
                    Array.Sort(Of t, API.CountedSlot(Of UInteger, s))(keyArray, Values, 0, length, _comparer)
                    _searchMode = -1
                    index = -1
                Else
                    _searchMode = 1
                End If
            End If
            If index < 0 Then
                ' A negative BinarySearch result means the key is absent.
                index = Array.BinarySearch(Of t)(keyArray, 0, length, k, _comparer)
                If index < 0 Then Return 0
            Else
                index = length
                ' The scan runs from the last entry down, so with repeated keys in unsorted order
                ' the latest one is found. Index 0 is checked before giving up.
                Do
                    index -= 1
                    If keyArray(index).Equals(k) Then Exit Do
                    If index <= 0 Then Return 0
                Loop
            End If

            Dim slots() As API.CountedSlot(Of UInteger, s) = Values
            AG = slots(index).b
            Dim refCount As UInteger = slots(index).a
            ' A positive counter is decremented and the entry stays, returning 1. A zero counter
            ' removes the entry and returns 2. A missing key returns 0. AG is set in both found
            ' cases.
            If refCount > 0UI Then
                slots(index).a = refCount - 1UI
                Return 1
            End If
            length -= 1
            If length > 0 Then
                ' Moving the last entry into the hole breaks sorting, so the mode resets. Removing
                ' the last entry keeps the order, and if that leaves exactly 8, the mode turns
                ' linear, as when 9 sorted entries lose the last one.
                If length <> index Then
                    _searchMode = 0
                    slots(index) = slots(length)
                    keyArray(index) = keyArray(length)
                ElseIf length = 8 Then
                    _searchMode = 1
                End If
            End If
            keyArray(length) = Nothing
            slots(length).b = Nothing
            Count = length
            Return 2
        End If
        Return 0
    End Function

    Friend Function TryGetValue(ByVal k As t, ByRef AG As s) As Boolean
        Dim length As Integer = Count
        If length > 0 Then
            Dim keyArray() As t = Keys
            Dim index As Integer = _searchMode
            If index = 0 Then
                If length > 8 Then
                    Array.Sort(Of t, API.CountedSlot(Of UInteger, s))(keyArray, Values, 0, length, _comparer)
                    _searchMode = -1
                    index = -1
                Else
                    _searchMode = 1
                End If
            End If
            If index < 0 Then
                index = Array.BinarySearch(Of t)(keyArray, 0, length, k, _comparer)
                If index < 0 Then Return False
            Else
                index = length
                Do
                    index -= 1
                    If keyArray(index).Equals(k) Then Exit Do
                    If index <= 0 Then Return False
                Loop
            End If
            AG = Values(index).b
            Return True
        End If
        Return False
    End Function

    Friend Function Remove(ByVal k As t) As Integer
        Dim length As Integer = Count
        If length > 0 Then
            Dim keyArray() As t = Keys
            Dim index As Integer = _searchMode
            If index = 0 Then
                If length > 8 Then
                    Array.Sort(Of t, API.CountedSlot(Of UInteger, s))(keyArray, Values, 0, length, _comparer)
                    _searchMode = -1
                    index = -1
                Else
                    _searchMode = 1
                End If
            End If
            If index < 0 Then
                index = Array.BinarySearch(Of t)(keyArray, 0, length, k, _comparer)
                If index < 0 Then Return 0
            Else
                index = length
                Do
                    index -= 1
                    If keyArray(index).Equals(k) Then Exit Do
                    If index <= 0 Then Return 0
                Loop
            End If

            Dim slots() As API.CountedSlot(Of UInteger, s) = Values
            Dim refCount As UInteger = slots(index).a
            If refCount > 0UI Then
                slots(index).a = refCount - 1UI
                Return 1
            End If
            length -= 1
            Count = length
            ' Removing the last entry leaves the mode unchanged here, so binary search may
            ' continue below 9 entries on arrays that are still sorted.
            If length > 0 AndAlso length <> index Then
                _searchMode = 0
                slots(index) = slots(length)
                keyArray(index) = keyArray(length)
            End If
            keyArray(length) = Nothing
            slots(length).b = Nothing
            Return 2
        End If
        Return 0
    End Function

    Friend Function ReleaseValueSynchronized(ByVal k As t, ByRef AG As s) As Integer
        SyncLock Me
            Return ReleaseValue(k, AG)
        End SyncLock
    End Function

    Friend Function RemoveSynchronized(ByVal k As t) As Integer
        SyncLock Me
            Return Remove(k)
        End SyncLock
    End Function

    Friend Function TryGetValueSynchronized(ByVal k As t, ByRef AG As s) As Boolean
        SyncLock Me
            Return TryGetValue(k, AG)
        End SyncLock
    End Function

    Public Sub New(ByVal comparer As IComparer(Of t))
        _maxIndex = 7
        Values = New API.CountedSlot(Of UInteger, s)(7) {}
        Keys = New t(7) {}
        _comparer = comparer
    End Sub

    Public Sub New(ByVal comparer As IComparer(Of t), ByVal capacity As Integer)
        ' Capacity sets the highest index, so capacity 0 gives empty arrays that the first Add
        ' grows.
        _maxIndex = capacity - 1
        Values = New API.CountedSlot(Of UInteger, s)(_maxIndex) {}
        Keys = New t(_maxIndex) {}
        _comparer = comparer
    End Sub
End Class
