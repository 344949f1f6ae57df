' Integer helpers for exact division, byte packing, rounding to multiples and turning hexadecimal
' characters into byte values. Input that does not fit is mostly answered with 0 rather than an
' exception.
Option Explicit On
Option Infer Off

Friend Module NumericHelpers

    ''' <summary>
    ''' Returns the quotient only when it is positive and leaves no remainder: (12,4) gives 3, while
    ''' (13,4) and (-12,4) give 0. If b is 0, the division throws.
    ''' </summary>
    Friend Function DivideExact(ByVal a As Integer, ByVal b As Integer) As Integer
        Dim r As Integer
        r = a \ b
        If r > 0 AndAlso r * b - a = 0 Then Return r Else Return 0
    End Function
    Friend Function PackBytes(ByVal a As Byte, ByVal b As Byte, ByVal c As Byte, ByVal d As Byte) As Integer
        ' a goes to the high byte: (1,2,3,4) gives &H01020304.
        Return d Or CInt(c) << 8 Or CInt(b) << 16 Or CInt(a) << 24
    End Function
    Friend Function RoundToMultiple(ByVal a As Integer, ByVal b As Integer) As Integer
        ' 1 Or a >> 31 is 1 for non-negative a and -1 for negative a, so half of b is added away
        ' from zero before truncating division: (7,4) gives 8, (-7,4) gives -8 and (5,4) gives 4.
        Return ((a + ((b >> 1) * (1 Or a >> 31))) \ b) * b
    End Function
    Friend Function RoundToMultipleWithOffset(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Integer
        ' Works like RoundToMultiple but adds c instead of half of b: c = 0 truncates toward zero,
        ' and (5,4,3) gives 8.
        Return ((a + (c * (1 Or a >> 31))) \ b) * b
    End Function
    Friend Function HexPairToByte(ByVal a As Char, ByVal b As Char) As Byte
        Dim c As Integer
        If b >= "a"c Then
            If b <= "z"c Then
                c = 87
            Else
                Return 0
            End If
        ElseIf b >= "A"c Then
            If b <= "Z"c Then
                c = 55
            Else
                Return 0
            End If
        ElseIf b >= "0"c AndAlso b <= "9"c Then
            c = 48
        Else
            Return 0
        End If
        If a >= "a"c Then
            If a <= "z"c Then
                c += 1392 ' &H570
            Else
                Return 0
            End If
        ElseIf a >= "A"c Then
            If a <= "Z"c Then
                c += 880 ' &H370
            Else
                Return 0
            End If
        ElseIf a >= "0"c AndAlso a <= "9"c Then
            c += 768 ' &H300
        Else
            Return 0
        End If
        ' The offsets for a are the offsets for b times 16, so this yields digit(a)*16 + digit(b):
        ' for "3F", 816 + 70 - 823 = 63. Letters up to z count as digits beyond f.
        Return CByte(((AscW(a) << 4) + AscW(b) - c) And &HFF)
    End Function
    Friend Function HexDigitCode(ByVal a As Char) As Byte
        If a >= "a"c Then
            ' Multiplying by 17 copies the digit into both nibbles, since the offsets are 17 times
            ' 87, 55 and 48: 'F' gives &HFF and '8' gives &H88.
            If a <= "z"c Then Return CByte((AscW(a) * 17 - 1479) And &HFF)
        ElseIf a >= "A"c Then
            If a <= "Z"c Then Return CByte((AscW(a) * 17 - 935) And &HFF)
        ElseIf a >= "0"c AndAlso a <= "9"c Then
            Return CByte((AscW(a) * 17 - 816) And &HFF)
        End If
        Return 0
    End Function

End Module
