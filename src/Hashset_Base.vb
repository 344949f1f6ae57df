' Keeps a set of non-negative integer indices as a doubly linked list in insertion order, over
' arrays indexed by the value itself, so membership, add, remove and dequeue-from-the-front each
' touch a fixed number of slots. The base class holds the shared head, tail, last-slot and link
' fields, and it merges other collections in by repeated Enqueue. The two subclasses differ in how
' membership is marked: StampedIndexSet writes a per-slot byte stamp and compares it with the
' current generation d, while FlaggedIndexSet reads a nonzero vU in the node. Adding an index past
' sr grows the arrays first. An empty set is recognised by asc < 0, and while it is empty dsc and
' the links are stale.
Imports System.Runtime.CompilerServices

Partial Friend MustInherit Class IndexSetBase
    Implements IValueCollection(Of Integer), IItemSet(Of Integer)
    '***TOP***
    Friend MustOverride Function Contains(ByVal i As Integer) As Boolean Implements IItemSet(Of Integer).contains
    '---FLUSH---
    Friend MustOverride Sub Flush()
    '---GET ITEMS---
    Friend MustOverride Function TryDequeue(ByRef i As Integer) As Boolean Implements IValueCollection(Of Integer).D5
    '---REMOVE ITEMS---
    Friend MustOverride Function Remove(ByVal i As Integer) As Boolean Implements IItemSet(Of Integer).remove
    '---ADD ITEMS---
    Friend MustOverride Sub EnsureCapacity(ByVal c As Integer) 'Ensure the total capacity of the set. For clearing, or initializing with a fixed max.
    ''' <summary>
    ''' Returns False and leaves the set unchanged when z is already a member; otherwise it appends
    ''' z at the tail.
    ''' </summary>
    Friend MustOverride Function TryAdd(ByVal z As Integer) As Boolean
    ''' <summary>
    ''' Does the same append as TryAdd without reporting whether z was new, so the merges can feed
    ''' it values without filtering out duplicates.
    ''' </summary>
    Friend MustOverride Sub Enqueue(ByVal z As Integer)
    '---FIELDS--- asc head, dsc tail (asc < 0: empty), sr last slot, r links, o/d member stamps
    Protected asc, dsc, sr As Integer, r As API.Node(), o As Byte(), d As Byte
    '---CONSTRUCTORS---
    Public Sub New()
        ' Both ends start at -1 so the set begins empty; subclasses also set sr to -1 so the first
        ' add triggers Grow.
        asc = -1
        dsc = -1
    End Sub
    ''' <summary>
    ''' Pulls values through z's D5 until it returns False, appending each in the order received.
    ''' True means something was added: a new member always becomes the tail, which differs from the
    ''' old tail because that was already a member, and an empty set gains a head.
    ''' </summary>
    Friend Function MergeFrom(Of t As IValueCollection(Of Integer))(ByVal z As t) As Boolean
        Dim so As Integer = asc
        Dim st As Integer = dsc
        Dim j As Integer
        Do While z.D5(j)
            Enqueue(j)
        Loop
        Return (asc <> so OrElse dsc <> st)
    End Function
    ''' <summary>
    ''' Appends the buffer's values from last to first, so items [4, 7, 9] enter as 9, 7, 4, then
    ''' clears the buffer. If the set was empty beforehand at least one value lands, so a alone
    ''' makes the result True; otherwise only a changed tail shows an addition.
    ''' </summary>
    Friend Function MergeBuffer(ByVal z As ValueList(Of Integer)) As Boolean
        Dim sc As Integer = z.Count
        If sc = 0 Then Return False
        Dim a As Boolean = asc < 0
        Dim st As Integer = dsc
        Dim x As Integer() = z._items
        While sc > 0
            sc -= 1
            Enqueue(x(sc))
        End While
        z.Clear()
        Return (a OrElse dsc <> st)
    End Function
    ''' <summary>
    ''' Appends the first _length entries of z._forwardIndex in forward order and leaves z
    ''' untouched; the result follows the same rule as MergeBuffer.
    ''' </summary>
    Friend Function MergeBatch(ByVal z As IndexMap) As Boolean
        Dim sc As Integer = z._length
        If sc <= 0 Then Return False
        Dim a As Boolean = asc < 0
        Dim st As Integer = dsc
        Dim x As Integer() = z._forwardIndex
        Dim i As Integer
        While i < sc
            Enqueue(x(i))
            i += 1
        End While
        Return (a OrElse dsc <> st)
    End Function
End Class
''' <summary>
''' Marks membership by writing the current generation d into o(i), so Flush can empty the set in
''' constant time by moving to the next generation instead of clearing o.
''' </summary>
Friend NotInheritable Class StampedIndexSet : Inherits IndexSetBase
    '----------Bool_Lst_Lnk_Set-------------
    Friend Overrides Function Contains(ByVal i As Integer) As Boolean
        ' Only the upper bound is checked, so i must be non-negative.
        If asc < 0 OrElse sr < i OrElse o(i) <> d Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Runs when d would pass 255: a fresh all-zero array guarantees that no stale stamp equals the
    ''' restarted d of 1.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> Private Sub ResetStamps()
        d = 1 : o = New Byte(sr) {}
    End Sub
    Friend Overrides Sub Flush()
        If asc < 0 Then Exit Sub
        asc = -1
        Dim z As Byte = d
        ' Example: with d = 3, members carry stamp 3; after Flush d = 4 and none of them match,
        ' while dequeued or removed ids hold 0, which d never equals.
        If z = Byte.MaxValue Then
            ResetStamps()
        Else
            d = z + 1
        End If
    End Sub
    '********GET_ITEMS**********
    Friend Function Dequeue() As Integer
        Dim i As Integer = asc

        If i = dsc Then
            asc = -1
        Else
            asc = r(i).b
        End If

        o(i) = 0
        Return i
    End Function
    Friend Overrides Function TryDequeue(ByRef i As Integer) As Boolean
        i = asc
        If i < 0 Then Return False
        If i = dsc Then asc = -1 Else asc = r(i).b
        o(i) = 0
        Return True
    End Function
    '----------------------------
    Friend Overrides Function Remove(ByVal i As Integer) As Boolean
        Dim s As Integer = asc
        If s < 0 OrElse sr < i Then Return False

        Dim x As Byte() = o
        If x(i) <> d Then Return False
        x(i) = 0

        Dim z As API.Node() = r

        If dsc = i Then
            If s = dsc Then
                asc = -1
            Else
                dsc = z(i).a
                z(dsc).b = -1
            End If
        Else
            If s = i Then
                asc = z(i).b
                z(asc).a = -1
            Else
                s = z(i).a
                ' From here on, i holds the next index rather than the removed one.
                i = z(i).b
                z(i).a = s
                z(s).b = i
            End If
        End If

        Return True
    End Function
    '----------Bool_Lst_Lnk_Set-------------
    <MethodImpl(MethodImplOptions.NoInlining)> Private Sub Grow(ByVal i As Integer)
        i = API.cca(i)
        If asc >= 0 Then
            ReDim Preserve r(i)
            ReDim Preserve o(i)
        Else
            r = New API.Node(i) {}
            o = New Byte(i) {}
        End If
        sr = i
    End Sub
    Friend Overrides Sub EnsureCapacity(ByVal c As Integer)
        If sr < c Then Grow(c)
    End Sub
    Friend Overrides Function TryAdd(ByVal z As Integer) As Boolean
        If sr < z Then Grow(z)
        Dim x As Byte() = o
        If asc < 0 Then
            asc = z
        ElseIf x(z) <> d Then
            Dim r As API.Node() = Me.r
            Dim y As Integer = dsc
            r(z).a = y
            r(y).b = z
        Else
            Return False
        End If
        x(z) = d
        dsc = z
        Return True
    End Function
    Friend Overrides Sub Enqueue(ByVal z As Integer)
        If sr < z Then Grow(z)
        Dim x As Byte() = o
        If asc < 0 Then
            asc = z
        ElseIf x(z) <> d Then
            Dim r As API.Node() = Me.r
            Dim y As Integer = dsc
            r(z).a = y
            r(y).b = z
        Else
            Exit Sub
        End If
        x(z) = d
        dsc = z
    End Sub
    '---CONSTRUCTORS---
    Public Sub New()
        ' d starts at 1 so the zero in unused or cleared slots never counts as membership.
        d = 1
        sr = -1
    End Sub
End Class
''' <summary>
''' Marks membership with a nonzero vU inside the node itself, keeping one array instead of two, at
''' the cost of Flush reallocating r.
''' </summary>
Friend NotInheritable Class FlaggedIndexSet : Inherits IndexSetBase
    '*************************BOOL LINKED SET (Copy and Ignore)*************************
    '---LOCAL_TEST---
    Friend Overrides Function Contains(ByVal i As Integer) As Boolean
        If asc < 0 OrElse sr < i OrElse r(i).vU = 0 Then Return False
        Return True
    End Function
    '---FLUSH---
    Friend Overrides Sub Flush()
        If asc < 0 Then Exit Sub
        asc = -1
        ' A new zeroed array clears every vU and link at once, so Flush here costs time
        ' proportional to sr.
        r = New API.Node(sr) {}
    End Sub
    '---GET ITEMS---
    Friend Overrides Function TryDequeue(ByRef i As Integer) As Boolean
        i = asc
        If i < 0 Then Return False
        Dim x As API.Node() = r

        If i = dsc Then
            asc = -1
        Else
            asc = x(i).b
        End If

        x(i).vU = 0
        Return True
    End Function
    '---REMOVE ITEMS---
    Friend Overrides Function Remove(ByVal i As Integer) As Boolean
        Dim s As Integer = asc

        If s < 0 OrElse sr < i Then Return False

        Dim z As API.Node() = r
        Dim j As Integer = i

        ' j addresses the node while i is compared against the ends; zeroing vU at the end is what
        ' drops membership.
        If z(j).vU = 0 Then Return False
        Dim x As Integer

        If dsc = i Then
            If s = dsc Then
                asc = -1
            Else
                dsc = z(j).a
                z(dsc).b = -1
            End If
        Else
            If s = i Then
                asc = z(j).b
                z(asc).a = -1
            Else
                x = z(j).a
                s = z(j).b
                z(s).a = x
                z(x).b = s
            End If
        End If

        z(j).vU = 0 :  Return True
    End Function
    '---ADD ITEMS---
    <MethodImpl(MethodImplOptions.NoInlining)> Private Sub Grow(ByVal i As Integer)
        i = API.cca(i)

        If asc >= 0 Then
            ReDim Preserve r(i)
        Else
            r = New API.Node(i) {}
        End If

        sr = i
    End Sub
    Friend Overrides Sub EnsureCapacity(ByVal c As Integer)
        If sr < c Then Grow(c)
    End Sub
    Friend Overrides Function TryAdd(ByVal i As Integer) As Boolean

        If sr < i Then Grow(i)

        Dim z As API.Node() = r
        Dim j As Integer = i

        If asc < 0 Then
            ' The first member is flagged by setting vU to all ones.
            z(j).vU = ULong.MaxValue
            asc = i
        ElseIf z(j).vU = 0 Then
            ' The appended node gets b = -1, so the new tail has no next link.
            z(j).b = -1
            Dim x As Integer = dsc
            z(j).a = x
            z(x).b = i
        Else
            Return False
        End If

        dsc = i
        Return True
    End Function
    Friend Overrides Sub Enqueue(ByVal i As Integer)

        If sr < i Then Grow(i)

        Dim z As API.Node() = r
        Dim j As Integer = i

        If asc < 0 Then
            z(j).vU = ULong.MaxValue
            asc = i
        Else
            If z(j).vU <> 0 Then Exit Sub
            z(j).b = -1
            Dim x As Integer = dsc
            z(j).a = x
            z(x).b = i
        End If

        dsc = i
    End Sub
    '---CONSTRUCTORS---
    Public Sub New()
        sr = -1
    End Sub
    ''' <summary>
    ''' Presizes for indices 0 to i - 1; ReDim Preserve on the still-unset r simply allocates it.
    ''' </summary>
    Public Sub New(ByVal i As Integer)
        sr = i - 1
        ReDim Preserve r(sr)
    End Sub
End Class
