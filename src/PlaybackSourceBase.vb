''' <summary>
''' CFQ is True only when the base call succeeded, FG is False and iM &gt; 0; any failure clears it.
''' </summary>
Friend MustInherit Class PlaybackSourceBase : Inherits Record
 Public Sub New()
  MyBase.New(0UI, 0)
 End Sub

 Friend Overrides Function MarkStale() As Boolean
  Dim result As Boolean : result = MyBase.MarkStale()
  If (result) Then Me.CFQ = (Not FG AndAlso iM > 0) Else CFQ = False
  Return result
 End Function
 Friend Overrides Function LoadFromPath() As Boolean
  Dim result As Boolean : result = MyBase.LoadFromPath()
  If (result) Then Me.CFQ = (Not FG AndAlso iM > 0) Else CFQ = False
  Return result
 End Function

End Class
