''' <summary>
''' Non-concurrent string builder used internally
''' </summary>
Friend NotInheritable Class CharBuffer
    ''' <summary>
    ''' Represents the character array
    ''' </summary>
    Private _chars() As Char

    ''' <summary>
    ''' The one less of the array's length
    ''' </summary>
    Private _maxIndex As Integer

    ''' <summary>
    ''' Represents the number of characters
    ''' </summary>
    Friend Length As Integer

#Region "EnsureCap"
    ''' <summary>
    ''' Private routine to resize buffer
    ''' </summary>
    Private Sub Grow(ByVal h As Integer)
        ' ReDim Preserve keeps the existing characters; _maxIndex then holds the new upper bound.
        h = API.cca(h)
        _maxIndex = h
        ReDim Preserve _chars(h)
    End Sub
#End Region

#Region "ToString"
    ''' <summary>
    ''' Returns the string representation of the built
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Only the first Length characters are used. Anything past them is left over from earlier
        ' content.
        Return New String(_chars, 0, Length)
    End Function
#End Region

#Region "GetBytes"
    ''' <summary>
    ''' Gets the byte representation of the string
    ''' </summary>
    ''' <returns>An array of System.Byte wit byte representation</returns>
    Public Function GetBytes() As Byte()
        Return TextEncodings.UnicodeEncoding.GetBytes(_chars, 0, Length)
    End Function

#End Region

#Region "Append"
    ''' <summary>
    ''' Appends character to the string buffer
    ''' </summary>
    Friend Sub Append(ByVal h As Char)
        Dim y As Integer = Length
        If y >= _maxIndex Then Grow(y)
        _chars(y) = h
        Length = y + 1
    End Sub

    ''' <summary>
    ''' Appends string to the string buffer
    ''' </summary>
    Friend Sub Append(ByVal d As CharBuffer)
        Dim l As Integer = d.Length
        Dim y As Integer = Length
        Dim h As Integer = y + l
        If h >= _maxIndex Then Grow(h)
        ' Only d.Length characters of d are copied, not its whole array.
        Array.Copy(d._chars, 0, _chars, y, l)
        Length = h
    End Sub

    ''' <summary>
    ''' Appends string to the string buffer
    ''' </summary>
    Friend Sub Append(ByVal d As String)
        Dim l As Integer = d.Length
        Dim y As Integer = Length
        Dim h As Integer = y + l
        If h > _maxIndex Then Grow(h)
        d.CopyTo(0, _chars, y, l)
        Length = h
    End Sub

    ''' <summary>
    ''' Appends character array to the string buffer
    ''' </summary>
    Friend Sub Append(ByVal d() As Char, ByVal r As Integer)
        ' An r of zero or less appends nothing.
        If r > 0 Then
            Dim l As Integer = d.Length
            Dim y As Integer = Length
            ' Space for all r copies is reserved in one step. Example: d = {"a"c, "b"c} and r = 3
            ' append "ababab" and add 6 to Length.
            Dim h As Integer = y + l * r
            If h > _maxIndex Then Grow(h)
            Do
                r -= 1
                Array.Copy(d, 0, _chars, y, l)
                y += l
            Loop While r > 0
            Length = y
        End If
    End Sub

    ''' <summary>
    ''' Appends character to the string buffer if the buffer is large enough
    ''' </summary>
    ''' <param name="h">Character to append</param>
    ''' <returns>Is valid; true if appended otherwise insufficient capacity</returns>
    Friend Function TryAppend(ByVal h As Char) As Boolean
        Dim y As Integer = Length
        ' Never grows. False leaves the buffer unchanged, so a caller can fall back to Append.
        If y >= _maxIndex Then Return False
        _chars(y) = h
        Length = y + 1
        Return True
    End Function

#End Region

#Region "Truncate"
    ''' <summary>
    ''' Truncates built string at first
    ''' </summary>
    Friend Sub Clear()
        ' Only Length is reset. Capacity and old characters stay for reuse and are never read past
        ' Length.
        Length = 0
    End Sub
#End Region

#Region "New"
    ''' <summary>
    ''' Instantiates string buffer with capacity
    ''' </summary>
    Public Sub New(Optional ByVal v As Integer = 32)
        ' v is taken as the array length; by default the buffer holds 32 characters.
        _maxIndex = v
        ReDim _chars(_maxIndex - 1)
    End Sub

#End Region
End Class
