Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading

#Region "xList"
#Region "Base linear reference type collection"
''' <summary>
''' Ridimentary list implementation used internally
''' </summary>
''' <typeparam name="T">Element type</typeparam>
Partial Friend Class FastList(Of T) : Implements IValueCollection(Of T), IItemSet(Of T)
#Region "Fields"
    ''' <summary>
    ''' The backing array
    ''' </summary>
    Friend _items() As T

    ''' <summary>
    ''' Current length
    ''' </summary>
    Friend Count As Integer

    ''' <summary>
    ''' One-less of the capacity
    ''' </summary>
    Friend MaxIndex As Integer
#End Region

#Region "Methods"
#Region "EnsureCapacity"
    ''' <summary>
    ''' Growth paths are kept out of line; callers test capacity against MaxIndex first.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function NewBuffer(ByVal h As Integer) As T()
        h = API.cca(h)
        MaxIndex = h
        Return New T(h) {}
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub Grow(ByVal h As Integer)
        h = API.cca(h)
        MaxIndex = h
        ReDim Preserve _items(h)
    End Sub
#End Region

#Region "Insert"
    ''' <summary>
    ''' Leaves the list holding only m, keeping the existing capacity.
    ''' </summary>
    Friend Sub Replace3(ByVal m As T)
        Clear()
        Add(m)
    End Sub

    Friend Sub Replace2(ByVal m() As T)
        Clear()
        Add(CType(m, ICollection(Of T)))
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' Pops last item or indicates failure
    ''' </summary>
    Friend Overridable Function Pop(<Out> ByRef a As T) As Boolean Implements IValueCollection(Of T).D5
        ' The vacated slot is set to Nothing so the list stops referencing the popped item.
        Dim u As Integer = Count
        If u > 0 Then
            u -= 1
            Count = u
            a = _items(u)
            _items(u) = Nothing
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gets a range from the source
    ''' </summary>
    ''' <param name="i">Index to get from</param>
    ''' <param name="d">Maximum length of the range</param>
    ''' <returns>A length-sized subset of the source array</returns>
    Friend Function GetRange(ByVal i As Integer, ByVal d As Integer) As T()
        Dim m As Integer = Count
        If i + d > m Then d = m - i
        Dim f(d - 1) As T
        Array.Copy(_items, i, f, 0, d)
        Return f
    End Function

    ''' <summary>
    ''' Reverses elements in the cache
    ''' </summary>
    Friend Overridable Function Reverse() As Boolean
        ' Returns False with fewer than two items, since the order cannot change. SortedFastList
        ' relies on this result.
        Dim n As Integer = Count
        If n > 1 Then
            Array.Reverse(_items, 0, n)
            Return True
        End If
        Return False
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Inserts item at index or appends is past length
    ''' </summary>
    Friend Overridable Sub Insert(ByVal i As Integer, ByVal f As T)
        ' Inserting before Count shifts the tail right by one. When the list is full, a new buffer
        ' is built and head and tail are copied straight into it, so the tail moves only once.
        ' Example: Count = 3 and i = 1 move items 1 and 2 to slots 2 and 3.
        Dim v() As T = _items, s As Integer = Count
        If i < s Then
            Dim m() As T = v
            If s > MaxIndex Then
                v = NewBuffer(s)
                If i > 0 Then Array.Copy(m, 0, v, 0, i)
                _items = v
            End If
            Array.Copy(m, i, v, i + 1, s - i)
        Else
            If s > MaxIndex Then
                Grow(s)
                v = _items
            End If
            ' An index at or past Count appends at the end.
            i = s
        End If
        v(i) = f
        Count = s + 1
    End Sub
#End Region

    ''' <summary>
    ''' Add a collection to the cache
    ''' </summary>
    Friend Overridable Sub Add(ByVal o As ICollection(Of T))
        Dim c As Integer, n As Integer = o.Count, s As Integer = Count
        c = s + n
        ' Count is raised before the copy. An empty collection leaves the list unchanged.
        Count = c
        c -= 1
        If c > MaxIndex Then Grow(c)
        Dim g(n - 1) As T
        o.CopyTo(g, 0)
        Array.Copy(g, 0, _items, s, n)
    End Sub

    ''' <summary>
    ''' Adds item to the cache
    ''' </summary>
    Friend Overridable Sub Add(ByVal f As T)
        Dim l As Integer = Count
        If l > MaxIndex Then Grow(l)
        _items(l) = f
        Count = l + 1
    End Sub

    ''' <summary>
    ''' Clears up the list
    ''' </summary>
    Friend Overridable Sub Clear()
        ' Array.Clear drops references in the used range; the capacity is kept.
        Dim l As Integer = Count
        If l > 0 Then
            Array.Clear(_items, 0, l)
            Count = 0
        End If
    End Sub

    ''' <summary>
    ''' Copies cache to an array
    ''' </summary>
    ''' <param name="a">Array where the copy is to be made</param>
    ''' <param name="q">Index to read from the array start</param>
    Friend Overridable Sub CopyTo(ByVal a() As T, ByVal q As Integer)
        ' q is the start index in this list, and the destination is always filled from index 0. So
        ' a must hold at least Count - q items.
        Array.Copy(_items, q, a, 0, Count - q)
    End Sub

    ''' <summary>
    ''' Converts contents to an array
    ''' </summary>
    Friend Overridable Function ToArray() As T()
        Dim d As Integer = Count
        If d > 0 Then
            Dim a(d - 1) As T
            Array.Copy(_items, 0, a, 0, d)
            Return a
        End If
        ' An empty list returns Nothing, not an empty array; callers must check.
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes an item at a specific index
    ''' </summary>
    ''' <param name="i">Index of the item to be removed</param>
    Friend Overridable Sub RemoveAt(ByVal i As Integer)
        ' The last item is moved into the gap. This takes constant time but does not keep order. i
        ' must be below Count.
        Dim d() As T = _items, m As Integer = Count - 1
        If m <> i Then d(i) = d(m)
        d(m) = Nothing
        Count = m
    End Sub

    ''' <summary>
    ''' Adds only unique items
    ''' </summary>
    Friend Function TryAdd(ByVal a As T) As Boolean
        ' Costs one Contains call per add, and SortedFastList may sort the array during that
        ' check.
        If Contains(a) Then Return False
        Add(a)
        Return True
    End Function

    Friend Sub AddIfMissing(ByVal a As T)
        If Not Contains(a) Then Add(a)
    End Sub

#Region "Index/Contains"
    ''' <summary>Returns True if f is present in this instance.</summary>
    Friend Overridable Function Contains(ByVal f As T) As Boolean Implements IItemSet(Of T).contains
        Return IndexOf(f) >= 0
    End Function

    ''' <summary>Removes f from this instance.</summary>
    Friend Overridable Function Remove(ByVal f As T) As Boolean Implements IItemSet(Of T).remove
        Dim i As Integer = IndexOf(f)
        If i < 0 Then Return False
        ' RemoveAt moves the last item into the freed slot, so order is not kept.
        RemoveAt(i)
        Return True
    End Function

    ''' <summary>Returns the index of item f in this instance, or -1 if it is not found.</summary>
    Friend Overridable Function IndexOf(ByVal f As T) As Integer
        Dim C As Integer = Count
        If C > 0 Then
            Dim k() As T = _items, i As Integer = 0
            Do
                ' Calls f.Equals, so f must not be Nothing when T is a reference type.
                If f.Equals(k(i)) Then Return i
                i += 1
            Loop While i < C
        End If
        Return -1
    End Function

    ''' <summary>Replaces the first occurrence of f with x.</summary>
    Friend Overridable Function Replace(ByVal f As T, ByVal x As T) As Boolean
        Dim i As Integer = IndexOf(f)
        If i < 0 Then Return False
        _items(i) = x
        Return True
    End Function

    ''' <summary>
    ''' Moves the items from index i to the end onto the end of o; this list keeps the first i.
    ''' </summary>
    Friend Overridable Function Shift(ByVal i As Integer, ByVal o As FastList(Of T)) As Boolean
        Dim n As Integer = Count - i
        If i < 0 OrElse n <= 0 Then Return False
        Dim g(n - 1) As T
        Array.Copy(_items, i, g, 0, n)
        o.Add(CType(g, ICollection(Of T)))
        Array.Clear(_items, i, n)
        Count = i
        Return True
    End Function
#End Region

#Region "Thread-safe"
#Region "Add"
    ''' <summary>
    ''' Thread-safe add method
    ''' </summary>
    Friend Sub AddSync(ByVal f As T)
        ' Only the Sync members lock Me. Every other member takes no lock and must not run
        ' alongside them on other threads.
        Monitor.Enter(Me)
        Try
            Add(f)
        Finally
            Monitor.Exit(Me)
        End Try
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' Thread-safe remove method
    ''' </summary>
    Friend Function RemoveSync(ByVal f As T) As Boolean
        Monitor.Enter(Me)
        Try
            Return Remove(f)
        Finally
            Monitor.Exit(Me)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Overload for index of a specific object
    ''' </summary>
    ''' <param name="f">Item</param>
    ''' <returns>Index of the first occurrence of the item</returns>
    Friend Function IndexOfSync(ByVal f As T) As Integer
        Monitor.Enter(Me)
        Try
            Return IndexOf(f)
        Finally
            Monitor.Exit(Me)
        End Try
    End Function

    ''' <summary>
    ''' Overload for contains objects
    ''' </summary>
    Friend Function ContainsSync(ByVal f As T) As Boolean
        Monitor.Enter(Me)
        Try
            Return Contains(f)
        Finally
            Monitor.Exit(Me)
        End Try
    End Function
#End Region
#End Region

#Region "New"
    ''' <summary>
    ''' Instantiates sub-list with a fixed array
    ''' </summary>
    Public Sub New(ByVal f() As T)
        ' The given array becomes the backing store without a copy, so the caller sees changes
        ' until growth replaces it. An empty array gives MaxIndex -1, so the first Add grows.
        Dim c As Integer = f.Length
        Count = c
        MaxIndex = c - 1
        _items = f
    End Sub

    ''' <summary>
    ''' Instantiates sub-list with init capacity
    ''' </summary>
    ''' <param name="LU">Is non zero value for initial size of the base</param>
    Public Sub New(ByVal LU As Integer)
        ' LU is the capacity; MaxIndex is the last usable index.
        MaxIndex = LU - 1
        ReDim _items(MaxIndex)
    End Sub

    ''' <summary>
    ''' Instantiates sub-list with default capacity
    ''' </summary>
    Public Sub New()
        ' The default capacity is four items, at indexes 0 to 3.
        MaxIndex = 3
        ReDim _items(MaxIndex)
    End Sub
#End Region
End Class
#End Region

#Region "Non-thread-safe basic collections"
#Region "Non-comparer list"
    ''' <summary>
    ''' Non-thread-safe list that only require equality comparison of the element type
    ''' </summary>
    ''' <typeparam name="T">Element type</typeparam>
    Friend Class ShiftList(Of T) : Inherits FastList(Of T)
#Region "Methods"
#Region "Remove"
        ''' <summary>
        ''' Removes item from the list
        ''' </summary>
        ''' <param name="i">Index of the item</param>
        Friend Overrides Sub RemoveAt(ByVal i As Integer)
            ' Shifts the tail left by one to keep order, moving Count - i - 1 items.
            Dim last As Integer = Count - 1, z() As T = _items
            If i <> last Then Array.Copy(z, i + 1, z, i, last - i)
            z(last) = Nothing
            Count = last
        End Sub

        ''' <summary>
        ''' Tries to remove the first occurrence of the item
        ''' </summary>
        ''' <param name="f">Object to be removed</param>
        ''' <returns>Is valid; Indicator whether item is removed</returns>
        Friend Overrides Function Remove(ByVal f As T) As Boolean
            ' Searches from the end, so the last matching occurrence is removed. Example: in [A,
            ' B, A], Remove(A) removes index 2.
            Dim i As Integer = Count
            If i > 0 Then
                Dim d As Integer = i, a() As T = _items
                Do
                    d -= 1
                    If a(d).Equals(f) Then
                        i -= 1
                        If i <> d Then Array.Copy(a, d + 1, a, d, i - d)
                        a(i) = Nothing
                        Count = i
                        Return True
                    End If
                Loop While d > 0
            End If
            Return False
        End Function
#End Region
#End Region

#Region "New"
        Public Sub New(ByVal f() As T)
            MyBase.New(f)
        End Sub
        Public Sub New(ByVal DJ As Integer)
            MyBase.New(DJ)
        End Sub
        ''' <summary>
        ''' Uses the default capacity of FastList.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region
    End Class
#End Region

#Region "Non-thread-safe list"
    ''' <summary>
    ''' Non-thread-safe list that binary searches sorted elements
    ''' </summary>
    ''' <typeparam name="T">Element type</typeparam>
    Friend Class SortedFastList(Of T As IEquatable(Of T)) : Inherits FastList(Of T)
#Region "Fields"
        ''' <summary>
        ''' The state of sortness
        ''' </summary>
        Protected _sortState As Integer

        ''' <summary>
        ''' Represents the element comparer for the list
        ''' </summary>
        Protected _comparer As IComparer(Of T)
#End Region

#Region "Methods"
#Region "Add"
        ''' <summary>
        ''' _sortState meanings: 0 means order unknown, 1 means lookups scan linearly, 2 means
        ''' sorted by Sort with eight or fewer items. A negative value means sorted and searched by
        ''' binary search. Any change that can break the order resets it to 0.
        ''' </summary>
        Friend Overrides Sub Add(ByVal f As T)
            MyBase.Add(f)
            _sortState = 0
        End Sub
#End Region

#Region "Insert"
        Friend Overrides Sub Insert(ByVal i As Integer, ByVal f As T)
            MyBase.Insert(i, f)
            _sortState = 0
        End Sub
#End Region

#Region "Shift"
        ''' <summary>
        ''' Shifts items
        ''' </summary>
        ''' <param name="i">The start index</param>
        ''' <param name="o">Destination buffer to transfer items to</param>
        Friend Overrides Function Shift(ByVal i As Integer, ByVal o As FastList(Of T)) As Boolean
            If MyBase.Shift(i, o) Then
                _sortState = 0
                Return True
            End If
            Return False
        End Function
#End Region

        Friend Overrides Sub Add(ByVal o As ICollection(Of T))
            MyBase.Add(o)
            _sortState = 0
        End Sub

#Region "Sort"
        Friend Function Sort() As Boolean
            Dim l As Integer = Count
            If l > 1 Then
                Dim x As Integer = _sortState
                ' Above eight items, later lookups use binary search. At eight or fewer they still
                ' scan, and 2 only records that the array was sorted.
                If l > 8 Then
                    _sortState = -1
                    If x = 2 Then Return True
                Else
                    _sortState = 2
                End If
                ' A Nothing comparer makes Array.Sort and BinarySearch use the default comparer
                ' for T.
                Array.Sort(_items, 0, l, _comparer)
                Return True
            End If
            Return False
        End Function
#End Region

#Region "Replace"
        ''' <summary>
        ''' Replaces the first occurrence of the value
        ''' </summary>
        Friend Overrides Function Replace(ByVal f As T, ByVal x As T) As Boolean
            Dim l As Integer = Count
            If l > 0 Then
                Dim z() As T = _items, u As Integer = _sortState
                If u >= 0 Then GoTo Check
Search:
                l = Array.BinarySearch(z, 0, l, f, _comparer)
                If l < 0 Then GoTo Fail
                ' The new value may break the order, so the next lookup re-sorts.
                _sortState = 0
Found:
                z(l) = x
                Return True
Check:
                If u = 0 Then GoTo Prepare
Scan:
                l -= 1
                ' Scanning from the end finds the last equal item. Binary search may land on any
                ' equal item.
                If z(l).Equals(f) Then GoTo Found
                If l > 0 Then GoTo Scan
                GoTo Fail
Prepare:
                ' This is the first lookup after a change. Above eight items the array is sorted
                ' in place and binary searched from then on. Otherwise the state becomes 1 and
                ' items are scanned.
                If l > 8 Then
                    If u < 2 Then Array.Sort(z, 0, l, _comparer)
                    _sortState = -1
                    GoTo Search
                End If
                _sortState = 1
                GoTo Scan
            End If
Fail:
            Return False
        End Function
#End Region

#Region "Clear"
        Friend Overrides Sub Clear()
            MyBase.Clear()
            _sortState = 0
        End Sub
#End Region

        Friend Overrides Function Reverse() As Boolean
            If MyBase.Reverse() Then
                ' Reversed order no longer matches the comparer. Lookups scan linearly, even above
                ' eight items, until the next change resets the state.
                _sortState = 1
                Return True
            End If
            Return False
        End Function

#Region "Remove"
        ''' <summary>
        ''' Removes the first occurrence of the item
        ''' </summary>
        Friend Overrides Function Remove(ByVal f As T) As Boolean
            Dim i As Integer = Count
            If i > 0 Then
                Dim u As Integer = _sortState, z() As T = _items
                If u >= 0 Then GoTo Check
Search:
                ' The comparer and Equals must agree, since sorted lookups use the comparer and
                ' scans use Equals.
                u = Array.BinarySearch(z, 0, i, f, _comparer)
                If u < 0 Then GoTo Fail
Found:
                ' Removing the last slot keeps order; any other slot takes the last item and order
                ' is lost. Example: with 9 sorted items, removing index 8 leaves 8 and switches to
                ' linear scans.
                i -= 1
                If i > 0 Then
                    If u <> i Then
                        _sortState = 0
                        z(u) = z(i)
                    ElseIf i = 8 Then
                        _sortState = 1
                    End If
                End If
                z(i) = Nothing
                Count = i
                Return True
Check:
                If u = 0 Then GoTo Prepare
Scan:
                u = i
                Do
                    u -= 1
                    If z(u).Equals(f) Then GoTo Found
                Loop While u > 0
                GoTo Fail
Prepare:
                If i > 8 Then
                    If u < 2 Then Array.Sort(z, 0, i, _comparer)
                    _sortState = -1
                    GoTo Search
                End If
                _sortState = 1
                GoTo Scan
            End If
Fail:
            Return False
        End Function
#End Region

#Region "RemoveAt"
        ''' <summary>
        ''' Removes item at specified index
        ''' </summary>
        Friend Overrides Sub RemoveAt(ByVal i As Integer)
            ' Uses the same swap-with-last removal as Remove; i must be below Count.
            Dim m As Integer = Count - 1, z() As T = _items
            If m > 0 Then
                If i <> m Then
                    _sortState = 0
                    z(i) = z(m)
                ElseIf m = 8 Then
                    _sortState = 1
                End If
            End If
            z(m) = Nothing
            Count = m
        End Sub
#End Region

#Region "Index/Contains"
        ''' <summary>
        ''' Checks whether the object is listed
        ''' </summary>
        ''' <returns>First occurrence index of the object</returns>
        Friend Overrides Function IndexOf(ByVal f As T) As Integer
            ' Even a lookup may reorder the backing array, so indexes from earlier calls can be
            ' stale.
            Dim i As Integer = Count
            If i > 0 Then
                Dim u As Integer = _sortState, z() As T = _items
                If u >= 0 Then GoTo Check
Search:
                ' When the item is absent, BinarySearch returns a negative value other than -1;
                ' callers should test for below zero.
                Return Array.BinarySearch(z, 0, i, f, _comparer)
Check:
                If u = 0 Then GoTo Prepare
Scan:
                i -= 1
                If z(i).Equals(f) Then GoTo Found
                If i > 0 Then GoTo Scan
                GoTo Fail
Prepare:
                If i > 8 Then
                    If u < 2 Then Array.Sort(z, 0, i, _comparer)
                    _sortState = -1
                    GoTo Search
                End If
                _sortState = 1
                GoTo Scan
            End If
Fail:
            Return -1
Found:
            Return i
        End Function

        ''' <summary>
        ''' Checks whether the item is in the list
        ''' </summary>
        ''' <param name="f">Item</param>
        ''' <returns>Is valid; Indicator whether item is in the list</returns>
        Friend Overrides Function Contains(ByVal f As T) As Boolean
            Dim i As Integer = Count
            If i > 0 Then
                Dim z() As T = _items, u As Integer = _sortState
                If u >= 0 Then GoTo Check
Search:
                Return Array.BinarySearch(z, 0, i, f, _comparer) >= 0
Check:
                If u = 0 Then GoTo Prepare
Scan:
                i -= 1
                If z(i).Equals(f) Then Return True
                If i > 0 Then GoTo Scan
                GoTo Fail
Prepare:
                If i > 8 Then
                    If u < 2 Then Array.Sort(z, 0, i, _comparer)
                    _sortState = -1
                    GoTo Search
                End If
                _sortState = 1
                GoTo Scan
            End If
Fail:
            Return False
        End Function
#End Region

#Region "Pop"
        Friend Overridable Function Pop2(ByRef a As T) As Boolean
            Dim n As Integer = Count
            ' Popping takes the last item and keeps order. Only when eight items are present does
            ' the state switch to linear scans.
            If n = 8 Then
                _sortState = 1
            ElseIf n = 0 Then
                Return False
            End If
            n -= 1
            Count = n
            a = _items(n)
            _items(n) = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Pop goes through the overridable Pop2 so ValueSortedList can supply its own removal.
        ''' </summary>
        Friend Overrides Function Pop(ByRef a As T) As Boolean
            Return Pop2(a)
        End Function
#End Region
#End Region

#Region "New"
        Public Sub New(ByVal comparer As IComparer(Of T), ByVal DJ As Integer)
            MyBase.New(DJ)
            _comparer = comparer
        End Sub

        ''' <summary>
        ''' Uses the default capacity of FastList.
        ''' </summary>
        Public Sub New(ByVal comparer As IComparer(Of T))
            _comparer = comparer
        End Sub
#End Region
    End Class
#End Region

#Region "Value type list"
    ''' <summary>
    ''' Non-thread-safe list of value type elements
    ''' </summary>
    ''' <typeparam name="T">Element type</typeparam>
    Friend Class ValueList(Of T As Structure) : Inherits FastList(Of T)
#Region "Methods"
#Region "Remove"
        ''' <summary>
        ''' Removes an item at index
        ''' </summary>
        ''' <param name="i">Index of the item</param>
        Friend Overrides Sub RemoveAt(ByVal i As Integer)
            ' Swaps the last item into the gap. The old slot is not cleared, so the value stays
            ' past Count.
            Dim last As Integer = Count - 1, z() As T = _items
            If last > 0 AndAlso last <> i Then z(i) = z(last)
            Count = last
        End Sub

        ''' <summary>
        ''' Pops last item or indicates failure
        ''' </summary>
        Friend Overrides Function Pop(ByRef a As T) As Boolean
            ' The slot is left as is; only Count shrinks.
            Dim u As Integer = Count
            If u > 0 Then
                u -= 1
                a = _items(u)
                Count = u
                Return True
            End If
            Return False
        End Function
#End Region
#End Region

#Region "New"
        Public Sub New(ByVal f() As T)
            MyBase.New(f)
        End Sub

        Public Sub New(ByVal LU As Integer)
            MyBase.New(LU)
        End Sub

        Public Sub New()
        End Sub
#End Region
    End Class
#End Region

#Region "Non-comparer value type list"
    ''' <summary>
    ''' Non-thread-safe list that only require equality comparison of the element type
    ''' </summary>
    ''' <typeparam name="t">Element type</typeparam>
    Friend Class ValueShiftList(Of t As {Structure, IEquatable(Of t)}) : Inherits ValueList(Of t)
#Region "Methods"
#Region "Remove"
        ''' <summary>
        ''' Removes item from the list
        ''' </summary>
        ''' <param name="i">Index of the item</param>
        Friend Overrides Sub RemoveAt(ByVal i As Integer)
            ' Shifts the tail left to keep order. Slots past Count are not cleared.
            Dim y As Integer = Count - 1
            If y > 0 AndAlso i <> y Then
                Dim a() As t = _items
                Array.Copy(a, i + 1, a, i, y - i)
            End If
            Count = y
        End Sub

        ''' <summary>
        ''' Tries to remove the first occurrence of the item
        ''' </summary>
        ''' <param name="f">Object to be removed</param>
        ''' <returns>Is valid; Indicator whether item is removed</returns>
        Friend Overrides Function Remove(ByVal f As t) As Boolean
            ' Searches from the end, so the last equal value is removed.
            Dim i As Integer = Count
            If i > 0 Then
                Dim d As Integer = i, a() As t = _items
                Do
                    d -= 1
                    If a(d).Equals(f) Then
                        i -= 1
                        If i > 0 AndAlso d <> i Then Array.Copy(a, d + 1, _items, d, i - d)
                        Count = i
                        Return True
                    End If
                Loop While d > 0
            End If
            Return False
        End Function
#End Region
#End Region

#Region "New"
        Public Sub New(ByVal DJ As Integer)
            MyBase.New(DJ)
        End Sub
        Public Sub New()
        End Sub
#End Region
    End Class
#End Region

#Region "Comparer value type list"
    ''' <summary>
    ''' Non-thread-safe list that binary searches sorted elements
    ''' </summary>
    ''' <typeparam name="T">Element type</typeparam>
    Friend NotInheritable Class ValueSortedList(Of T As {Structure, IEquatable(Of T)}) : Inherits SortedFastList(Of T)
#Region "Methods"
#Region "Remove"
        ''' <summary>
        ''' Removes the first occurrence of the item
        ''' </summary>
        Friend Overrides Function Remove(ByVal f As T) As Boolean
            Dim i As Integer = Count
            If i > 0 Then
                Dim u As Integer = _sortState, z() As T = _items
                If u >= 0 Then GoTo Check
Search:
                u = Array.BinarySearch(z, 0, i, f, _comparer)
                If u < 0 Then GoTo Fail
Found:
                ' Count is lowered first, then the last value fills the gap unless it was the one
                ' removed. The order-state rules match SortedFastList.Remove.
                i -= 1
                Count = i
                If i > 0 Then
                    If u <> i Then
                        z(u) = z(i)
                        _sortState = 0
                    ElseIf i = 8 Then
                        _sortState = 1
                    End If
                End If
                Return True
Check:
                If u = 0 Then GoTo Prepare
Scan:
                u = i
                Do
                    u -= 1
                    If z(u).Equals(f) Then GoTo Found
                Loop While u > 0
                GoTo Fail
Prepare:
                If i > 8 Then
                    If u < 2 Then Array.Sort(z, 0, i, _comparer)
                    _sortState = -1
                    GoTo Search
                End If
                _sortState = 1
                GoTo Scan
            End If
Fail:
            Return False
        End Function
#End Region

#Region "RemoveAt"
        Friend Overrides Sub RemoveAt(ByVal i As Integer)
            ' Follows SortedFastList.RemoveAt, except that value slots are not cleared.
            Dim m As Integer = Count - 1
            If m > 0 Then
                If i <> m Then
                    Dim z() As T = _items
                    z(i) = z(m)
                    _sortState = 0
                ElseIf m = 8 Then
                    _sortState = 1
                End If
            End If
            Count = m
        End Sub
#End Region

#Region "Pop"
        ''' <summary>
        ''' Matches SortedFastList.Pop2, except that the slot is not cleared.
        ''' </summary>
        Friend Overrides Function Pop2(ByRef a As T) As Boolean
            Dim n As Integer = Count
            If n = 8 Then
                _sortState = 1
            ElseIf n = 0 Then
                Return False
            End If
            n -= 1
            Count = n
            a = _items(n)
            Return True
        End Function
#End Region
#End Region

#Region "New"
        Public Sub New(ByVal comparer As IComparer(Of T), ByVal DJ As Integer)
            MyBase.New(comparer, DJ)
        End Sub
        Public Sub New(ByVal comparer As IComparer(Of T))
            MyBase.New(comparer)
        End Sub
#End Region
    End Class
#End Region
#End Region
#End Region
