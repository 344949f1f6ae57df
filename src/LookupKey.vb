''' <summary>
''' Equality compares all four numbers and Label, using ordinal String.Equals. Equals and both
''' operators must stay in agreement.
''' </summary>
Friend Structure LookupKey : Implements IEquatable(Of LookupKey)
    ''' <summary>
    ''' Primary and Secondary are writable. Changing them while the key sits in a hash table changes
    ''' its hash and loses the entry.
    ''' </summary>
    Friend Primary As Integer

    Friend Secondary As Integer

    Friend ReadOnly Tertiary As Integer

    Friend ReadOnly Quaternary As Integer

    Friend ReadOnly Label As String

    Public Sub New(ByVal label As String, ByVal primary As Integer, ByVal secondary As Integer, ByVal tertiary As Integer, ByVal quaternary As Integer)
        Me.Label = label
        Me.Primary = primary
        Me.Secondary = secondary
        Me.Tertiary = tertiary
        Me.Quaternary = quaternary
    End Sub

    Public Overloads Function Equals(ByVal o As LookupKey) As Boolean Implements IEquatable(Of LookupKey).Equals
        Return o.Primary = Primary AndAlso o.Secondary = Secondary AndAlso o.Tertiary = Tertiary AndAlso o.Quaternary = Quaternary AndAlso String.Equals(o.Label, Label)
    End Function

    Public Shared Operator <>(ByVal a As LookupKey, ByVal b As LookupKey) As Boolean
        Return a.Primary <> b.Primary OrElse a.Secondary <> b.Secondary OrElse a.Tertiary <> b.Tertiary OrElse a.Quaternary <> b.Quaternary OrElse Not String.Equals(a.Label, b.Label)
    End Operator

    Public Shared Operator =(ByVal a As LookupKey, ByVal b As LookupKey) As Boolean
        Return a.Primary = b.Primary AndAlso a.Secondary = b.Secondary AndAlso a.Tertiary = b.Tertiary AndAlso a.Quaternary = b.Quaternary AndAlso String.Equals(a.Label, b.Label)
    End Operator

    Public Overrides Function GetHashCode() As Integer
        ' With XOR, equal numbers cancel: Primary = Secondary = 5 together contribute 0. Label
        ' must not be Nothing here, although Equals accepts Nothing labels.
        Return (Primary Xor Secondary Xor Tertiary Xor Quaternary Xor Label.GetHashCode)
    End Function
End Structure
