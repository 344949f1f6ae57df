''' <summary>
''' Members follow a wait handle's Set, Reset and WaitOne naming.
''' </summary>
Friend Interface ISignal
    Sub [Set]()
    Function TryEnter() As Boolean
    Sub Reset()
    Function WaitOne(t As Integer) As Boolean
    Function WaitOne() As Boolean
End Interface
