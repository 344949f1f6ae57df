' Holds a set of non-negative integers as a doubly linked list threaded through arrays indexed by
' the value itself, so D5 pops values in insertion order and Contains, remove and inserts need no
' search. A value is a member while its byte in o equals the generation d. Flush therefore only
' bumps d, and clears o only when d has reached 255. P, Pu and Pm grow the arrays through h before
' writing.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Friend NotInheritable Class NXA
    Inherits NX0
    Friend Overrides Function Contains(m As Integer) As Boolean
        If a < 0 OrElse m > sr OrElse o(m) <> d Then Return False
        Return True
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub ff()
        ' Runs when d would pass 255; zeroing o makes every old stamp differ from the restarted d
        ' of 1.
        d = 1 : Array.Clear(o, 0, sr + 1)
    End Sub
    Friend Overrides Sub Flush()
        If a >= 0 Then
            ' An empty set keeps its generation, so d advances only on flushes that drop members.
            a = -1 : Dim h = d
            If h = 255 Then
                ff()
            Else
                d = CByte(h + 1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Pops the head like D5 but does not check a, so it needs a non-empty set.
    ''' </summary>
    Friend Function gg() As Integer
        Dim m = a : o(m) = 0
        If m = f Then a = -1 Else a = r(m).b
        Return m
    End Function
    Friend Overrides Function D5(<Out> ByRef z As Integer) As Boolean
        z = a
        If z >= 0 Then
            ' Reaching the tail f ends the list; the tail's next link b is never set by Pu, so it
            ' cannot serve as the end marker.
            If z = f Then
                a = -1
            Else
                a = r(z).b
            End If
            o(z) = 0
            Return True
        End If
        Return False
    End Function
    Friend Overrides Function remove(<[In]> m As Integer) As Boolean
        Dim h = a
        ' Values above sr were never stored, so they are rejected without touching the arrays.
        If h >= 0 AndAlso sr >= m Then
            Dim j() As re, k() As Byte
            k = o : If k(m) = d Then
                k(m) = 0 : j = r
                ' If the tail is also the head the list becomes empty; otherwise the tail's
                ' predecessor becomes the tail with no next link.
                If f = m Then
                    If h = f Then a = -1 Else f = j(m).a : j(f).b = -1
                ElseIf h = m Then
                    a = j(m).b : j(a).a = -1
                Else
                    ' A middle node has both neighbours, so each is pointed past it.
                    With j(m) : j(.b).a = .a : j(.a).b = .b : End With
                End If
                Return True
            End If
        End If : Return False
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub h(m As Integer)
        Dim l = m
        ' New upper bound: below 256 gives 255, e.g. m = 300 gives 600, and values past half of
        ' Integer.MaxValue are capped at Integer.MaxValue - 1.
        If l > Integer.MaxValue >> 1 Then
            m = Integer.MaxValue - 1
        ElseIf l < 256 Then
            m = 255
        Else : m <<= 1
        End If
        ' While the list is empty no link or stamp is needed, so fresh zeroed arrays replace the
        ' old ones.
        If a >= 0 Then
            ReDim Preserve r(m)
            ReDim Preserve o(m)
        Else
            ReDim r(m)
            ReDim o(m)
        End If : sr = m
    End Sub
    Friend Overrides Sub P(m As Integer)
        If sr < m Then h(m)
    End Sub
    Friend Overrides Function Pu(m As Integer) As Boolean
        If sr < m Then h(m)
        Dim e() As re, j = o
        Dim k As Integer
        If a < 0 Then
            a = m
        ElseIf j(m) <> d Then
            ' Appends after the tail: the new node's prev link is the old tail f, and that tail's
            ' next link becomes m.
            With r(m) : e = r : k = f : .a = k : e(k).b = m : End With
        Else : Return False : End If
        j(m) = d : f = m
        Return True
    End Function
    Friend Overrides Sub Pm(m As Integer)
        If sr < m Then h(m)
        Dim e() As re, j = o, k As Integer
        ' The one-pass Do lets Exit Do skip the stamping when m is already a member.
        Do
            If a < 0 Then
                a = m
            ElseIf j(m) <> d Then
                With r(m) : e = r : k = f : .a = k : e(k).b = m : End With
            Else : Exit Do : End If
            j(m) = d : f = m
        Loop While False
    End Sub
    ''' <summary>
    ''' a is the head and f the tail, with a = -1 meaning empty; sr is the highest usable index, -1
    ''' before any storage exists.
    ''' </summary>
    Private d As Byte = 1, a As Integer = -1, f As Integer = -1, sr As Integer = -1
    Private r() As re, o() As Byte
    Private Structure re
        Dim a, b As Integer
    End Structure
End Class
