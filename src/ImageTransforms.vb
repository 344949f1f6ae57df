' Rotates image files in place and makes 32-bit premultiplied-alpha copies of images, either
' resized, cropped and scaled, or fitted to a box. The loaders decode with Image.FromStream and
' draw the result into a new bitmap through CopyImageWithMetadata, which tags it with an
' ImageInfo. The returned image therefore no longer depends on the source stream, and the caller
' owns it.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO

Friend Module ImageTransforms
#Region "Image manipulation"
 ''' <summary>
 ''' The angle is brought into 0 to 359, so -90 becomes 270. Zero, and any angle at or below -360,
 ''' leaves the file untouched. FileHelper.KW gets the buffer only after the source stream and image
 ''' are closed, and m is disposed even when a step throws.
 ''' </summary>
 Friend Sub RotateImageFile(ByVal t As String, ByVal a As Single)
  Dim m As FileHelper.MemoryBuffer = Nothing
  a = (360 + a) Mod 360
  If a > 0 Then
   Try
    Using s As Stream = FileHelper.fI(t)
     Using i As Image = Image.FromStream(s, True, True)
      Dim f As ImageFormat = i.RawFormat
      Dim u As ImageCodecInfo
      If a Mod 90 = 0 Then
       If f.Guid = GraphicsResources.JpegFormat.Guid Then
        u = GraphicsResources.JpegCodecInfo
        Using jps As New EncoderParameters(1)
         ' 12 + a\90 gives 13, 14 or 15, the encoder's TransformRotate90, 180 and 270 values, so
         ' the JPEG is not redrawn.
         jps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Transformation, CLng(12 + CInt(a) \ 90))
         m = New FileHelper.MemoryBuffer(s.Length)
         i.Save(m, u, jps)
        End Using
       Else
        i.RotateFlip(CType(0 + (CInt(a) \ 90), RotateFlipType))
        m = New FileHelper.MemoryBuffer(s.Length)
        i.Save(m, f)
       End If
      Else
       Dim tx, ty, he As Double
       Dim dw, dh As Integer
       Dim a1 As Double
       Dim a2 As Double
       dw = i.Width
       dh = i.Height

       ' The canvas is the rotated bounding box: 100x50 at 30 degrees gives he 25, ty 43.3 and tx
       ' 111.6, so a 112x93 bitmap.
       a1 = Math.Abs(Math.Sin(a * 0.017453292519943295))
       a2 = Math.Abs(Math.Cos(a * 0.017453292519943295))
       he = (a1 * dh)
       ty = (a2 * dh)
       tx = he + (a2 * dw)
       Using ii As New Bitmap(CInt(tx), CInt((a1 * dw) + ty), PixelFormat.Format32bppArgb)
        Using gg As Graphics = Graphics.FromImage(ii)
         gg.InterpolationMode = InterpolationMode.HighQualityBicubic
         gg.CompositingMode = CompositingMode.SourceCopy
         ' Both transforms are prepended, so points are rotated first and then shifted. Each
         ' quadrant's shift brings the corner that the rotation pushed negative back to the edge.
         If a <= 90 Then
          gg.TranslateTransform(CSng(he), 0, MatrixOrder.Prepend)
         ElseIf a <= 180 Then
          gg.TranslateTransform(CSng(tx), CSng(ty), MatrixOrder.Prepend)
         ElseIf a <= 270 Then
          gg.TranslateTransform(CSng(tx - he), CSng((a1 * dw) + ty), MatrixOrder.Prepend)
         Else
          gg.TranslateTransform(0, CSng(a1 * dw), MatrixOrder.Prepend)
         End If
         gg.RotateTransform(a, MatrixOrder.Prepend)
         gg.DrawImage(i, 0, 0, dw, dh)
        End Using
        m = New FileHelper.MemoryBuffer(s.Length)
        Select Case f.Guid
         Case GraphicsResources.JpegFormat.Guid
          u = GraphicsResources.JpegCodecInfo
          ii.Save(m, u, GraphicsResources.MaxQualityEncoderParams)
         Case Else
          ii.Save(m, f)
        End Select
       End Using
      End If
     End Using
    End Using
    FileHelper.KW(t, m)
   Finally
    If m IsNot Nothing Then
     m.Dispose()
    End If
   End Try
  End If
 End Sub
 ''' <summary>
 ''' SourceCopy replaces target pixels, alpha included, instead of blending; there is no aspect
 ''' correction.
 ''' </summary>
 Friend Function ResizeImage(ByVal b As Image, ByVal w As Integer, ByVal h As Integer) As Image
  Dim i As Image
  Dim g As Graphics
  i = New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
  g = Graphics.FromImage(i)
  Using g
   g.InterpolationMode = InterpolationMode.HighQualityBicubic
   g.CompositingMode = CompositingMode.SourceCopy
   g.DrawImage(b, 0, 0, w, h)
  End Using
  Return i
 End Function
 Friend Function CropAndResizeImage(ByVal b As Image, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal tw As Integer, ByVal th As Integer) As Image
  Dim i As Image
  Dim g As Graphics
  i = New Bitmap(tw, th, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
  g = Graphics.FromImage(i)
  Using g
   g.InterpolationMode = InterpolationMode.HighQualityBicubic
   g.CompositingMode = CompositingMode.SourceCopy
   g.DrawImage(b, New Rectangle(0, 0, tw, th), x, y, w, h, GraphicsUnit.Pixel, Nothing, Nothing, IntPtr.Zero)
  End Using
  Return i
 End Function
 ''' <summary>
 ''' On failure the new bitmap is disposed before rethrowing, so the caller never receives a
 ''' half-made one.
 ''' </summary>
 Friend Function CopyImageWithMetadata(ByVal i As Image, ByVal w As Integer, ByVal h As Integer) As Image
  Dim m As Image
  m = New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
  Try
   Using gr As Graphics = Graphics.FromImage(m)
    gr.InterpolationMode = InterpolationMode.HighQualityBicubic
    gr.CompositingMode = CompositingMode.SourceCopy
    gr.PixelOffsetMode = PixelOffsetMode.HighQuality
    gr.DrawImage(i, 0, 0, w, h)
   End Using
   m.Tag = New ImageInfo(w, h, i)
  Catch
   m.Dispose()
   Throw
  End Try
  Return m
 End Function

 ''' <summary>
 ''' The MemoryStream wraps p without copying it, and it can close on return because the pixels are
 ''' copied into a new bitmap.
 ''' </summary>
 Friend Function LoadImageBytesFit(ByVal p() As Byte, ByVal o As Integer, ByVal l As Integer, _
                   ByVal w As Integer, ByVal h As Integer) As Image
  Using s As New MemoryStream(p, o, l, False, True)
   Return LoadImageStreamFit(s, w, h)
  End Using
 End Function
 Friend Function LoadImageBytes(ByVal p() As Byte, ByVal o As Integer, ByVal l As Integer) As Image
  Using s As New MemoryStream(p, o, l, False, True)
   Return LoadImageStream(s)
  End Using
 End Function
 Friend Function CreateTaggedBitmap(ByVal w As Integer, ByVal h As Integer) As Bitmap
  Dim var As Bitmap
  var = New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
  var.Tag = New ImageInfo(w, h, True)
  Return var
 End Function
 Friend Function CreateUntaggedBitmap(ByVal w As Integer, ByVal h As Integer) As Bitmap
  Dim var As Bitmap
  var = New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
  var.Tag = New ImageInfo(w, h, False)
  Return var
 End Function
 Friend Function LoadImageStream(ByVal i As Stream) As Image
  Using p As Image = Image.FromStream(i, True, True)
   Return CopyImageWithMetadata(p, p.Width, p.Height)
  End Using
 End Function
 ''' <summary>
 ''' Oversized images fit the width first, then the height if it still exceeds dh: in a 200x200 box,
 ''' 400x300 gives 200x150 and 300x400 gives 150x200. Smaller images are enlarged by the DPI scale
 ''' and fitted again.
 ''' </summary>
 Friend Function LoadImageStreamFit(ByVal i As Stream, ByVal dw As Integer, ByVal dh As Integer) As Image
  Using p As Image = Image.FromStream(i, True, True)
   Dim w, h As Integer
   Dim sy, sx As Integer
   w = p.Width
   h = p.Height
   If w > dw OrElse h > dh Then
    sy = (h * dw) \ w
    If sy > dh Then
     sx = (w * dh) \ h
     h = dh
     w = sx
    Else
     h = sy
     w = dw
    End If
   Else
    If w < dw AndAlso h < dh AndAlso SystemMonitor.IsHighDpi Then
     Dim dpx As Double
     dpx = SystemMonitor.GraphicsDpiScale
     w = CInt(w * dpx)
     h = CInt(h * dpx)
     If w > dw OrElse h > dh Then
      sy = (h * dw) \ w
      If sy > dh Then
       sx = (w * dh) \ h
       h = dh
       w = sx
      Else
       h = sy
       w = dw
      End If
     End If
    End If
   End If
   Return CopyImageWithMetadata(p, w, h)
  End Using
 End Function
#End Region
End Module
