' Small clickable pictogram that shows one glyph, chosen by PictogramIndex, in a dark colour
' normally and in the highlight colour while the pointer is over it. Both versions are rendered
' into bitmaps by TrayIconFactory.RenderScaledKindBitmap and centred in the control. Changing the
' index or a composition change frees the bitmaps, and OnPaint renders them again when the hover
' bitmap is missing. Pressing the left button raises the control's own argument-less Click, and
' the hand cursor is forced through WM_SETCURSOR.
Namespace Controls

Partial Friend NotInheritable Class PictogramButton : Inherits Control

  Public Sub New()
    MyBase.New()
    MyBase.SetStyle(ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    MyBase.SetStyle(ControlStyles.ContainerControl, False)
    AddHandler SystemMonitor.CompositionChanged, Me._compositionHandler
  End Sub

  Private _normalBitmap As System.Drawing.Bitmap
  Private _hoverBitmap As System.Drawing.Bitmap

  Private _hover As Boolean

  Private _notDisposed As Integer = 1

  Private _pictogramIndex As Integer

  Private _pictoLayout As System.Drawing.Rectangle

  Private _compositionHandler As SystemMonitor.CompositionChangedEventHandler = AddressOf Me.OptimizeAppearance

  ''' <summary>
  ''' Raised on left mouse down, not on release.
  ''' </summary>
  Friend Event Click()

#Region "Overriden event members"

  Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
    Call MyBase.OnMouseDown(e)

    If e.Button = MouseButtons.Left Then
      RaiseEvent Click()
    End If
  End Sub

  Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
    ' Repaints only on the change from outside to inside.
    If (Not Me._hover) Then
      Me._hover = True
      MyBase.Invalidate(False)
    End If
  End Sub

  Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
    If Me._hover Then
      Me._hover = False
      ' Sets the arrow back explicitly, because WndProc keeps forcing the hand cursor while the
      ' pointer is over the control.
      API.SetCursor(SystemMonitor.ArrowCursor)
      MyBase.Invalidate(False)
    End If
  End Sub

  Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
    ' Recentres the glyph, halving by shift: a width of 30 with a glyph 16 wide places it at x 7.
    Me._pictoLayout.X = ((MyBase.Width - Me._pictoLayout.Width) >> 1)
    Me._pictoLayout.Y = ((MyBase.Height - Me._pictoLayout.Height) >> 1)

    MyBase.OnSizeChanged(e)
  End Sub

  Protected Overrides Sub WndProc(ByRef m As Message)
    ' WM_SETCURSOR is handled here and not passed on, so default processing cannot replace the
    ' hand cursor.
    If m.Msg = API.WM_SETCURSOR Then
      API.SetCursor(SystemMonitor.HandCursor)

      Exit Sub
    End If

    MyBase.WndProc(m)
  End Sub

#End Region

  Public Property PictogramIndex() As Int32
    Get
      Return Me._pictogramIndex
    End Get

    Set(ByVal value As Int32)
      If Me._pictogramIndex <> value Then
        Me._pictogramIndex = value

        ' The old bitmaps show the old glyph; OnPaint renders new ones.
        Me.ReleaseBitmaps()

        MyBase.Invalidate(False)
      End If
    End Set
  End Property

  Private Sub OptimizeAppearance(ByVal composition As Boolean)
    If MyBase.InvokeRequired Then
      MyBase.Invoke(Me._compositionHandler, composition)
      Exit Sub
    End If

    Me.ReleaseBitmaps()

    ' The bitmaps are rebuilt during this paint.
    Me.Refresh()
  End Sub

  ''' <summary>
  ''' Renders the pictogram twice, plain and hovered, through TrayIconFactory.RenderScaledKindBitmap.
  ''' Its longer side is Px16 and the other keeps the glyph's proportions, so _pictoLayout gets its
  ''' size here and is centred again as in OnSizeChanged.
  ''' </summary>
  Private Sub OptimizeAppearance()
    Me.ReleaseBitmaps()

    ' The glyph sizes are the units RenderScaledKindBitmap lays each kind out in.
    Dim uw, uh As Int32
    Select Case Me._pictogramIndex
      Case 13 : uw = 24 : uh = 16
      Case 5 : uw = 18 : uh = 16
      Case 2 : uw = 12 : uh = 14
      Case 4 : uw = 16 : uh = 17
      Case 7 : uw = 7 : uh = 15
      Case 1 : uw = 21 : uh = 5
      Case 12 : uw = 20 : uh = 22
      Case Else : uw = 1 : uh = 1
    End Select
    ' Index 13 has units 24 by 16, so with a Px16 of 16 the layout is 16 wide and 16 * 16 \ 24 =
    ' 10 high. Integer division truncates, Math.Max keeps each side at least 1, and unknown
    ' indexes get a Px16 square.
    Dim m As Int32 = Math.Max(uw, uh)
    Me._pictoLayout.Width = Math.Max(1, uw * mDPI.Px16 \ m)
    Me._pictoLayout.Height = Math.Max(1, uh * mDPI.Px16 \ m)
    Me._pictoLayout.X = ((MyBase.Width - Me._pictoLayout.Width) >> 1)
    Me._pictoLayout.Y = ((MyBase.Height - Me._pictoLayout.Height) >> 1)

    Dim hoverColor As System.Drawing.Color
    If SystemMonitor.CompositionSupported Then
      hoverColor = GraphicsResources.HighlightColor
    Else
      hoverColor = System.Drawing.SystemColors.Highlight
    End If

    ' The brushes are needed only while rendering; the returned bitmaps are kept and later freed
    ' by ReleaseBitmaps.
    Using normalBrush As New System.Drawing.SolidBrush(System.Drawing.SystemColors.ControlDarkDark)
      Me._normalBitmap = TrayIconFactory.RenderScaledKindBitmap(Me._pictoLayout.Width, Me._pictoLayout.Height, Me._pictogramIndex, normalBrush)
    End Using
    Using hoverBrush As New System.Drawing.SolidBrush(hoverColor)
      Me._hoverBitmap = TrayIconFactory.RenderScaledKindBitmap(Me._pictoLayout.Width, Me._pictoLayout.Height, Me._pictogramIndex, hoverBrush)
    End Using
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    ' Only the hover bitmap is checked, because both bitmaps are made and freed together.
    If (Me._hoverBitmap Is Nothing) Then
      Me.OptimizeAppearance()
    End If

    Dim r As System.Drawing.Rectangle = e.ClipRectangle

    ' Nothing is drawn when the clip misses the glyph.
    If r.IntersectsWith(Me._pictoLayout) Then
      ' Maps the clip into bitmap coordinates by subtracting the glyph's offset, so the matching
      ' part of the glyph is copied to where it appears.
      Dim sr As New System.Drawing.Rectangle(r.X - Me._pictoLayout.X, r.Y - Me._pictoLayout.Y, r.Width, r.Height)

      If Me._hover Then
        e.Graphics.DrawImage(Me._hoverBitmap, r, sr, System.Drawing.GraphicsUnit.Pixel)
      Else
        e.Graphics.DrawImage(Me._normalBitmap, r, sr, System.Drawing.GraphicsUnit.Pixel)
      End If
    End If
  End Sub

  Private Sub ReleaseBitmaps()
    If (Me._hoverBitmap IsNot Nothing) Then
      Me._hoverBitmap.Dispose()
      Me._hoverBitmap = Nothing
    End If

    If (Me._normalBitmap IsNot Nothing) Then
      Me._normalBitmap.Dispose()
      Me._normalBitmap = Nothing
    End If
  End Sub

  Private Sub ReleaseResources()
    RemoveHandler SystemMonitor.CompositionChanged, Me._compositionHandler

    Me.ReleaseBitmaps()
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' Only the first call releases the bitmaps and the handler; the base Dispose runs every time.
    If Threading.Interlocked.Exchange(Me._notDisposed, 0) <> 0 Then
      Me.ReleaseResources()
    End If

    MyBase.Dispose(disposing)
  End Sub
End Class

End Namespace
