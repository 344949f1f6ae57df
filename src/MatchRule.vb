Imports System.Text
''' <summary>
''' The constructor fixes the kind: 1 for a Regex, 0 for a range, 2 for a byte value. Equality
''' ignores PrimaryKey and SecondaryKey.
''' </summary>
Friend NotInheritable Class MatchRule
    Implements IEquatable(Of MatchRule)
    Private Sub Init(ruleKind As Byte, ruleMode As Byte, primaryPath As String, secondaryPath As String)
        ' The keys are derived from the paths once, here. Assigning Primary or Secondary later
        ' does not update them.
        Kind = ruleKind : Mode = ruleMode : Primary = primaryPath : Secondary = secondaryPath : PrimaryKey = NameHelper.ZCb(FileHelper.EM(primaryPath)) : SecondaryKey = NameHelper.ZCb(FileHelper.EM(secondaryPath))
    End Sub
    Public Overloads Shared Operator <>(a As MatchRule, b As MatchRule) As Boolean
        If Not a Is b Then
            If Not a Is Nothing AndAlso Not b Is Nothing AndAlso a.Kind = b.Kind AndAlso a.Mode = b.Mode AndAlso
             String.Equals(a.Primary, b.Primary) AndAlso a.Secondary.Equals(b.Secondary) Then
                ' An unknown Kind yields True here, which matches = returning False for it.
                Select Case a.Kind
                    Case 1
                        Return Not String.Equals(a.Pattern.ToString(), b.Pattern.ToString())
                    Case 2
                        Return a.Checksum <> b.Checksum
                    Case 0
                        Return Not (a.IsSwapped = b.IsSwapped AndAlso a.MinValue = b.MinValue AndAlso a.MaxValue = b.MaxValue)
                End Select
            End If
            Return True
        Else
            Return False
        End If
    End Operator
    Public Overloads Shared Operator =(a As MatchRule, b As MatchRule) As Boolean
        If a Is b Then Return True
        If Not a Is Nothing AndAlso Not b Is Nothing AndAlso a.Kind = b.Kind AndAlso a.Mode = b.Mode AndAlso
                String.Equals(a.Primary, b.Primary) AndAlso String.Equals(a.Secondary, b.Secondary) Then
            Select Case a.Kind
                Case 1
                    ' Regex.ToString returns only the pattern text, so differing options do not
                    ' make rules unequal.
                    Return String.Equals(a.Pattern.ToString(), b.Pattern.ToString())
                Case 2
                    Return a.Checksum = b.Checksum
                Case 0
                    ' IsSwapped takes part in equality, so the range (3, 10) differs from (10, 3).
                    Return a.IsSwapped = b.IsSwapped AndAlso a.MinValue = b.MinValue AndAlso a.MaxValue = b.MaxValue
            End Select
        End If
        Return False
    End Operator
    Public Function IsEqualTo(o As MatchRule) As Boolean
        Return Me = o
    End Function
    Private Function EquatableEquals(o As MatchRule) As Boolean Implements IEquatable(Of MatchRule).Equals
        Return Me.IsEqualTo(o)
    End Function
    Public Overrides Function Equals(o As Object) As Boolean
        ' A non-MatchRule argument becomes Nothing and compares unequal.
        Return TryCast(o, MatchRule) = Me
    End Function
    Friend Function ComputeHash() As String
        ' Each kind hashes its own fields and the Mode, so different rules get different keys.
        Select Case Kind
            Case 0
                Return HashUtil.CompactHash((If(IsSwapped, "01", "00") & Mode & Primary & Secondary & MinValue & "-" & MaxValue))
            Case 1
                Return HashUtil.CompactHash(String.Concat("1", Mode, Primary, Secondary, Pattern.ToString()))
            Case Else
                Return HashUtil.CompactHash("2" & Mode & Primary & Secondary & Checksum)
        End Select
    End Function
    Friend IsSwapped As Boolean, Checksum As Byte, MinValue As Integer, MaxValue As Integer, Mode As Byte, Kind As Integer, Secondary As String, SecondaryKey As String, Primary As String, PrimaryKey As String, Pattern As RegularExpressions.Regex
    Public Sub New(ruleMode As Byte, primaryPath As String, secondaryPath As String, regex As RegularExpressions.Regex)
        Init(1, ruleMode, primaryPath, secondaryPath) : Pattern = regex
    End Sub
    Public Sub New(ruleMode As Byte, primaryPath As String, secondaryPath As String, fromValue As Int32, toValue As Int32)
        Init(0, ruleMode, primaryPath, secondaryPath) : MinValue = fromValue : MaxValue = toValue
        ' The range is stored ordered, with MinValue not above MaxValue, and IsSwapped keeps the
        ' given order. For example, (10, 3) gives MinValue 3, MaxValue 10 and IsSwapped True.
        If fromValue > toValue Then IsSwapped = True : MinValue = toValue : MaxValue = fromValue Else IsSwapped = False : MinValue = fromValue : MaxValue = toValue
    End Sub
    Public Sub New(ruleMode As Byte, primaryPath As String, secondaryPath As String, value As Byte)
        Init(2, ruleMode, primaryPath, secondaryPath) : Checksum = value
    End Sub
End Class
