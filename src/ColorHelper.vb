' Converts between packed ARGB integers, Color values, hex colour strings and an integer HSL form.
' ArgbValue overlays the four channel bytes on one 32-bit value, so ParseHexColor can set the
' channels one by one and pass the whole value to Color.FromArgb. HslColor keeps hue, saturation
' and lightness on byte-sized scales and converts with integer arithmetic only.
Imports System.Runtime.InteropServices

Friend Module ColorHelper

 ''' <summary>
 ''' With Blue at offset 0 and Alpha at offset 3, Argb has the 0xAARRGGBB order of Color.ToArgb on
 ''' little-endian machines.
 ''' </summary>
 <StructLayout(LayoutKind.Explicit, Size:=4)> _
 Friend Structure ArgbValue
  Implements IEquatable(Of ArgbValue)
  <FieldOffset(3)> Friend Alpha As Byte
  <FieldOffset(2)> Friend Red As Byte
  <FieldOffset(1)> Friend Green As Byte
  <FieldOffset(0)> Friend Blue As Byte
  <FieldOffset(0)> Friend Argb As Integer
  <FieldOffset(0)> Friend ArgbUnsigned As UInteger
  Public Overloads Function Equals(ByVal o As ArgbValue) As Boolean Implements System.IEquatable(Of ArgbValue).Equals
   Return Argb = o.Argb
  End Function
  ''' <summary>
  ''' Alpha times the mean channel, scaled to 0 to 255: A=128 with (255,0,0) gives 128*255\765 = 42.
  ''' </summary>
  Friend Function ComputeWeight() As Integer
   Return (CInt(Alpha) * (CInt(Red) + CInt(Green) + CInt(Blue))) \ 765
  End Function
 End Structure

 Friend Function ColorFromAlphaValue(ByVal a As Integer, ByVal b As Integer) As Color
  Return Color.FromArgb(((b And &HFFFFFF) Or CInt(a << 24)) And &HFFFFFFFF)
 End Function
 ''' <summary>
 ''' Each part must be 0 to 255; a larger value spills over, so r = 256 sets the lowest alpha bit.
 ''' </summary>
 Friend Function ColorFromArgbParts(ByVal a As Integer, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Color
  Return Color.FromArgb((CInt(a << 24) Or CInt(r << 16) Or CInt(g << 8) Or CInt(b)) And &HFFFFFFFF)
 End Function
 Friend Function ColorFromRgb(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Color
  Return Color.FromArgb((CInt(&HFF000000) Or CInt(r << 16) Or CInt(g << 8) Or CInt(b)) And &HFFFFFFFF)
 End Function
 Friend Function WithAlpha(ByVal a As Integer, ByVal u As Color) As Color
  Return Color.FromArgb((u.ToArgb And &HFFFFFF) Or CInt(a << 24))
 End Function

 Friend Function IsHexColorString(ByVal s As String) As Boolean
  Dim i As Integer
  i = s.Length
  Select Case i
   Case 4, 5, 7, 9
    If s.Chars(0) = "#"c Then
     While i > 1
      i -= 1
      Select Case s.Chars(i)
       Case "a"c To "f"c, "A"c To "F"c, "0"c To "9"c
       Case Else
        Return False
      End Select
     End While
     Return True
    End If
  End Select
  Return False
 End Function
 ''' <summary>
 ''' Lengths 4 and 5 take one digit per channel, and 5 also takes alpha from the fourth digit.
 ''' Length 7 jumps to f to set alpha 255 and falls into the pair reads. Length 9 takes alpha from
 ''' the last pair and jumps past that default. Other lengths leave u zero, giving transparent
 ''' black; characters are not validated here.
 ''' </summary>
 Friend Function ParseHexColor(ByVal s As String) As Color
  Dim u As ArgbValue
  Select Case s.Length()
   Case 4
    u.Alpha = 255
   Case 5
    u.Alpha = HexDigitCode(s.Chars(4))
   Case 7
    GoTo f
   Case 9
    u.Alpha = HexPairToByte(s.Chars(7), s.Chars(8))
    GoTo g
   Case Else
    GoTo i
  End Select
  u.Red = HexDigitCode(s.Chars(1))
  u.Green = HexDigitCode(s.Chars(2))
  u.Blue = HexDigitCode(s.Chars(3))
  GoTo i
f:
  u.Alpha = 255
g:
  u.Red = HexPairToByte(s.Chars(1), s.Chars(2))
  u.Green = HexPairToByte(s.Chars(3), s.Chars(4))
  u.Blue = HexPairToByte(s.Chars(5), s.Chars(6))
i:
  Return Color.FromArgb(u.Argb)
 End Function

 Friend Structure HslColor
  Friend Alpha, Hue, Saturation, Lightness As Integer
  ''' <summary>
  ''' Non-gray hue is computed on a circle of 91800 units, then divided by 360: red gives 0, green
  ''' 85 and blue 170. Saturation's divisor is never zero, because max &gt; min here. Pure red gives
  ''' S 255 and L 127.
  ''' </summary>
  Public Sub New(ByVal C As Color)
   Alpha = C.A
   Dim r, g, b As Integer
   r = C.R
   g = C.G
   b = C.B
   If r = g AndAlso g = b Then
    Hue = 0
    Saturation = 0
    Lightness = r
   Else
    Dim maxm, minm As Integer
    maxm = r
    minm = r
    If g > maxm Then
     maxm = g
    End If
    If b > maxm Then
     maxm = b
    End If
    If g < minm Then
     minm = g
    End If
    If b < minm Then
     minm = b
    End If
    Dim chroma As Integer
    chroma = maxm - minm
    Hue = If(r = maxm, _
    ((g - b) * 15300) \ chroma, _
    If(g = maxm, 30600 + ((b - r) * 15300) \ chroma, _
    61200 + ((r - g) * 15300) \ chroma))
    ' r=255, g=0, b=128 gives -7680, which wraps to 84120, so the hue is 233.
    If Hue < 0 Then
     Hue += 91800
    End If
    Hue \= 360
    Lightness = maxm + minm
    Saturation = chroma * 255 \ If(Lightness <= 255, Lightness, 510 - Lightness)
    Lightness >>= 1
   End If
  End Sub
  Public Sub New(ByVal a As Integer, ByVal h As Integer, ByVal s As Integer, ByVal l As Integer)
   Me.Alpha = a
   Me.Hue = h
   Me.Saturation = s
   Me.Lightness = l
  End Sub

  Friend Function ToColor() As Color
   Return Color.FromArgb(ToArgb())
  End Function
  ''' <summary>
  ''' i is the largest channel and j = 2L - i is the smallest. The low byte of Hue*6 gives the
  ''' position within a sector; scaled by i - j, it forms the rising or falling channel. A255 H0
  ''' S255 L127 gives i = 253 and j = 1, so (253,1,1).
  ''' </summary>
  Friend Function ToArgb() As Integer
   If Saturation = 0 Then
    Return (CInt(Alpha << 24) Or CInt(Lightness << 16) Or CInt(Lightness << 8) Or Lightness) And &HFFFFFFFF
   ElseIf Lightness = 0 Then
ArgbZero:
    Return (CInt(Alpha << 24)) And &HFFFFFFFF
   End If
   Dim i As Integer
   i = If(Lightness <= 128, Lightness * (256 + Saturation) >> 8, (Lightness + Saturation << 8) - Lightness * Saturation >> 8)
   If i <= 0 Then
    GoTo ArgbZero
   End If
   Dim j, p, n As Integer
   j = (Lightness << 1) - i
   n = Hue * 6
   p = n >> 8
   n = ((n - (p << 8)) * (i - j)) >> 8
   ' The thresholds 43, 86, 128, 171 and 214 (where p steps) split 0 to 255 into the six sectors.
   Return If(Hue < 43, (CInt(Alpha << 24) Or CInt(i << 16) Or CInt(j + n << 8) Or CInt(j)) And &HFFFFFFFF, _
      If(Hue < 86, (CInt(Alpha << 24) Or CInt(i - n << 16) Or CInt(i << 8) Or CInt(j)) And &HFFFFFFFF, _
      If(Hue < 128, (CInt(Alpha << 24) Or CInt(j) << 16 Or CInt(i) << 8 Or CInt(j + n)) And &HFFFFFFFF, _
      If(Hue < 171, (CInt(Alpha << 24) Or CInt(j) << 16 Or CInt(i - n) << 8 Or CInt(i)) And &HFFFFFFFF, _
      If(Hue < 214, (CInt(Alpha << 24) Or CInt(j + n) << 16 Or CInt(j) << 8 Or CInt(i)) And &HFFFFFFFF, _
      (CInt(Alpha << 24) Or CInt(i) << 16 Or CInt(j) << 8 Or CInt(i - n)) And &HFFFFFFFF)))))
  End Function
 End Structure

End Module
