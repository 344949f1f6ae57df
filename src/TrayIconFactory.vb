' Builds tray and menu glyphs from vector GraphicsPath shapes. InitializePaths creates every
' shared path once and derives the eye's pupil position. It then renders eight icon pairs and six
' coloured dot HBITMAPs, which stay in module fields until DisposeResources frees them. The render
' methods draw on a 32-unit design grid (16 units for CreateSmallKindBitmap) scaled to the
' requested pixel size, and an integer kind picks the glyph. CreateIcon turns those renders into
' large and small icon handles. InitializePaths must run before any render call, because all of
' them read the shared paths.
Option Explicit On
Option Strict On
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Math
Friend Module TrayIconFactory
''' <summary>
''' Horizontal position of the eye's pupil, set once from the tray handle in InitializePaths. It is
''' read both when EyePath is built and when the pupil dot is drawn, so the two always line up.
''' </summary>
Private PupilOffset As Single
#Region "Methods - Shapes"
#Region "Shapes - General"
''' <summary>
''' Shared shapes, built once in InitializePaths and read by every render method. DisposeResources
''' disposes them, so no render call may run before the first or after the second.
''' </summary>
Private PlayPath, FunnelPath, EyePath, LensHandlePath, LensRingPath, ScreenPath, ScreenBasePath As GraphicsPath
#End Region 'Shapes - General
#Region "Shapes - Symbols"
Private CrossPath, QuestionPath, PencilPath, InfoPath, PlusPath, ArrowPath, LinkPath, PadlockPath As GraphicsPath
#End Region 'Shapes - Symbols
#End Region 'Methods - Shapes
#Region "Methods - Hbitmap"
''' <summary>
''' Draws one filled circle of diameter r into a w×h 32-bit bitmap and returns it as a GDI HBITMAP
''' that the caller must release with DeleteObject. The OS version index decides the look. Below 2
''' the bitmap is first cleared to the menu colour. Below 4 the gradient i and outline m are drawn
''' over the flat fill q, so in that range both must be non-null. From 4 up only q is used.
''' </summary>
Private Function CreateColorDotHandle(
                ByVal x As Single,
                ByVal y As Single,
                ByVal w As Int32,
                ByVal h As Int32,
                ByVal r As Single,
                ByVal q As Brush,
                Optional ByVal i As PathGradientBrush = Nothing,
                Optional ByVal m As Pen = Nothing) As IntPtr
    Using b As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(b)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.CompositingQuality = CompositingQuality.HighQuality
            ' Moves the origin so the circle drawn at (0,0) lands at (x,y). Callers pass half the
            ' spare space, which centres the dot.
            g.TranslateTransform(x, y, MatrixOrder.Prepend)
            If SystemMonitor.OsVersionIndex < 2 Then g.Clear(SystemColors.Menu)
            g.FillEllipse(q, 0.0!, 0.0!, r, r)
            If SystemMonitor.OsVersionIndex < 4 Then
                g.FillEllipse(i, 0.0!, 0.0!, r, r)
                g.DrawEllipse(m, 0.0!, 0.0!, r, r)
            End If
        End Using
        ' The bitmap is still alive inside the Using block here. GetHbitmap paints pixels that are
        ' still transparent with TransparentColor, so the returned handle carries that colour
        ' wherever no dot was drawn.
        Return b.GetHbitmap(GraphicsResources.TransparentColor)
    End Using
End Function
#End Region 'Methods - Hbitmap
#Region "Methods - Icon"
''' <summary>
''' Builds a three-figure gear outline in 32-unit grid coordinates, with x up to about 31.3 and y up
''' to 32, and renders it through the path overload of CreateIcon. The path is disposed after both
''' icon sizes are created.
''' </summary>
Private Function CreateGearIcon() As IconHandle
    Using p As New GraphicsPath
        p.AddBezier(7.03!, 3.0!, 9.94!, 8.0!, 5.82!, 13.0!, 0.53!, 12.0!)
        p.AddBezier(0.53!, 12.0!, -0.34!, 15.0!, -0.06!, 19.0!, 1.16!, 22.0!)
        p.AddLine(1.16!, 22.0!, 5.97!, 22.0!)
        p.AddLine(5.97!, 22.0!, 5.97!, 17.0!)
        p.AddBezier(5.97!, 17.0!, 7.34!, 17.0!, 8.63!, 16.0!, 9.72!, 15.0!)
        p.AddLine(9.72!, 15.0!, 13.85!, 17.0!)
        p.AddLine(13.85!, 17.0!, 17.85!, 11.0!)
        p.AddLine(17.85!, 11.0!, 13.72!, 8.0!)
        p.AddBezier(13.72!, 8.0!, 14.1!, 7.0!, 13.92!, 5.0!, 13.72!, 4.0!)
        p.AddLine(13.72!, 4.0!, 17.85!, 1.0!)
        p.AddLine(17.85!, 1.0!, 17.1!, 0.0!)
        p.AddBezier(17.1!, 0.0!, 13.17!, 0.0!, 9.44!, 1.0!, 7.03!, 3.0!)
        ' CloseFigure ends this figure so the next AddLine starts a new one instead of being
        ' joined to this outline by a connecting segment.
        p.CloseFigure()
        '
        p.AddLine(18.85!, 0.0!, 18.03!, 2.0!)
        p.AddLine(18.03!, 2.0!, 20.1!, 3.0!)
        p.AddBezier(20.1!, 3.0!, 19.87!, 4.0!, 20.05!, 4.0!, 20.1!, 5.0!)
        p.AddLine(20.1!, 5.0!, 18.03!, 6.0!)
        p.AddLine(18.03!, 6.0!, 20.03!, 10.0!)
        p.AddLine(20.03!, 10.0!, 22.1!, 9.0!)
        p.AddBezier(22.1!, 9.0!, 22.64!, 9.0!, 23.29!, 9.0!, 23.97!, 10.0!)
        p.AddLine(23.97!, 10.0!, 23.97!, 12.0!)
        p.AddLine(23.97!, 12.0!, 27.97!, 12.0!)
        p.AddLine(27.97!, 12.0!, 27.97!, 10.0!)
        p.AddBezier(27.97!, 10.0!, 28.72!, 9.0!, 29.92!, 9.0!, 30.03!, 8.0!)
        p.AddBezier(30.03!, 8.0!, 29.54!, 7.0!, 28.99!, 7.0!, 28.35!, 6.0!)
        p.AddBezier(28.35!, 6.0!, 25.61!, 9.0!, 21.08!, 5.0!, 23.78!, 2.0!)
        p.AddBezier(23.78!, 2.0!, 22.27!, 1.0!, 20.62!, 1.0!, 18.85!, 0.0!)
        p.CloseFigure()
        '
        p.AddLine(19.97!, 14.0!, 19.97!, 19.0!)
        p.AddBezier(19.97!, 19.0!, 18.61!, 19.0!, 17.3!, 20.0!, 16.22!, 21.0!)
        p.AddLine(16.22!, 21.0!, 12.1!, 19.0!)
        p.AddLine(12.1!, 19.0!, 8.1!, 25.0!)
        p.AddLine(8.1!, 25.0!, 12.22!, 28.0!)
        p.AddBezier(12.22!, 28.0!, 11.91!, 29.0!, 12.0!, 30.0!, 12.1!, 32.0!)
        p.AddBezier(12.1!, 32.0!, 14.29!, 32.0!, 16.23!, 32.0!, 18.28!, 32.0!)
        p.AddBezier(18.28!, 32.0!, 16.44!, 26.0!, 23.9!, 21.0!, 28.41!, 26.0!)
        p.AddBezier(28.41!, 26.0!, 29.71!, 24.0!, 30.68!, 23.0!, 31.28!, 21.0!)
        p.AddBezier(31.28!, 21.0!, 30.29!, 20.0!, 29.16!, 19.0!, 27.97!, 19.0!)
        p.AddLine(27.97!, 19.0!, 27.97!, 14.0!)
        p.CloseFigure()
        Return CreateIcon(p)
    End Using
End Function
#Region "Methods - Icon Structure"
''' <summary>
''' Renders kind c twice through RenderKindBitmap, once at the system icon size and once at the
''' small icon size, and stores the two icon handles in one IconHandle. Each temporary bitmap is
''' disposed as soon as its handle is made.
''' </summary>
Friend Function CreateIcon(ByVal c As Int32) As IconHandle
    Dim i As New IconHandle
    Dim z As Int32 = SystemMonitor.IconSize
    Using z2 As Bitmap = RenderKindBitmap(z, c, False)
        i.LargeHandle = ImageCache(Of Int32).CreateIconHandle(z2, z, z)
    End Using
    ' When both system sizes are equal, no second render is done and both fields refer to the same
    ' handle.
    If z = SystemMonitor.SmallIconSize Then
        i.SmallHandle = i.LargeHandle
    Else
        z = SystemMonitor.SmallIconSize
        Using z2 As Bitmap = RenderKindBitmap(z, c, False)
            i.SmallHandle = ImageCache(Of Int32).CreateIconHandle(z2, z, z)
        End Using
    End If
    Return i
End Function
''' <summary>
''' Same two-size scheme as the kind overload, but it draws the caller's path. The path must use the
''' 32-unit grid that RenderPathBitmap scales from.
''' </summary>
Friend Function CreateIcon(ByVal c As GraphicsPath) As IconHandle
    Dim i As New IconHandle
    Dim z As Int32 = SystemMonitor.IconSize
    Using z2 As Bitmap = RenderPathBitmap(z, c)
        i.LargeHandle = ImageCache(Of Int32).CreateIconHandle(z2, z, z)
    End Using
    If z = SystemMonitor.SmallIconSize Then
        i.SmallHandle = i.LargeHandle
    Else
        z = SystemMonitor.SmallIconSize
        Using z2 As Bitmap = RenderPathBitmap(z, c)
            i.SmallHandle = ImageCache(Of Int32).CreateIconHandle(z2, z, z)
        End Using
    End If
    Return i
End Function
#End Region 'Methods - Icon Structure
#End Region 'Methods - Icon
#Region "Methods - Bitmap"
''' <summary>
''' Draws a flat-coloured glyph on a transparent 16-unit cell for small menu-style images. Its kind
''' numbers are separate from RenderKindBitmap's: 0 draws the link, 1 the plus, 2 the arrow and 3
''' the screen. Any other value leaves the bitmap blank, and swh stays Nothing. The caller owns the
''' returned bitmap.
''' </summary>
Friend Function CreateSmallKindBitmap(ByVal c As Int32) As Bitmap
    Dim swh As SolidBrush = Nothing
    Dim z As New Bitmap(mDPI.Px16, mDPI.Px16, PixelFormat.Format32bppPArgb)
    Try
        Using g As Graphics = Graphics.FromImage(z)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.CompositingQuality = CompositingQuality.HighQuality
            ' Glyph coordinates below are in 16-unit space, and DpiScale maps them onto the Px16
            ' device-pixel bitmap.
            g.ScaleTransform(SystemMonitor.DpiScale, SystemMonitor.DpiScale, MatrixOrder.Prepend)
            '
            Try
                Select Case c
                    Case 0
                        ' LinkPath is about 7 units tall, so shifting it down 3 places it at
                        ' roughly y 3 to 10, near the middle of the 16-unit cell.
                        g.TranslateTransform(0.0!, 3.0!, MatrixOrder.Prepend)
                        swh = New SolidBrush(Color.FromArgb(-9789517))
                        g.FillPath(swh, LinkPath)
                    Case 1
                        swh = New SolidBrush(Color.FromArgb(-8934101))
                        g.FillPath(swh, PlusPath)
                    Case 2
                        ' The 13-unit arrow is centred in the 16-unit cell: 1.5 units, scaled by DpiScale.
                        g.TranslateTransform(0.0!, 1.5!, MatrixOrder.Prepend)
                        swh = New SolidBrush(Color.FromArgb(-12216367))
                        g.FillPath(swh, ArrowPath)
                    Case 3
                        ' ScreenPath plus its base spans 20×20 units, and 0.8 shrinks that to
                        ' 16×16 so it fills the cell.
                        g.ScaleTransform(0.8!, 0.8!, MatrixOrder.Prepend)
                        swh = New SolidBrush(Color.FromArgb(-14342875))
                        g.FillPath(swh, ScreenPath)
                        g.FillPath(swh, ScreenBasePath)
                End Select
            Finally
                ' The brush is made per call, so it is disposed here even when a fill throws.
                If (swh IsNot Nothing) Then swh.Dispose()
            End Try
        End Using
    Catch
        z.Dispose()
        Throw
    End Try
    Return z
End Function
''' <summary>
''' Renders path p in white over the overlay-coloured circle on a w×w bitmap. This is the same
''' background step RenderKindBitmap uses, but the path is drawn without any offset, so p must
''' already be placed within the 32-unit grid.
''' </summary>
Friend Function RenderPathBitmap(ByVal w As Int32, ByVal p As GraphicsPath) As Bitmap
    Dim swh As Brush = GraphicsResources.OverlayBrush
    Dim z As New Bitmap(w, w, PixelFormat.Format32bppArgb)
    Try
        Using g As Graphics = Graphics.FromImage(z)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            ' 32 is required because brushes break with scaling given small sizes:
            If (w <> 32) Then
                ' For example, w = 16 gives f = 0.5, so the 32-unit circle below exactly fills the
                ' 16-pixel bitmap.
                Dim f As Single = w / 32.0!
                g.ScaleTransform(f, f, MatrixOrder.Prepend)
            End If
            ' Drawing is here to prep the bitmap for transparency // SmoothingMode does not seem to work consistently.
            g.CompositingMode = CompositingMode.SourceCopy
            ' The brushes come from GraphicsResources and are shared. Locking each one while it
            ' fills keeps two threads from using the same brush at once.
            SyncLock swh
                g.FillEllipse(swh, 0.0!, 0.0!, 32.0!, 32.0!)
            End SyncLock
            g.CompositingMode = CompositingMode.SourceOver
            swh = GraphicsResources.WhiteBrush
            SyncLock swh
                g.FillPath(swh, p)
            End SyncLock
        End Using
    Catch
        z.Dispose()
        Throw
    End Try
    Return z
End Function
''' <summary>
''' Draws the kind c glyph in white inside a coloured circle on a w×w transparent bitmap, all in
''' 32-unit grid coordinates scaled to w. Kinds 0 to 13 each have a case; any other value leaves
''' only the circle. Setting qc swaps the background to SlateBrush, but only for kind 9. The caller
''' owns the result.
''' </summary>
Friend Function RenderKindBitmap(ByVal w As Int32,
                   ByVal c As Int32,
                   Optional ByVal qc As Boolean = False) As Bitmap
    Dim swh As Brush
    Dim z As New Bitmap(w, w, PixelFormat.Format32bppArgb)
    Try
        Using g As Graphics = Graphics.FromImage(z)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            ' 32 is required because brushes break with scaling given small sizes:
            If (w <> 32) Then
                Dim f As Single = w / 32.0!
                g.ScaleTransform(f, f, MatrixOrder.Prepend)
            End If
            ' Drawing is here to prep the bitmap for transparency // SmoothingMode does not seem to work consistently.
            g.CompositingMode = CompositingMode.SourceCopy
            ' The qc flag changes nothing for kinds other than 9: those always get the overlay
            ' brush.
            If (qc AndAlso (c = 9)) Then swh = GraphicsResources.SlateBrush Else swh = GraphicsResources.OverlayBrush
            SyncLock swh
                g.FillEllipse(swh, 0.0!, 0.0!, 32.0!, 32.0!)
            End SyncLock
            ' Back to normal blending so the white glyph is alpha-blended over the circle instead
            ' of replacing its pixels.
            g.CompositingMode = CompositingMode.SourceOver
            swh = GraphicsResources.WhiteBrush
            SyncLock swh
                ' Each case moves the origin so that glyph's native bounds sit roughly centred in
                ' the 32-unit circle. For example, the cross is 15 units wide, so translating by
                ' 8.5 makes it span 8.5 to 23.5, centred on 16.
                Select Case (c)
                    Case 13
                        ' The eye is 24×16, so it spans x 4 to 28 and y 4 to 20. The 4-unit dot
                        ' sits in the upper right quarter of the 8-unit pupil hole at PupilOffset.
                        g.TranslateTransform(4.0!, 4.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, EyePath)
                        g.FillEllipse(swh, PupilOffset + 4.0!, 4.0!, 4.0!, 4.0!)
                    Case 5
                        g.TranslateTransform(7.0!, 9.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, FunnelPath)
                    Case 2
                        ' The play triangle is 12×14, so at (12, 9) it covers x 12 to 24 and y 9
                        ' to 23.
                        g.TranslateTransform(12.0!, 9.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, PlayPath)
                    Case 3
                        g.FillRectangle(swh, 10.0!, 10.0!, 12.0!, 12.0!)
                    Case 4
                        g.TranslateTransform(8.0!, 8.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, LensHandlePath)
                        g.FillPath(swh, LensRingPath)
                    Case 6
                        g.TranslateTransform(6.0!, 8.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, ScreenPath)
                        g.FillPath(swh, ScreenBasePath)
                    Case 7
                        g.TranslateTransform(12.5!, 9.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, QuestionPath)
                    Case 0
                        g.TranslateTransform(8.5!, 8.5!, MatrixOrder.Prepend)
                        g.FillPath(swh, CrossPath)
                    Case 8
                        g.TranslateTransform(8.0!, 8.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, PencilPath)
                    Case 9
                        ' InfoPath is 28 units across, so a 2-unit shift centres it from 2 to 30
                        ' within the 32 circle.
                        g.TranslateTransform(2.0!, 2.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, InfoPath)
                    Case 12 ' Padlock
                        g.TranslateTransform(6.0!, 4.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, PadlockPath)
                    Case 1 '  ellipsis
                        g.FillEllipse(swh, 5.0!, 14.0!, 5.0!, 5.0!)
                        g.FillEllipse(swh, 13.0!, 14.0!, 5.0!, 5.0!)
                        g.FillEllipse(swh, 21.0!, 14.0!, 5.0!, 5.0!)
                    Case 11
                        ' With Prepend the translate is applied to the points first, then the 1.5
                        ' scale. The roughly 16×7 link therefore lands at x 3 to 27 and y 10.5 to
                        ' 21.
                        g.ScaleTransform(1.5!, 1.5!, MatrixOrder.Prepend)
                        g.TranslateTransform(2.0!, 7.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, LinkPath)
                    Case 10
                        g.TranslateTransform(8.0!, 8.0!, MatrixOrder.Prepend)
                        g.FillPath(swh, PlusPath)
                End Select
            End SyncLock
        End Using
    Catch
        z.Dispose()
        Throw
    End Try
    Return z
End Function
''' <summary>
''' Draws the kind c glyph alone with the caller's brush z on a transparent w×h bitmap. Each glyph
''' is stretched so its native bounds fill the bitmap, which may distort its shape when w and h
''' differ in ratio. Kinds 10 and 11, or any unlisted value, leave the bitmap empty. Unlike the
''' other render methods it takes no lock on z.
''' </summary>
Friend Function RenderScaledKindBitmap(ByVal w As Int32,
                    ByVal h As Int32,
                    ByVal c As Int32,
                    ByVal z As Brush) As Bitmap
    Dim b As New Bitmap(w, h, PixelFormat.Format32bppPArgb)
    Try
        Using g As Graphics = Graphics.FromImage(b)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            ' Each scale is the requested size divided by that glyph's own extent. For example,
            ' the play triangle is 12×14, so w = 24 and h = 28 give a scale of 2 on both axes.
            Select Case c
                Case 13
                    ' The eye path is 24×16 and drawn untranslated here. The pupil dot uses the
                    ' same PupilOffset the path was built with, so it stays inside the pupil hole.
                    g.ScaleTransform(w / 24.0!, h / 16.0!)
                    g.FillPath(z, EyePath)
                    g.FillEllipse(z, PupilOffset + 4.0!, 4.0!, 4.0!, 4.0!)
                Case 5
                    g.ScaleTransform(w / 18.0!, h / 16.0!)
                    g.FillPath(z, FunnelPath)
                Case 2
                    g.ScaleTransform(w / 12.0!, h / 14.0!)
                    g.FillPath(z, PlayPath)
                Case 3
                    g.ScaleTransform(w / 12.0!, h / 12.0!)
                    g.FillRectangle(z, 0.0!, 0.0!, 12.0!, 12.0!)
                Case 4
                    g.ScaleTransform(w / 16.0!, h / 17.0!)
                    g.FillPath(z, LensHandlePath)
                    g.FillPath(z, LensRingPath)
                Case 6
                    g.ScaleTransform(w / 20.0!, h / 20.0!)
                    g.FillPath(z, ScreenPath)
                    g.FillPath(z, ScreenBasePath)
                Case 7
                    g.ScaleTransform(w / 7.0!, h / 15.0!)
                    g.FillPath(z, QuestionPath)
                Case 0
                    g.ScaleTransform(w / 15.0!, h / 15.0!)
                    g.FillPath(z, CrossPath)
                Case 1 '  ellipsis
                    ' Three 5-unit dots at x 0, 8 and 16 span 21×5 units in total, which is why
                    ' those are the divisors.
                    g.ScaleTransform(w / 21.0!, h / 5.0!)
                    g.FillEllipse(z, 0.0!, 0.0!, 5.0!, 5.0!)
                    g.FillEllipse(z, 8.0!, 0.0!, 5.0!, 5.0!)
                    g.FillEllipse(z, 16.0!, 0.0!, 5.0!, 5.0!)
                Case 8
                    g.ScaleTransform(w / 15.0!, h / 15.0!)
                    g.FillPath(z, PencilPath)
                Case 9
                    g.ScaleTransform(w / 28.0!, h / 28.0!)
                    g.FillPath(z, InfoPath)
                Case 12 '  padlock
                    g.ScaleTransform(w / 20.0!, h / 22.0!)
                    g.FillPath(z, PadlockPath)
            End Select
        End Using
    Catch
        b.Dispose()
        Throw
    End Try
    Return b
End Function
#End Region 'Methods - Bitmap
#Region "Methods - Initilaze & Disposal"
''' <summary>
''' Releases everything InitializePaths created. It disposes the shared paths and the IconHandle
''' fields, and deletes the six GDI dot bitmaps. Null and zero fields are skipped. The fields are
''' not cleared afterwards.
''' </summary>
Friend Sub DisposeResources()
    Dim k As IntPtr
    Dim b As IDisposable
    b = FunnelPath : If (b IsNot Nothing) Then b.Dispose()
    b = PlayPath : If (b IsNot Nothing) Then b.Dispose()
    b = EyePath : If (b IsNot Nothing) Then b.Dispose()
    b = LensHandlePath : If (b IsNot Nothing) Then b.Dispose()
    b = LensRingPath : If (b IsNot Nothing) Then b.Dispose()
    b = ScreenPath : If (b IsNot Nothing) Then b.Dispose()
    b = ScreenBasePath : If (b IsNot Nothing) Then b.Dispose()
    b = CrossPath : If (b IsNot Nothing) Then b.Dispose()
    b = QuestionPath : If (b IsNot Nothing) Then b.Dispose()
    b = PencilPath : If (b IsNot Nothing) Then b.Dispose()
    b = InfoPath : If (b IsNot Nothing) Then b.Dispose()
    b = PlusPath : If (b IsNot Nothing) Then b.Dispose()
    b = ArrowPath : If (b IsNot Nothing) Then b.Dispose()
    b = LinkPath : If (b IsNot Nothing) Then b.Dispose()
    b = PadlockPath : If (b IsNot Nothing) Then b.Dispose()
    '
    b = PinIcon : If (b IsNot Nothing) Then b.Dispose()
    b = FlagIcon : If (b IsNot Nothing) Then b.Dispose()
    b = DiscIcon : If (b IsNot Nothing) Then b.Dispose()
    b = RefreshIcon : If (b IsNot Nothing) Then b.Dispose()
    b = OrbitIcon : If (b IsNot Nothing) Then b.Dispose()
    b = GearIcon : If (b IsNot Nothing) Then b.Dispose()
    b = LockIcon : If (b IsNot Nothing) Then b.Dispose()
    b = RingDotIcon : If (b IsNot Nothing) Then b.Dispose()
    ' The colour dot handles are raw HBITMAPs from GetHbitmap, so they are freed with DeleteObject
    ' rather than Dispose.
    k = ColorHandleA : If (IntPtr.Zero <> k) Then API.DeleteObject(k)
    k = ColorHandleB : If (IntPtr.Zero <> k) Then API.DeleteObject(k)
    k = ColorHandleC : If (IntPtr.Zero <> k) Then API.DeleteObject(k)
    k = ColorHandleD : If (IntPtr.Zero <> k) Then API.DeleteObject(k)
    k = ColorHandleE : If (IntPtr.Zero <> k) Then API.DeleteObject(k)
    k = ColorHandleF : If (IntPtr.Zero <> k) Then API.DeleteObject(k)
End Sub
''' <summary>
''' One-time setup. It computes PupilOffset, builds all shared paths, renders the eight IconHandle
''' fields, then creates the six colour dot bitmaps. The order matters: PupilOffset must exist
''' before EyePath is built, and the paths must exist before any CreateIcon call renders them.
''' </summary>
Friend Sub InitializePaths()
    ' Abs of the tray handle value Mod 8 is 0 to 7, so the offset is 4 to 11. For example, a
    ' handle value of 419 gives 419 Mod 8 = 3, so the offset is 7. Even at 11, the 8-wide pupil
    ' ends at 19, inside the 24-wide eye.
    PupilOffset = 4L + Abs(Startup.IconTray.ToInt64() Mod 8L)
    PlayPath = New GraphicsPath
    With PlayPath
        ' Consecutive AddLine calls in one figure are joined, so this becomes the triangle (0,14),
        ' (12,7), (0,0) once (12,7) is connected to (0,0).
        .AddLine(0.0!, 14.0!, 12.0!, 7.0!)
        .AddLine(0.0!, 0.0!, 0.0!, 14.0!)
        .CloseFigure()
    End With
    FunnelPath = New GraphicsPath
    With FunnelPath
        ' The joins between these lines yield the five-point funnel (0,0), (7,10), (11,16),
        ' (11,10), (18,0).
        .AddLine(0.0!, 0.0!, 7.0!, 10.0!)
        .AddLine(11.0!, 16.0!, 11.0!, 10.0!)
        .AddLine(18.0!, 0.0!, 0.0!, 0.0!)
        .CloseFigure()
    End With
    EyePath = New GraphicsPath
    With EyePath
        ' Under the path's default alternate fill, the inner ellipse is drawn as a hole, which
        ' leaves the pupil empty.
        .AddEllipse(0.0!, 0.0!, 24.0!, 16.0!)
        .AddEllipse(PupilOffset, 4.0!, 8.0!, 8.0!)
    End With
    LensHandlePath = New GraphicsPath
    With LensHandlePath
        ' The handle is a slanted bar from about (6,9) to (0,17) whose lower end is rounded by the
        ' Bezier. It is drawn together with LensRingPath.
        .AddLine(6.0!, 9.0!, 8.0!, 11.0!)
        .AddLine(8.0!, 11.0!, 2.0!, 17.0!)
        .AddBezier(2.0!, 17.0!, 1.0!, 17.0!, 0.0!, 16.0!, 0.0!, 15.0!)
        .AddLine(0.0!, 15.0!, 6.0!, 9.0!)
    End With
    LensRingPath = New GraphicsPath
    With LensRingPath
        ' The 8-unit ellipse inside the 12-unit one becomes a hole, giving a ring 2 units thick.
        .AddEllipse(4.0!, 0.0!, 12.0!, 12.0!)
        .AddEllipse(6.0!, 2.0!, 8.0!, 8.0!)
    End With
    ScreenPath = New GraphicsPath
    With ScreenPath
        ' The monitor outline is 20 units wide and 12 tall with a 2-unit stem down to y 15. The
        ' lines from (10,2) onward stay in the same figure, because no CloseFigure comes first.
        .AddLine(0.0!, 0.0!, 0.0!, 12.0!)
        .AddLine(0.0!, 12.0!, 9.0!, 12.0!)
        .AddLine(9.0!, 12.0!, 9.0!, 15.0!)
        .AddLine(9.0!, 15.0!, 11.0!, 15.0!)
        .AddLine(11.0!, 15.0!, 11.0!, 12.0!)
        .AddLine(11.0!, 12.0!, 20.0!, 12.0!)
        .AddLine(20.0!, 0.0!, 0.0!, 0.0!)
        .AddLine(10.0!, 2.0!, 10.0!, 7.0!)
        .AddLine(10.0!, 7.0!, 18.0!, 7.0!)
        .AddLine(18.0!, 7.0!, 18.0!, 5.0!)
        .AddLine(18.0!, 5.0!, 12.0!, 5.0!)
        .AddLine(12.0!, 5.0!, 12.0!, 2.0!)
        .AddLine(12.0!, 2.0!, 10.0!, 2.0!)
    End With
    ScreenBasePath = New GraphicsPath
    With ScreenBasePath
        ' A 6-unit disc centred on x 10, overlapping the stem end at y 14 to 20.
        .AddEllipse(7.0!, 14.0!, 6.0!, 6.0!)
    End With
    CrossPath = New GraphicsPath
    With CrossPath
        ' A 15×15 plus with arms 3 units thick (6 to 9). The gaps between AddLine calls are closed
        ' by automatic joins.
        .AddLine(0.0!, 6.0!, 0.0!, 9.0!)
        .AddLine(0.0!, 9.0!, 6.0!, 9.0!)
        .AddLine(6.0!, 15.0!, 9.0!, 15.0!)
        .AddLine(9.0!, 15.0!, 9.0!, 9.0!)
        .AddLine(9.0!, 9.0!, 15.0!, 9.0!)
        .AddLine(15.0!, 6.0!, 9.0!, 6.0!)
        .AddLine(9.0!, 6.0!, 9.0!, 0.0!)
        .AddLine(9.0!, 0.0!, 6.0!, 0.0!)
        .AddLine(6.0!, 0.0!, 6.0!, 6.0!)
        .AddLine(6.0!, 6.0!, 0.0!, 6.0!)
    End With
    QuestionPath = New GraphicsPath
    With QuestionPath
        ' Six Beziers trace the hook of a question mark about 7 units wide. The separate 3-unit
        ' ellipse below it, at y 12 to 15, is the dot.
        .AddBezier(1.594!, 9.281!, 1.72!, 10.31!, 3.09!, 9.91!, 3.563!, 9.562!)
        .AddBezier(3.563!, 9.562!, 2.91!, 6.09!, 6.0!, 7.81!, 6.938!, 4.312!)
        .AddBezier(6.938!, 4.312!, 7.59!, 0.25!, 2.31!, -1.81!, 0.0!, 1.937!)
        .AddBezier(0.0!, 1.937!, 0.38!, 2.78!, 1.0!, 3.59!, 1.75!, 2.656!)
        .AddBezier(1.75!, 2.656!, 3.06!, 1.09!, 5.19!, 1.84!, 5.094!, 3.968!)
        .AddBezier(5.094!, 3.968!, 4.84!, 5.84!, 1.34!, 5.0!, 1.594!, 9.281!)
        .CloseFigure()
        .AddEllipse(1.5!, 12.0!, 3.0!, 3.0!)
    End With
    PencilPath = New GraphicsPath
    With PencilPath
        ' A diagonal pencil body from (0,5) to (15,15). The small tip triangle from (10.5,14) is
        ' appended without CloseFigure, so it joins the same figure.
        .AddLine(0.0!, 5.0!, 10.0!, 15.0!)
        .AddLine(10.0!, 15.0!, 15.0!, 15.0!)
        .AddLine(15.0!, 15.0!, 15.0!, 10.0!)
        .AddLine(15.0!, 10.0!, 5.0!, 0.0!)
        .AddLine(5.0!, 0.0!, 0.0!, 5.0!)
        .AddLine(10.5!, 14.0!, 14.0!, 14.0!)
        .AddLine(14.0!, 14.0!, 14.0!, 10.5!)
        .AddLine(14.0!, 10.5!, 10.5!, 14.0!)
    End With
    InfoPath = New GraphicsPath
    With InfoPath
        ' Two concentric ellipses of 24 and 28 units form a 2-unit ring. The next two closed
        ' figures are the 4×4 dot and the 4×10 bar inside it.
        .AddEllipse(2.0!, 2.0!, 24.0!, 24.0!)
        .AddEllipse(0.0!, 0.0!, 28.0!, 28.0!)
        .CloseFigure()
        .AddLine(12.0!, 6.0!, 16.0!, 6.0!)
        .AddLine(16.0!, 6.0!, 16.0!, 10.0!)
        .AddLine(16.0!, 10.0!, 12.0!, 10.0!)
        .AddLine(12.0!, 10.0!, 12.0!, 6.0!)
        .CloseFigure()
        .AddLine(12.0!, 12.0!, 16.0!, 12.0!)
        .AddLine(16.0!, 12.0!, 16.0!, 22.0!)
        .AddLine(16.0!, 22.0!, 12.0!, 22.0!)
        .AddLine(12.0!, 22.0!, 12.0!, 12.0!)
    End With
    PlusPath = New GraphicsPath
    With PlusPath
        ' A 16×16 plus with arms 4 units thick (6 to 10), closed into one figure.
        .AddLine(0.0!, 10.0!, 6.0!, 10.0!)
        .AddLine(6.0!, 10.0!, 6.0!, 16.0!)
        .AddLine(6.0!, 16.0!, 10.0!, 16.0!)
        .AddLine(10.0!, 16.0!, 10.0!, 10.0!)
        .AddLine(10.0!, 10.0!, 16.0!, 10.0!)
        .AddLine(16.0!, 10.0!, 16.0!, 6.0!)
        .AddLine(16.0!, 6.0!, 10.0!, 6.0!)
        .AddLine(10.0!, 6.0!, 10.0!, 0.0!)
        .AddLine(10.0!, 0.0!, 6.0!, 0.0!)
        .AddLine(6.0!, 0.0!, 6.0!, 6.0!)
        .AddLine(6.0!, 6.0!, 0.0!, 6.0!)
        .CloseFigure()
    End With
    PadlockPath = New GraphicsPath
    With PadlockPath
        ' Three closed figures make up the padlock: the 20×22 body with its arched shackle, the
        ' shackle's inner cut-out, and the keyhole. Under alternate fill, the second and third
        ' become holes.
        .AddBezier(10.0!, 0.0!, 5.58!, 0.0!, 2.0!, 3.0!, 2.0!, 8.0!)
        .AddLine(2.0!, 8.0!, 2.0!, 10.0!)
        .AddLine(2.0!, 10.0!, 0.0!, 10.0!)
        .AddLine(0.0!, 10.0!, 0.0!, 22.0!)
        .AddLine(0.0!, 22.0!, 20.0!, 22.0!)
        .AddLine(20.0!, 22.0!, 20.0!, 10.0!)
        .AddLine(20.0!, 10.0!, 18.0!, 10.0!)
        .AddLine(18.0!, 10.0!, 18.0!, 8.0!)
        .AddBezier(18.0!, 8.0!, 18.0!, 3.0!, 14.42!, 0.0!, 10.0!, 0.0!)
        .CloseFigure()
        .AddBezier(10.0!, 4.0!, 12.21!, 4.0!, 14.0!, 6.0!, 14.0!, 8.0!)
        .AddLine(14.0!, 8.0!, 14.0!, 10.0!)
        .AddLine(14.0!, 10.0!, 6.0!, 10.0!)
        .AddLine(6.0!, 10.0!, 6.0!, 8.0!)
        .AddBezier(6.0!, 8.0!, 6.0!, 6.0!, 7.79!, 4.0!, 10.0!, 4.0!)
        .CloseFigure()
        .AddBezier(10.0!, 12.0!, 11.1!, 12.0!, 12.0!, 13.0!, 12.0!, 14.0!)
        .AddBezier(12.0!, 14.0!, 12.0!, 15.0!, 11.71!, 15.0!, 11.25!, 16.0!)
        .AddLine(11.25!, 16.0!, 12.0!, 20.0!)
        .AddLine(12.0!, 20.0!, 8.0!, 20.0!)
        .AddLine(8.0!, 20.0!, 8.75!, 16.0!)
        .AddBezier(8.75!, 16.0!, 8.29!, 15.0!, 8.0!, 15.0!, 8.0!, 14.0!)
        .AddBezier(8.0!, 14.0!, 8.0!, 13.0!, 8.9!, 12.0!, 10.0!, 12.0!)
        .CloseFigure()
    End With
    ArrowPath = New GraphicsPath
    With ArrowPath
        ' A right-pointing arrow 16 units long and 13 tall: a 5-unit shaft from y 4 to 9 and a
        ' head from x 9 to 16.
        .AddLine(0.0!, 4.0!, 9.0!, 4.0!)
        .AddLine(9.0!, 4.0!, 9.0!, 0.0!)
        .AddLine(9.0!, 0.0!, 16.0!, 6.0!)
        .AddLine(16.0!, 6.0!, 9.0!, 13.0!)
        .AddLine(9.0!, 13.0!, 9.0!, 9.0!)
        .AddLine(9.0!, 9.0!, 0.0!, 9.0!)
        .CloseFigure()
    End With
    LinkPath = New GraphicsPath
    With LinkPath
        ' The outer outline of two joined chain loops, about 16×7 units, followed by three closed
        ' inner figures that alternate fill turns into openings.
        .AddBezier(4.58!, 0.0!, 3.93!, 0.0!, 3.29!, 0.0!, 2.8!, 1.0!)
        .AddLine(2.8!, 1.0!, 0.73!, 3.0!)
        .AddBezier(0.73!, 3.0!, -0.26!, 4.0!, -0.24!, 5.0!, 0.77!, 6.0!)
        .AddBezier(0.77!, 6.0!, 1.77!, 7.0!, 3.37!, 7.0!, 4.36!, 6.0!)
        .AddLine(4.36!, 6.0!, 5.8!, 5.0!)
        .AddLine(5.8!, 5.0!, 7.3!, 6.0!)
        .AddBezier(7.3!, 6.0!, 8.1!, 7.0!, 9.28!, 7.0!, 10.23!, 7.0!)
        .AddBezier(10.23!, 7.0!, 11.2!, 7.0!, 12.4!, 7.0!, 13.2!, 6.0!)
        .AddLine(13.2!, 6.0!, 15.27!, 4.0!)
        .AddBezier(15.27!, 4.0!, 16.26!, 3.0!, 16.24!, 2.0!, 15.23!, 1.0!)
        .AddBezier(15.23!, 1.0!, 14.23!, 0.0!, 12.63!, 0.0!, 11.64!, 1.0!)
        .AddLine(11.64!, 1.0!, 10.27!, 2.0!)
        .AddLine(10.27!, 2.0!, 8.83!, 1.0!)
        .AddBezier(8.83!, 1.0!, 8.01!, 0.0!, 6.79!, 0.0!, 5.83!, 0.0!)
        .AddBezier(5.83!, 0.0!, 5.44!, 0.0!, 5.01!, 0.0!, 4.58!, 0.0!)
        .CloseFigure()
        .AddBezier(4.73!, 2.0!, 4.39!, 2.0!, 4.4!, 3.0!, 4.83!, 4.0!)
        .AddLine(4.83!, 4.0!, 3.45!, 5.0!)
        .AddBezier(3.45!, 5.0!, 2.96!, 6.0!, 2.23!, 6.0!, 1.8!, 5.0!)
        .AddBezier(1.8!, 5.0!, 1.37!, 5.0!, 1.39!, 4.0!, 1.89!, 4.0!)
        .AddLine(1.89!, 4.0!, 3.7!, 2.0!)
        .AddBezier(3.7!, 2.0!, 3.98!, 2.0!, 4.49!, 1.0!, 4.73!, 2.0!)
        .CloseFigure()
        .AddLine(7.92!, 2.0!, 9.27!, 3.0!)
        .AddBezier(9.27!, 3.0!, 8.78!, 4.0!, 8.74!, 5.0!, 9.11!, 6.0!)
        .AddBezier(9.11!, 6.0!, 8.25!, 6.0!, 7.51!, 5.0!, 6.77!, 4.0!)
        .AddBezier(6.77!, 4.0!, 7.19!, 3.0!, 7.26!, 2.0!, 6.92!, 2.0!)
        .AddBezier(6.92!, 2.0!, 7.4!, 1.0!, 7.68!, 2.0!, 7.92!, 2.0!)
        .CloseFigure()
        .AddBezier(14.23!, 2.0!, 14.66!, 2.0!, 14.61!, 3.0!, 14.11!, 3.0!)
        .AddLine(14.11!, 3.0!, 12.3!, 5.0!)
        .AddBezier(12.3!, 5.0!, 12.03!, 6.0!, 11.71!, 6.0!, 11.39!, 6.0!)
        .AddBezier(11.39!, 6.0!, 11.75!, 5.0!, 11.7!, 4.0!, 11.23!, 3.0!)
        .AddLine(11.23!, 3.0!, 12.55!, 2.0!)
        .AddBezier(12.55!, 2.0!, 12.57!, 2.0!, 13.55!, 1.0!, 14.23!, 2.0!)
        .CloseFigure()
    End With
    ' These calls render the new paths, which is why they must follow all the path construction
    ' above.
    PinIcon = CreateIcon(2)
    RingDotIcon = CreateIcon(KindRing)
    FlagIcon = CreateIcon(5)
    DiscIcon = CreateIcon(6)
    RefreshIcon = CreateIcon(8)
    OrbitIcon = CreateIcon(4)
    LockIcon = CreateIcon(KindBag)
    GearIcon = CreateGearIcon()
    Dim dotPen As Pen = Nothing
    Dim dotHeight, dotWidth As Int32
    Dim glow As PathGradientBrush = Nothing
    Dim center As PointF
    Dim diameter As Single
    ' Dot diameter and gradient centre depend on the OS version index. From 4 up the centre is
    ' left unset, because no gradient is built in that range.
    Dim version As Int32 = SystemMonitor.OsVersionIndex
    If version < 2 Then
        diameter = mDPI.ScaledFloat9
        center = New PointF(mDPI.ScaledFloat8, mDPI.UnitFloat)
    ElseIf version < 4 Then
        diameter = mDPI.ScaledFloat8
        center = New PointF(mDPI.ScaledFloat7, mDPI.UnitFloat)
    Else
        diameter = mDPI.ScaledFloat6
    End If
    ' Two system metrics supply the bitmap width and height that every colour dot is drawn into.
    dotWidth = API.GetSystemMetrics(71)
    dotHeight = API.GetSystemMetrics(72)
    ' Half the spare space on each axis centres the circle. For example, a 16-pixel width and a
    ' 9-pixel diameter give an offset of 3.5.
    Dim offsetX As Single = (dotWidth - diameter) * 0.5!
    Dim offsetY As Single = (dotHeight - diameter) * 0.5!
    Try
        ' Matches the version test in CreateColorDotHandle: the glow brush and outline pen are
        ' created only in the range where that method draws with them.
        If SystemMonitor.OsVersionIndex < 4 Then
            Using p As New GraphicsPath
                p.AddEllipse(0.0!, 0.0!, diameter, diameter)
                glow = New PathGradientBrush(p)
            End Using
            glow.CenterColor = GraphicsResources.WhiteColor
            glow.SurroundColors = GraphicsResources.PaletteColors
            glow.CenterPoint = center
            dotPen = New Pen(Color.FromArgb(1006632960), mDPI.BasePx)
        End If
        ColorHandleA = CreateColorDotHandle(offsetX, offsetY, dotWidth, dotHeight, diameter, GraphicsResources.RedTintBrush, glow, dotPen)
        ColorHandleB = CreateColorDotHandle(offsetX, offsetY, dotWidth, dotHeight, diameter, GraphicsResources.GreenTintBrush, glow, dotPen)
        ColorHandleC = CreateColorDotHandle(offsetX, offsetY, dotWidth, dotHeight, diameter, GraphicsResources.OrangeTintBrush, glow, dotPen)
        ColorHandleD = CreateColorDotHandle(offsetX, offsetY, dotWidth, dotHeight, diameter, GraphicsResources.YellowTintBrush, glow, dotPen)
        ColorHandleE = CreateColorDotHandle(offsetX, offsetY, dotWidth, dotHeight, diameter, GraphicsResources.CreamTintBrush, glow, dotPen)
        ColorHandleF = CreateColorDotHandle(offsetX, offsetY, dotWidth, dotHeight, diameter, GraphicsResources.BlueTintBrush, glow, dotPen)
    Finally
        If (dotPen IsNot Nothing) Then dotPen.Dispose()
        If (glow IsNot Nothing) Then glow.Dispose()
    End Try
End Sub
#End Region 'Methods - Initilaze & Disposal
#Region "Properties - Resource GDI Objects"
''' <summary>
''' Six GDI bitmap handles owned by this module. InitializePaths creates them and DisposeResources
''' deletes them.
''' </summary>
Friend ColorHandleA, ColorHandleB, ColorHandleC, ColorHandleD, ColorHandleE, ColorHandleF As IntPtr
#End Region 'Properties - Resource GDI Objects
#Region "Properties - Icon Structure"
''' <summary>
''' Icon pairs rendered once in InitializePaths and disposed in DisposeResources.
''' </summary>
Friend PinIcon, FlagIcon, DiscIcon, RefreshIcon, OrbitIcon, GearIcon, LockIcon, RingDotIcon As IconHandle
#Region "Properties - Icon Structure Constants"
''' <summary>
''' These values select the branch in RenderKindBitmap and RenderScaledKindBitmap. For example,
''' KindRing (13) draws EyePath and KindBag (12) draws PadlockPath, so the drawn glyph is set by
''' that Select Case, not by the constant's name.
''' </summary>
Friend Const KindCross As Int32 = 0
Friend Const KindDots As Int32 = 1
Friend Const KindChevron As Int32 = 2
Friend Const KindRectangle As Int32 = 3
Friend Const KindPinch As Int32 = 4
Friend Const KindFlag As Int32 = 5
Friend Const KindLock As Int32 = 6
Friend Const KindCurl As Int32 = 7
Friend Const KindArrow As Int32 = 8
Friend Const KindDonut As Int32 = 9
Friend Const KindPlusBar As Int32 = 10
Friend Const KindCloud As Int32 = 11
Friend Const KindBag As Int32 = 12
Friend Const KindRing As Int32 = 13
#End Region 'Properties - Icon Structure Constants
#End Region 'Properties - Icon Structure
#Region "Properties - Shapes Constants"
Friend Const ModeLeft As Int32 = 0
Friend Const ModeCenter As Int32 = 1
Friend Const ModeMiddle As Int32 = 2
Friend Const ModeDefault As Int32 = 3
#End Region 'Properties - Shapes Constants
End Module
