' Keeps the same insertion-ordered set of non-negative integers as NXA: a doubly linked list
' threaded through one array indexed by value. Each slot carries its own mark c, nonzero for
' members, so Flush must clear marks up to sr rather than bumping a generation. Inserts grow the
' array through h, then link the value after the tail f. D5 pops from the head a, clearing the
' mark as it goes.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Friend NotInheritable Class NXB
    Inherits NX0
    Friend Overrides Function Contains(m As Integer) As Boolean
        If a < 0 OrElse m > sr OrElse r(m).c = 0 Then Return False
        Return True
    End Function
    Friend Overrides Sub Flush()
        If a >= 0 Then
            a = -1
            ' Cost grows with capacity, not with the number of members.
            Array.Clear(r, 0, sr + 1)
        End If
    End Sub
    Friend Overrides Function D5(<Out> ByRef z As Integer) As Boolean
        z = a
        If z >= 0 Then
            Dim h() As re = r
            ' The tail ends the list; popping it resets a to -1 and leaves f stale until the next
            ' insert overwrites it.
            If z = f Then
                a = -1
            Else
                a = h(z).b
            End If
            h(z).c = 0
            Return True
        End If
        Return False
    End Function
    Friend Overrides Function remove(<[In]> m As Integer) As Boolean
        Dim h = a
        If h >= 0 AndAlso sr >= m Then
            Dim j() As re = r
            If j(m).c <> 0 Then
                If f = m Then
                    ' If the tail is also the head the set becomes empty; otherwise the
                    ' predecessor becomes the tail and gets no next link.
                    If h = f Then a = -1 Else f = j(m).a : j(f).b = -1
                ElseIf h = m Then
                    a = j(m).b : j(a).a = -1
                Else
                    With j(m) : j(.b).a = .a : j(.a).b = .b : End With
                End If
                ' Clearing c after relinking keeps this value out of Contains and lets Pu add it
                ' again.
                j(m).c = 0
                Return True
            End If
        End If : Return False
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub h(m As Integer)
        Dim l = m
        ' Same growth rule as NXA: m = 10 gives an upper bound of 255, m = 1000 gives 2000, very
        ' large m is capped at Integer.MaxValue - 1.
        If l > Integer.MaxValue >> 1 Then
            m = Integer.MaxValue - 1
        ElseIf l < 256 Then
            m = 255
        Else : m <<= 1
        End If
        If a >= 0 Then
            ReDim Preserve r(m)
        Else
            ReDim r(m)
        End If : sr = m
    End Sub
    Friend Overrides Sub P(m As Integer)
        If sr < m Then h(m)
    End Sub
    Friend Overrides Function Pu(m As Integer) As Boolean
        If sr < m Then h(m)
        Dim e() As re = r
        If a < 0 Then
            e(m).c = ULong.MaxValue : a = m
        ElseIf e(m).c = 0 Then
            ' The new tail gets next -1 and prev f, and the old tail's next becomes m.
            e(m).b = -1 : Dim k = f : e(m).a = k : e(k).b = m
            e(m).c = ULong.MaxValue
        Else : Return False : End If : f = m
        Return True
    End Function
    Friend Overrides Sub Pm(m As Integer)
        If sr < m Then h(m)
        Dim e() As re = r
        ' Exit Do skips the final f = m when m is already a member, so the tail stays unchanged.
        Do
            If a < 0 Then
                e(m).c = ULong.MaxValue : a = m
            ElseIf e(m).c = 0 Then
                e(m).b = -1 : Dim k = f : e(m).a = k : e(k).b = m
                e(m).c = ULong.MaxValue
            Else : Exit Do : End If : f = m
        Loop While False
    End Sub
    Public Sub New()
        ' An upper bound of -1 means no storage, so the first P, Pu or Pm call allocates through
        ' h.
        sr = -1
    End Sub
    Public Sub New(i As Integer)
        ' Allocates slots 0 through i, so values up to i need no growth.
        sr = i
        ReDim Preserve r(sr)
    End Sub
    Private a As Integer = -1, f As Integer = -1, sr As Integer
    Private r() As re
    Private Structure re
        ''' <summary>
        ''' a and b are the prev and next links; c is ULong.MaxValue for members and 0 otherwise.
        ''' </summary>
        Dim a, b As Integer, c As ULong
    End Structure
End Class
