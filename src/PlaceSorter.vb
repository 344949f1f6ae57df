' Orders integer indices into a Record array using nested IComparer(Of Integer) classes, so a sort
' can rearrange indices while the records stay in place. Each comparer takes the owner's
' Items.KeyIndex array when it is built. For two indices it looks up both records and returns the
' Integer from one Record method: szN, szS, szC, szL, szE, szF, szU, szB or szR. SortBy classes
' call that method on the first index's record. ReverseSortBy classes call it on the second's,
' which gives the forward result with the arguments exchanged.
Friend NotInheritable Partial Class PlaceSorter
    Inherits PlaceWindowBase
    Implements IShortcutCreator

    ''' <summary>
    ''' Shared base so any of the eighteen comparers can be passed wherever an IComparer(Of Integer)
    ''' is expected; subclasses differ only in which Record method they call and in argument order.
    ''' </summary>
    Private MustInherit Class IndexComparerBase : Implements IComparer(Of Integer)
        ''' <summary>
        ''' Indexed by the integers passed to Compare, so each index must lie within the array's
        ''' bounds or the lookup throws; every derived constructor fills it from
        ''' owner.Items.KeyIndex.
        ''' </summary>
        Friend records() As Record
        ''' <summary>
        ''' Declared Friend, but the Implements clause still makes it the interface method, so
        ''' outside callers reach it through IComparer(Of Integer).
        ''' </summary>
        Friend MustOverride Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer Implements IComparer(Of Integer).Compare
        ''' <summary>
        ''' Leaves records as Nothing; a Compare call made before a derived constructor assigns it
        ''' would fail on the array lookup.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class

    Private NotInheritable Class SortByN : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            ' Reads the field once into a local, so both lookups in one call use the same array.
            Dim S() As Record = records
            ' The result comes entirely from szN called on the first record; for example
            ' Compare(3, 7) returns records(3).szN(records(7)).
            Return S(a).szN(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            ' Keeps the array reference that KeyIndex returned at this moment; if the owner later
            ' assigns a different array to KeyIndex, this comparer still reads the old one.
            records = owner.Items.KeyIndex
        End Sub
    End Class
    Private NotInheritable Class SortByS : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim S() As Record = records
            ' Same shape as SortByN, with szS on the first index's record deciding the result.
            Return S(a).szS(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class
    Private NotInheritable Class SortByC : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szC(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class
    Private NotInheritable Class SortByL : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim S() As Record = records
            ' Same shape again, with szL deciding the result; adding a new sort key means another
            ' class built this way.
            Return S(a).szL(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class
    Private NotInheritable Class SortByE : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szE(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class
    Private NotInheritable Class SortByF : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szF(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class
    Private NotInheritable Class SortByU : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szU(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class
    Private NotInheritable Class SortByB : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szB(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class
    Private NotInheritable Class SortByR : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szR(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    '#############################################################################

    Private NotInheritable Class ReverseSortByN : Inherits IndexComparerBase
        ''' <summary>
        ''' Parameters are declared as (b, a), so the first argument lands in b; Compare(3, 7)
        ''' therefore evaluates records(7).szN(records(3)), the forward result with the arguments
        ''' exchanged.
        ''' </summary>
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            ' Calling the method on the second argument's record is what sets this apart from
            ' SortByN; naming the parameters (a, b) here would make the two comparers identical.
            Return S(a).szN(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    Private NotInheritable Class ReverseSortByS : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szS(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    Private NotInheritable Class ReverseSortByC : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szC(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    Private NotInheritable Class ReverseSortByL : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szL(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    Private NotInheritable Class ReverseSortByE : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            ' szE runs on the record at the second index, mirroring SortByE.
            Return S(a).szE(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    Private NotInheritable Class ReverseSortByF : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szF(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    Private NotInheritable Class ReverseSortByU : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szU(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    Private NotInheritable Class ReverseSortByB : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            Return S(a).szB(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

    Private NotInheritable Class ReverseSortByR : Inherits IndexComparerBase
        Friend Overrides Function Compare(ByVal b As Integer, ByVal a As Integer) As Integer
            Dim S() As Record = records
            ' Like every ReverseSortBy class, this one differs from its forward twin only in the
            ' swapped parameter names; szR runs on the record at the second index.
            Return S(a).szR(S(b))
        End Function
        Public Sub New(ByVal owner As PlaceSorter)
            records = owner.Items.KeyIndex
        End Sub
    End Class

End Class
