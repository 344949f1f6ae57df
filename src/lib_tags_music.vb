Imports System.IO, System.Text

''' <summary>
''' Caches music tags per file path on top of CacheBase, stored under the base name mtg.
''' TryLoadValue reads an ID3v2.2, v2.3 or v2.4 tag at the file's start frame by frame, keeping
''' title, artist, album, year and track. When no v2 tag of those versions is there, it falls back
''' to an ID3v1 block in the last 128 bytes. The V2 and V3 helpers undo unsynchronisation and, for
''' v2.3/v2.4, compression, before DecodeText turns the bytes into a string. TryReadRecord and
''' WriteRecord store a tag as a flag byte followed by its non-empty fields.
''' </summary>
Friend NotInheritable Class lib_tags_music
    Inherits CacheBase(Of lib_tags_music.MusicTag)

    ''' <summary>
    ''' Zero numbers and empty strings mean absent, which IsEmpty and the record flag byte both rely
    ''' on.
    ''' </summary>
    Friend NotInheritable Class MusicTag
        Implements System.IComparable(Of MusicTag)
        Friend Title As String
        Friend Artist, Album As String
        Friend TrackNumber As UShort
        Friend TrackTotal As UShort
        Friend Year As UShort
        ''' <summary>
        ''' True only when all six fields are empty or zero; TryLoadValue returns False for such a
        ''' tag.
        ''' </summary>
        Friend Function IsEmpty() As Boolean
            If Not (String.IsNullOrEmpty(Title) AndAlso String.IsNullOrEmpty(Artist) AndAlso String.IsNullOrEmpty(Album) AndAlso TrackNumber = 0 AndAlso TrackTotal = 0 AndAlso Year = 0) Then Return False
            Return True
        End Function
        ''' <summary>
        ''' Any text that is not a whole number from 0 to 65535 gives year 0.
        ''' </summary>
        Friend Sub ParseYear(ByVal value As String)
            If Not UShort.TryParse(value, Me.Year) Then Me.Year = 0
        End Sub
        ''' <summary>
        ''' Reads "number/total". With no slash nothing is set; "3/12" gives 3 and 12, while "3/x"
        ''' leaves both 0, since a failed total parse resets the number.
        ''' </summary>
        Friend Sub ParseTrack(ByVal value As String)
            Dim i As Integer = value.IndexOf("/"c)
            With Me
                If i >= 0 AndAlso UShort.TryParse(value.Substring(0, i), .TrackNumber) Then
                    If Not UShort.TryParse(value.Substring(i + 1, value.Length - i - 1), .TrackTotal) Then .TrackNumber = 0
                End If
            End With
        End Sub
        ''' <summary>
        ''' Orders by artist, then year, then album, then track number; years come before albums, so
        ''' for one artist a 1999 album sorts before any 2001 one whatever their titles.
        ''' </summary>
        Public Function CompareTo(ByVal other As MusicTag) As Integer Implements System.IComparable(Of MusicTag).CompareTo
            Dim Z As Integer = API.lOc(Artist, other.Artist)
            If Z = 0 Then
                Dim ix As UShort = Year, iy As UShort = other.Year
                If ix = iy Then
                    Z = API.lOc(Album, other.Album)
                    If Z <> 0 Then Return Z
                    ix = TrackNumber : iy = other.TrackNumber
                    If ix = iy Then Return 0
                End If
                If ix > iy Then Return 1
                Return -1
            End If
            Return Z
        End Function
    End Class

    ''' <summary>
    ''' Bit masks: dt_a, dt_b and dt_d test frame format flags, while dt_e and dt_f also mark title
    ''' and album in a stored record's flag byte.
    ''' </summary>
    Private Const dt_n As Integer = 0
    Private Const dt_a As Integer = 1
    Private Const dt_b As Integer = 2
    Private Const dt_c As Integer = 4
    Private Const dt_d As Integer = 8
    Private Const dt_e As Integer = 16
    Private Const dt_f As Integer = 32
    Private Const dt_g As Integer = 64
    ''' <summary>
    ''' A v2.2 frame header is a 3-byte id and a 3-byte big-endian size, so size bytes 00 01 02 give
    ''' 258. A short read or zero size returns False, which ends the frame loop, as happens at
    ''' padding after the last frame.
    ''' </summary>
    Private Shared Function ReadFrameHeaderV2(ByVal AI As Stream, ByVal AL() As Byte, ByRef l As Integer) As Boolean
        If AI.Read(AL, 0, 6) = 6 Then
            l = (CInt(AL(3)) << 16) Or (CInt(AL(4)) << 8) Or AL(5)
            Return l > 0
        End If
    End Function
    ''' <summary>
    ''' Reads a 4-byte id, 4-byte size and two flag bytes; size bytes 00 00 02 01 give 257 in v2.4
    ''' (2 &lt;&lt; 7 Or 1) and 513 in v2.3.
    ''' </summary>
    Private Shared Function ReadFrameHeaderV3(ByVal AI As Stream, ByVal AL() As Byte, ByRef l As Integer, ByRef f As Short, ByVal v As Byte) As Boolean
        If AI.Read(AL, 0, 10) = 10 Then
            ' v2.4 sizes are synchsafe (7 bits a byte), v2.3 sizes plain big-endian.
            l = If(v = 4, (CInt(AL(4)) << 21) Or (CInt(AL(5)) << 14) Or (CInt(AL(6)) << 7), (CInt(AL(4)) << 24) Or (CInt(AL(5)) << 16) Or (CInt(AL(6)) << 8)) Or AL(7)
            If l > 0 Then
                ' The format flags byte: data length indicator dt_a, unsynchronisation dt_b, compression dt_d.
                f = AL(9)
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads l bytes into AL, growing it when bl, its tracked length, is too small; since AL is
    ''' ByRef, the caller's buffer is replaced. When the tag-wide flags f have bit &amp;H80, FF 00
    ''' 41 becomes FF 41 and k = 2. k is the usable length in AL.
    ''' </summary>
    Private Shared Function ReadFrameDataV2(ByVal AI As Stream, ByRef AL() As Byte, ByVal f As Short, ByVal l As Integer, ByRef bl As Integer, ByRef k As Integer) As Boolean
        If l > 0 Then
            If bl < l Then
                bl = l
                ReDim AL(l - 1)
            End If
            If AI.Read(AL, 0, l) = l Then
                If (f And &H80) = &H80 Then  ' the tag is unsynchronised
                    Dim D7(l - 1) As Byte, p As Integer, zu As Integer
                    Do
                        If AL(p) = &HFFUI Then
                            If p < l - 1 Then
                                p += 1
                                ' FF 00 stands for FF.
                                D7(zu) = &HFFUI : zu += 1
                                If AL(p) Then D7(zu) = AL(p) : zu += 1
                            Else
                                Exit Do
                            End If
                        Else
                            D7(zu) = AL(p) : zu += 1
                        End If
                        If p >= l - 1 Then Exit Do Else p += 1
                    Loop
                    Array.Copy(D7, AL, zu)
                    k = zu
                Else
                    k = l
                End If
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' With dt_a, a 4-byte synchsafe data length indicator comes first, goes into k and is taken
    ''' out of l. Unsynchronisation is undone per frame, then with dt_d the data must inflate to
    ''' exactly k bytes or False is returned. Without compression, k becomes the bytes left after
    ''' unsynchronisation.
    ''' </summary>
    Private Shared Function ReadFrameDataV3(ByVal AI As Stream, ByRef AL() As Byte, ByVal f As Short, ByVal l As Integer, ByRef bl As Integer, ByRef k As Integer) As Boolean
        If f And dt_a Then
            If AI.Read(AL, 0, 4) <> 4 Then Return False
            k = (CInt(AL(0)) << 21) Or (CInt(AL(1)) << 14) Or (CInt(AL(2)) << 7) Or AL(3) : l -= 4
        End If
        If l > 0 Then
            If bl < l Then
                bl = l
                ReDim AL(l - 1)
            End If
            If AI.Read(AL, 0, l) = l Then
                If (f And dt_b) = dt_b Then
                    Dim D7(l - 1) As Byte, p As Integer, zu As Integer
                    Do
                        If AL(p) = &HFFUI Then
                            If p < l - 1 Then
                                p += 1
                                ' FF 00 stands for FF.
                                D7(zu) = &HFFUI : zu += 1
                                If AL(p) Then D7(zu) = AL(p) : zu += 1
                            Else
                                Exit Do
                            End If
                        Else
                            D7(zu) = AL(p) : zu += 1
                        End If
                        If p >= l - 1 Then Exit Do Else p += 1
                    Loop
                    Array.Copy(D7, AL, zu)
                    l = zu
                End If
                If f And dt_d Then
                    ' The frame's zlib data (2-byte header skipped) inflates to the k bytes of the data length indicator.
                    If k <= 0 OrElse l < 2 Then Return False
                    ' The packed bytes are copied out because the inflated output is written into
                    ' AL itself.
                    Dim packed(l - 1) As Byte : Array.Copy(AL, packed, l)
                    If bl < k Then bl = k : ReDim AL(k - 1)
                    Using v As New IO.Compression.DeflateStream(New MemoryStream(packed, 2, l - 2), IO.Compression.CompressionMode.Decompress)
                        l = 0
                        ' DeflateStream may return fewer bytes than asked, so reading repeats
                        ' until k bytes or the end of data.
                        Do
                            Dim n As Integer = v.Read(AL, l, k - l)
                            If n <= 0 Then Exit Do
                            l += n
                        Loop While l < k
                    End Using
                    Return k = l
                Else
                    k = l
                    Return True
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' The first byte selects the encoding and is not part of the text; in case 1, bytes 1 and 2
    ''' are the byte order mark, FF FE meaning little-endian. An unknown byte, or a case-1 frame of
    ''' 2 bytes or less, fails. With tx False, all k bytes are read as ASCII.
    ''' </summary>
    Private Shared Function DecodeText(ByVal AL() As Byte, ByVal k As Integer, ByVal tx As Boolean, ByRef z As String) As Boolean
        If tx Then
            Select Case AL(0)
                Case 0 : z = Encoding.GetEncoding(28591).GetString(AL, 1, k - 1)  ' ISO-8859-1
                Case 1
                    If k > 2 Then
                        If AL(1) = &HFFUI AndAlso AL(2) = &HFEUI Then
                            z = TextEncodings.UnicodeEncoding.GetString(AL, 3, k - 3)
                        Else
                            z = TextEncodings.BigEndianUnicodeEncoding.GetString(AL, 3, k - 3)
                        End If
                    Else
                        Return False
                    End If
                Case 2 : z = TextEncodings.BigEndianUnicodeEncoding.GetString(AL, 1, k - 1)  ' UTF-16BE without BOM
                Case 3 : z = TextEncodings.Utf8Encoding.GetString(AL, 1, k - 1)
                Case Else : Return False
            End Select
        Else
            z = TextEncodings.AsciiEncoding.GetString(AL, 0, k)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads and decodes one text frame, failing if either step fails; ReadTextV2 does the same for
    ''' v2.2 frames.
    ''' </summary>
    Private Shared Function ReadTextV3(ByVal AI As Stream, ByRef AL() As Byte, ByVal f As Short, ByVal l As Integer, ByRef bl As Integer, ByRef z As String, Optional ByVal tx As Boolean = True) As Boolean
        Dim k As Integer
        If Not ReadFrameDataV3(AI, AL, f, l, bl, k) OrElse Not DecodeText(AL, k, tx, z) Then Return False
        Return True
    End Function
    Private Shared Function ReadTextV2(ByVal AI As Stream, ByRef AL() As Byte, ByVal f As Short, ByVal l As Integer, ByRef bl As Integer, ByRef z As String, Optional ByVal tx As Boolean = True) As Boolean
        Dim k As Integer
        If Not ReadFrameDataV2(AI, AL, f, l, bl, k) OrElse Not DecodeText(AL, k, tx, z) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Returns False when the file cannot be opened and API.eR accepts the error, when it is under
    ''' 10 bytes, when no usable tag is found, when a recognised frame fails to read, or when every
    ''' field is empty. Other open errors are rethrown.
    ''' </summary>
    Protected Overrides Function TryLoadValue(ByVal filePath As String, ByRef zt As MusicTag) As Boolean
        Dim AI As Stream = Nothing
        Try
            AI = FileHelper.tw(filePath)
        Catch ex As System.Exception
            If API.eR(ex) Then Return False
            Throw
        End Try
        Using AI
            ' ti holds the tag header, then each frame header and frame data; the frame readers
            ' may swap in a larger array, and bl tracks its length.
            Dim ti(127) As Byte
            If AI.Read(ti, 0, 10) <> 10 Then Return False
            Dim bl As Integer = 128, tagged As Boolean
            zt = New MusicTag
            ' Bytes 73, 68, 51 spell "ID3"; byte 3 is the major version.
            If ti(0) = 73 AndAlso ti(1) = 68 AndAlso ti(2) = 51 Then
                Dim f As Short, l As Integer, fg As UInteger, gz As String = Nothing, v As Byte = ti(3)
                Select Case ti(3)
                    Case 2
                        ' In v2.2, f is the tag-wide flag byte, so its &H80 bit makes
                        ' ReadFrameDataV2 undo unsynchronisation in every frame.
                        f = ti(5)  ' the tag's flags
                        Do While ReadFrameHeaderV2(AI, ti, l)
                            ' The four little-endian bytes shifted left by 8 keep only the three
                            ' id bytes in the top 24 bits: T, T, 2 (54 54 32) become &H32545400.
                            fg = BitConverter.ToUInt32(ti, 0) << 8
                            If fg = &H32545400UI Then               'TT2
                                If Not ReadTextV2(AI, ti, f, l, bl, zt.Title) Then zt = Nothing : Return False
                            ElseIf fg = &H31505400UI OrElse fg = &H32505400UI Then  'TP1/TP2
                                If Not ReadTextV2(AI, ti, f, l, bl, zt.Artist) Then zt = Nothing : Return False
                            ElseIf fg = &H4C415400UI Then           'TAL
                                If Not ReadTextV2(AI, ti, f, l, bl, zt.Album) Then zt = Nothing : Return False
                            ElseIf fg = &H45595400UI Then           'TYE
                                ' A year counts only at exactly 4 characters, and a track needs at
                                ' least 3, as in "1/9".
                                If Not ReadTextV2(AI, ti, f, l, bl, gz) Then zt = Nothing : Return False Else If gz.Length = 4 Then zt.ParseYear(gz)
                            ElseIf fg = &H4B525400UI Then           'TRK
                                If Not ReadTextV2(AI, ti, f, l, bl, gz) Then zt = Nothing : Return False Else If gz.Length > 2 Then zt.ParseTrack(gz)
                            Else
                                ' Frames not kept are skipped by their size.
                                AI.Position += l
                            End If
                        Loop
                        tagged = True
                    Case 3, 4
                        ' Here f is refreshed from each frame's own header, so its flags apply per
                        ' frame.
                        Do While ReadFrameHeaderV3(AI, ti, l, f, v)
                            ' The 4 id bytes read little-endian, so TIT2 becomes &H32544954.
                            fg = BitConverter.ToUInt32(ti, 0)
                            If fg = &H32544954UI Then               'TIT2
                                If Not ReadTextV3(AI, ti, f, l, bl, zt.Title) Then zt = Nothing : Return False
                            ElseIf fg = &H31455054UI OrElse fg = &H32455054UI Then  'TPE1/TPE2
                                If Not ReadTextV3(AI, ti, f, l, bl, zt.Artist) Then zt = Nothing : Return False
                            ElseIf fg = &H424C4154UI Then           'TALB
                                If Not ReadTextV3(AI, ti, f, l, bl, zt.Album) Then zt = Nothing : Return False
                            ElseIf fg = &H52455954UI Then           'TYER
                                If Not ReadTextV3(AI, ti, f, l, bl, gz) Then zt = Nothing : Return False Else If gz.Length = 4 Then zt.ParseYear(gz)
                            ElseIf fg = &H4B435254UI Then           'TRCK
                                If Not ReadTextV3(AI, ti, f, l, bl, gz) Then zt = Nothing : Return False Else If gz.Length > 2 Then zt.ParseTrack(gz)
                            Else
                                AI.Position += l
                            End If
                        Loop
                        tagged = True
                End Select
            End If
            If Not tagged Then
                ' Seek must land past 128, so the file must be over 256 bytes; the block starts
                ' with "TAG", then 30-byte title, artist and album fields.
                If AI.Seek(-128, IO.SeekOrigin.End) > 128 AndAlso AI.Read(ti, 0, 127) = 127 AndAlso String.Equals(TextEncodings.AsciiEncoding.GetString(ti, 0, 3), "TAG") Then
                    zt.Title = TextEncodings.AsciiEncoding.GetString(ti, 3, 30).TrimEnd(ChrW(0), " "c)
                    zt.Artist = TextEncodings.AsciiEncoding.GetString(ti, 33, 30).TrimEnd(ChrW(0), " "c)
                    zt.Album = TextEncodings.AsciiEncoding.GetString(ti, 63, 30).TrimEnd(ChrW(0), " "c)
                    ' A zero at byte 125 marks byte 126 as the track number; the year and genre
                    ' bytes are not read.
                    If ti(125) = 0 Then zt.TrackNumber = ti(126)
                Else
                    zt = Nothing : Return False
                End If
            End If
        End Using
        If zt.IsEmpty Then
            zt = Nothing : Return False
        End If
        ' A tag without a title gets NameHelper.ZGE of the path instead.
        If zt.Title Is Nothing OrElse zt.Title.Length = 0 Then zt.Title = NameHelper.ZGE(filePath)
        Return True
    End Function
    ''' <summary>
    ''' Reads what WriteRecord writes: a flag byte, then the fields its bits name, in the same
    ''' order. A zero flag byte is rejected, since a tag returned by TryLoadValue is never empty.
    ''' </summary>
    Protected Overrides Function TryReadRecord(ByVal f As BinaryDataReader, ByRef i As MusicTag) As Boolean
        Dim b As Byte
        If f.rByte(b) <> 1 OrElse b = 0 Then Return False
        i = New MusicTag
        If b And 1 AndAlso f.ReadUInt16(i.TrackTotal) <> 1 Then Return False
        If b And 2 AndAlso f.ReadUInt16(i.TrackNumber) <> 1 Then Return False
        If b And 4 AndAlso f.ReadUInt16(i.Year) <> 1 Then Return False
        If b And 8 AndAlso f.rStr16(i.Artist) <> 1 Then Return False
        If b And dt_e AndAlso f.rStr16(i.Title) <> 1 Then Return False
        If b And dt_f AndAlso f.rStr16(i.Album) <> 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Bits 1, 2 and 4 mark track total, track number and year; bits 8, 16 and 32 mark artist,
    ''' title and album, and only marked fields follow. A tag with year 1999 and a title gives flag
    ''' 20, then the year, then the title.
    ''' </summary>
    Protected Overrides Sub WriteRecord(ByVal fs As BinaryDataWriter, ByVal i As MusicTag)
        Dim k As Integer
        If i.TrackTotal > 0 Then k = 1
        If i.TrackNumber > 0 Then k = k Or 2
        If i.Year > 0 Then k = k Or 4
        If i.Artist IsNot Nothing AndAlso i.Artist.Length > 0 Then k = k Or 8
        If i.Title IsNot Nothing AndAlso i.Title.Length > 0 Then k = k Or dt_e
        If i.Album IsNot Nothing AndAlso i.Album.Length > 0 Then k = k Or dt_f
        fs.wByte(k)
        If i.TrackTotal > 0 Then fs.WriteUInt16(i.TrackTotal)
        If i.TrackNumber > 0 Then fs.WriteUInt16(i.TrackNumber)
        If i.Year > 0 Then fs.WriteUInt16(i.Year)
        If k And 8 Then fs.wStr16(i.Artist)
        If k And dt_e Then fs.wStr16(i.Title)
        If k And dt_f Then fs.wStr16(i.Album)
    End Sub
    Protected Overrides ReadOnly Property FileBaseName() As String
        Get
            Return "mtg"
        End Get
    End Property
    Friend Sub New()
        ' Initial capacities of 64 entries and 24 failed paths.
        MyBase.New(64, 24)
    End Sub
End Class
