' Small WinForms controls for the program's dialogs. Panel and GroupBox add right-to-left window
' layout when Localizer.RTL is set, and ActionsList, Information and SurfacePanel get that
' behaviour by inheriting Panel. HeaderLabel and LineSeparator paint themselves. HeaderLabel draws
' its text on an accent-coloured background into a cached bitmap, discards that bitmap on size,
' parent, text or composition changes, and rebuilds it on the next paint. LineSeparator fills one
' or two pixel rows directly, with brushes chosen by the OS version index. Each self-painting
' control frees its GDI objects only once, guarded by an interlocked flag in Dispose.
Imports System.Drawing.Drawing2D

Namespace Controls

''' <summary>
''' Base for the other panels in this namespace, because Inherits Panel there resolves to this class
''' rather than to the WinForms one.
''' </summary>
Friend Class Panel : Inherits System.Windows.Forms.Panel
  Public Sub New()
    MyBase.New()
  End Sub

  Protected Overrides ReadOnly Property CreateParams() As CreateParams
    Get
      Dim cp As CreateParams = MyBase.CreateParams

      ' CreateParams is read when the window handle is created, so RTL is taken from Localizer at
      ' that moment. LAYOUTRTL mirrors the window's coordinates, and NOINHERITLAYOUT stops child
      ' windows from being mirrored again.
      If Localizer.RTL Then
        cp.ExStyle = cp.ExStyle Or (WS_EX.NOINHERITLAYOUT Or WS_EX.LAYOUTRTL)
      End If

      Return cp
    End Get
  End Property
End Class

Friend NotInheritable Class GroupBox : Inherits System.Windows.Forms.GroupBox
  Public Sub New()
    MyBase.New()
  End Sub

  Protected Overrides ReadOnly Property CreateParams() As CreateParams
    Get
      Dim cp As CreateParams = MyBase.CreateParams

      ' Same mirroring as Panel; it only affects handles created after RTL is set.
      If Localizer.RTL Then
        cp.ExStyle = cp.ExStyle Or (WS_EX.NOINHERITLAYOUT Or WS_EX.LAYOUTRTL)
      End If

      Return cp
    End Get
  End Property
End Class

''' <summary>
''' Panel with a Px2-high separator line docked along its top edge; controls added to the panel
''' share its Controls collection with that line.
''' </summary>
Friend NotInheritable Class ActionsList : Inherits Panel

  Public Sub New()
    MyBase.BackColor = SystemColors.Control

    Me._separator = New LineSeparator

    With Me._separator
      .Dock = DockStyle.Top
      .Height = mDPI.Px2
      ' TabStop False keeps keyboard focus off the line, and TabIndex 100 places it after the
      ' panel's ordinary controls.
      .TabStop = False
      .TabIndex = 100
    End With

    MyBase.Controls.Add(Me._separator)
  End Sub

  Private _separator As LineSeparator

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' The field is cleared after disposing, so a second call with disposing true finds nothing
    ' left to release.
    If disposing AndAlso Me._separator IsNot Nothing Then
      Me._separator.Dispose()

      Me._separator = Nothing
    End If

    MyBase.Dispose(disposing)
  End Sub
End Class

''' <summary>
''' Notice panel with a single border and the system tooltip colours.
''' </summary>
Friend NotInheritable Class Information : Inherits Panel

  Public Sub New()
    MyBase.New()

    With Me
      .BorderStyle = BorderStyle.FixedSingle
      .BackColor = SystemColors.Info
      .ForeColor = SystemColors.InfoText
    End With
  End Sub
End Class

''' <summary>
''' Owner-drawn header: fills its whole client area with GraphicsResources.ActiveColor and draws the
''' text on top, copying both from a cached bitmap.
''' </summary>
Friend NotInheritable Class HeaderLabel : Inherits Control

  Public Sub New()
    MyBase.New()
    ' Opaque together with UserPaint means no background erase; OnPaint covers every clipped pixel
    ' by copying the buffer.
    MyBase.SetStyle(ControlStyles.UserPaint Or ControlStyles.Opaque Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    MyBase.SetStyle(ControlStyles.ContainerControl Or ControlStyles.SupportsTransparentBackColor, False)

    ' The size is given in pixels, so mDPI's scaled value sets the text height directly, whatever
    ' the Graphics' DPI.
    Me._font = New Font(SystemMonitor.CaptionFontFamily, mDPI.ScaledFloat15, FontStyle.Regular, GraphicsUnit.Pixel)

    Me._format = New StringFormat

    With Me._format
      .LineAlignment = StringAlignment.Center
      .Trimming = StringTrimming.None

      If Localizer.RTL Then
        ' LineLimit draws only lines that fit wholly in the layout box, so a header that is too
        ' short shows no half-cut line.
        .FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.LineLimit
      Else
        .FormatFlags = StringFormatFlags.LineLimit
      End If
    End With

    ' SystemMonitor's event holds a reference to this control until ReleaseResources removes the
    ' handler.
    AddHandler SystemMonitor.CompositionChanged, Me._compositionHandler
  End Sub

  ''' <summary>
  ''' Starts at 1 and is swapped to 0 by Dispose; the interlocked exchange lets only the first
  ''' Dispose release resources.
  ''' </summary>
  Private _notDisposed As Integer = 1

  Private _font As Font
  Private _whiteBrush As New SolidBrush(Color.FromArgb(-1))
  Private _format As StringFormat
  Private _buffer As Image

  Private _hasText As Boolean
  ''' <summary>
  ''' Kept in a field so that AddHandler, Invoke and RemoveHandler all use the same delegate
  ''' instance.
  ''' </summary>
  Private _compositionHandler As SystemMonitor.CompositionChangedEventHandler = AddressOf Me.OptimizeAppearance

  ''' <summary>
  ''' May be raised off the UI thread, so it re-enters through Invoke. It then drops the buffer and
  ''' repaints at once, so CreateBuffer picks up the new accent colour.
  ''' </summary>
  Private Sub OptimizeAppearance(ByVal composition As Boolean)
    If MyBase.InvokeRequired Then
      MyBase.Invoke(Me._compositionHandler, composition)
      Exit Sub
    End If

    If _buffer IsNot Nothing Then
      _buffer.Dispose()
      _buffer = Nothing
    End If

    Me.Refresh()
  End Sub

  Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
    MyBase.OnParentChanged(e)

    ' The buffer is discarded so that the first paint under the new parent builds a fresh one.
    If Me._buffer IsNot Nothing Then
      Me._buffer.Dispose()
      Me._buffer = Nothing
    End If
  End Sub

  Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
    ' Dropping the buffer before the base raises its events means any paint caused by the resize
    ' builds a bitmap at the new size.
    If Me._buffer IsNot Nothing Then
      Me._buffer.Dispose()
      Me._buffer = Nothing
    End If

    MyBase.OnSizeChanged(e)
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    ' Built lazily on the first paint after the buffer was dropped.
    If Me._buffer Is Nothing Then
      Me.CreateBuffer()
    End If

    Dim r As Rectangle = e.ClipRectangle
    Dim g As Graphics = e.Graphics

    ' The buffer is opaque, so plain blending gives the same pixels. (libgdiplus draws nothing for
    ' DrawImage in SourceCopy here.)

    g.DrawImage(Me._buffer, r, r, GraphicsUnit.Pixel)
    g = Nothing
  End Sub

  ''' <summary>
  ''' Draws the whole control into a premultiplied ARGB bitmap at the current size: the background
  ''' first, then the text in a box inset Px10 on each side, full height and centred vertically by
  ''' _format.
  ''' </summary>
  Private Sub CreateBuffer()
    Dim w As Int32 = MyBase.Width, h As Int32 = MyBase.Height

    Me._buffer = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)

    Using g As Graphics = Graphics.FromImage(Me._buffer)
      g.Clear(GraphicsResources.ActiveColor)

      If Me._hasText Then
        Dim textBrush As Brush = GraphicsResources.TextBrush

        ' The text brush is shared, so drawing with it is serialized by locking the brush object;
        ' the text is drawn under the places' paint lock (pango is not safe from several threads
        ' at once, and a place's thread sets the text of its sorting dialog).
        SyncLock PlaceSorter._paintLock
          SyncLock textBrush
            g.DrawString(MyBase.Text, Me._font, textBrush, New Rectangle(mDPI.Px10, 0, w - mDPI.Px20, h), Me._format)
          End SyncLock
        End SyncLock
      End If
    End Using
  End Sub

  Public Overrides Property Text() As String
    Get
      Return MyBase.Text
    End Get

    Set(ByVal value As String)
      ' Empty text and Nothing both count as no text, so CreateBuffer then paints only the
      ' background.
      Me._hasText = (value IsNot Nothing AndAlso value.Length > 0)

      MyBase.Text = value

      If Me._buffer IsNot Nothing Then
        Me._buffer.Dispose()
        Me._buffer = Nothing
      End If

      ' The bitmap is redrawn inside the setter, on the caller's thread; Invalidate(False) then
      ' repaints this control only, without its children.
      Me.CreateBuffer()

      MyBase.Invalidate(False)
    End Set
  End Property

  Private Sub ReleaseResources()
    ' The handler is removed first, which ends the event's reference to this control.
    RemoveHandler SystemMonitor.CompositionChanged, Me._compositionHandler

    Try
      If (Me._buffer IsNot Nothing) Then
        Me._buffer.Dispose()
      End If

      If Me._whiteBrush IsNot Nothing Then
        Me._whiteBrush.Dispose()
      End If

      If Me._format IsNot Nothing Then
        Me._format.Dispose()
      End If

      If Me._font IsNot Nothing Then
        Me._font.Dispose()
      End If
    Finally
      ' The fields are cleared even if one of the Dispose calls throws.
      Me._font = Nothing
      Me._format = Nothing
      Me._whiteBrush = Nothing
      Me._buffer = Nothing
    End Try
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' Exchange returns the previous value, so only the first call, from any thread, sees 1 and
    ' releases resources; MyBase.Dispose still runs on every call.
    If Threading.Interlocked.Exchange(Me._notDisposed, 0) <> 0 Then
      Me.ReleaseResources()
    End If

    MyBase.Dispose(disposing)
  End Sub
End Class

''' <summary>
''' Horizontal rule: one line row, plus a lighter row beneath it when OsVersionIndex is below 4.
''' </summary>
Friend NotInheritable Class LineSeparator : Inherits Control

  Public Sub New()
    MyBase.New()

    MyBase.SetStyle(ControlStyles.UserPaint Or ControlStyles.Opaque Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    MyBase.SetStyle(ControlStyles.ContainerControl Or ControlStyles.Selectable Or ControlStyles.SupportsTransparentBackColor, False)

    ' The brushes are made once, here, from the current system colours.
    Me.OptimizeAppearance()
  End Sub

  Private _notDisposed As Integer = 1

  Private _lineBrush As Brush
  Private _highlightBrush As Brush

  ''' <summary>
  ''' Frees any earlier brushes before creating new ones. The highlight brush exists only when
  ''' OsVersionIndex is below 4, and OnPaint checks the same condition before using it.
  ''' </summary>
  Private Sub OptimizeAppearance()
    Try
      If Me._highlightBrush IsNot Nothing Then
        Me._highlightBrush.Dispose()
      End If

      If Me._lineBrush IsNot Nothing Then
        Me._lineBrush.Dispose()
      End If
    Finally
      Me._highlightBrush = Nothing
      Me._lineBrush = Nothing
    End Try

    If SystemMonitor.OsVersionIndex >= 4 Then
      Me._lineBrush = New SolidBrush(SystemColors.ScrollBar)
    Else
      Me._lineBrush = New SolidBrush(SystemColors.ControlDark)
      Me._highlightBrush = New SolidBrush(SystemColors.ControlLightLight)
    End If
  End Sub

  Protected Overrides Sub OnSystemColorsChanged(ByVal e As System.EventArgs)
    MyBase.OnSystemColorsChanged(e)

    MyBase.Invalidate(False)
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    ' Only the clip's horizontal span is filled, always starting from row 0; thickness is Px1.
    Dim r As Rectangle = e.ClipRectangle, bottom As Int32 = r.Bottom, thickness As Int32 = mDPI.Px1

    ' Nothing is drawn unless the clip reaches down at least to the line's thickness.
    If bottom < thickness Then
      Exit Sub
    End If

    Dim width As Int32, left As Int32

    With e.Graphics
      .InterpolationMode = InterpolationMode.NearestNeighbor
      .PixelOffsetMode = PixelOffsetMode.None

      ' SourceCopy writes the brush colour straight into the pixels, with no blending against what
      ' is already there.
      .CompositingMode = CompositingMode.SourceCopy

      left = r.Left
      width = r.Width

      .FillRectangle(Me._lineBrush, left, 0, width, thickness)

      ' The second row is drawn only for the older look and only when the clip reaches Px2. With
      ' Px1 of 1 and Px2 of 2, the line fills row 0 and the highlight fills row 1.
      If SystemMonitor.OsVersionIndex < 4 AndAlso bottom >= mDPI.Px2 Then
        .FillRectangle(Me._highlightBrush, left, thickness, width, thickness)
      End If
    End With
  End Sub

  Private Sub ReleaseBrushes()
    Try
      If Me._highlightBrush IsNot Nothing Then
        Me._highlightBrush.Dispose()
      End If

      If Me._lineBrush IsNot Nothing Then
        Me._lineBrush.Dispose()
      End If
    Finally
      Me._lineBrush = Nothing
      Me._highlightBrush = Nothing
    End Try
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' Same once-only release as HeaderLabel; the base Dispose runs on every call.
    If Threading.Interlocked.Exchange(Me._notDisposed, 0) <> 0 Then
      Me.ReleaseBrushes()
    End If

    MyBase.Dispose(disposing)
  End Sub
End Class

End Namespace
