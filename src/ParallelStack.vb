' Stores triples in three parallel arrays that share one index and one count, and grows them
' together. Add pushes on top and Pop takes the top triple back, while Remove finds a triple by
' its first item and refills the hole from the top, so order holds only while Add and Pop are used
' alone.
Imports System.Runtime.CompilerServices

Friend NotInheritable Class ParallelStack(Of C2 As IEquatable(Of C2), CS As IEquatable(Of CS), t As IEquatable(Of t))
    Friend _firstItems() As C2
    Friend _secondItems() As CS
    Friend _thirdItems() As t
    Friend _size As Integer
    Private _maxIndex As Integer

    Public Sub New(ByVal capacity As Integer)
        ' Capacity sets the highest index, so capacity 0 gives empty arrays that the first Add
        ' grows.
        _maxIndex = capacity - 1
        _thirdItems = New t(_maxIndex) {}
        _secondItems = New CS(_maxIndex) {}
        _firstItems = New C2(_maxIndex) {}
    End Sub

    Public Sub New()
        _maxIndex = 7
        _thirdItems = New t(7) {}
        _secondItems = New CS(7) {}
        _firstItems = New C2(7) {}
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub Grow(ByVal u As Integer)
        ' API.cca turns the index needed next into the new highest index, and all three arrays are
        ' resized to it with their contents kept.
        u = API.cca(u)
        ReDim Preserve _thirdItems(u), _secondItems(u), _firstItems(u)
        _maxIndex = u
    End Sub

    Friend Sub Add(ByVal first As C2, ByVal second As CS, ByVal third As t)
        Dim index As Integer = _size
        If index > _maxIndex Then Grow(index)
        _thirdItems(index) = third
        _secondItems(index) = second
        _firstItems(index) = first
        _size = index + 1
    End Sub

    Friend Function Remove(ByVal item As C2) As Boolean
        Dim length As Integer = _size
        If length > 0 Then
            Dim index As Integer = length
            Dim firsts() As C2 = _firstItems
            ' The scan runs from the top down, so with repeated first items the most recently
            ' stored one is removed.
            Do
                index -= 1
                If firsts(index).Equals(item) Then
                    length -= 1
                    Dim thirds() As t = _thirdItems
                    Dim seconds() As CS = _secondItems
                    ' The top triple moves into the freed slot: removing index 1 of four entries
                    ' moves index 3 to index 1 and leaves a count of 3.
                    If length > 0 AndAlso index <> length Then
                        thirds(index) = thirds(length)
                        firsts(index) = firsts(length)
                        seconds(index) = seconds(length)
                    End If
                    ' Vacated slots are reset so the arrays keep no stale references.
                    thirds(length) = Nothing
                    seconds(length) = Nothing
                    firsts(length) = Nothing
                    _size = length
                    Return True
                End If
            Loop While index > 0
        End If
        Return False
    End Function

    Friend Function Pop(ByRef first As C2, ByRef second As CS, ByRef third As t) As Boolean
        Dim index As Integer = _size
        If index > 0 Then
            index -= 1
            _size = index
            Dim firsts() As C2 = _firstItems
            first = firsts(index)
            firsts(index) = Nothing
            Dim seconds() As CS = _secondItems
            second = seconds(index)
            seconds(index) = Nothing
            Dim thirds() As t = _thirdItems
            third = thirds(index)
            thirds(index) = Nothing
            Return True
        End If
        Return False
    End Function
End Class
