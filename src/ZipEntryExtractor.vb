' Finds one entry in a ZIP stream by scanning its bytes for local file header signatures, with no
' use of a central directory. The entry's data is returned in a new MemoryStream positioned at 0.
' An entry whose name matches EntryPattern is extracted at once; otherwise the fallback match kept
' during the scan is used. Data is copied raw or inflated with DeflateStream. Nothing is returned
' when no entry qualifies, a needed read comes up short, or no data could be read; other errors
' propagate after any partial result is closed.
Imports System.Text.RegularExpressions

Friend Module ZipEntryExtractor

    Public Function ExtractMatchingEntry(ByVal Source As IO.Stream, ByVal EntryPattern As Regex, ByVal FallbackPattern As Regex) As IO.MemoryStream
        Dim Result As IO.MemoryStream = Nothing
        Dim BestName As String = Nothing
        Dim HasPrimary, HasFallback As Boolean
        Dim BestPos As Long
        Dim BestIsDescriptor, BestCompressed As Boolean
        Dim BestSize As Integer

        Try
            Dim Count As Integer
            Dim Buffer As Byte()
            ' Tracks the buffer's length while headers are parsed; it only grows.
            Dim BufferSize As Integer = 16384
            Buffer = New Byte(16383) {}

            If EntryPattern IsNot Nothing Then HasPrimary = True
            If FallbackPattern IsNot Nothing Then HasFallback = True

            If Source.Read(Buffer, 0, 1) = 1 Then
                Dim IsDescriptor, Compressed As Boolean
                Dim Name As String
                Dim Size, DataSize As Integer
                Dim Pos As Long
NextByte:
                Do
                    ' The bytes 80, 75, 3, 4 are the local header signature. A mismatched byte
                    ' jumps back to NextByte, where that same byte is tested again as a possible
                    ' start, and a repeated 80 stays in the inner loop.
                    If Buffer(0) = 80 Then
                        Do
                            If Source.Read(Buffer, 0, 1) <> 1 Then GoTo NotFound

                            Select Case Buffer(0)
                                Case 75
                                    If Source.Read(Buffer, 0, 1) <> 1 Then GoTo NotFound
                                    If Buffer(0) <> 3 Then GoTo NextByte
                                    If Source.Read(Buffer, 0, 1) <> 1 Then GoTo NotFound
                                    If Buffer(0) = 4 Then Exit Do
                                    GoTo NextByte
                                Case 80
                                Case Else
                                    GoTo NextByte
                            End Select
                        Loop

                        ' The stream sits just past the signature; Pos moves to the flag word at
                        ' header offset 6, which is read together with the compression method.
                        Pos = Source.Position + 2
                        Source.Position = Pos
                        If Source.Read(Buffer, 0, 4) = 4 Then
                            ' IsDescriptor, set when the flag word is exactly 2056, makes a
                            ' scanned length exclude 16 extra bytes. Any nonzero method is treated
                            ' as deflate.
                            IsDescriptor = BitConverter.ToInt16(Buffer, 0) = 2056
                            Compressed = BitConverter.ToInt16(Buffer, 2) <> 0

                            ' The compressed size is at offset 18, and the name and extra-field
                            ' lengths are at offset 26.
                            Pos += 12
                            Source.Position = Pos
                            If Source.Read(Buffer, 0, 4) = 4 Then
                                Size = BitConverter.ToInt32(Buffer, 0)

                                Pos += 8
                                Source.Position = Pos
                                If Source.Read(Buffer, 0, 4) = 4 Then
                                    Dim NameLength As Integer = BitConverter.ToUInt16(Buffer, 0)

                                    ' Pos now points at the entry's data, past the 30-byte header,
                                    ' the name and the extra field.
                                    Pos += 4 + NameLength + BitConverter.ToUInt16(Buffer, 2)

                                    If BufferSize < NameLength Then
                                        BufferSize = NameLength
                                        Buffer = New Byte(BufferSize - 1) {}
                                    End If

                                    If Source.Read(Buffer, 0, NameLength) = NameLength Then
                                        Name = TextEncodings.AsciiEncoding.GetString(Buffer, 0, NameLength)

                                        If HasPrimary AndAlso EntryPattern.IsMatch(Name) Then GoTo Extract

                                        ' Of the fallback matches, the first in logical name order is
                                        ' kept.
                                        If HasFallback AndAlso FallbackPattern.IsMatch(Name) AndAlso (BestPos = 0 OrElse API.lOc(Name, BestName) = -1) Then
                                            BestName = Name
                                            BestPos = Pos
                                            BestSize = Size
                                            BestIsDescriptor = IsDescriptor
                                            BestCompressed = Compressed
                                        End If

                                        ' Scanning resumes at the data start, so the entry's data
                                        ' bytes are searched for signatures too.
                                        Source.Position = Pos
                                    End If
                                End If
                            End If
                        End If
                    End If
                Loop While Source.Read(Buffer, 0, 1) = 1

                If Not HasFallback OrElse BestPos <= 0 Then GoTo NotFound

                Pos = BestPos
                Size = BestSize
                IsDescriptor = BestIsDescriptor
                Compressed = BestCompressed
Extract:
                Source.Position = Pos
                ' A size of 0 means the length must be found: the data runs until the next local
                ' header signature or the end of the stream.
                If Size = 0 Then
                    If Source.Read(Buffer, 0, 1) = 1 Then
NextByte2:
                        Do
                            If Buffer(0) = 80 Then
                                Do
                                    If Source.Read(Buffer, 0, 1) <> 1 Then GoTo NotFound

                                    Select Case Buffer(0)
                                        Case 75
                                            If Source.Read(Buffer, 0, 1) <> 1 Then GoTo EndOfData
                                            If Buffer(0) <> 3 Then GoTo NextByte2
                                            If Source.Read(Buffer, 0, 1) <> 1 Then GoTo EndOfData
                                            If Buffer(0) = 4 Then GoTo EndOfData
                                            GoTo NextByte2
                                        Case 80
                                        Case Else
                                            GoTo NextByte2
                                    End Select
                                Loop
                            End If
                        Loop While Source.Read(Buffer, 0, 1) = 1
                    End If
EndOfData:
                    ' The position is 4 bytes past the next signature, and 16 more are dropped
                    ' when IsDescriptor is set. Data starting at 100, with the next signature read
                    ' up to 160, gives 56 bytes, or 44 with IsDescriptor.
                    DataSize = CInt(Source.Position - If(IsDescriptor, Pos + 16, Pos + 4))

                    If DataSize <= 0 Then GoTo NotFound
                    Source.Position = Pos
                Else
                    ' A stated size must fit in what is left of the stream.
                    If Size < 0 OrElse Size > Source.Length - Pos Then GoTo NotFound
                    DataSize = Size
                End If

                If BufferSize < DataSize Then Buffer = New Byte(DataSize - 1) {}
                ' One Read fills the data, and a short read keeps only the bytes it returned.
                Count = Source.Read(Buffer, 0, DataSize)

                If Count > 0 Then
                    Result = New IO.MemoryStream()

                    If Compressed Then
                        ' Inflated data is read in chunks of DataSize bytes. Only a zero read ends
                        ' the loop, since a chunk may come back short before the end.
                        Dim Output As Byte() = New Byte(DataSize - 1) {}
                        ' The deflate input is the whole buffer, which may be longer than the data
                        ' read.
                        Dim Input As New IO.MemoryStream(Buffer)
                        Try
                            Dim Inflater As New IO.Compression.DeflateStream(Input, IO.Compression.CompressionMode.Decompress)
                            Try
                                Do
                                    Count = Inflater.Read(Output, 0, DataSize)
                                    If Count = 0 Then Exit Do
                                    If Count < DataSize Then
                                        Result.Write(Output, 0, Count)
                                        Continue Do
                                    End If
                                    Result.Write(Output, 0, Count)
                                Loop
                            Finally
                                Inflater.Close()
                            End Try
                        Finally
                            Input.Close()
                        End Try
                    Else
                        Result.Write(Buffer, 0, Count)
                    End If
                    ' Rewound so the caller reads from the start.
                    Result.Position = 0

                    Return Result
                End If
            End If

        Catch
            If Result IsNot Nothing Then Result.Close()
            Throw
        End Try
' Reached when nothing matched, a needed read came up short, or no data was read.
NotFound:
        Return Nothing
    End Function

End Module
