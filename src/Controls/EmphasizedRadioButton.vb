' Radio button drawn in a bold copy of SystemMonitor.BaseMessageFont; the control owns that font
' and disposes it when the control is disposed.
Option Explicit On
Option Strict On
Option Infer Off
Option Compare Binary

Imports System
Imports System.Drawing
Imports System.Windows.Forms.Control

Namespace Controls
Friend NotInheritable Class EmphasizedRadioButton
 Inherits RadioButton

 Private _chFnt As Font

 Public Sub New()
  MyBase.New()
  _chFnt = New Font(SystemMonitor.BaseMessageFont, FontStyle.Bold)
  Font = _chFnt
 End Sub

 ''' <summary>
 ''' Clearing the field after disposal means a repeated Dispose call skips it.
 ''' </summary>
 Private Sub DeleteFont()
  If (_chFnt IsNot Nothing) Then
   _chFnt.Dispose()
   _chFnt = Nothing
  End If
 End Sub

 Protected Overrides Sub Dispose(zdi As Boolean)
  DeleteFont()
  MyBase.Dispose(zdi)
 End Sub
End Class
End Namespace
