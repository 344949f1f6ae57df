Imports System.Drawing.Drawing2D, System.Drawing.Imaging

''' <summary>
''' Drawing helpers: building Color and PointF arrays from flat number lists, multiplying one
''' bitmap's alpha channel by another's, and adding a rounded rectangle to a GraphicsPath as four
''' Bezier corners, which GraphicsPath joins with straight edges.
''' </summary>
Friend Module GraphicsHelpers
    ''' <summary>
    ''' Converts each packed ARGB integer, filling the result from the last item back.
    ''' </summary>
    Public Function ColorsFromArgb(ByVal ParamArray g() As Integer) As Color()
        Dim Z As Integer = g.Length - 1, r(Z) As Color
        Do : r(Z) = Color.FromArgb(g(Z)) : Z -= 1 : Loop While Z >= 0
        Return r
    End Function
    ' Pairs a flat coordinate list x0, y0, x1, y1, ... into points.
    Public Function p(ByVal c() As Single) As PointF()
        ' An odd trailing coordinate is ignored: 5 values give (5 >> 1) = 2 points.
        Dim Z As Integer = (c.Length >> 1) - 1, r(Z) As PointF
        Do While Z >= 0 : r(Z) = New PointF(c(Z << 1), c((Z << 1) + 1)) : Z -= 1 : Loop
        Return r
    End Function
    Public Sub MultiplyAlpha(ByVal q As Bitmap, ByVal t As Bitmap, ByVal w As Integer, ByVal h As Integer)
        Dim v As New Rectangle(0, 0, w, h), s8 As BitmapData = t.LockBits(v, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        With s8
            ' Both bitmaps must be at least w by h; s9 bytes, h rows of t's stride, are copied
            ' from each.
            Dim y5 As IntPtr = .Scan0, s9 As Integer = h * .Stride, i3 As Integer = s9 - 1, i4(i3) As Byte, g(i3) As Byte
            DynamicMemoryCopy.CopyPointerToBytes.Invoke(i4, y5, s9) : t.UnlockBits(s8) : s8 = q.LockBits(v, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
            y5 = s8.Scan0
            DynamicMemoryCopy.CopyPointerToBytes.Invoke(g, y5, s9)
            ' Steps back 4 bytes from the last byte, which in 32bpp ARGB memory order is each
            ' pixel's alpha, and scales q's alpha by t's with a shift by 8: 255 and 128 give 127,
            ' and 255 with 255 gives 254.
            Do : g(i3) = CByte((CInt(g(i3)) * i4(i3)) >> 8) : i3 -= 4 : Loop While i3 > 0
            DynamicMemoryCopy.CopyBytesFromPointer.Invoke(y5, g, s9)
        End With : q.UnlockBits(s8)
    End Sub
    ''' <summary>
    ''' rx, ry, rr and rb are left, top, right and bottom; each corner curve starts and ends rd from
    ''' its corner, with control points rz from it.
    ''' </summary>
    Public Sub AddRoundedRectangle(ByVal g As GraphicsPath, ByVal rx As Single, ByVal ry As Single, ByVal rr As Single, ByVal rb As Single, ByVal rd As Single, ByVal rz As Single)
        g.AddBezier(rx, ry + rd, rx, ry + rz, rx + rz, ry, rx + rd, ry)
        g.AddBezier(rr - rd, ry, rr - rz, ry, rr, ry + rz, rr, ry + rd)
        g.AddBezier(rr, rb - rd, rr, rb - rz, rr - rz, rb, rr - rd, rb)
        g.AddBezier(rx + rd, rb, rx + rz, rb, rx, rb - rz, rx, rb - rd)
        g.CloseFigure()
    End Sub
    ''' <summary>
    ''' The same shape with its top-left corner at the origin.
    ''' </summary>
    Public Sub AddRoundedRectangle(ByVal g As GraphicsPath, ByVal rr As Single, ByVal rb As Single, ByVal rd As Single, ByVal rz As Single)
        g.AddBezier(0, rd, 0, rz, rz, 0, rd, 0)
        g.AddBezier(rr - rd, 0, rr - rz, 0, rr, rz, rr, rd)
        g.AddBezier(rr, rb - rd, rr, rb - rz, rr - rz, rb, rr - rd, rb)
        g.AddBezier(rd, rb, rz, rb, 0, rb - rz, 0, rb - rd)
        g.CloseFigure()
    End Sub
End Module
