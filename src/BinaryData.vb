' Reads and writes binary records on a caller-supplied Stream. BinaryDataWriter lays out primitive
' values, length-prefixed UTF-16 strings, byte blocks, rectangles and rule records, and
' BinaryDataReader parses the same layouts back, so the read calls must follow the same order as
' the write calls. Numbers go through BitConverter in the machine's byte order. The reader
' functions that fill a ByRef argument return 1 on success and 0 when the stream yields fewer
' bytes than requested; the string, array and rule readers also return -1 for a rejected length or
' kind.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module TextEncodings
 Friend Const SelectionTwo As Integer = 2
 Friend Const SelectionOne As Integer = 1
 Friend Const SelectionZero As Integer = 0
 Friend Const SelectionThree As Integer = 3
 Friend Const SelectionFour As Integer = 4
 Friend Const SelectionDefault As Integer = 0
 Friend AsciiEncoding As New System.Text.ASCIIEncoding
 Friend Utf8Encoding As New System.Text.UTF8Encoding
 Friend UnicodeEncoding As New System.Text.UnicodeEncoding
 Friend BigEndianUnicodeEncoding As System.Text.Encoding = System.Text.Encoding.BigEndianUnicode
 Friend DefaultEncoding As System.Text.Encoding = System.Text.Encoding.Default
 ''' <summary>
 ''' Looks for a byte-order mark and sets ml to its length so the caller can skip it: FF FE is
 ''' UTF-16 little-endian (2), EF BB BF is UTF-8 (3), and FE FF is UTF-16 big-endian (2). Anything
 ''' else, including a mark cut short by l, gives the system default with ml 0. bd(0) is read
 ''' whatever l is, so bd needs at least one element.
 ''' </summary>
 Friend Function DetectEncoding(ByVal l As Integer, ByVal bd() As Byte, ByRef ml As Integer) As System.Text.Encoding
  Select Case bd(0)
   Case &HFF
    If l > 1 AndAlso bd(1) = &HFE Then
     ml = 2
     Return UnicodeEncoding
    End If
   Case &HEF
    If l > 2 AndAlso bd(1) = &HBB AndAlso bd(2) = &HBF Then
     ml = 3
     Return Utf8Encoding
    End If
   Case &HFE
    If l > 1 AndAlso bd(1) = &HFF Then
     ml = 2
     Return BigEndianUnicodeEncoding
    End If
  End Select
  ml = 0
  Return DefaultEncoding
 End Function

End Module

Friend NotInheritable Class BinaryDataReader
 ''' <summary>
 ''' Scratch buffer shared by every read, so a value must be taken out of it before the next read; q
 ''' tracks its length and only rStr grows it.
 ''' </summary>
 Private d() As Byte
 Private q As Integer
 Private fs As Stream
 Friend Sub Rewind()
  fs.Position = 0
 End Sub
 Friend Function rChar8(ByRef c As Char) As Integer
  Dim y As API.CharByteUnion
  If fs.Read(d, 0, 1) = 1 Then
   y.a = d(0)
   c = y.b
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function ReadUInt16(ByRef o As UInt16) As Integer
  If fs.Read(d, 0, 2) = 2 Then
   o = BitConverter.ToUInt16(d, 0)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function ReadInt16(ByRef o As Int16) As Integer
  If fs.Read(d, 0, 2) = 2 Then
   o = BitConverter.ToInt16(d, 0)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function ReadUInt32(ByRef o As UInt32) As Integer
  If fs.Read(d, 0, 4) = 4 Then
   o = BitConverter.ToUInt32(d, 0)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function ReadUInt64(ByRef o As UInt64) As Integer
  If fs.Read(d, 0, 8) = 8 Then
   o = BitConverter.ToUInt64(d, 0)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function ReadInt64(ByRef o As Int64) As Integer
  If fs.Read(d, 0, 8) = 8 Then
   o = BitConverter.ToInt64(d, 0)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function ReadInt32(ByRef o As Int32) As Integer
  If fs.Read(d, 0, 4) = 4 Then
   o = BitConverter.ToInt32(d, 0)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function ReadSingle(ByRef o As Single) As Integer
  If fs.Read(d, 0, 4) = 4 Then
   o = BitConverter.ToSingle(d, 0)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function rByte(ByRef o As Byte) As Integer
  If fs.Read(d, 0, 1) = 1 Then
   o = d(0)
   Return 1
  Else
   Return 0
  End If
 End Function
 ''' <summary>
 ''' Returns the byte as 0 to 255, or -1 when nothing was read, so no separate success flag is
 ''' needed.
 ''' </summary>
 Friend Function rrByte() As Integer
  If fs.Read(d, 0, 1) = 1 Then
   Return d(0)
  Else
   Return -1
  End If
 End Function
 Friend Function ReadDouble(ByRef o As Double) As Integer
  If fs.Read(d, 0, 8) = 8 Then
   o = BitConverter.ToDouble(d, 0)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function rBool(ByRef o As Boolean) As Integer
  If fs.Read(d, 0, 1) = 1 Then
   ' Only the byte 1 reads as True; any other value reads as False.
   o = d(0) = 1
   Return 1
  Else
   Return 0
  End If
 End Function

 ''' <summary>
 ''' l is a byte count, not a character count: UTF-16 stores "ab" as 4 bytes, so the prefix is 4.
 ''' </summary>
 Private Function rStr(ByVal l As Integer, ByRef o As String) As Integer
  If l > q Then
   q = l
   ReDim d(l - 1)
  End If
  If fs.Read(d, 0, l) = l Then
   o = TextEncodings.UnicodeEncoding.GetString(d, 0, l)
   Return 1
  Else
   Return 0
  End If
 End Function
 ''' <summary>
 ''' Only the pattern text is stored, so the regex is rebuilt with no options. Any failure of
 ''' rStr32, including -1 for a negative length, is reported as 0, and an invalid pattern makes the
 ''' Regex constructor throw.
 ''' </summary>
 Friend Function ReadRegex(ByRef o As Regex) As Integer
  Dim RGX As String
  If rStr32(RGX) = 1 Then
   o = New Regex(RGX, RegexOptions.None)
   Return 1
  Else
   Return 0
  End If
 End Function
 ''' <summary>
 ''' Reads what wRect writes: Left, Top, Width and Height as four Int32 values.
 ''' </summary>
 Friend Function rRect(ByRef o As Rectangle) As Integer
  Dim x, y, w, h As Int32
  If ReadInt32(x) = 1 AndAlso ReadInt32(y) = 1 AndAlso ReadInt32(w) = 1 AndAlso ReadInt32(h) = 1 Then
   o = New Rectangle(x, y, w, h)
   Return 1
  Else
   Return 0
  End If
 End Function
 ''' <summary>
 ''' Reads what WriteRectSpec writes: Label, then Primary, Secondary, Tertiary and Quaternary.
 ''' </summary>
 Friend Function rDE3(ByRef o As LookupKey) As Integer
  Dim l As String = Nothing, a, b, c, e As Int32
  If rStr32(l) = 1 AndAlso ReadInt32(a) = 1 AndAlso ReadInt32(b) = 1 AndAlso ReadInt32(c) = 1 AndAlso ReadInt32(e) = 1 Then
   o = New LookupKey(l, a, b, c, e)
   Return 1
  Else
   Return 0
  End If
 End Function
 Friend Function rStr16(ByRef o As String) As Integer
  If fs.Read(d, 0, 2) = 2 Then
   Dim s As Integer
   s = BitConverter.ToUInt16(d, 0)
   ' A zero length, which the writers emit for Nothing or empty strings, reads as an empty string.
   If s >= 0 Then
    Return rStr(s, o)
   Else
    Return -1
   End If
  Else
   Return 0
  End If
 End Function
 Friend Function rStr32(ByRef o As String) As Integer
  If fs.Read(d, 0, 4) = 4 Then
   Dim s As Integer
   s = BitConverter.ToInt32(d, 0)
   ' Lengths below 0 give -1; 0 is an empty string, as in rStr16.
   If s >= 0 Then
    Return rStr(s, o)
   Else
    Return -1
   End If
  Else
   Return 0
  End If
 End Function
 Friend Function rArrStr16(ByRef o() As String) As Integer
  If fs.Read(d, 0, 2) = 2 Then
   ' A count of 0 gives -1. Any element that reads short fails the whole array and sets o to
   ' Nothing.
   Dim l As Integer = BitConverter.ToUInt16(d, 0)
   If l > 0 Then
    ' ReDim takes an upper bound, so a count of 3 gives o(0 To 2). Elements written as Nothing
    ' come back as empty strings.
    l -= 1
    ReDim o(l)
    For i As Integer = 0 To l
     Select Case rStr16(o(i))
      Case 0
       o = Nothing
       Return 0
      Case -1
       o = Nothing
       Return -1
     End Select
    Next
    Return 1
   Else
    Return -1
   End If
  Else
   Return 0
  End If
 End Function
 ''' <summary>
 ''' The first two bytes are Kind and Mode. Primary and Secondary follow as Int32-prefixed strings,
 ''' then a tail chosen by Kind: 1 has a regex pattern, 0 has two Int32 values, and 2 has one byte.
 ''' Any other Kind returns -1 with only the two header bytes consumed.
 ''' </summary>
 Friend Function ReadValueSpec(ByRef AG As MatchRule) As Integer
  If fs.Read(d, 0, 2) = 2 Then
   Select Case d(0)
    Case 1
     Dim a As Byte
     Dim b, c As String
     Dim e As Regex
     ' Mode is copied out of d(1) now, because the string reads that follow overwrite the shared
     ' buffer.
     a = d(1)
     Select Case rStr32(b)
      Case 1
       Select Case rStr32(c)
        Case 1
         Select Case ReadRegex(e)
          Case 1
           AG = New MatchRule(a, b, c, e)
           Return 1
          Case 0
           Return 0
          Case Else
           Return -1
         End Select
        Case 0
         Return 0
        Case Else
         Return -1
       End Select
      Case 0
       Return 0
      Case Else
       Return -1
     End Select
    Case 0
     Dim a As Byte
     Dim b, c As String
     Dim i, j As Integer
     a = d(1)
     Select Case rStr32(b)
      Case 1
       Select Case rStr32(c)
        Case 1
         Select Case ReadInt32(i)
          Case 1
           Select Case ReadInt32(j)
            Case 1
             AG = New MatchRule(a, b, c, i, j)
             Return 1
            Case 0
             Return 0
            Case Else
             Return -1
           End Select
          Case 0
           Return 0
          Case Else
           Return -1
         End Select
        Case 0
         Return 0
        Case Else
         Return -1
       End Select
      Case 0
       Return 0
      Case Else
       Return -1
     End Select
    Case 2
     Dim a As Byte
     Dim b, c As String
     a = d(1)
     Select Case rStr32(b)
      Case 1
       Select Case rStr32(c)
        Case 1
         If fs.Read(d, 0, 1) = 1 Then
          AG = New MatchRule(a, b, c, d(0))
          Return 1
         Else
          Return 0
         End If
        Case 0
         Return 0
        Case Else
         Return -1
       End Select
      Case 0
       Return 0
      Case Else
       Return -1
     End Select
    Case Else
     Return -1
   End Select
  Else
   Return 0
  End If
 End Function

 ''' <summary>
 ''' Unlike rStr32, a zero length returns -1, so a block written with l = 0 does not read back as
 ''' success.
 ''' </summary>
 Friend Function ReadBytes32(ByRef o() As Byte) As Integer
  If fs.Read(d, 0, 4) = 4 Then
   Dim s As Integer
   s = BitConverter.ToInt32(d, 0)
   If s > 0 Then
    Return ReadBytesOfLength(s, o)
   Else
    Return -1
   End If
  Else
   Return 0
  End If
 End Function
 ''' <summary>
 ''' Reads straight into a new array of exactly l bytes, bypassing the shared buffer. l must not be
 ''' negative, and a short read sets o to Nothing.
 ''' </summary>
 Friend Function ReadBytesOfLength(ByVal l As Integer, ByRef o() As Byte) As Integer
  ReDim o(l - 1)
  If fs.Read(o, 0, l) = l Then
   Return 1
  Else
   o = Nothing
   Return 0
  End If
 End Function
 ''' <summary>
 ''' Skips one wStr16 string by reading it into a discarded temporary; the result code is ignored.
 ''' </summary>
 Friend Sub PF()
  rStr16(Nothing)
 End Sub

 Public Sub New(ByVal f As Stream)
  ReDim d(1023)
  q = 1024
  fs = f
 End Sub

End Class
Friend NotInheritable Class BinaryDataWriter
 Private fs As Stream
 ''' <summary>
 ''' Writes the UTF-16 byte count as an Int32, then the bytes. Nothing and empty strings both become
 ''' four zero bytes, which read back as "".
 ''' </summary>
 Friend Sub wStr32(ByVal DK As String)
  If DK IsNot Nothing Then
   Dim y As Integer = DK.Length
   Dim fm(TextEncodings.UnicodeEncoding.GetMaxByteCount(y) - 1) As Byte
   y = TextEncodings.UnicodeEncoding.GetBytes(DK, 0, y, fm, 0)
   If y > 0 Then
    fs.Write(BitConverter.GetBytes(y), 0, 4)
    fs.Write(fm, 0, y)
    Exit Sub
   End If
  End If
  Dim nl(3) As Byte
  fs.Write(nl, 0, 4)
 End Sub
 ''' <summary>
 ''' Same layout with a UInt16 count, so the encoded string must fit in 65535 bytes, that is at most
 ''' 32767 UTF-16 code units.
 ''' </summary>
 Friend Sub wStr16(ByVal DK As String)
  If DK IsNot Nothing Then
   Dim y As Integer = DK.Length
   Dim fm(TextEncodings.UnicodeEncoding.GetMaxByteCount(y) - 1) As Byte
   y = TextEncodings.UnicodeEncoding.GetBytes(DK, 0, y, fm, 0)
   If y > 0 Then
    fs.Write(BitConverter.GetBytes(CType(y, UInt16)), 0, 2)
    fs.Write(fm, 0, y)
    Exit Sub
   End If
  End If
  Dim nl(1) As Byte
  fs.Write(nl, 0, 2)
 End Sub
 Friend Sub WriteRegex(ByVal o As Regex)
  wStr32(o.ToString)
 End Sub
 Friend Sub WriteInt16(ByVal o As Int16)
  fs.Write(BitConverter.GetBytes(o), 0, 2)
 End Sub
 Friend Sub WriteUInt16(ByVal o As UInt16)
  fs.Write(BitConverter.GetBytes(o), 0, 2)
 End Sub
 Friend Sub wBool(ByVal o As Boolean)
  If o Then
   wByte(1)
  Else
   wByte(0)
  End If
 End Sub
 Friend Sub WriteValueSpec(ByVal o As MatchRule)
  ' Kind and Mode go out as two bytes that ReadValueSpec takes in one read. A Kind other than 0, 1
  ' or 2 gets no tail, and the reader rejects it with -1.
  wByte(o.Kind)
  wByte(o.Mode)
  wStr32(o.Primary) : wStr32(o.Secondary)
  Select Case o.Kind
   Case 1
    WriteRegex(o.Pattern)
   Case 0
    ' Written in the order given, so a swapped range comes back with IsSwapped.
    WriteInt32(If(o.IsSwapped, o.MaxValue, o.MinValue)) : WriteInt32(If(o.IsSwapped, o.MinValue, o.MaxValue))
   Case 2
    wByte(o.Checksum)
  End Select
 End Sub
 Friend Sub WriteRectSpec(ByVal o As LookupKey)
  wStr32(o.Label)
  WriteInt32(o.Primary)
  WriteInt32(o.Secondary)
  WriteInt32(o.Tertiary)
  WriteInt32(o.Quaternary)
 End Sub
 Friend Sub wRect(ByVal o As Rectangle)
  WriteInt32(o.Left)
  WriteInt32(o.Top)
  WriteInt32(o.Width)
  WriteInt32(o.Height)
 End Sub
 Friend Sub wByte(ByVal o As Byte)
  fs.WriteByte(o)
 End Sub
 Friend Sub WriteSingle(ByVal o As Single)
  fs.Write(BitConverter.GetBytes(o), 0, 4)
 End Sub
 Friend Sub WriteUInt32(ByVal o As UInt32)
  fs.Write(BitConverter.GetBytes(o), 0, 4)
 End Sub
 Friend Sub WriteInt32(ByVal o As Int32)
  fs.Write(BitConverter.GetBytes(o), 0, 4)
 End Sub
 Friend Sub WriteInt64(ByVal o As Int64)
  fs.Write(BitConverter.GetBytes(o), 0, 8)
 End Sub
 Friend Sub WriteUInt64(ByVal o As UInt64)
  fs.Write(BitConverter.GetBytes(o), 0, 8)
 End Sub
 Friend Sub WriteDouble(ByVal o As Double)
  fs.Write(BitConverter.GetBytes(o), 0, 8)
 End Sub
 ''' <summary>
 ''' Writes l as a UInt16 count, then the first l elements, so l must not exceed o.Length or 65535.
 ''' A count of 0 reads back as -1.
 ''' </summary>
 Friend Sub wArrStr16(ByRef o() As String, ByVal l As Integer)
  fs.Write(BitConverter.GetBytes(CType(l, UInt16)), 0, 2)
  For i As Integer = 0 To l - 1
   wStr16(o(i))
  Next
 End Sub
 Friend Sub WriteBytes32(ByVal o() As Byte, ByVal l As Integer)
  With fs
   .Write(BitConverter.GetBytes(l), 0, 4)
   .Write(o, 0, l)
  End With
 End Sub
 ''' <summary>
 ''' No length prefix is written, so the reader must already know the count, as ReadBytesOfLength
 ''' does.
 ''' </summary>
 Friend Sub WriteRawBytes(ByVal o() As Byte, ByVal l As Integer)
  fs.Write(o, 0, l)
 End Sub
 Friend Sub WriteBytes(ByVal o() As Byte)
  WriteBytes32(o, o.Length)
 End Sub
 Public Sub New(ByVal f As Stream)
  fs = f
 End Sub
End Class
