' Maps keys to values with two parallel arrays filled in insertion order and searched without
' hashing. Every keyed lookup first checks _sortState. At 0 it decides: with more than 8 entries
' it sorts Keys and Values together in place with _comparer and uses binary search (state -1);
' otherwise it scans from the end with Equals (state 1). Because reads such as ContainsKey or the
' indexer can reorder the arrays, positions from IndexOf or from direct access to Keys and Values
' hold only until the next such call. Add resets the state to 0, and removals fill the hole with
' the last entry.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Friend Class SortedArrayMap(Of t As IEquatable(Of t), s)
	Implements SetBase(Of s), IValueCollection(Of t, s)
	Friend Keys() As t, Values() As s
	''' <summary>
	''' _capacity is the highest valid index of both arrays. _sortState is 0 (undecided), 1 (scan),
	''' -1 (sorted by _comparer, binary search) or 2 (sorted by _comparer but scanned).
	''' </summary>
	Protected _capacity, _sortState As Integer
	Friend Count As Integer
	Private _comparer As IComparer(Of t)

	''' <summary>
	''' Scans values from the end and removes the first match found. Equals is called on the
	''' argument, so value must not be Nothing for a reference type.
	''' </summary>
	Friend Function RemoveByValue(ByVal value As s) As Boolean
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim valueList() As s = Me.Values, i As Integer = size
			Do
				i -= 1
				If value.Equals(valueList(i)) Then
					Dim keyList() As t = Me.Keys
					size -= 1
					If size > 0 Then
						' Moving the last entry into the hole breaks key order, so the state drops
						' to 0. Removing the final slot keeps the order and the state, except that
						' reaching exactly 8 entries switches to scanning.
						If size <> i Then
							Me._sortState = 0
							valueList(i) = valueList(size)
							keyList(i) = keyList(size)
						ElseIf size = 8 Then
							Me._sortState = 1
						End If
					End If
					keyList(size) = Nothing
					valueList(size) = Nothing
					Me.Count = size
					Return True
				End If
			Loop While i > 0
		End If
		Return False
	End Function

	''' <summary>
	''' Key order is lost, so the state returns to 0 and the next keyed lookup with more than 8
	''' entries sorts by key again.
	''' </summary>
	Friend Sub SortByValue(ByVal comparer As IComparer(Of s))
		Me._sortState = 0
		Array.Sort(Values, Keys, 0, Count, comparer)
	End Sub

	''' <summary>
	''' An outside comparer's order need not match _comparer, so the state returns to 0 and binary
	''' search does not rely on it; returns False only for an empty map.
	''' </summary>
	Friend Function SortByKey(ByVal comparer As IComparer(Of t)) As Boolean
		With Me
			Dim size As Integer = .Count
			If size > 0 Then
				Array.Sort(.Keys, .Values, 0, size, comparer)
				._sortState = 0
				Return True
			Else
				Return False
			End If
		End With
	End Function

	''' <summary>
	''' Sorts by _comparer and records that fact. With 2 to 8 entries it sorts and sets 2, which
	''' lookups treat as scan-only. With 0 or 1 entries nothing changes and it returns False.
	''' </summary>
	Friend Function SortByKey() As Boolean
		With Me
			Dim size As Integer = .Count
			If size > 1 Then
				If size > 8 Then
					' A state of 2 is taken to mean the keys are already sorted by _comparer, so
					' only the state changes.
					If ._sortState = 2 Then
						._sortState = -1
						Return True
					End If
					._sortState = -1
				Else
					._sortState = 2
				End If
				Array.Sort(.Keys, .Values, 0, size, ._comparer)
				Return True
			End If
			Return False
		End With
	End Function

	''' <summary>
	''' Replaces the value in the highest slot whose stored value equals oldValue; keys and their
	''' order are untouched, so the sort state stays valid.
	''' </summary>
	Friend Function ReplaceValue(ByVal oldValue As s, ByVal newValue As s) As Boolean
		Dim i As Integer = Me.Count
		If i > 0 Then
			Dim valueList() As s = Me.Values
			Do
				i -= 1
				If valueList(i).Equals(oldValue) Then
					valueList(i) = newValue
					Return True
				End If
			Loop While i > 0
		End If
		Return False
	End Function

	''' <summary>
	''' Same search and fill rules as RemoveByValue, and also returns the removed entry's key.
	''' </summary>
	Friend Function RemoveByValueWithKey(ByVal value As s, <Out()> ByRef key As t) As Boolean
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim valueList() As s = Me.Values, i As Integer = size
			Do
				i -= 1
				If value.Equals(valueList(i)) Then
					Dim keyList() As t = Me.Keys
					key = keyList(i)
					size -= 1
					If size > 0 Then
						If size <> i Then
							Me._sortState = 0
							valueList(i) = valueList(size)
							keyList(i) = keyList(size)
						ElseIf size = 8 Then
							Me._sortState = 1
						End If
					End If
					keyList(size) = Nothing
					valueList(size) = Nothing
					Me.Count = size
					Return True
				End If
			Loop While i > 0
		End If
		Return False
	End Function

	''' <summary>
	''' Removes the last entry, which in state -1 has the greatest key under _comparer. The 8 check
	''' uses the count before removal, so popping from 8 leaves 7 entries in scan mode; an empty map
	''' leaves value unchanged.
	''' </summary>
	Friend Function PopValue(<Out()> ByRef value As s) As Boolean
		Dim index As Integer = Me.Count
		If index = 8 Then
			Me._sortState = 1
		ElseIf index = 0 Then
			Return False
		End If
		index -= 1
		Me.Count = index
		Dim valueList() As s = Me.Values
		value = valueList(index)
		valueList(index) = Nothing
		Me.Keys(index) = Nothing
		Return True
	End Function

	''' <summary>
	''' Same rules as PopValue(value), and also returns the key.
	''' </summary>
	Friend Function PopValue(<Out()> ByRef key As t, <Out()> ByRef value As s) As Boolean
		Dim index As Integer = Me.Count
		If index = 8 Then
			Me._sortState = 1
		ElseIf index = 0 Then
			Return False
		End If
		index -= 1
		Me.Count = index
		Dim keyList() As t = Me.Keys
		key = keyList(index)
		keyList(index) = Nothing
		Dim valueList() As s = Me.Values
		value = valueList(index)
		valueList(index) = Nothing
		Return True
	End Function

	''' <summary>
	''' Keeps the arrays' capacity and leaves _sortState as it was. With Count 0, lookups return
	''' before reading it, and the next Add resets it.
	''' </summary>
	Friend Overridable Sub Clear()
		Dim size As Integer = Count
		If size > 0 Then
			Count = 0
			Array.Clear(Values, 0, size)
			Array.Clear(Keys, 0, size)
		End If
	End Sub

	''' <summary>
	''' Unlike Add, refuses an existing key and returns False; the ContainsKey check may sort the
	''' arrays first.
	''' </summary>
	Friend Overridable Function Put(ByVal k As t, ByVal value As s) As Boolean
		If ContainsKey(k) Then Return False
		Add(k, value)
		Return True
	End Function

	''' <summary>使用項目包含在資料中則必須使用 ContainsKey 否則會失敗</summary>
	Default Friend Overridable Property Item(ByVal k As t) As s
		Get
			' A negative binary-search result or an exhausted scan both fall through to the
			' exception below.
			Dim index As Integer = Count
			If index > 0 Then
				Dim keyList() As t = Keys, state As Integer = _sortState
				If state = 0 Then
					If index > 8 Then
						Array.Sort(keyList, Values, 0, index, _comparer)
						_sortState = -1
						state = -1
					Else
						_sortState = 1
					End If
				End If
				If state < 0 Then
					index = Array.BinarySearch(keyList, 0, index, k, _comparer)
					If index >= 0 Then Return Values(index)
				Else
					Do
						index -= 1
						If keyList(index).Equals(k) Then Return Values(index)
					Loop While index > 0
				End If
			End If
			Throw New KeyNotFoundException
		End Get

		Set(ByVal value As s)
			' Overwriting a found value leaves key order and sort state valid; a missing key is
			' appended through Add, which resets the state.
			Dim size As Integer = Me.Count
			If size > 0 Then
				Dim keyList() As t = Me.Keys, state As Integer = Me._sortState, index As Integer
				If state = 0 Then
					If size > 8 Then
						Array.Sort(keyList, Me.Values, 0, size, Me._comparer)
						Me._sortState = -1
						state = -1
					Else
						Me._sortState = 1
					End If
				End If
				If state < 0 Then
					index = Array.BinarySearch(keyList, 0, size, k, Me._comparer)
					If index >= 0 Then
						Me.Values(index) = value
						Return
					End If
				Else
					index = size
					Do
						index -= 1
						If keyList(index).Equals(k) Then
							Me.Values(index) = value
							Return
						End If
					Loop While index > 0
				End If
			End If
			Add(k, value)
		End Set
	End Property

	''' <summary>
	''' The adjusted size becomes the new highest index of both arrays.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Sub Grow(ByVal size As Integer)
		size = API.cca(size)
		ReDim Preserve Me.Values(size), Me.Keys(size)
		Me._capacity = size
	End Sub

	''' <summary>
	''' 添加一個具有指定的關鍵和資料的元素到 Dictionary 中。
	''' </summary>
	Friend Overridable Sub Add(ByVal k As t, ByVal value As s)
		' No duplicate check: with a repeated key, binary search may return either copy and the
		' scan returns the later one. With the default 8 slots, the ninth Add grows first.
		With Me
			Dim index As Integer = .Count
			If index > ._capacity Then .Grow(index)
			.Keys(index) = k
			.Values(index) = value
			.Count = index + 1
			._sortState = 0
		End With
	End Sub

	''' <summary>
	''' Returns the removed value through value; the hole-filling and state rules match
	''' RemoveByValue.
	''' </summary>
	Friend Overridable Function RemoveByKey(ByVal k As t, <Out()> ByRef value As s) As Boolean
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim keyList() As t = Me.Keys, state As Integer = Me._sortState, index As Integer
			If state = 0 Then
				If size > 8 Then
					Array.Sort(keyList, Me.Values, 0, size, Me._comparer)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then
				index = Array.BinarySearch(keyList, 0, size, k, Me._comparer)
				If index < 0 Then Return False
			Else
				index = size
				Do
					index -= 1
					If keyList(index).Equals(k) Then Exit Do
					If index <= 0 Then Return False
				Loop
			End If
			Dim valueList() As s = Me.Values
			value = valueList(index)
			size -= 1
			If size > 0 Then
				If size <> index Then
					Me._sortState = 0
					valueList(index) = valueList(size)
					keyList(index) = keyList(size)
				ElseIf size = 8 Then
					Me._sortState = 1
				End If
			End If
			keyList(size) = Nothing
			valueList(size) = Nothing
			Me.Count = size
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' On a miss, value is left as the caller passed it.
	''' </summary>
	Friend Function TryGetValue(ByVal k As t, <Out()> ByRef value As s) As Boolean
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim state As Integer = Me._sortState, keyList() As t = Me.Keys, index As Integer
			If state = 0 Then
				If size > 8 Then
					Array.Sort(keyList, Me.Values, 0, size, Me._comparer)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then
				index = Array.BinarySearch(keyList, 0, size, k, Me._comparer)
				If index < 0 Then Return False
			Else
				index = size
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

	''' <summary>
	''' 自 Dictionary 中移除具有指定關鍵的元素(沒有的話，略過)。
	''' </summary>
	Friend Overridable Function Remove(ByVal k As t) As Boolean
		' Same search and hole-filling as RemoveByKey, without returning the value.
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim keyList() As t = Me.Keys, state As Integer = Me._sortState, index As Integer
			If state = 0 Then
				If size > 8 Then
					Array.Sort(keyList, Me.Values, 0, size, Me._comparer)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then
				index = Array.BinarySearch(keyList, 0, size, k, Me._comparer)
				If index < 0 Then Return False
			Else
				index = size
				Do
					index -= 1
					If keyList(index).Equals(k) Then Exit Do
					If index <= 0 Then Return False
				Loop
			End If
			Dim valueList() As s = Me.Values
			size -= 1
			If size > 0 Then
				If size <> index Then
					Me._sortState = 0
					valueList(index) = valueList(size)
					keyList(index) = keyList(size)
				ElseIf size = 8 Then
					Me._sortState = 1
				End If
			End If
			keyList(size) = Nothing
			valueList(size) = Nothing
			Me.Count = size
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Expects i to be a current position (0 to Count - 1) in a non-empty map, for example from
	''' IndexOf with no sorting call since.
	''' </summary>
	Friend Overridable Sub RemoveAt(ByVal i As Integer)
		With Me
			Dim last As Integer = .Count - 1
			.Count = last
			Dim keyList() As t = .Keys
			Dim valueList() As s = .Values
			If last > 0 Then
				If last <> i Then
					valueList(i) = valueList(last)
					keyList(i) = keyList(last)
					._sortState = 0
				ElseIf last = 8 Then
					._sortState = 1
				End If
			End If
			keyList(last) = Nothing
			valueList(last) = Nothing
		End With
	End Sub

	Friend Overridable Function ContainsKey(ByVal k As t) As Boolean
		Dim size As Integer = Me.Count
		If size > 0 Then
			Dim keyList() As t = Me.Keys, state As Integer = Me._sortState
			If state = 0 Then
				If size > 8 Then
					Array.Sort(keyList, Me.Values, 0, size, Me._comparer)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then
				Return Array.BinarySearch(keyList, 0, size, k, Me._comparer) >= 0
			End If
			Do
				size -= 1
				If keyList(size).Equals(k) Then Return True
			Loop While size > 0
		End If
		Return False
	End Function

	''' <summary>
	''' Renames key k to newKey without checking that newKey is unused. On the binary-search path
	''' the new key can break the order, so the state drops to 0; the scan path needs no order.
	''' </summary>
	Friend Overridable Function Replace(ByVal k As t, ByVal newKey As t) As Boolean
		Dim index As Integer = Me.Count
		If index > 0 Then
			Dim keyList() As t = Me.Keys, state As Integer = Me._sortState
			If state = 0 Then
				If index > 8 Then
					Array.Sort(keyList, Me.Values, 0, index, Me._comparer)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then
				index = Array.BinarySearch(keyList, 0, index, k, Me._comparer)
				If index < 0 Then Return False
				Me._sortState = 0
			Else
				Do
					index -= 1
					If keyList(index).Equals(k) Then Exit Do
					If index <= 0 Then Return False
				Loop
			End If
			keyList(index) = newKey
			Return True
		End If
		Return False
	End Function

	Friend Function IndexOf(ByVal k As t) As Integer
		Dim index As Integer = Me.Count
		If index > 0 Then
			Dim keyList() As t = Me.Keys, state As Integer = Me._sortState
			If state = 0 Then
				If index > 8 Then
					Array.Sort(keyList, Me.Values, 0, index, Me._comparer)
					Me._sortState = -1
					state = -1
				Else
					Me._sortState = 1
				End If
			End If
			If state < 0 Then
				' On a miss this returns the negative complement of the insertion point from
				' Array.BinarySearch, not always -1, so callers should test for any negative
				' result.
				Return Array.BinarySearch(keyList, 0, index, k, Me._comparer)
			End If
			Do
				index -= 1
				If keyList(index).Equals(k) Then Return index
			Loop While index > 0
		End If
		Return -1
	End Function

	''' <summary>
	''' Only Add is serialized on the instance's monitor; lookups, which may sort the arrays, take
	''' no lock.
	''' </summary>
	Friend Sub AddSynchronized(ByVal k As t, ByVal value As s)
		Threading.Monitor.Enter(Me)
		Try
			Add(k, value)
		Finally : Threading.Monitor.Exit(Me) : End Try
	End Sub

	''' <summary>
	''' The default gives 8 slots in each array.
	''' </summary>
	Public Sub New(ByVal comparer As IComparer(Of t))
		Me._capacity = 7
		ReDim Me.Values(7), Me.Keys(7)
		Me._comparer = comparer
	End Sub

	''' <summary>
	''' capacity is a slot count, kept as the highest index capacity - 1.
	''' </summary>
	Public Sub New(ByVal comparer As IComparer(Of t), ByVal capacity As Integer)
		Me._capacity = capacity - 1
		ReDim Me.Values(Me._capacity), Me.Keys(Me._capacity)
		Me._comparer = comparer
	End Sub
End Class
