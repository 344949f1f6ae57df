' Interactive 24-hour bar for choosing a span of whole hours. The span is stored as _start and an
' exclusive _end in 0..24, with _lastHour as the last selected column and _wraps set when the span
' runs past midnight. In right-to-left layouts these values are mirrored, and StartHour, EndHour
' and SetRange convert to and from the public hours. Mouse handlers move either edge or the whole
' span, and a double click or the context menu inverts it. Every change goes through UpdateRange,
' which redraws a cached bitmap with DrawHours for OnPaint to copy; size and enabled changes only
' mark the bitmap stale, and composition changes rebuild the brushes.
Imports System.Drawing.Drawing2D

Namespace Controls

Partial Friend NotInheritable Class HourspanSelector : Inherits Control

  Public Sub New()
    MyBase.New()
    MyBase.SetStyle(ControlStyles.UserPaint Or ControlStyles.Opaque Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    MyBase.SetStyle(ControlStyles.ContainerControl Or ControlStyles.SupportsTransparentBackColor, False)

    ' Labels "0" to "23" are built once from character codes, where 48 is the digit zero, so
    ' painting never has to format numbers.
    Me._hourLabels = New String(23) {}

    Dim code As Int32 = 48

    For index As Int32 = 0 To 9
      Me._hourLabels(index) = Chr(code).ToString
      code += 1
    Next

    code = 48

    For index As Int32 = 10 To 19
      ' The tens digit is prefixed as a character, giving "10" to "19" here and "20" to "23"
      ' below.
      Me._hourLabels(index) = "1"c & Chr(code).ToString
      code += 1
    Next

    code = 48

    For index As Int32 = 20 To 23
      Me._hourLabels(index) = "2"c & Chr(code).ToString
      code += 1
    Next

    Me._format = New StringFormat

    With Me._format
      .Trimming = StringTrimming.None

      If Localizer.RTL Then
        ' NoClip lets a label spill past its box, which is only one column wide.
        .FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
      Else
        .FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
      End If
    End With

    Me._font = New Font(SystemMonitor.CaptionFontFamily, mDPI.ScaledFloat12, FontStyle.Regular, GraphicsUnit.Pixel)

    Me.InvertMenuItem.Text = Localizer.Translate("&Invert selection")

    With Me
      .SelectionMenu.MenuItems.Add(Me.InvertMenuItem)
    End With

    Me.ContextMenu = Me.SelectionMenu

    ' The brushes must exist before the first paint; CreateResources also rebuilds them on
    ' composition changes.
    Me.CreateResources()

    AddHandler SystemMonitor.CompositionChanged, Me._compositionHandler
  End Sub

#Region "Overriden event members"

  ''' <summary>
  ''' Leaving the control resets the split cursor and the span flag, so both are decided again when
  ''' the pointer comes back.
  ''' </summary>
  Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
    If Me._overEdge Then
      Me._overEdge = False

      MyBase.Cursor = GraphicsResources.DefaultCursor
    End If

    If Me._overSpan Then
      Me._overSpan = False
    End If
  End Sub

  ''' <summary>
  ''' Sets _overEdge when the pointer column is the first or last selected column, and _overSpan for
  ''' columns strictly between them. For start 3 and end 7 (_lastHour 6), columns 3 and 6 are edges,
  ''' 4 and 5 are span, and all others are neither. The cursor changes only when the state changes.
  ''' </summary>
  Private Sub UpdateHover()
    Select Case Me._mouseHour
      Case Me._start, Me._lastHour
        If Not Me._overEdge Then
          Me._overEdge = True
          Me._overSpan = False

          MyBase.Cursor = GraphicsResources.VSplitCursor
        End If
      Case Else
        If Me._overEdge Then
          Me._overEdge = False

          MyBase.Cursor = GraphicsResources.DefaultCursor
        End If

        ' A span past midnight (start after its last hour) holds every hour outside the gap
        ' between the two.
        Me._overSpan = (Me._mouseHour > Math.Min(Me._start, Me._lastHour) AndAlso Me._mouseHour < Math.Max(Me._start, Me._lastHour)) <> (Me._start > Me._lastHour)
    End Select
  End Sub

  Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
    ' Column under the pointer: with 10-pixel columns, X = 37 gives 3.7 - 0.5 = 3.2, which CInt
    ' rounds to 3. Positions off the bar give values below 0 or above 23.
    Me._mouseHour = CInt(e.X / Me._hourWidth - 0.5F)

    ' While dragging, the hover flags set at mouse down decide between moving the whole span and
    ' moving one edge.
    If Me._dragging Then
      If Me._overSpan Then
        If Me._lastMouseHour <> Me._mouseHour Then
          ' This shifts the whole span. Moving from hour 4 to 6 gives -2, so start 3 and end 6
          ' become 5 and 8. Whole days are dropped (Mod 24), so a flick past the bar's ends still
          ' leaves each end within one day of 0..24.
          Me._workHour = (Me._lastMouseHour - Me._mouseHour) Mod 24
          Me._lastMouseHour = Me._mouseHour

          Me._start -= Me._workHour
          Me._end -= Me._workHour

          ' Each end is brought back into 0..24 after the shift. A start of 24 is the same hour as
          ' 0 and becomes 0, while an end may stay at 24.
          If Me._start < 0 Then
            Me._start = 24 + Me._start
          ElseIf Me._start > 24 Then
            Me._start -= 24
          End If

          If Me._start = 24 Then
            Me._start = 0
          End If

          If Me._end < 0 Then
            Me._end = 24 + Me._end
          ElseIf Me._end > 24 Then
            Me._end -= 24
          End If

          ' _lastHour is the column before the exclusive end; an end of 0 means the span ends at
          ' midnight, so its last column is 23.
          If Me._end = 0 Then
            Me._lastHour = 23
          Else
            Me._lastHour = Me._end - 1
          End If

          Me.UpdateRange()
        End If
      Else
        ' A pointer past the right end counts as hour 0, and a pointer past the left end as hour
        ' 23.
        If Me._mouseHour >= 24 Then
          Me._workHour = 0
        ElseIf Me._mouseHour < 0 Then
          Me._workHour = 23
        Else
          Me._workHour = Me._mouseHour
        End If

        ' Nothing happens while the pointer stays on the hour already taken or reaches the fixed
        ' opposite end, so an edge drag never sets start and end equal.
        Select Case Me._workHour
          Case Me._dragHour
          Case Me._anchorHour
          Case Else
            Me._dragHour = Me._workHour

            If Me._draggingStart Then
              Me._start = Me._dragHour

              Me.UpdateRange()
            Else
              ' The pointer column becomes the exclusive end: a pointer at column 6 gives _end 6
              ' and _lastHour 5.
              Me._end = Me._dragHour
              If Me._end = 0 Then
                Me._lastHour = 23
              Else
                Me._lastHour = Me._dragHour - 1
              End If

              Me.UpdateRange()
            End If
        End Select
      End If
    Else
      ' Hover is worked out again only when the pointer enters another column.
      If Me._lastMouseHour <> Me._mouseHour Then
        Me._lastMouseHour = Me._mouseHour

        Me.UpdateHover()
      End If
    End If
  End Sub

  Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
    If e.Button = MouseButtons.Left Then
      ' A double click inverts the span and then reworks hover for the new edges; the first click
      ' of the pair was already handled as a single press.
      If e.Clicks = 2 Then
        ' Start 3 and end 7 become start 7 and end 3, which wraps and covers hours 7 to 23 and 0
        ' to 2.
        Me.ApplyRange(Me._end, Me._start)
        Me.UpdateHover()

        Exit Sub
      End If

      ' A drag begins only on an edge or inside the span; presses anywhere else are ignored.
      If Me._overEdge OrElse Me._overSpan Then
        Me._workHour = CInt(e.X / Me._hourWidth - 0.5F)
        Me._lastMouseHour = Me._workHour
        Me._dragging = True

        If Me._overEdge Then
          ' For a one-hour span, _start equals _lastHour and the first case wins, so the start
          ' edge is the one dragged.
          Select Case Me._workHour
            Case Me._start
              ' The opposite end becomes the anchor that the dragged edge may not land on.
              Me._anchorHour = Me._end
              Me._draggingStart = True
            Case Me._lastHour
              Me._anchorHour = Me._start
              Me._draggingStart = False
          End Select
        End If
      End If
    End If
  End Sub

  Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
    If Me._dragging AndAlso e.Button = MouseButtons.Left Then
      Me._dragging = False
    End If
  End Sub

#End Region

#Region "Menu Hammers & Anvils"

  ''' <summary>
  ''' Same inversion as a double click, reached from the context menu.
  ''' </summary>
  Private Sub InvertSelection(ByVal sender As Object, ByVal e As System.EventArgs) Handles InvertMenuItem.Click
    Me.ApplyRange(Me._end, Me._start)
  End Sub

#End Region

  Private _notDisposed As Integer = 1

  Private _compositionHandler As SystemMonitor.CompositionChangedEventHandler = AddressOf Me.OptimizeAppearance

#Region "Invariable objects"

  Private WithEvents SelectionMenu As New ContextMenu
  Private WithEvents InvertMenuItem As New MenuItem

  Private _hourLabels() As String

  Private _format As StringFormat
  Private _font As Font

#End Region

#Region "Variable objects"

  ''' <summary>
  ''' Internal column coordinates, mirrored for right-to-left; _end is exclusive, and an _end of 0
  ''' or 24 both end the span at midnight.
  ''' </summary>
  Private _start As Int32
  Private _end As Int32

  Private _buffer As Bitmap
  Private _labelRect As RectangleF

  ''' <summary>
  ''' Size of the current bitmap, so CreateBuffer allocates a new one only when the size changes.
  ''' </summary>
  Private _cachedWidth As Int32
  Private _cachedHeight As Int32

  Private _frameSize As Single
  Private _barHeight As Single
  Private _hourWidth As Single

#Region "Brushes"

  Private _selectionBrush As Brush
  Private _selectionTextBrush As Brush
  Private _textBrush As Brush

  Private _gridPen As Pen
  Private _borderPen As Pen

  Private _surfaceColor As Color

#Region "Disabled state"

  Private _disabledSelectionBrush As Brush
  Private _disabledSelectionTextBrush As Brush
  Private _disabledTextBrush As Brush

  Private _disabledGridPen As Pen

  Private _disabledSurfaceColor As Color

#End Region

#End Region

#End Region

  ''' <summary>
  ''' True when _end is below _start, in which case the span is drawn as two pieces.
  ''' </summary>
  Private _wraps As Boolean
  Private _dragging As Boolean
  Private _draggingStart As Boolean
  Private _overEdge As Boolean
  Private _overSpan As Boolean

  ''' <summary>
  ''' False after a size or enabled change; OnPaint then runs CreateBuffer before copying.
  ''' </summary>
  Private _bufferValid As Boolean

  Private _lastHour As Int32
  Private _dragHour As Int32
  ''' <summary>
  ''' Column of the previous move, used to skip repeated work and to measure how far the span
  ''' shifts.
  ''' </summary>
  Private _lastMouseHour As Int32
  Private _mouseHour As Int32
  Private _workHour As Int32
  Private _anchorHour As Int32

#Region "Methods"

#Region "Release unamaged resources hammers & anvils"

  ''' <summary>
  ''' Disposes each brush and pen that exists and always clears the fields, so CreateResources can
  ''' call it first on every rebuild.
  ''' </summary>
  Private Sub ReleaseBrushes()
    Try
      If (Me._selectionBrush IsNot Nothing) Then
        Me._selectionBrush.Dispose()
      End If

      If (Me._selectionTextBrush IsNot Nothing) Then
        Me._selectionTextBrush.Dispose()
      End If

      If (Me._textBrush IsNot Nothing) Then
        Me._textBrush.Dispose()
      End If

      If (Me._gridPen IsNot Nothing) Then
        Me._gridPen.Dispose()
      End If

      If (Me._borderPen IsNot Nothing) Then
        Me._borderPen.Dispose()
      End If

      If (Me._disabledSelectionBrush IsNot Nothing) Then
        Me._disabledSelectionBrush.Dispose()
      End If

      If (Me._disabledSelectionTextBrush IsNot Nothing) Then
        Me._disabledSelectionTextBrush.Dispose()
      End If

      If (Me._disabledTextBrush IsNot Nothing) Then
        Me._disabledTextBrush.Dispose()
      End If

      If (Me._disabledGridPen IsNot Nothing) Then
        Me._disabledGridPen.Dispose()
      End If
    Finally
      Me._selectionBrush = Nothing
      Me._selectionTextBrush = Nothing
      Me._textBrush = Nothing

      Me._gridPen = Nothing
      Me._borderPen = Nothing

      Me._disabledSelectionBrush = Nothing
      Me._disabledSelectionTextBrush = Nothing
      Me._disabledTextBrush = Nothing

      Me._disabledGridPen = Nothing
    End Try
  End Sub

#End Region

#Region "Create GDI resources(hammers & anvils)"

  ''' <summary>
  ''' Builds two full sets, one for the enabled look and one for the disabled, so RedrawBuffer only
  ''' has to pick a set; the border pen is shared by both.
  ''' </summary>
  Private Sub CreateResources()
    Me.ReleaseBrushes()

    Dim darkColor As Color = SystemColors.ControlDark

    With Me
      ._surfaceColor = SystemColors.Window

      ' With composition and an OS version index of 2 or more, the selection uses the program's
      ' accent colour, and from index 4 the border takes the scroll bar colour. Otherwise the
      ' system highlight colours are used.
      If SystemMonitor.CompositionSupported AndAlso SystemMonitor.OsVersionIndex >= 2 Then
        If SystemMonitor.OsVersionIndex >= 4 Then
          ._borderPen = New Pen(SystemColors.ScrollBar, mDPI.Px1)
        Else
          ._borderPen = New Pen(darkColor, mDPI.Px1)
        End If

        ' Alpha 200 of 255 leaves the grid lines and labels under the selection faintly visible.
        ._selectionBrush = New SolidBrush(ColorHelper.WithAlpha(200, GraphicsResources.ActiveColor))

        ._selectionTextBrush = New SolidBrush(GraphicsResources.CaptionTextColor)
      Else
        ._borderPen = New Pen(darkColor, mDPI.Px1)

        ._selectionBrush = New SolidBrush(ColorHelper.WithAlpha(200, SystemColors.Highlight))

        ._selectionTextBrush = New SolidBrush(SystemColors.HighlightText)
      End If

      ._textBrush = New SolidBrush(darkColor)

      ._gridPen = New Pen(SystemColors.ControlLight, mDPI.Px1)

      ._disabledSurfaceColor = SystemColors.Control

      ._disabledSelectionBrush = New SolidBrush(ColorHelper.WithAlpha(200, darkColor))

      ._disabledSelectionTextBrush = New SolidBrush(SystemColors.ControlDarkDark)

      ._disabledTextBrush = New SolidBrush(darkColor)

      ._disabledGridPen = New Pen(darkColor, mDPI.Px1)
    End With
  End Sub

  ''' <summary>
  ''' May be raised on another thread, so it re-enters on the control's thread through Invoke. It
  ''' then rebuilds the brushes and redraws any existing bitmap before Refresh paints synchronously.
  ''' </summary>
  Private Sub OptimizeAppearance(ByVal composition As Boolean)
    If MyBase.InvokeRequired Then
      MyBase.Invoke(Me._compositionHandler, composition)
      Exit Sub
    End If

    Me.CreateResources()

    If Me._buffer IsNot Nothing Then
      Me.RedrawBuffer()
    End If

    Me.Refresh()
  End Sub

#End Region

#Region "Expansion & contraction"

  ''' <summary>
  ''' Public hours are mirrored in right-to-left layouts: the public start is 24 minus the internal
  ''' end. The setter writes one field only, whereas SetRange also updates _lastHour and redraws.
  ''' </summary>
  Friend Property StartHour() As Int32
    Get
      If Localizer.RTL Then
        Return 24 - Me._end
      Else
        Return Me._start
      End If
    End Get
    Set(ByVal value As Int32)
      If Localizer.RTL Then
        Me._end = 24 - value
      Else
        Me._start = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Mirrored the same way: the public end is 24 minus the internal start.
  ''' </summary>
  Friend Property EndHour() As Int32
    Get
      If Localizer.RTL Then
        Return 24 - Me._start
      Else
        Return Me._end
      End If
    End Get
    Set(ByVal value As Int32)
      If Localizer.RTL Then
        Me._start = 24 - value
      Else
        Me._end = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' In right-to-left, hours 2 to 5 are stored as _start 19 and _end 22, with _lastHour 21.
  ''' </summary>
  Friend Sub SetRange(ByVal startHour As Int32, ByVal endHour As Int32)
    If Localizer.RTL Then
      Me._start = 24 - endHour
      Me._end = 24 - startHour
    Else
      Me._start = startHour
      Me._end = endHour
    End If

    If Me._end = 0 Then
      Me._lastHour = 23
    Else
      Me._lastHour = Me._end - 1
    End If

    Me.UpdateRange()
  End Sub

  ''' <summary>
  ''' Unlike SetRange, this takes internal coordinates; callers pass the current ends swapped to
  ''' invert the span.
  ''' </summary>
  Private Sub ApplyRange(ByVal startHour As Int32, ByVal endHour As Int32)
    ' Mod 24, so an inverted range that ends at 24 starts at 0, not past the last label.
    Me._start = startHour Mod 24
    Me._end = endHour

    If Me._end = 0 Then
      Me._lastHour = 23
    Else
      Me._lastHour = endHour - 1
    End If

    Me.UpdateRange()
  End Sub

  ''' <summary>
  ''' Single path for every range change: it works out _wraps, redraws the bitmap if one exists, and
  ''' asks for a repaint without children. Before the first paint there is no bitmap yet, and
  ''' CreateBuffer draws the range at that point.
  ''' </summary>
  Private Sub UpdateRange()
    Me._wraps = (Me._end < Me._start)

    If Me._buffer IsNot Nothing Then
      Me.RedrawBuffer()
    End If

    MyBase.Invalidate(False)
  End Sub

#End Region

#End Region

#Region "Painting"

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    If Not Me._bufferValid Then
      Me.CreateBuffer()
    End If

    Dim r As System.Drawing.Rectangle = e.ClipRectangle

    ' Copies only the clip rectangle from the bitmap, to the same position on screen.
    e.Graphics.DrawImage(Me._buffer, r, r, GraphicsUnit.Pixel)
  End Sub

  ''' <summary>
  ''' Paints the grid, labels and selection into g, with colours chosen by the caller. Each column
  ''' is reached by prepending a one-column translation, so later drawing happens in the next
  ''' column's local coordinates.
  ''' </summary>
  Private Sub DrawHours(ByVal g As Graphics, ByRef surfaceColor As Color, ByVal gridPen As Pen, ByVal textBrush As Brush, ByVal selectionBrush As Brush, ByVal selectionTextBrush As Brush)
    Dim labels As String() = Me._hourLabels
    Dim hour As Int32

    g.Clear(surfaceColor)

    If Localizer.RTL Then
      ' In right-to-left the labels run from 23 at the left to 0 at the right, so internal column
      ' i shows hour 23 - i.
      g.DrawString(labels(23), Me._font, textBrush, Me._labelRect, Me._format)

      hour = 22

      Do While hour >= 0
        g.TranslateTransform(Me._hourWidth, 0, MatrixOrder.Prepend)

        g.DrawString(labels(hour), Me._font, textBrush, Me._labelRect, Me._format)

        ' A grid line at the left edge of every column after the first gives 23 lines between the
        ' 24 columns.
        g.DrawLine(gridPen, mDPI.HalfBasePx, mDPI.HalfBasePx, mDPI.HalfBasePx, Me._barHeight)

        hour -= 1
      Loop

      g.ResetTransform()

      ' A wrapped span is drawn as two fills: columns 0 up to _end, then _start to the right end.
      If Me._wraps Then
        g.FillRectangle(selectionBrush, mDPI.HalfBasePx, mDPI.HalfBasePx, (Me._end * Me._hourWidth) - mDPI.HalfBasePx, Me._barHeight)

        g.TranslateTransform(Me._start * Me._hourWidth, 0, MatrixOrder.Prepend)

        hour = 24 - Me._start

        g.FillRectangle(selectionBrush, mDPI.HalfBasePx, mDPI.HalfBasePx, (hour * Me._hourWidth) - mDPI.HalfBasePx, Me._barHeight)
      Else
        g.TranslateTransform(Me._start * Me._hourWidth, 0)

        ' hour is the selection's width in columns and is used below to reach its rightmost
        ' column. For public hours 2 to 5, _start 19 and _end 22 give 3, and label 2 lands in
        ' column 21, which shows 23 - 21 = 2.
        hour = Me._end - Me._start

        g.FillRectangle(selectionBrush, mDPI.HalfBasePx, mDPI.HalfBasePx, hour * Me._hourWidth - mDPI.HalfBasePx, Me._barHeight)
      End If

      ' labels(24 - _end) is the public StartHour, 0 for an _end of 0. It is drawn at column
      ' hour - 1, counted from _start.
      g.TranslateTransform(((hour - 1) * Me._hourWidth) - mDPI.HalfBasePx, 0, MatrixOrder.Prepend)

      g.DrawString(labels((24 - Me._end) Mod 24), Me._font, selectionTextBrush, Me._labelRect, Me._format)
    Else
      ' Left to right, label 0 sits in the leftmost column and each later column shows its own
      ' index.
      g.DrawString(labels(0), Me._font, textBrush, Me._labelRect, Me._format)

      hour = 1

      Do While hour < 24
        g.TranslateTransform(Me._hourWidth, 0, MatrixOrder.Prepend)

        g.DrawString(labels(hour), Me._font, textBrush, Me._labelRect, Me._format)

        g.DrawLine(gridPen, mDPI.HalfBasePx, mDPI.HalfBasePx, mDPI.HalfBasePx, Me._barHeight)

        hour += 1
      Loop

      g.ResetTransform()

      ' Same two-piece fill as above: for start 20 and end 4, the pieces are columns 0 to 3 and 20
      ' to 23.
      If Me._wraps Then
        g.FillRectangle(selectionBrush, mDPI.HalfBasePx, mDPI.HalfBasePx, (Me._end * Me._hourWidth) - mDPI.HalfBasePx, Me._barHeight)

        g.TranslateTransform(Me._start * Me._hourWidth, 0)

        g.FillRectangle(selectionBrush, mDPI.HalfBasePx, mDPI.HalfBasePx, ((24 - Me._start) * Me._hourWidth) - mDPI.HalfBasePx, Me._barHeight)
      Else
        g.TranslateTransform(Me._start * Me._hourWidth, 0)

        g.FillRectangle(selectionBrush, mDPI.HalfBasePx, mDPI.HalfBasePx, ((Me._end - Me._start) * Me._hourWidth) - mDPI.HalfBasePx, Me._barHeight)
      End If

      ' The transform still points at column _start, so the start hour's label is drawn over the
      ' fill in the selection text colour.
      g.DrawString(labels(Me._start), Me._font, selectionTextBrush, Me._labelRect, Me._format)
    End If

    ' Reset so the caller's border rectangle is drawn in untranslated coordinates.
    g.ResetTransform()
  End Sub

  ''' <summary>
  ''' Sizes the bar for the control: 24 columns across the width less one pixel for the frame, and
  ''' the full height less that pixel. The label rectangle is one column wide, so each label sits
  ''' at the top left of its column. The bitmap is made again only when the size changed.
  ''' </summary>
  Private Sub CreateBuffer()
    ' Bitmap does not accept a zero size, so a collapsed control still gets a 1 x 1 buffer.
    Dim w As Int32 = Math.Max(MyBase.Width, 1)
    Dim h As Int32 = Math.Max(MyBase.Height, 1)

    If Me._buffer Is Nothing OrElse Me._cachedWidth <> w OrElse Me._cachedHeight <> h Then
      If Me._buffer IsNot Nothing Then
        Me._buffer.Dispose()
      End If

      Me._buffer = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
      Me._cachedWidth = w
      Me._cachedHeight = h
    End If

    Me._frameSize = w - mDPI.BasePx
    Me._barHeight = h - mDPI.BasePx
    ' A frame width of 240 gives 10 per column; the value is fractional when the width is not a
    ' multiple of 24.
    Me._hourWidth = Me._frameSize / 24.0F
    Me._labelRect = New RectangleF(mDPI.BasePx, mDPI.BasePx, Me._hourWidth, Me._barHeight)

    Me.RedrawBuffer()

    Me._bufferValid = True
  End Sub

  Private Sub RedrawBuffer()
    Dim g As Graphics = Graphics.FromImage(Me._buffer)

    Try
      g.PixelOffsetMode = PixelOffsetMode.HighQuality
      g.SmoothingMode = SmoothingMode.HighQuality
      g.InterpolationMode = InterpolationMode.HighQualityBicubic

      ' Enabled decides which of the two sets from CreateResources is used.
      If Me.Enabled Then
        Me.DrawHours(g, Me._surfaceColor, Me._gridPen, Me._textBrush, Me._selectionBrush, Me._selectionTextBrush)
      Else
        Me.DrawHours(g, Me._disabledSurfaceColor, Me._disabledGridPen, Me._disabledTextBrush, Me._disabledSelectionBrush, Me._disabledSelectionTextBrush)
      End If

      Me._borderPen.Alignment = PenAlignment.Center

      ' The frame is drawn last, over the fills and the grid, in both states.
      g.DrawRectangle(Me._borderPen, mDPI.HalfBasePx, mDPI.HalfBasePx, Me._frameSize, Me._barHeight)
    Finally
      g.Dispose()
    End Try
  End Sub

#End Region

  Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
    ' Only marks the bitmap stale; the next OnPaint rebuilds it with the other colour set.
    Me._bufferValid = False

    MyBase.OnEnabledChanged(e)
  End Sub

  Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
    ' Marks the bitmap stale; ResizeRedraw makes the control repaint, and CreateBuffer then fits
    ' the columns to the new width.
    Me._bufferValid = False

    MyBase.OnSizeChanged(e)
  End Sub

  Private Sub ReleaseResources()
    ' Removing the handler first ends the event's reference to this control.
    RemoveHandler SystemMonitor.CompositionChanged, Me._compositionHandler

    Try
      If Me._font IsNot Nothing Then
        Me._font.Dispose()
      End If

      If Me._format IsNot Nothing Then
        Me._format.Dispose()
      End If

      If Me._buffer IsNot Nothing Then
        Me._buffer.Dispose()
      End If

      If Me.SelectionMenu IsNot Nothing Then
        Me.SelectionMenu.Dispose()
      End If

      If Me.InvertMenuItem IsNot Nothing Then
        Me.InvertMenuItem.Dispose()
      End If
    Finally
      Me._font = Nothing
      Me._format = Nothing
      Me._buffer = Nothing

      Me.SelectionMenu = Nothing
    End Try

    Me.ReleaseBrushes()
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' The first call alone releases, guarded by the interlocked flag; the base Dispose runs every
    ' time.
    If Threading.Interlocked.Exchange(Me._notDisposed, 0) <> 0 Then
      Me.ReleaseResources()
    End If

    MyBase.Dispose(disposing)
  End Sub
End Class

End Namespace
