''' <summary>
''' Keeps a copy of an integer list in its order, plus a reverse table from each value to its
''' position, both rebuilt in full by Rebuild and dropped by Reset. Each array is reused while the
''' list length, or the largest value, stays the same.
''' </summary>
Friend NotInheritable Class IndexMap
    Friend _forwardIndex() As Integer
    Friend _reverseIndex() As Integer
    Friend _length As Integer
    Friend _lastIndex As Integer
    Friend _maxKey As Integer

    Public Sub New()
        _lastIndex = -1
        _maxKey = -1
    End Sub

    Friend Sub Reset()
        _length = 0
        _lastIndex = -1
        _maxKey = -1
        _forwardIndex = Nothing
        _reverseIndex = Nothing
    End Sub

    Friend Sub Rebuild(ByVal list As ValueList(Of Integer))
        Dim forward(), reverse() As Integer
        Dim last, i As Integer
        Dim items() As Integer
        Dim value As Integer = list.Count
        last = value - 1
        If _length <> value Then
            _length = value
            _lastIndex = last
            forward = New Integer(last) {}
            _forwardIndex = forward
        Else
            forward = _forwardIndex
        End If
        items = list._items
        Dim maxKey As Integer = -1
        ' The largest value sets the reverse table's top index, so values must be non-negative to
        ' be stored there.
        For i = last To 0 Step -1
            value = items(i)
            If value > maxKey Then maxKey = value
        Next
        If _maxKey <> maxKey Then
            reverse = New Integer(maxKey) {}
            _reverseIndex = reverse
            _maxKey = maxKey
        Else
            reverse = _reverseIndex
        End If
        ' Slots for values absent from the list read -1.
        Do While maxKey >= 0
            reverse(maxKey) = -1
            maxKey -= 1
        Loop
        ' Walking downward lets the lowest position win for a repeated value: the list [3,1,3]
        ' gives reverse [-1,1,-1,0].
        For i = last To 0 Step -1
            value = items(i)
            forward(i) = value
            reverse(value) = i
        Next
    End Sub
End Class
