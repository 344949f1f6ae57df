''' <summary>
''' A collection that gives up its items one at a time: D5 takes one out and returns False once
''' the collection is empty.
''' </summary>
Friend Interface IValueCollection(Of t)
    Function D5(ByRef v As t) As Boolean
End Interface

''' <summary>
''' Marks a collection of key and value pairs. It names no members; each class keeps its own.
''' </summary>
Friend Interface IValueCollection(Of k, v)
End Interface

''' <summary>
''' Marks a collection of items of one type. It names no members; each class keeps its own.
''' </summary>
Friend Interface SetBase(Of t)
End Interface
