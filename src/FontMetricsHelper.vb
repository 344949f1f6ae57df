''' <summary>
''' Measures how text in a font lays out, caches the metrics per font name and style in units of one
''' pixel of font size, and scales them to the requested size on each lookup. GetFontMetrics
''' converts the font size to pixels and checks MetricsCache. On a miss it claims the key in
''' PendingFonts, so concurrent callers for the same key wait instead of measuring twice; Measure
''' then renders sample lines and the result is cached. Initialize must run before GetFontMetrics,
''' since both fields start as Nothing. RenderBlurredText draws text into a new ARGB bitmap and
''' spreads its alpha into neighbouring pixels, and ComputeLineScale returns a point-based size
''' scaled by GraphicsDpiScale over DpiScale.
''' </summary>
Friend Module FontMetricsHelper
    ''' <summary>
    ''' Keys are the font name plus style, and values hold metrics for a one-pixel font size, so
    ''' every size of one face shares an entry.
    ''' </summary>
    Private MetricsCache As SortedArrayMap(Of String, BaseMetrics)
    ''' <summary>
    ''' Keys currently being measured; the list is also the monitor that waiting callers block on.
    ''' </summary>
    Private PendingFonts As SortedFastList(Of String)

    Friend Sub Initialize()
        MetricsCache = New SortedArrayMap(Of String, BaseMetrics)(GraphicsResources.OrdinalStringSorter, 4)
        PendingFonts = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter)
    End Sub

    ''' <summary>
    ''' Measures two and three lines of a sample string. The height difference is one line's
    ''' spacing, and the two-line height minus that spacing is the first line's ascent. Each value
    ''' is multiplied by DpiScale and divided by the scaled size, so it is per pixel of font size.
    ''' Example with both scales 1 and s = 12: heights 30 and 45 give a spacing of 15 and an ascent
    ''' of 15, stored as 1.25 each; width is also divided by 6 for the six sample characters.
    ''' </summary>
    Private Function Measure(ByVal f As Font, ByVal s As Single) As BaseMetrics
        Dim b As SizeF
        Dim a As SizeF
        Dim c As IntPtr = API.GetDC(AppCore.fh)
        Dim d, e As Single

        Try
            ' Under Mono GetDC gives no device context; a Graphics of a bitmap (96 DPI, as the
            ' screen here) measures the same.
            Using b1 As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(b1)
                g.PageUnit = GraphicsUnit.Pixel
                a = g.MeasureString("MWQypq" & vbCrLf & "MWQypq", f, b, Nothing)
                b = g.MeasureString("MWQypq" & vbCrLf & "MWQypq" & vbCrLf & "MWQypq", f, b, Nothing)
            End Using
        Finally
            ' The device context is released whenever GetDC returned one, even if measuring
            ' throws.
            If IntPtr.Zero <> c Then API.ReleaseDC(AppCore.fh, c)
        End Try

        e = b.Height - a.Height
        s *= SystemMonitor.GraphicsDpiScale
        d = SystemMonitor.DpiScale
        Return New BaseMetrics(a.Width * d / (s * 6.0F), (a.Height - e) * d / s, e * d / s)
    End Function

    ''' <summary>
    ''' Draws Text into a new ARGB bitmap, then replaces each alpha value below 255 with a scaled
    ''' sum of its 3x3 neighbourhood; colour bytes keep their drawn values. The caller owns the
    ''' returned bitmap; on failure it is disposed before the exception propagates.
    ''' </summary>
    Public Function RenderBlurredText(ByVal Text As String, ByVal TextFont As Font, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByVal Format As StringFormat, ByVal TextBrush As Brush) As Bitmap
        Dim a As Bitmap
        Dim b As New RectangleF(0.0F, 0.0F, CSng(MaxWidth), CSng(MaxHeight))

        a = New Bitmap(MaxWidth, MaxHeight, Imaging.PixelFormat.Format32bppArgb)
        Try
            Dim c As Imaging.BitmapData

            Using d As Graphics = Graphics.FromImage(a)
                ' Drawing is serialized on the brush, so callers that share one brush across
                ' threads never draw with it at the same time.
                SyncLock TextBrush
                    d.DrawString(Text, TextFont, TextBrush, b, Format)
                End SyncLock
            End Using

            Dim ab As Bitmap = a
            Dim e, f, g, h, i, j, k, l, m As UInteger
            Dim n As Byte()
            Dim o, p, q, r, s, t, v, w As Integer
            Dim x As IntPtr
            Dim y As Integer
            Dim aa As New Rectangle(0, 0, MaxWidth, MaxHeight)

            ' The pixels are copied into a managed array, processed there, and copied back while
            ' the bits are still locked.
            c = ab.LockBits(aa, Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppArgb)
            Try
                w = c.Stride
                o = MaxHeight * w
                n = New Byte(o - 1) {}
                x = c.Scan0
                DynamicMemoryCopy.CopyPointerToBytes.Invoke(n, x, o)

                v = o - w
                ' MaxWidth now holds the byte offset of a row's last pixel, and y is the step from
                ' that pixel's alpha to the first alpha of the next row.
                MaxWidth = (MaxWidth - 1) << 2
                y = w - MaxWidth
                ' p starts at the alpha byte (offset 3) of the second row's first pixel; the first
                ' and last rows are never changed.
                p = 3 + w

                ' Per row, e f g, h i j and k l m hold the alpha of the upper, middle and lower
                ' rows of a three-pixel window, with i as the centre at offset q. The window
                ' slides right by shifting these values and reading one new column.
                While p < v
                    r = p - w
                    e = n(r)
                    f = n(r + 4)
                    r += 8
                    h = n(p)
                    q = p + 4
                    i = n(q)
                    s = p + w
                    k = n(s)
                    l = n(s + 4)
                    s += 8
                    t = p + MaxWidth
                    p += 8

                    While p < t
                        j = n(p)
                        g = n(r)
                        m = n(s)

                        ' Opaque pixels keep 255. The upper row was already rewritten on the
                        ' previous pass, so the halo builds up downward.
                        If i < 255UI Then
                            e = e + f + g + h + i + j + k + l + m
                            If e >= 7UI Then
                                ' The new alpha is about sum/6: a sum of 600 gives 600*170>>10 =
                                ' 99, a sum of 7 gives 1, and any sum of 1200 or more gives 200.
                                ' Sums below 7 leave the pixel as it is.
                                n(q) = If(e >= 1200UI, CByte(200), CByte(e * 170UI >> 10))
                            End If
                        End If

                        e = f
                        f = g
                        h = i
                        i = j
                        k = l
                        l = m
                        q = p
                        p += 4
                        r += 4
                        s += 4
                    End While

                    ' The row's last-but-one pixel is finished without a right column, so six
                    ' values are summed; the first and last columns are never rewritten.
                    If i < 255UI Then
                        e = e + f + h + i + k + l
                        If e >= 7UI Then
                            n(q) = If(e >= 1200UI, CByte(200), CByte(e * 170UI >> 10))
                        End If
                    End If

                    p += y
                End While

                DynamicMemoryCopy.CopyBytesFromPointer.Invoke(x, n, o)
            Finally
                a.UnlockBits(c)
            End Try
        Catch
            a.Dispose()
            Throw
        End Try

        Return a
    End Function

    ''' <summary>
    ''' Converts the font size to pixels, fetches or measures the per-pixel metrics for the font's
    ''' name and style, and scales them. A point is 1/0.75 px (12 pt is 16 px at DpiScale 1) and a
    ''' Document unit is 0.32 px; other units throw NotSupportedException.
    ''' </summary>
    Friend Function GetFontMetrics(ByVal f As Font) As PixelMetrics
        Dim a As String
        Dim Pending As SortedFastList(Of String)
        Dim c As BaseMetrics
        Dim d As Single

        Select Case f.Unit
            Case GraphicsUnit.Pixel
                d = f.Size
            Case GraphicsUnit.Point
                d = f.Size * SystemMonitor.DpiScale / 0.75F
            Case GraphicsUnit.Document
                d = f.Size * SystemMonitor.DpiScale * 0.32F
            Case Else
                Throw New NotSupportedException()
        End Select

        a = f.Name & "," & f.Style.ToString()

        Dim Cache As SortedArrayMap(Of String, BaseMetrics) = MetricsCache
        Pending = PendingFonts
Retry:
        While True
            SyncLock Cache
                ' Pending is entered before the cache lock is released, so there is no gap between
                ' the cache miss and the pending check.
                If MetricsCache.TryGetValue(a, c) Then GoTo Done
                Threading.Monitor.Enter(Pending)
            End SyncLock

            Try
                ' Another caller is measuring this key. This caller waits for a pulse on Pending
                ' and, once the key has left the list, starts over at the cache check instead of
                ' measuring.
                If Pending.Contains(a) Then
                    While True
                        If Threading.Monitor.Wait(Pending, -1, False) Then
                            If Pending.Contains(a) Then Continue While
                            GoTo Retry
                        End If
                        Exit While
                    End While
                    GoTo Failed
                End If

                ' Claiming the key makes this caller the one that measures it; later callers for
                ' the same key wait above.
                Pending.Add(a)
            Finally
                Threading.Monitor.Exit(Pending)
            End Try

            Exit While
        End While

        Try
            c = Measure(f, d)
            MetricsCache.AddSynchronized(a, c)
        Finally
            ' Runs in Finally, so the claimed key is passed to mpr even when Measure throws and
            ' the exception propagates.
            API.mpr(Pending, a)
        End Try
Done:
        Return c.Scale(d)
Failed:
        Throw New Exception()
    End Function

    ''' <summary>
    ''' For point fonts the result is the size scaled by GraphicsDpiScale over DpiScale. For other
    ''' units, the font's line height on a screen Graphics is turned into em height using r's ratio
    ''' of em height to line spacing, then into points by 3/4; a 16 px em gives 12 when both scales
    ''' are 1. Throws when no screen device context is available.
    ''' </summary>
    Friend Function ComputeLineScale(ByVal f As Font, ByVal r As FontFamily) As Single
        If f.Unit = GraphicsUnit.Point Then
            Return f.Size * SystemMonitor.GraphicsDpiScale / SystemMonitor.DpiScale
        End If

        Dim a As Single
        Dim b As IntPtr = API.GetDC(IntPtr.Zero)

        Try
            If IntPtr.Zero <> b Then
                Using c As Graphics = Graphics.FromHdcInternal(b)
                    a = 3.0F * f.GetHeight(c) * r.GetEmHeight(f.Style) * SystemMonitor.GraphicsDpiScale / (4.0F * r.GetLineSpacing(f.Style) * SystemMonitor.DpiScale)
                    Return a
                End Using
            End If
        Finally
            If IntPtr.Zero <> b Then API.ReleaseDC(IntPtr.Zero, b)
        End Try

        Throw New Exception()
    End Function

    Friend Structure PixelMetrics
        Friend ReadOnly Width As Single
        Friend ReadOnly Ascent As Single
        Friend ReadOnly Spacing As Single

        ''' <summary>
        ''' Height in pixels of Lines lines is the first line's ascent plus one spacing per further
        ''' line; with ascent 15 and spacing 15, three lines give 45. A count of zero or less gives
        ''' one line's height.
        ''' </summary>
        Friend Function ToPixels(ByVal Lines As Integer) As Integer
            If Lines > 1 Then
                Return CInt(Ascent + Spacing * (Lines - 1))
            End If
            Return CInt(Ascent)
        End Function

        ''' <summary>
        ''' Rounds the number of lines that fit to the nearest whole number and returns the height
        ''' of that many lines, so the result can be above or below Height. Height 40 with ascent 15
        ''' and spacing 15 gives 25/15 = 1.67, rounded to 2, so 3 lines and 45.
        ''' </summary>
        Friend Function FromPixels(ByVal Height As Integer) As Integer
            Return ToPixels(CInt((Height - Ascent) / Spacing) + 1)
        End Function

        Public Sub New(ByVal Width As Single, ByVal Ascent As Single, ByVal Spacing As Single)
            Me.Width = Width
            Me.Ascent = Ascent
            Me.Spacing = Spacing
        End Sub
    End Structure

    ''' <summary>
    ''' Metrics for a one-pixel font size; Scale multiplies every value by the pixel size.
    ''' </summary>
    Private Structure BaseMetrics
        Friend ReadOnly Width As Single
        Friend ReadOnly Ascent As Single
        Friend ReadOnly Spacing As Single

        Friend Function Scale(ByVal Size As Single) As PixelMetrics
            Return New PixelMetrics(Width * Size, Ascent * Size, Spacing * Size)
        End Function

        Friend Sub New(ByVal Width As Single, ByVal Ascent As Single, ByVal Spacing As Single)
            Me.Width = Width
            Me.Ascent = Ascent
            Me.Spacing = Spacing
        End Sub
    End Structure
End Module
