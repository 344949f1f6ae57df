Imports System.Runtime.InteropServices

''' <summary>A specified number of a custom type that can be randomly accessed, added to and removed from.</summary>
Friend Class NLD(Of t As IEquatable(Of t)) : Inherits NLU(Of t) : Implements X9S(Of t)

    ''' <summary>Returns True if f is present in this instance.</summary>
    Friend Overridable Function Contains(ByVal f As t) As Boolean Implements X9S(Of t).contains
        Dim C As Int32 = l
        If C > 0 Then
            Dim k() As t = z, i As Int32
            Do
                ' Calls f.Equals, so f must not be Nothing when t is a reference type.
                If f.Equals(k(i)) Then Return True
                i += 1
            Loop While i < C
        End If
        Return False
    End Function

    ''' <summary>Removes f from this instance.</summary>
    Friend Overridable Function Remove(ByVal f As t) As Boolean Implements X9S(Of t).remove
        Dim C As Int32 = l
        If C > 0 Then
            Dim k() As t = z, i As Int32 = 0
            Do
                If f.Equals(k(i)) Then
                    ' Moves the last item into the freed slot, so order is not kept. The vacated
                    ' slot is cleared so it holds no reference.
                    C -= 1 : If C <> i Then k(i) = k(C)
                    k(C) = Nothing : l = C : Return True
                End If
                i += 1
            Loop While i < C
        End If
        Return False
    End Function

    ''' <summary>Returns the index of item f in this instance, or -1 if it is not found.</summary>
    Friend Overridable Function IndexOf(ByVal f As t) As Int32
        Dim C As Int32 = l
        If C > 0 Then
            Dim k() As t = z, i As Int32 = 0
            Do
                If f.Equals(k(i)) Then Return i
                i += 1
            Loop While i < C
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Returns False and adds nothing if an equal item is already present.
    ''' </summary>
    Friend Function Pu(ByVal a As t) As Boolean
        If Me.Contains(a) Then Return False
        Me.Add(a)
        Return True
    End Function

    Friend Sub Pm(ByVal a As t)
        If Not Me.Contains(a) Then Me.Add(a)
    End Sub

    Friend Function LL(<[In]()> ByVal f As t) As Boolean
        ' Only these wrappers lock the instance. Contains, Remove and IndexOf called directly do
        ' not.
        SyncLock Me
            Return Me.Remove(f)
        End SyncLock
    End Function

    Friend Function C4J(<[In]()> ByVal f As t) As Int32
        SyncLock Me
            Return Me.IndexOf(f)
        End SyncLock
    End Function

    Friend Function C42(<[In]()> ByVal f As t) As Boolean
        SyncLock Me
            Return Me.Contains(f)
        End SyncLock
    End Function

	''' <summary>Copy collection to self.</summary>
	Public Sub New(<[In]()> ByVal f() As t)
        MyBase.New(f)
    End Sub

    ''' <summary>Create new self with DJ elements.</summary>
    Public Sub New(ByVal DJ As Int32)
        MyBase.New(DJ)
    End Sub

    ''' <summary>Create new self.</summary>
    Public Sub New() : End Sub

End Class

''' <summary>A specified number of a custom type that can be added to and removed from securely. Inserts items at the beginning.</summary>
Friend Class NLP(Of t As IEquatable(Of t)) : Inherits NLD(Of t)

    Friend Overrides Function Remove(ByVal f As t) As Boolean
        Dim C As Int32 = l
        If C > 0 Then
            Dim k() As t = z, i As Int32 = 0
            Do
                If f.Equals(k(i)) Then
                    ' Shifts the later items down, which keeps their order at the cost of a copy.
                    C -= 1 : If C <> i Then Array.Copy(k, i + 1, k, i, C - i)
                    k(C) = Nothing : l = C : Return True
                End If
                i += 1
            Loop While i < C
        End If
        Return False
    End Function

    Public Sub New(ByVal DJ As Int32)
        MyBase.New(DJ)
    End Sub
    Public Sub New(<[In]()> ByVal f() As t)
        MyBase.New(f)
    End Sub
    Public Sub New()
    End Sub

End Class

''' <summary>A specified number of a standard type that can be added to and removed from quickly.</summary>
Friend Class RLD(Of t As {Structure, IEquatable(Of t)}) : Inherits NLD(Of t)

    Friend Overrides Function D5(ByRef a As t) As Boolean
        Dim i As Int32 = l
        If i > 0 Then
            ' Takes the last item, so items come out in reverse order of adding. The slot is not
            ' cleared.
            i -= 1 : a = z(i) : l = i : Return True
        End If
        Return False
    End Function

    Friend Overrides Sub RemoveAt(ByVal i As Int32)
        Dim C As Int32 = l - 1
        ' Swaps in the last item, so order changes. i is not checked against the count.
        If C <> i Then z(i) = z(C)
        l = C
    End Sub

    Friend Overrides Function Remove(ByVal f As t) As Boolean
        Dim C As Int32 = l, i As Int32 = C
        ' Searches from the end, so the last equal item is the one removed.
        Do While i > 0
            i -= 1
            If f.Equals(z(i)) Then
                C -= 1 : If C <> i Then z(i) = z(C)
                l = C : Return True
            End If
        Loop
        Return False
    End Function

    Public Sub New(ByVal DJ As Int32)
        MyBase.New(DJ)
    End Sub
    Public Sub New()
    End Sub

End Class

''' <summary>A specified number of a standard type that can be added to and removed from without reordering. Inserts items at the beginning.</summary>
Friend Class RLP(Of t As {Structure, IEquatable(Of t)}) : Inherits RLD(Of t)

    Friend Overrides Function Remove(ByVal f As t) As Boolean
        Dim C As Int32 = l, i As Int32 = C
        Dim k() As t = z
        Do While i > 0
            i -= 1
            If f.Equals(k(i)) Then
                C -= 1
                ' Shifts the later items down so the remaining order is kept.
                If C <> i Then Array.Copy(k, i + 1, z, i, C - i)
                l = C : Return True
            End If
        Loop
        Return False
    End Function

    Public Sub New(ByVal DJ As Int32)
        MyBase.New(DJ)
    End Sub
    Public Sub New()
    End Sub

End Class
