' Paints a scaled snapshot of the primary monitor with translucent rounded tiles laid over its
' work area, as a preview of a tile layout. InitGraphics captures and scales the snapshot and
' builds a blurred texture from it. CreateState copies the snapshot, draws the tiles of the
' current Layout on the copy and greys the copy when the control is disabled; OnPaint draws that
' copy centred in the control. Two flags decide how much is rebuilt: _dirty covers the tile
' overlay and _dirtyCache covers the snapshot. Layout, size, colour and display events clear them
' so the next paint rebuilds.
Option Explicit On
Option Strict On
Option Infer Off
Option Compare Binary

Imports System
Imports System.Security
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Control
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Controls
Friend NotInheritable Class DesktopPreviewBox
 Inherits Control

 ''' <summary>
 ''' _b is the scaled snapshot, _bg is a blurred texture of it that fills tiles when a custom accent
 ''' is in use, and _si is the finished image that OnPaint draws.
 ''' </summary>
 Private _bg As TextureBrush, _si As Image, _b As Image
 ''' <summary>
 ''' Starts at 1 and is swapped to 0 by Dispose, so the cleanup runs once.
 ''' </summary>
 Private _f As Int32 = 1
 ''' <summary>
 ''' These hold monitor pixels while InitGraphics reads them and preview pixels once it has scaled
 ''' them; the work-area values are what tile percentages are measured against.
 ''' </summary>
 Private _desktopWidth, _desktopHeight As Int32
 Private _desktopX, _desktopY, _desktopAreaWidth, _desktopAreaHeight As Int32
 Private _layout As Int32
 ''' <summary>
 ''' Where the snapshot sits in the control, set in CreateState; OnPaint maps clip coordinates into
 ''' _si through its origin.
 ''' </summary>
 Private r As Rectangle
 ''' <summary>
 ''' _dirty is True while _si matches the tiles and the Enabled state, and _dirtyCache is True while
 ''' the snapshot matches the monitor and control size; clearing either makes the next paint rebuild
 ''' that much. AddedActions records that the SystemMonitor handlers are attached.
 ''' </summary>
 Private _dirty, _dirtyCache, AddedActions As Boolean
 ''' <summary>
 ''' Handlers are kept in fields so the same delegate instances are attached and later removed.
 ''' </summary>
 Private _compositionHandler As SystemMonitor.CompositionChangedEventHandler = New SystemMonitor.CompositionChangedEventHandler(AddressOf OnCompositionChanged)
 Friend _tiles As PreviewTile()

 Friend Const DCP_none As Int32 = &H0I
 ''' <summary>
 ''' Tile flag bits: FlagHideLabel skips the label strip, and FlagLabelBottom puts the strip at the
 ''' bottom of the tile instead of the top.
 ''' </summary>
 Friend Const FlagHideLabel As Int32 = &H1000I
 Friend Const FlagLabelBottom As Int32 = &H20I
 ''' <summary>
 ''' Kind values are passed as a tile's last constructor argument and so end up in PreviewTile.Span.
 ''' </summary>
 Friend Const KindNone As Byte = &H0I
 Friend Const KindLinks As Byte = &H1I
 Friend Const KindDocuments As Byte = &H2I
 Friend Const KindDownloads As Byte = &H3I

 Private _refreshInvoker As MethodInvoker = AddressOf Refresh
 Private _layoutHandler As SystemMonitor.LayoutChangedEventHandler = New SystemMonitor.LayoutChangedEventHandler(AddressOf OnLayoutChanged)
 Private _layoutNamedHandler As SystemMonitor.LayoutNamedChangedEventHandler = New SystemMonitor.LayoutNamedChangedEventHandler(AddressOf OnLayoutNamedChanged)
 Private _transparencyHandler As SystemMonitor.TransparencyChangedEventHandler = New SystemMonitor.TransparencyChangedEventHandler(AddressOf ResetAndRefresh)
 Private _colorSchemeHandler As SystemMonitor.ColorSchemeChangedEventHandler = New SystemMonitor.ColorSchemeChangedEventHandler(AddressOf ResetAndRefresh)

 <DllImport("gdi32.dll", SetLastError:=False, ExactSpelling:=True, PreserveSig:=True, CallingConvention:=CallingConvention.Winapi, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
 <SuppressUnmanagedCodeSecurity>
 Private Shared Function BitBlt(ByVal dst As IntPtr, ByVal dx As Int32, ByVal dy As Int32, ByVal nw As Int32, ByVal nh As Int32, ByVal src As IntPtr, ByVal sx As Int32, ByVal sy As Int32, flg As Int32) As Boolean
 End Function

 Private Sub InitGraphics(ByVal nw As Int32, ByVal nh As Int32)
  Dim sx, sy As Int32
  Dim bmp As Image, g As Graphics
  Dim w, h, x, y, barW, barH, halfW, halfH As Int32
  Dim hDC, screenDC, shellDC As IntPtr
  Dim half As Image
  With SystemMonitor.CurrentLayout.PrimaryMonitor
   x = .Left
   y = .Top
   _desktopX = .WorkLeft
   _desktopY = .WorkTop
   _desktopAreaWidth = .WorkWidth
   _desktopAreaHeight = .WorkHeight
   _desktopWidth = .Width
   _desktopHeight = .Height
   ' Equal widths mean the area outside the work area is a horizontal strip; if the work area
   ' starts at the monitor's top, the strip is at the bottom and sy is its first row. For example,
   ' a 1920 x 1080 monitor with a 1040-row work area at the top gives barH 40 and sy 1040.
   ' Otherwise the strip is vertical and sx is chosen the same way, and the other offset stays 0.
   If (_desktopAreaWidth = _desktopWidth) Then
    barH = _desktopHeight - _desktopAreaHeight
    If (_desktopY = .Top) Then
     sy = _desktopHeight - barH
    Else
     sy = 0
    End If
   Else
    barW = _desktopWidth - _desktopAreaWidth
    If (_desktopX = .Left) Then
     sx = _desktopWidth - barW
    Else
     sx = 0
    End If
   End If
  End With
  bmp = New Bitmap(_desktopWidth, _desktopHeight, Imaging.PixelFormat.Format32bppPArgb)
  Try
   g = Graphics.FromImage(bmp)
   Try
    hDC = g.GetHdc
    If (hDC <> IntPtr.Zero) Then
     Try
      ' The shell's desktop window is copied first to fill the whole bitmap; the screen copy below
      ' is laid over it.
      If ShellLauncher._listViewFound Then
       shellDC = API.GetWindowDC(ShellLauncher._desktopWindow)
       If (shellDC <> IntPtr.Zero) Then
        Try
         BitBlt(hDC, 0, 0, _desktopWidth, _desktopHeight, shellDC, 0, 0, &HCC0020)
        Finally
         API.ReleaseDC(ShellLauncher._desktopWindow, shellDC)
        End Try
       End If
      End If
      screenDC = API.GetWindowDC(IntPtr.Zero)
      If (screenDC <> IntPtr.Zero) Then
       Try
        ' Screen pixels from (sx, sy) onward are copied over the shell image, shifted by the
        ' monitor's origin.
        BitBlt(hDC, sx - x, sy - y, _desktopWidth, _desktopHeight, screenDC, sx, sy, &HCC0020)
       Finally
        API.ReleaseDC(IntPtr.Zero, screenDC)
       End Try
      End If
     Finally
      g.ReleaseHdc(hDC)
     End Try
    End If
   Finally
    g.Dispose()
   End Try
   ' Fits the snapshot within nw x nh while keeping its aspect ratio, and never enlarges it. For
   ' example, 1920 x 1080 into 300 x 200 gives h = 1080 * 300 \ 1920 = 168, which fits, so w =
   ' 300.
   If (_desktopWidth > nw) OrElse (_desktopHeight > nh) Then
    h = (_desktopHeight * nw) \ _desktopWidth
    If (h > nh) Then
     h = nh
     w = (_desktopWidth * nh) \ _desktopHeight
    Else
     w = nw
    End If
   Else
    w = _desktopWidth
    h = _desktopHeight
   End If
   ' The work area is scaled by the same ratios so tile percentages land on the scaled image; with
   ' the example above, a 1040-row work area becomes 1040 * 168 \ 1080 = 161 rows.
   _desktopX = (_desktopX * w) \ _desktopWidth
   _desktopAreaWidth = (_desktopAreaWidth * w) \ _desktopWidth
   _desktopY = (_desktopY * h) \ _desktopHeight
   _desktopAreaHeight = (_desktopAreaHeight * h) \ _desktopHeight
   _desktopWidth = w
   _desktopHeight = h
   _b = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
   g = Graphics.FromImage(_b)
   Try
    g.InterpolationMode = InterpolationMode.HighQualityBicubic
    g.PixelOffsetMode = PixelOffsetMode.HighQuality
    g.CompositingMode = CompositingMode.SourceCopy
    g.DrawImage(bmp, 0, 0, w, h)
   Finally
    g.Dispose()
   End Try
  Finally
   bmp.Dispose()
  End Try
  ' Shrinking to half size with bicubic filtering and stretching back up with bilinear filtering
  ' softens the image; the result backs _bg.
  halfW = w >> 1
  halfH = h >> 1
  bmp = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
  Try
   half = New Bitmap(halfW, halfH, Imaging.PixelFormat.Format32bppPArgb)
   Try
    g = Graphics.FromImage(half)
    Try
     g.InterpolationMode = InterpolationMode.HighQualityBicubic
     g.PixelOffsetMode = PixelOffsetMode.None
     g.CompositingMode = CompositingMode.SourceCopy
     g.DrawImage(_b, 0, 0, halfW, halfH)
    Finally
     g.Dispose()
    End Try
    g = Graphics.FromImage(bmp)
    Try
     g.InterpolationMode = InterpolationMode.HighQualityBilinear
     g.PixelOffsetMode = PixelOffsetMode.None
     g.CompositingMode = CompositingMode.SourceCopy
     g.DrawImage(half, 0, 0, w, h)
    Finally
     g.Dispose()
    End Try
   Finally
    half.Dispose()
   End Try
   ' Clamp stops the texture repeating past the snapshot's edge.
   _bg = New TextureBrush(bmp, WrapMode.Clamp)
  Finally
   bmp.Dispose()
  End Try
 End Sub

 ''' <summary>
 ''' Each layout number selects a fixed tile set whose x, y, width and height are percentages of the
 ''' work area; any number without a case, including the -1 set by the constructor, gets the default
 ''' set. A change clears only _dirty, so the snapshot is reused and just the tiles are redrawn.
 ''' </summary>
 Public Property Layout() As Int32
  Get
   Return _layout
  End Get
  Set(ByVal v As Int32)
   If (_layout <> v) Then
    _layout = v
    Select Case (v)
     Case 1
      _tiles = New PreviewTile() {
       New PreviewTile(Localizer.Translate("Applications"), 0, 2, 2, 22, 30, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("Games"), 0, 27, 2, 22, 30, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("Documents"), 0, 52, 2, 22, 30, DCP_none, KindDocuments),
       New PreviewTile(Localizer.Translate("Downloads"), 0, 76, 2, 22, 30, DCP_none, KindDownloads)
      }
     Case 2
      _tiles = New PreviewTile() {
       New PreviewTile(Localizer.Translate("Applications"), 0, 2, 68, 22, 30, FlagLabelBottom, KindNone),
       New PreviewTile(Localizer.Translate("Games"), 0, 27, 68, 22, 30, FlagLabelBottom, KindNone),
       New PreviewTile(Localizer.Translate("Documents"), 0, 52, 68, 22, 30, FlagLabelBottom, KindDocuments),
       New PreviewTile(Localizer.Translate("Downloads"), 0, 76, 68, 22, 30, FlagLabelBottom, KindDownloads)
      }
     Case 3
      _tiles = New PreviewTile() {
       New PreviewTile(Localizer.Translate("Other"), 0, 78, 2, 20, 40, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("Works"), 0, 78, 44, 20, 54, FlagLabelBottom, KindNone),
       New PreviewTile(Localizer.Translate("Quick access"), 0, 36, 76, 40, 22, DCP_none, KindNone)
      }
     Case 4
      _tiles = New PreviewTile() {
       New PreviewTile(Localizer.Translate("ToDo"), 0, 68, 2, 30, 31, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("In progress"), 0, 68, 35, 30, 31, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("Done"), 0, 68, 68, 30, 31, FlagLabelBottom, KindNone)
      }
     Case 5
      _tiles = New PreviewTile() {
       New PreviewTile(Localizer.Translate("Applications"), 0, 68, 2, 30, 31, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("Games"), 0, 68, 35, 30, 31, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("Quick links"), 0, 68, 68, 30, 31, DCP_none, KindLinks),
       New PreviewTile(Localizer.Translate("Documents"), 0, 37, 2, 30, 31, DCP_none, KindDocuments),
       New PreviewTile(Localizer.Translate("Work"), 0, 37, 35, 30, 31, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("Downloads"), 0, 37, 68, 30, 31, DCP_none, KindDownloads)
      }
     Case Else
      _tiles = New PreviewTile() {
       New PreviewTile(Localizer.Translate("Applications"), 0, 78, 2, 20, 70, DCP_none, KindNone),
       New PreviewTile(Localizer.Translate("Games"), 0, 78, 76, 20, 22, FlagLabelBottom, KindNone),
       New PreviewTile(Localizer.Translate("Documents"), 0, 2, 2, 20, 70, DCP_none, KindDocuments),
       New PreviewTile(Localizer.Translate("Downloads"), 0, 2, 76, 20, 22, FlagLabelBottom, KindDownloads)
      }
    End Select
    _dirty = False
    Invalidate(False)
   End If
  End Set
 End Property

 ''' <summary>
 ''' Sets _dirty first, recaptures the snapshot only when _dirtyCache is False, and always redraws
 ''' the tiles on a fresh clone of _b.
 ''' </summary>
 Private Sub CreateState()
  Dim i As Int32
  _dirty = True
  Dim ipv As New Rectangle, g As Graphics
  Dim rw As Int32 = Width, rh As Int32 = Height
  If Not _dirtyCache Then
   _dirtyCache = True
   If (_b IsNot Nothing) Then _b.Dispose()
   If (_bg IsNot Nothing) Then _bg.Dispose()
   InitGraphics(rw, rh)
   ' Centres the snapshot: a 300 x 200 control holding a 300 x 168 snapshot gives r = (0, 16, 300,
   ' 168).
   ipv.X = (rw - _desktopWidth) >> 1
   ipv.Y = (rh - _desktopHeight) >> 1
   ipv.Width = _desktopWidth
   ipv.Height = _desktopHeight
   r = ipv
  End If
  If (_si IsNot Nothing) Then _si.Dispose()
  _si = CType(_b.Clone, Image)
  Dim cz() As PreviewTile = _tiles, n As Int32 = cz.Length
  If (n > 0) Then
   ' The brushes and string format are shared GraphicsResources objects; each fill with a shared
   ' overlay brush below is wrapped in Monitor.Enter and Monitor.Exit on that brush.
   Dim cs As StringFormat = GraphicsResources.CenteredNoWrapFormat,
       sb1 As Brush = GraphicsResources.WhiteBrush, sb2, sb3 As Brush
   If SystemMonitor.UsesCustomAccent Then
    sb2 = GraphicsResources.DimOverlayBrush : sb3 = GraphicsResources.LightOverlayBrush
   Else
    sb2 = GraphicsResources.SoftShadowBrush : sb3 = GraphicsResources.ShadowBrush
   End If
   g = Graphics.FromImage(_si)
   Try
    g.InterpolationMode = InterpolationMode.NearestNeighbor
    g.SmoothingMode = SmoothingMode.AntiAlias
    g.PixelOffsetMode = PixelOffsetMode.Half
    g.CompositingQuality = CompositingQuality.HighQuality
    g.CompositingMode = CompositingMode.SourceOver
    Dim gp As New GraphicsPath
    Try
     Dim fnt As New Font(SystemMonitor.CaptionFontFamily, mDPI.ScaledFloat12, FontStyle.Regular, GraphicsUnit.Pixel)
     Try
      Dim maxTextH As Int32 = fnt.Height
      Dim n_pw As Int32, z As PreviewTile, bmpStr As Image
      ' The loop relies on the n > 0 check above. gp is reset between tiles so each fill covers
      ' just one tile, and the reset is skipped after the last tile.
      Do
       z = cz(i)
       Select Case z.type
        ' Only type 0 tiles are drawn; other types are passed over.
        Case 0
         ' Multiplication binds tighter than \, so each term is (percent * size) \ 100. For
         ' example, the default Applications tile (78, 2, 20, 70) on a 300 x 161 work area at (0,
         ' 0) gives (234, 3, 60, 112).
         n_pw = (z.PercentWidth * _desktopAreaWidth) \ 100
         ipv.X = _desktopX + z.PercentX * _desktopAreaWidth \ 100
         ipv.Y = _desktopY + z.PercentY * _desktopAreaHeight \ 100
         ipv.Width = n_pw
         ipv.Height = z.PercentHeight * _desktopAreaHeight \ 100
         GraphicsHelpers.AddRoundedRectangle(gp, ipv.X, ipv.Y, ipv.Right, ipv.Bottom, mDPI.ScaledFloat4, mDPI.ScaledFloat2)
         ' With a custom accent the blurred texture is painted first and the overlay brush goes on
         ' top; otherwise only the overlay is painted.
         If SystemMonitor.UsesCustomAccent Then g.FillPath(_bg, gp)
         Monitor.Enter(sb2)
         Try
          g.FillPath(sb2, gp)
         Finally
          Monitor.Exit(sb2)
         End Try
         ' The label strip is one font height tall, at the tile's top or bottom; clipping to it
         ' lets the same rounded path fill just that strip with sb3.
         If ((z.Flags And FlagHideLabel) <> FlagHideLabel) Then
          If ((z.Flags And FlagLabelBottom) = FlagLabelBottom) Then
           ipv.Y = ipv.Bottom - maxTextH
          End If
          ipv.Height = maxTextH
          g.SetClip(ipv)
          Monitor.Enter(sb3)
          Try
           g.FillPath(sb3, gp)
          Finally
           Monitor.Exit(sb3)
          End Try
          g.ResetClip()
          ' The label is rendered to its own image, as wide as the tile, and then drawn into the
          ' strip.
          bmpStr = FontMetricsHelper.RenderBlurredText(z.Label, fnt, n_pw, maxTextH, cs, sb1)
          Try
           g.DrawImage(bmpStr, ipv)
          Finally
           bmpStr.Dispose()
          End Try
         End If
       End Select
       i += 1
       If (i >= n) Then Exit Do
       gp.Reset()
      Loop
     Finally
      fnt.Dispose()
     End Try
    Finally
     gp.Dispose()
    End Try
   Finally
    g.Dispose()
   End Try
  End If
  ' When disabled, the finished image is redrawn onto itself through grayscale attributes, using
  ' SourceCopy so the grey pixels replace the colour ones.
  If Not Enabled Then
   With ipv
    .X = 0 : .Y = 0
    .Width = _desktopWidth
    .Height = _desktopHeight
   End With
   g = Graphics.FromImage(_si)
   Try
    g.InterpolationMode = InterpolationMode.NearestNeighbor
    g.PixelOffsetMode = PixelOffsetMode.None
    g.CompositingQuality = CompositingQuality.HighSpeed
    g.CompositingMode = CompositingMode.SourceCopy
    Dim attrs As Imaging.ImageAttributes = GraphicsResources.GrayscaleImageAttributes
    Monitor.Enter(attrs)
    Try
     g.DrawImage(_si, ipv, 0, 0, ipv.Width, ipv.Height, GraphicsUnit.Pixel, attrs, Nothing, IntPtr.Zero)
    Finally
     Monitor.Exit(attrs)
    End Try
   Finally
    g.Dispose()
   End Try
  End If
  ' Handlers are subscribed on the first build rather than in the constructor; DisposeAllObjects
  ' detaches them.
  If Not AddedActions Then
   AddedActions = True
   AddHandler SystemMonitor.CompositionChanged, _compositionHandler
   AddHandler SystemMonitor.ColorSchemeChanged, _colorSchemeHandler
   AddHandler SystemMonitor.TransparencyChanged, _transparencyHandler
   AddHandler SystemMonitor.LayoutChanged, _layoutHandler
   AddHandler SystemMonitor.LayoutNamedChanged, _layoutNamedHandler
  End If
 End Sub

 Private Sub OnLayoutChanged(p As SystemMonitor.ScreenLayout, r As Int32)
  ResetAndRefresh()
 End Sub

 Private Sub OnLayoutNamedChanged(p As SystemMonitor.ScreenLayout, r As Int32, l As String)
  ResetAndRefresh()
 End Sub

 ''' <summary>
 ''' Clears both flags so the next paint recaptures the snapshot and redraws the tiles. Invoke runs
 ''' Refresh on the control's thread and waits for it, so SystemMonitor events raised on other
 ''' threads can call this.
 ''' </summary>
 Private Sub ResetAndRefresh()
  _dirty = False
  _dirtyCache = False
  Invoke(_refreshInvoker)
 End Sub

 Private Sub OnCompositionChanged(ByVal FD As Boolean)
  ResetAndRefresh()
 End Sub

 ''' <summary>
 ''' Rebuilds state on demand, then copies the clip area out of _si with the source shifted by r's
 ''' origin; clips that miss the snapshot draw nothing.
 ''' </summary>
 Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
  If Not _dirty Then CreateState()
  Dim clRc As Rectangle = e.ClipRectangle
  If clRc.IntersectsWith(r) Then
   With e.Graphics
    .DrawImage(_si, clRc, New Rectangle(clRc.X - r.X, clRc.Y - r.Y, clRc.Width, clRc.Height), GraphicsUnit.Pixel)
   End With
  End If
 End Sub

 Protected Overrides Sub OnEnabledChanged(e As EventArgs)
  ' Enabled changes redraw the tiles; size changes and ResetAndRefresh also recapture the snapshot.
  _dirty = False
  MyBase.OnEnabledChanged(e)
 End Sub

 ''' <summary>
 ''' Clearing both flags makes the next paint rescale the snapshot to the new size.
 ''' </summary>
 Protected Overrides Sub OnSizeChanged(e As EventArgs)
  _dirty = False
  _dirtyCache = False
  MyBase.OnSizeChanged(e)
 End Sub

 Public Sub New()
  MyBase.New()
  SetStyle(ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.ResizeRedraw Or
   ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
  SetStyle(ControlStyles.ContainerControl Or ControlStyles.Selectable, False)
  ' _layout starts at 0, so -1 differs and the setter builds the default tile set.
  Layout = -1
 End Sub

 ''' <summary>
 ''' Detaches the SystemMonitor handlers if they are attached, then disposes the images; any
 ''' exception from disposal is swallowed, and the fields are cleared regardless.
 ''' </summary>
 Private Sub DisposeAllObjects()
  If AddedActions Then
   AddedActions = False
   RemoveHandler SystemMonitor.LayoutNamedChanged, _layoutNamedHandler
   RemoveHandler SystemMonitor.LayoutChanged, _layoutHandler
   RemoveHandler SystemMonitor.TransparencyChanged, AddressOf ResetAndRefresh
   RemoveHandler SystemMonitor.ColorSchemeChanged, AddressOf ResetAndRefresh
   RemoveHandler SystemMonitor.CompositionChanged, _compositionHandler
  End If
  Try
   If (_si IsNot Nothing) Then _si.Dispose()
   If (_b IsNot Nothing) Then _b.Dispose()
   If (_bg IsNot Nothing) Then _bg.Dispose()
  Catch
  Finally
   _b = Nothing
   _bg = Nothing
   _si = Nothing
   _tiles = Nothing
  End Try
 End Sub

 Protected Overrides Sub Dispose(zdi As Boolean)
  ' Exchange returns the old value, so only the first Dispose call sees 1 and runs the cleanup.
  If Interlocked.Exchange(_f, 0) <> 0 Then
   DisposeAllObjects()
  End If
  MyBase.Dispose(zdi)
 End Sub

 ''' <summary>
 ''' One tile, given in percentages of the work area. Type 0 is the only kind CreateState draws,
 ''' Flags holds the label bits, and the last constructor argument is stored in Span.
 ''' </summary>
 Structure PreviewTile
  Friend type As Byte, PercentX As Int32, PercentY As Int32, PercentWidth As Int32, PercentHeight As Int32
  Friend Label As String, Flags As Int32, Span As Byte
  Public Sub New(ByVal caption As String, ByVal tileType As Byte, ByVal x As Int32, ByVal y As Int32,
   ByVal w As Int32, ByVal h As Int32, ByVal options As Int32, Optional ByVal spanValue As Byte = 0)
   Me.type = tileType : Me.Label = caption
   Me.PercentX = x : Me.PercentY = y : Me.PercentWidth = w : Me.PercentHeight = h : Me.Flags = options
   Me.Span = spanValue
  End Sub
 End Structure
End Class
End Namespace
