' Draws a horizontal position bar: the part left of l, the pixel for position p out of maximum m,
' is filled with bW and the rest with c. A left-button drag sets p through q, which raises CIW.
' Outside code moves p through u, which raises nothing and is ignored while a drag is active. Each
' change repaints only the strip between the old and new boundary.
Namespace Controls
  Friend NotInheritable Class Seeker : Inherits Control
    Private Const bgc As Integer = 30
    Private Const fs As Integer = -14803426

    ''' <summary>
    ''' m is the maximum and p the current position; while m is 0 the boundary l stays 0.
    ''' </summary>
    Friend m As ULong
    Friend p As ULong
    Private w, h, l As Int32
    ''' <summary>
    ''' Set to 0 the first time Dispose runs, so the brushes are released once.
    ''' </summary>
    Private zxu As Int32 = 1
    ''' <summary>
    ''' True from a left press until the left release; it blocks u so outside updates cannot
    ''' overwrite the user's drag.
    ''' </summary>
    Private bm As Boolean
    Private bW As Brush = New SolidBrush(Color.FromArgb(-1))
    Private c As Brush = New SolidBrush(Color.FromArgb(fs))
    Friend Event CIW()

    Public Sub New()
      MyBase.New()
      MyBase.SetStyle(ControlStyles.AllPaintingInWmPaint Or
          ControlStyles.OptimizedDoubleBuffer Or
          ControlStyles.ResizeRedraw Or
          ControlStyles.UserPaint,
          True)
      MyBase.SetStyle(ControlStyles.ContainerControl Or
          ControlStyles.Selectable,
          False)
    End Sub

    Private Sub zxi()
      Try
        If bW IsNot Nothing Then bW.Dispose()
        If c IsNot Nothing Then c.Dispose()
      Finally
        bW = Nothing
        c = Nothing
      End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal zx As Boolean)
      If Threading.Interlocked.Exchange(zxu, 0) <> 0 Then zxi()
      MyBase.Dispose(zx)
    End Sub

    Friend Sub q(ByVal n As ULong)
      If n <> p Then
        p = n
        zx()
        RaiseEvent CIW()
      End If
    End Sub

    Friend Sub u(ByVal n As ULong)
      If Not bm AndAlso n <> p Then
        p = n
        zx()
      End If
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
      rx()
      MyBase.OnSizeChanged(e)
    End Sub

    ''' <summary>
    ''' Recomputes the cached size and boundary only. ResizeRedraw repaints the whole control after
    ''' a resize, so nothing is invalidated here.
    ''' </summary>
    Private Sub rx()
      h = Height : w = Width

      If m > 0UL Then
        l = CInt(CULng(CLng(p) * w) \ m)
      Else
        l = 0
      End If
    End Sub

    ''' <summary>
    ''' Example: m = 200, w = 100, p = 50 gives n = 50*100\200 = 25. With l = 20, only the strip
    ''' from x 20 to 25, width 5, is invalidated, and Update paints it at once.
    ''' </summary>
    Private Sub zx()
      Dim n As Int32
      If m > 0UL Then
        n = CInt(CULng(CLng(p) * w) \ m)
      Else
        n = 0
      End If
      If n <> l Then
        If n > l Then
          Invalidate(New Rectangle(l, 0, n - l, h))
        Else
          Invalidate(New Rectangle(n, 0, l - n, h))
        End If
        l = n
        Update()
      End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      ' Splits the clip rectangle at l, so a partial repaint draws each side in its own brush.
      Dim r As Rectangle = e.ClipRectangle
      With e.Graphics
        If r.Left < l Then
          If r.Right > l Then
            .FillRectangle(bW, r.Left, r.Top, CInt(l - r.Left), r.Height)
            .FillRectangle(c, l, r.Top, CInt(r.Right - l), r.Height)
          Else
            .FillRectangle(bW, r)
          End If
        Else
          .FillRectangle(c, r)
        End If
      End With
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
      If Not bm AndAlso e.Button = MouseButtons.Left Then
        bm = True : q(CULng(CLng(m * e.X) \ w))
      End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
      If bm Then
        ' x is clamped to 0..w, which keeps p within 0..m; for example m = 1000, w = 200, x = 50
        ' gives p = 250.
        Dim x As Int32 = Math.Max(0, Math.Min(e.X, w))
        q(CULng(CLng(m * x) \ w))
      End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
      If bm AndAlso e.Button = MouseButtons.Left Then
        bm = False
      End If
    End Sub
  End Class
End Namespace
