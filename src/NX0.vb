' Abstract base for integer sets that keep insertion order, with bulk-insert helpers built on its
' abstract members. Each M9 and M8 overload offers items to Pu until one is newly added, then
' passes the rest to Pm unchecked, and returns whether anything was added.
Imports System.Runtime.InteropServices

Friend MustInherit Class NX0
    Implements C9A(Of Integer), X9S(Of Integer)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Pulls items with D5 until it reports empty, so z is drained even when every item was already
    ''' present and False comes back.
    ''' </summary>
    Friend Function M9(Of _
        t As {C9A(Of Integer)})(z As t) As Boolean
        Dim m As Integer
        Do While z.D5(m)
            If Pu(m) Then
                Do While z.D5(m)
                    Pm(m)
                Loop
                Return True
            End If
        Loop
        Return False
    End Function
    Friend Function M9(z As RLU(Of Integer)) As Boolean
        ' l is the count and k the backing array; walking from l - 1 down to 0 tries items 1, 2, 3
        ' as 3, 2, 1, and z is cleared only on success.
        Dim l As Integer = z.l, k = z.z
        Do While l <> 0
            l -= 1
            If Pu(k(l)) Then
                Do While l <> 0
                    l -= 1
                    Pm(k(l))
                Loop
                z.Clear()
                Return True
            End If
        Loop
        Return False
    End Function
    Friend Function M8(z As NXZ) As Boolean
        ' h is the last valid index, so a negative h means nothing to add; once Pu succeeds at j,
        ' indices j + 1 through h go to Pm.
        Dim h As Integer = z.m
        If h >= 0 Then
            Dim j As Integer, k = z.a
            Do Until Pu(k(j))
                If j >= h Then Return False
                j += 1
            Loop
            Do
                j += 1
                If j > h Then Exit Do
                Pm(k(j))
            Loop
            Return True
        End If
        Return False
    End Function

    Friend MustOverride Function Contains(m As Integer) As Boolean Implements X9S(Of Integer).Contains
    Friend MustOverride Function D5(<Out> ByRef z As Integer) As Boolean Implements C9A(Of Integer).D5
    Friend MustOverride Sub Flush() Implements X9S(Of Integer).Flush
    Friend MustOverride Function remove(m As Integer) As Boolean
    Friend MustOverride Function Pu(m As Integer) As Boolean
    Friend MustOverride Sub Pm(m As Integer)
    Friend MustOverride Sub P(m As Integer)

End Class
