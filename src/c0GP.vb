' Provides comparers that order integer indices by comparing the fini records at those indices in
' Items.C39, so an index array can be sorted without moving the records. Each sz class calls the
' fini method of the same name on the first index's record, passing the second's record, and so
' gives that method's order. Each rz class names its parameters b, a, so the same call runs on the
' swapped pair and the order is reversed. Every comparer reads the array once, in its constructor.
Partial Friend NotInheritable Class c0GP
    Inherits n0G
    Implements fsr

    ''' <summary>
    ''' Shared base so any of the comparers can be held as one type and passed wherever an
    ''' IComparer(Of Integer) is taken, such as Array.Sort.
    ''' </summary>
    Private MustInherit Class fdc
        Implements IComparer(Of Integer)
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Both arguments are indices into the captured array, so each must lie within its bounds.
        ''' </summary>
        Friend MustOverride Function o(a As Integer, b As Integer) As Integer Implements IComparer(Of Integer).Compare
    End Class
    ''' <summary>
    ''' Orders indices by fini.szN of their records.
    ''' </summary>
    Private NotInheritable Class szN
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szN(d(b))
        End Function
        ''' <summary>
        ''' Reads i.Items.C39 here once; later comparisons use that array.
        ''' </summary>
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    ''' <summary>
    ''' Orders indices by fini.szS of their records.
    ''' </summary>
    Private NotInheritable Class szS
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szS(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    ''' <summary>
    ''' Orders indices by fini.szC of their records.
    ''' </summary>
    Private NotInheritable Class szC
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szC(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    ''' <summary>
    ''' Orders indices by fini.szL of their records.
    ''' </summary>
    Private NotInheritable Class szL
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szL(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    ''' <summary>
    ''' Orders indices by fini.szE of their records.
    ''' </summary>
    Private NotInheritable Class szE
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szE(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    ''' <summary>
    ''' Orders indices by fini.szF of their records.
    ''' </summary>
    Private NotInheritable Class szF
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szF(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    ''' <summary>
    ''' Orders indices by fini.szU of their records.
    ''' </summary>
    Private NotInheritable Class szU
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szU(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    ''' <summary>
    ''' Orders indices by fini.szB of their records.
    ''' </summary>
    Private NotInheritable Class szB
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szB(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    ''' <summary>
    ''' Orders indices by fini.szR of their records.
    ''' </summary>
    Private NotInheritable Class szR
        Inherits fdc
        Friend Overrides Function o(a As Integer, b As Integer) As Integer
            Dim d = j : Return d(a).szR(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class

    ''' <summary>
    ''' Reverse of szN: for the call o(3, 5), b is 3 and a is 5, so the result is d(5).szN(d(3)),
    ''' the second record measured against the first.
    ''' </summary>
    Private NotInheritable Class rzN
        Inherits fdc
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szN(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    Private NotInheritable Class rzS
        Inherits fdc
        ''' <summary>
        ''' Swapped parameter names give the reverse of szS.
        ''' </summary>
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szS(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    Private NotInheritable Class rzC
        Inherits fdc
        ''' <summary>
        ''' Swapped parameter names give the reverse of szC.
        ''' </summary>
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szC(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    Private NotInheritable Class rzL
        Inherits fdc
        ''' <summary>
        ''' Swapped parameter names give the reverse of szL.
        ''' </summary>
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szL(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    Private NotInheritable Class rzE
        Inherits fdc
        ''' <summary>
        ''' Swapped parameter names give the reverse of szE.
        ''' </summary>
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szE(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    Private NotInheritable Class rzF
        Inherits fdc
        ''' <summary>
        ''' Swapped parameter names give the reverse of szF.
        ''' </summary>
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szF(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    Private NotInheritable Class rzU
        Inherits fdc
        ''' <summary>
        ''' Swapped parameter names give the reverse of szU.
        ''' </summary>
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szU(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    Private NotInheritable Class rzB
        Inherits fdc
        ''' <summary>
        ''' Swapped parameter names give the reverse of szB.
        ''' </summary>
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szB(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class
    Private NotInheritable Class rzR
        Inherits fdc
        ''' <summary>
        ''' Swapped parameter names give the reverse of szR.
        ''' </summary>
        Friend Overrides Function o(b As Integer, a As Integer) As Integer
            Dim d = j : Return d(a).szR(d(b))
        End Function
        Public Sub New(i As c0GP)
            j = i.Items.C39
        End Sub
        Private j() As fini
    End Class

End Class
