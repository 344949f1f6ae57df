' Stores entries in three parallel arrays (Keys1, Keys2, Values) in insertion order and finds them
' by either key. The search strategy is chosen lazily through _sortState. At 0 the next lookup
' either builds sorted copies of both key arrays with position maps (more than 8 entries, state
' -1, binary search) or settles on a backward Equals scan (state 1). Add puts the state back to 0.
' Removal fills the hole with the last entry. So the sorted copies are never updated in place,
' only rebuilt.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' Sorting and binary search use _comparer1/_comparer2 while the scan uses Equals, so a key is
''' found the same way on both sides of the 8-entry threshold only if the comparer and Equals agree.
''' </summary>
Friend NotInheritable Class DualKeyTable(Of tk1 As {IEquatable(Of tk1), IComparable(Of tk1)}, tk2 As {IEquatable(Of tk2), IComparable(Of tk2)}, s)
	''' <summary>
	''' _capacity is the highest valid index, one less than the array length.
	''' </summary>
	Private _capacity As Integer
	''' <summary>
	''' _sortedIndex1/2 map a position in the matching sorted key copy back to the entry's slot in
	''' Keys1/Keys2/Values; they are meaningful only while _sortState is -1.
	''' </summary>
	Private _sortedIndex1() As Integer
	Private _sortedIndex2() As Integer
	Private _sortedKeys1() As tk1
	Private _sortedKeys2() As tk2
	''' <summary>
	''' 0 means undecided, 1 means scan linearly, -1 means the sorted copies are current.
	''' </summary>
	Private _sortState As Integer
	Friend Values() As s
	Friend Keys1() As tk1
	Friend Keys2() As tk2
	Friend Count As Integer
	Private _comparer1 As IComparer(Of tk1)
	Private _comparer2 As IComparer(Of tk2)

	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Sub Grow(ByVal size As Integer)
		' The adjusted size becomes the new highest index; ReDim Preserve keeps existing entries.
		size = API.cca(size)
		ReDim Preserve Me.Values(size), Me.Keys1(size), Me.Keys2(size)
		Me._capacity = size
	End Sub

	Friend Sub Add(ByVal key1 As tk1, ByVal key2 As tk2, ByVal value As s)
		Dim index As Integer = Me.Count
		' Count exceeds _capacity only when every slot is full, so with the default 8 slots the
		' ninth Add (index 8) grows first.
		If index > Me._capacity Then Grow(index)
		Me.Keys1(index) = key1
		Me.Keys2(index) = key2
		Me.Values(index) = value
		Me.Count = index + 1
		' A negative state means the sorted copies describe the old contents, so they are
		' released. State 0 needs nothing. State 1 falls through so the next lookup re-decides
		' with the new count.
		Select Case Me._sortState
			Case Is < 0
				Me._sortedIndex2 = Nothing
				Me._sortedIndex1 = Nothing
				Me._sortedKeys2 = Nothing
				Me._sortedKeys1 = Nothing
			Case 0
				Exit Sub
		End Select
		Me._sortState = 0
	End Sub

	''' <summary>
	''' Only this path takes the monitor on the instance; the other members shown take no lock, and
	''' lookups also write _sortState.
	''' </summary>
	Friend Sub AddSynchronized(ByVal key1 As tk1, ByVal key2 As tk2, ByVal value As s)
		Threading.Monitor.Enter(Me)
		Try
			Add(key1, key2, value)
		Finally
			Threading.Monitor.Exit(Me)
		End Try
	End Sub

	''' <summary>
	''' Removes one entry whose second key equals k and moves the last entry into the freed slot, so
	''' the arrays stay dense but insertion order is not kept.
	''' </summary>
	Public Function RemoveByKey2(ByVal k As tk2) As Boolean
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim state As Integer = Me._sortState, index As Integer
			Dim binary As Boolean = state < 0
			If state = 0 Then
				If size > 8 Then
					BuildSortedIndex(size)
					Me._sortState = -1
					binary = True
				Else
					Me._sortState = 1
				End If
			End If
			If binary Then
				' With duplicate second keys, binary search may land on any of them, while the
				' scan below finds the one in the highest slot.
				index = Array.BinarySearch(Me._sortedKeys2, 0, size, k, Me._comparer2)
				If index < 0 Then Return False
				index = Me._sortedIndex2(index)
			Else
				Dim keyList() As tk2 = Me.Keys2
				index = size
				Do
					index -= 1
					If keyList(index).Equals(k) Then Exit Do
					If index <= 0 Then Return False
				Loop
			End If
			Dim valueList() As s = Me.Values,
				secondKeys() As tk2 = Me.Keys2,
				firstKeys() As tk1 = Me.Keys1
			size -= 1
			If size > 0 AndAlso size <> index Then
				valueList(index) = valueList(size)
				firstKeys(index) = firstKeys(size)
				secondKeys(index) = secondKeys(size)
			End If
			' state is the value read on entry, so sorted copies built just above are not released
			' here. Resetting _sortState to 0 still forces a rebuild before they are used again.
			If state < 0 Then
				Me._sortedIndex2 = Nothing
				Me._sortedIndex1 = Nothing
				Me._sortedKeys2 = Nothing
				Me._sortedKeys1 = Nothing
			End If
			Me._sortState = 0
			' Clears the old last slot so it no longer holds references past Count.
			valueList(size) = Nothing
			firstKeys(size) = Nothing
			secondKeys(size) = Nothing
			Me.Count = size
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Even this read may build the sorted copies and change _sortState, as in RemoveByKey2.
	''' </summary>
	Public Function ContainsKey2(ByVal k As tk2) As Boolean
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim state As Integer = Me._sortState
			If state = 0 Then
				If size > 8 Then
					BuildSortedIndex(size)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then
				Return Array.BinarySearch(Me._sortedKeys2, 0, size, k, Me._comparer2) >= 0
			End If
			Dim keyList() As tk2 = Me.Keys2
			Do
				size -= 1
				If keyList(size).Equals(k) Then Return True
			Loop While size > 0
		End If
		Return False
	End Function

	''' <summary>
	''' Same strategy as RemoveByKey2 but on the first key; on a miss, value is left as the caller
	''' passed it.
	''' </summary>
	Public Function TryGetByKey1(ByVal k As tk1, <Out()> ByRef value As s) As Boolean
		Dim index As Integer = Me.Count
		If index > 0 Then
			Dim state As Integer = Me._sortState
			If state = 0 Then
				If index > 8 Then
					BuildSortedIndex(index)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then
				index = Array.BinarySearch(Me._sortedKeys1, 0, index, k, Me._comparer1)
				If index < 0 Then Return False
				index = Me._sortedIndex1(index)
			Else
				Dim keyList() As tk1 = Me.Keys1
				Do
					index -= 1
					If keyList(index).Equals(k) Then Exit Do
					If index <= 0 Then Return False
				Loop
			End If
			value = Me.Values(index)
			Return True
		End If
		Return False
	End Function

	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Sub BuildSortedIndex(ByVal size As Integer)
		' Fills identity position maps, then sorts a copy of each key array together with its map,
		' so sortedKeys(j) is a key and sortedIndex(j) the slot it came from. Example: Keys1 = {c,
		' a, b} gives sorted1 = {a, b, c} and index1 = {1, 2, 0}.
		Dim i As Integer = size - 1
		Dim sorted1(i) As tk1, sorted2(i) As tk2, index1(i) As Integer, index2(i) As Integer
		' The loop stops before i = 0 because slot 0 of each map already holds 0 from array
		' creation; callers only build with more than 8 entries, so size is never 0.
		Do
			index1(i) = i
			index2(i) = i
			i -= 1
		Loop While i > 0
		Array.Copy(Me.Keys1, 0, sorted1, 0, size)
		Array.Sort(sorted1, index1, 0, size, Me._comparer1)
		Array.Copy(Me.Keys2, 0, sorted2, 0, size)
		Array.Sort(sorted2, index2, 0, size, Me._comparer2)
		Me._sortedIndex1 = index1
		Me._sortedIndex2 = index2
		Me._sortedKeys1 = sorted1
		Me._sortedKeys2 = sorted2
	End Sub

	''' <summary>
	''' The default gives arrays of 8 slots.
	''' </summary>
	Public Sub New(ByVal t1 As IComparer(Of tk1), ByVal t2 As IComparer(Of tk2))
		Me._comparer1 = t1
		Me._comparer2 = t2
		Me._capacity = 7
		ReDim Me.Values(7), Me.Keys1(7), Me.Keys2(7)
	End Sub

	''' <summary>
	''' capacity is a slot count, kept as the highest index capacity - 1.
	''' </summary>
	Public Sub New(ByVal t1 As IComparer(Of tk1), ByVal t2 As IComparer(Of tk2), ByVal capacity As Integer)
		Me._comparer1 = t1
		Me._comparer2 = t2
		Me._capacity = capacity - 1
		ReDim Me.Values(Me._capacity), Me.Keys1(Me._capacity), Me.Keys2(Me._capacity)
	End Sub

End Class
