''' <summary>
''' A minimal set view offering only removal and membership tests.
''' </summary>
Friend Interface IItemSet(Of t)
    Function remove(v As t) As Boolean
    Function contains(v As t) As Boolean
End Interface
