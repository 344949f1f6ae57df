' Paints one mDPI.Px16-square icon image from TrayIconFactory, chosen by Style and centred in the
' control. The image is built on the first paint after Style changes. GetSize keeps the target
' rectangle in step with the control's size on every resize.
Option Explicit On
Option Strict On
Option Infer Off
Option Compare Binary

Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Control

Namespace Controls
Partial Friend NotInheritable Class Icon
 Inherits Control

 Private _i As Image, _rc As Rectangle
 Private _style As Int32

 Private Sub CreateImage()
  _i = TrayIconFactory.RenderKindBitmap(mDPI.Px16, _style, True)
 End Sub

 ''' <summary>
 ''' Centres the mDPI.Px16 image area in the control. A 20 x 20 control gives _rc (2, 2, 16, 16).
 ''' </summary>
 Private Sub GetSize()
  _rc = New Rectangle((Width - mDPI.Px16) >> 1, (Height - mDPI.Px16) >> 1, mDPI.Px16, mDPI.Px16)
 End Sub

 Protected Overrides Sub OnSizeChanged(e As EventArgs)
  GetSize()
  MyBase.OnSizeChanged(e)
 End Sub

 Public Property Style() As Int32
  Get
   Return _style
  End Get
  Set(ByVal v As Int32)
   ' Only a real change drops the cached image; OnPaint rebuilds it with the new style.
   If (_style <> v) Then
    _style = v
    If (_i IsNot Nothing) Then
     _i.Dispose()
     _i = Nothing
    End If
    Invalidate(False)
   End If
  End Set
 End Property

 Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
  MyBase.OnPaint(e)
  If (_i Is Nothing) Then CreateImage()
  Dim clRc As Rectangle = e.ClipRectangle
  ' Only the part of the clip inside _rc is drawn, with the source rectangle shifted by _rc's
  ' origin so image pixel (0, 0) lands on _rc's corner.
  If clRc.IntersectsWith(_rc) Then
   clRc.Intersect(_rc)
   With e.Graphics
    .CompositingMode = CompositingMode.SourceOver
    .DrawImage(_i, clRc, New Rectangle(clRc.Left - _rc.Left, clRc.Top - _rc.Top, clRc.Width, clRc.Height), GraphicsUnit.Pixel)
   End With
  End If
 End Sub

 Public Sub New()
  MyBase.New()
  SetStyle(ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.ResizeRedraw Or
   ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
  SetStyle(ControlStyles.ContainerControl Or ControlStyles.Selectable, False)
 End Sub

 Private Sub DeleteImage()
  If (_i IsNot Nothing) Then
   _i.Dispose()
   _i = Nothing
  End If
 End Sub

 Protected Overrides Sub Dispose(zdi As Boolean)
  DeleteImage()
  MyBase.Dispose(zdi)
 End Sub
End Class
End Namespace
