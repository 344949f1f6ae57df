Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Friend Module TXT
    Friend Function RenderTextPage(content As String, w As Integer, h As Integer) As Image
        ' The w argument is replaced to keep A4 proportions. For example, h = 1123 gives w = 794
        ' and scale 1, so drawing is laid out for a page 1123 units tall.
        w = h * 210 \ 297 : Dim s As Single = h / 1123.0F
        Dim Icon As Image = ImageTransforms.CreateUntaggedBitmap(w, h)
        Try
            Using g As Graphics = Graphics.FromImage(Icon)
                With g : .PixelOffsetMode = PixelOffsetMode.Half : .SmoothingMode = SmoothingMode.AntiAlias : .CompositingQuality = CompositingQuality.HighQuality : .InterpolationMode = InterpolationMode.HighQualityBilinear : .TextRenderingHint = TextRenderingHint.AntiAlias
                    .Clear(GraphicsResources.WhiteColor) : .ScaleTransform(s, s, MatrixOrder.Prepend)
                    Dim brush As Brush = GraphicsResources.BlackBrush
                    ' This only excludes other code that locks the same shared brush; the text is drawn
                    ' under the places' paint lock (pango is not safe from several threads at once).
                    SyncLock PlaceSorter._paintLock
                        SyncLock brush
                            .DrawString(content, GraphicsResources.SmallFont, brush, LayoutMetrics.WorkArea, GraphicsResources.TopLeftClipFormat)
                        End SyncLock
                    End SyncLock
                End With
            End Using
        Catch
            ' On failure the bitmap is disposed here; on success the caller owns it.
            Icon.Dispose() : Throw
        End Try
        Return Icon
    End Function
End Module
