Imports System.Threading

''' <summary>
''' Tile hosting one modal viewer. CFT is set before the launcher thread starts and cleared in
''' ShowViewer's Finally, so at most one viewer thread runs per tile, and ready-state changes are
''' ignored while it is set.
''' </summary>
Friend MustInherit Class ViewerHostBase(Of TViewer As StatefulForm) : Inherits PlaybackSourceBase

 Private _viewer As TViewer
 Protected MustOverride Function CreateViewer(e As String) As TViewer
 Public Sub New() : End Sub
 Friend Overrides Sub MarkReady()
  If (Not CFT) Then VI = 3
 End Sub
 Friend Overrides Sub ResetReady()
  If (Not CFT) Then VI = 0
 End Sub
 Friend Overrides Function CanOpen() As Boolean
  If (Not CFT) Then VI = 0 : Return True Else Return False
 End Function
 Private Sub ShowViewer()
  Dim path As String, viewer As TViewer = Nothing
  Try
   Me.mmm() : aR() : path = E0 : rR()

   Try
    viewer = CreateViewer(path)
    _viewer = viewer : viewer.ShowDialog(Nothing)
    Return

   Catch ex As Exception
    ' Exceptions accepted by API.eR clear CFQ; others propagate.
    If (API.eR(ex)) Then CFQ = False Else Throw

   Finally : _viewer = Nothing
    If (viewer IsNot Nothing) Then viewer.Dispose()
   End Try

  Finally
   If (Not dly()) Then
    CFT = False
    If (CT.Z2fc = key) Then
     dln()
    ElseIf (Not dlm()) Then
     VI = 0 : CT.H6(key)
    End If
   End If
  End Try
 End Sub
 Friend Overrides Sub OpenViewer()
  If (Not ilm()) Then Exit Sub

  Dim current As TViewer : current = _viewer

  If (CObj(current) Is Nothing) Then
   If (Not CFT) Then
    CFT = True
    Dim launcher As New InvokerThread(AddressOf ShowViewer) : launcher.Start(ThreadPriority.Lowest)
    Return
   End If
  Else
   ' Opening again while the viewer is shown asks it to release.
   current.RequestRelease()
  End If

  dln()
 End Sub
End Class
Friend NotInheritable Class fini_image : Inherits ViewerHostBase(Of windowImageViewer)
 Protected Overrides Function CreateViewer(e As String) As windowImageViewer
  Return windowImageViewer.OpenFile(e, CT)
 End Function
 Public Sub New(Optional h As Byte = 2)
  ' Q5 = 4 selects the image viewer path.
  Q5 = 4 : nm = h
 End Sub
End Class
Friend NotInheritable Class fini_media : Inherits fini_audio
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
 Public Sub New()
  Q5 = 2
 End Sub
End Class
