' Holds Record objects in two ways. PairStack is a last-in-first-out stack of (integer, Record)
' pairs. RecordList keeps live records densely in Values and gives each one an integer key,
' written into its key field, that indexes KeyIndex. Values may be re-sorted or compacted by
' moving the last record into a hole, so positions move, but a record keeps its key until it is
' removed. Freed keys go onto a stack that Add drains before it hands out new keys. Name lookups
' choose lazily through _sortState: above 8 records they sort Values with FiniSorter and
' binary-search with ObjectSorter (state -1); otherwise they scan AK from the end (state 1).
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' Keys and items are pushed and popped together; _capacity is the highest index, so the default 4
''' slots grow on the fifth Push.
''' </summary>
Friend NotInheritable Class PairStack
	Implements IValueCollection(Of Integer, Record), SetBase(Of Record)
	Friend Count As Integer
	Private _keys() As Integer, _capacity As Integer, _items() As Record

	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Sub Grow(ByVal size As Integer)
		size = API.cca(size)
		ReDim Preserve Me._items(size), Me._keys(size)
		Me._capacity = size
	End Sub

	Friend Sub Push(ByVal k As Integer, ByVal item As Record)
		With Me
			Dim index As Integer = .Count
			If index > ._capacity Then .Grow(index)
			._keys(index) = k
			._items(index) = item
			.Count = index + 1
		End With
	End Sub

	''' <summary>
	''' Clears the item slot so the stack stops referencing the popped record; the integer key slot
	''' is simply left behind.
	''' </summary>
	Friend Function Pop(ByRef item As Record) As Boolean
		With Me
			Dim index As Integer = .Count
			If index > 0 Then
				index -= 1
				.Count = index
				Dim items() As Record = ._items
				item = items(index)
				items(index) = Nothing
				Return True
			End If
			Return False
		End With
	End Function

	''' <summary>
	''' Also returns the key pushed with the item; on an empty stack both k and item stay unchanged.
	''' </summary>
	Friend Function Pop(ByRef k As Integer, ByRef item As Record) As Boolean
		With Me
			Dim index As Integer = .Count
			If index > 0 Then
				index -= 1
				.Count = index
				k = ._keys(index)
				Dim items() As Record = ._items
				item = items(index)
				items(index) = Nothing
				Return True
			End If
			Return False
		End With
	End Function

	Public Sub New()
		Me._capacity = 3
		ReDim Me._items(3), Me._keys(3)
	End Sub
End Class

''' <summary>
''' Invariant: Count plus _freeCount equals the number of keys handed out since the list was last
''' emptied, and those keys are exactly 0 up to that number minus one, so every key from the free
''' stack indexes within KeyIndex.
''' </summary>
Friend NotInheritable Class RecordList
	Friend Values() As Record, KeyIndex() As Record, Count As Integer
	Private _capacity As Integer, _freeKeys() As Integer, _freeCapacity, _freeCount, _sortState As Integer

	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Sub Grow(ByVal size As Integer)
		size = API.cca(size)
		ReDim Preserve Me.Values(size), Me.KeyIndex(size)
		Me._capacity = size
	End Sub

	''' <summary>
	''' Example: with records keyed 0, 1 and 2, removing key 1 leaves Count 2 and the free stack
	''' holding 1. Add then stores the new record at position 2 and gives it key 1 again.
	''' </summary>
	Friend Function Add(ByVal item As Record) As Integer
		Dim key As Integer
		With Me
			Dim position As Integer = .Count
			.Count = position + 1
			' Any add invalidates the name order, so the next lookup re-decides whether to sort.
			._sortState = 0
			key = ._freeCount
			If key > 0 Then
				key -= 1
				._freeCount = key
				key = ._freeKeys(key)
			Else
				' Growing only on the fresh-key path is enough: when a freed key is reused,
				' position is below the number of keys handed out and already fits.
				If position > ._capacity Then .Grow(position)
				key = position
			End If
			item.key = key
			.KeyIndex(key) = item
			.Values(position) = item
		End With
		Return key
	End Function

	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Sub GrowFreeKeys(ByVal size As Integer)
		size = API.cca(size)
		ReDim Preserve Me._freeKeys(size)
		Me._freeCapacity = size
	End Sub

	''' <summary>
	''' On success, item is the removed record. Its KeyIndex slot is cleared and its key is pushed
	''' for reuse.
	''' </summary>
	Public Function Remove(ByVal name As String, <Out()> ByRef item As Record) As Boolean
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim items() As Record = Me.Values, state As Integer = Me._sortState, index As Integer
			If state = 0 Then '為了加速效能，在排序前，第一輪都會是 0，而且較常用
				If size > 8 Then
					' Sorting in place reorders positions only; KeyIndex is indexed by key and is
					' unaffected. The binary search below finds the record only if ObjectSorter
					' compares a name to records in the order FiniSorter sorted them.
					Array.Sort(items, 0, size, GraphicsResources.FiniSorter)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then '次數從「1」開始，到「-1」才排列
				index = Array.BinarySearch(items, 0, size, name, GraphicsResources.ObjectSorter)
				If index < 0 Then Return False
				item = items(index)
			Else
				index = size
				Do
					index -= 1
					item = items(index)
					If String.Equals(name, item.AK) Then Exit Do
					If index <= 0 Then Return False
				Loop
			End If
			size -= 1
			Me.Count = size
			If size > 0 Then
				If size <> index Then
					Me._sortState = 0
					items(index) = items(size)
					items(size) = Nothing
				Else
					' Dropping the last record keeps the remaining order, so a sorted list stays
					' searchable; at exactly 8 left it switches to scanning, matching the lookup
					' threshold.
					If size = 8 Then Me._sortState = 1
					items(index) = Nothing
				End If
				index = item.key
				Me.KeyIndex(index) = Nothing
				size = Me._freeCount
				' The free-key stack grows the same way; _freeCapacity is its highest index.
				If size > Me._freeCapacity Then GrowFreeKeys(size)
				Me._freeKeys(size) = index
				Me._freeCount = size + 1
			Else
				' With the list empty every key is free, so the stack is emptied and keys restart
				' from 0 on the next Add.
				Me._freeCount = 0
				Me.KeyIndex(item.key) = Nothing
				items(0) = Nothing
			End If
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' k is a position in Values, not a key. The new record inherits the old one's key, so KeyIndex
	''' keeps the same slot; the old record must exist because its key is read unconditionally.
	''' </summary>
	Public Function SetAt(ByVal k As Integer, ByVal v As Record) As Record
		Dim items() As Record = Values : Dim old As Record = items(k)
		If v IsNot Nothing Then v.key = old.key
		items(k) = v : KeyIndex(old.key) = v
		' Only the sorted states depend on name order, and an unchanged AK keeps that order, so
		' the state is reset only when the name differs or the slot is cleared.
		If _sortState < 0 OrElse _sortState = 2 Then
			If v Is Nothing OrElse Not String.Equals(old.AK, v.AK) Then _sortState = 0
		End If
		Return old
	End Function

	''' <summary>
	''' On a miss in the backward scan, item is left holding the record at position 0, so only the
	''' return value tells whether it matched.
	''' </summary>
	Public Function TryGetValue(ByVal name As String,
	<Out()> ByRef item As Record) As Boolean

		Dim size As Integer = Count
		If size > 0 Then
			Dim state As Integer = _sortState, items() As Record = Values
			If state = 0 Then '為了加速效能，在排序前，第一輪都會是 0，而且較常用
				If size > 8 Then
					Array.Sort(items, 0, size, GraphicsResources.FiniSorter)
					_sortState = -1
					state = -1
				Else
					_sortState = 1
				End If
			End If
			If state < 0 Then '次數從「1」開始，到「-1」才排列
				Dim index As Integer = Array.BinarySearch(items, 0, size, name, GraphicsResources.ObjectSorter)
				If index < 0 Then Return False
				item = items(index)
				Return True
			End If
			Do
				size -= 1
				item = items(size)
				If String.Equals(name, item.AK) Then Return True
			Loop While size > 0
		End If
		Return False
	End Function

	''' <summary>
	''' index returns the record's current position in Values, valid only until the next call that
	''' sorts or compacts Values; after a binary-search miss it holds a negative number.
	''' </summary>
	Public Function TryGetValue(ByVal name As String, <Out()> ByRef index As Integer,
	<Out()> ByRef item As Record) As Boolean

		index = Count
		If index > 0 Then
			Dim state As Integer = _sortState, items() As Record = Values
			If state = 0 Then '為了加速效能，在排序前，第一輪都會是 0，而且較常用
				If index > 8 Then
					Array.Sort(items, 0, index, GraphicsResources.FiniSorter)
					_sortState = -1
					state = -1
				Else
					_sortState = 1
				End If
			End If
			If state < 0 Then '次數從「1」開始，到「-1」才排列
				index = Array.BinarySearch(items, 0, index, name, GraphicsResources.ObjectSorter)
				If index < 0 Then Return False
				item = items(index)
				Return True
			End If
			Do
				index -= 1
				item = items(index)
				If String.Equals(name, item.AK) Then Return True
			Loop While index > 0
		End If
		Return False
	End Function

	''' <summary>
	''' Changes to Values order or to a record's AK made outside this class leave the sort state
	''' stale until this is called.
	''' </summary>
	Friend Sub ResetSortState()
		_sortState = 0
	End Sub

	''' <summary>
	''' The free-key stack starts with 8 slots and the record arrays with 4.
	''' </summary>
	Public Sub New()
		ReDim Me._freeKeys(7)
		Me._freeCapacity = 7
		Me._capacity = 3
		ReDim Me.Values(3), Me.KeyIndex(3)
	End Sub

	''' <summary>
	''' capacity is a slot count, kept as the highest index capacity - 1.
	''' </summary>
	Public Sub New(ByVal capacity As Integer)
		ReDim Me._freeKeys(7)
		Me._freeCapacity = 7
		Me._capacity = capacity - 1
		ReDim Me.Values(Me._capacity), Me.KeyIndex(Me._capacity)
	End Sub

End Class
