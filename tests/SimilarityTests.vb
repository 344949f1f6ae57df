Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Windows.Forms

' The similarity sort of a place (SimilaritySorter with dialogSorting, started as the place
' window starts it), the music tags it reads (ID3v1, v2.2, v2.3, v2.4), the text of ODF files
' (ZipEntryExtractor) and colours.
Public Class SimilarityTests

#Region "Made files"
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "simtest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Function Cat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray()
    End Function

    Private Shared Function Latin1(s As String) As Byte()
        Return Encoding.GetEncoding(28591).GetBytes(s)
    End Function

    Private Shared Function SyncSafe(n As Integer) As Byte()
        Return New Byte() {CByte((n >> 21) And 127), CByte((n >> 14) And 127), CByte((n >> 7) And 127), CByte(n And 127)}
    End Function

    ''' <summary>FF is followed by 00 (unsynchronisation).</summary>
    Private Shared Function Unsync(data As Byte()) As Byte()
        Dim result As New List(Of Byte)
        For Each b As Byte In data
            result.Add(b)
            If b = &HFF Then result.Add(0)
        Next
        Return result.ToArray()
    End Function

    ''' <summary>A text frame's data: encoding byte and text (with BOM for encoding 1).</summary>
    Private Shared Function Text(encoding As Byte, s As String) As Byte()
        Select Case encoding
            Case 0 : Return Cat({0}, Latin1(s))
            Case 1 : Return Cat({1, &HFF, &HFE}, System.Text.Encoding.Unicode.GetBytes(s))
            Case 2 : Return Cat({2}, System.Text.Encoding.BigEndianUnicode.GetBytes(s))
            Case Else : Return Cat({3}, System.Text.Encoding.UTF8.GetBytes(s))
        End Select
    End Function

    Private Shared Function Frame22(id As String, data As Byte()) As Byte()
        Dim n As Integer = data.Length
        Return Cat(Latin1(id), {CByte(n >> 16), CByte((n >> 8) And 255), CByte(n And 255)}, data)
    End Function

    Private Shared Function Frame23(id As String, data As Byte()) As Byte()
        Return Cat(Latin1(id), BitConverter.GetBytes(data.Length).Reverse().ToArray(), {0, 0}, data)
    End Function

    Private Shared Function Frame24(id As String, data As Byte(), Optional flags As Byte = 0) As Byte()
        Return Cat(Latin1(id), SyncSafe(data.Length), {0, flags}, data)
    End Function

    ''' <summary>An MP3 file: the tag, its padding and some frames of (made) audio.</summary>
    Private Shared Function Mp3(version As Byte, flags As Byte, ParamArray frames As Byte()()) As Byte()
        Dim body As Byte() = Cat(Cat(frames), New Byte(63) {})
        Dim audio As Byte() = Enumerable.Repeat(CByte(&HAA), 400).ToArray()
        Return Cat(Latin1("ID3"), {version, 0, flags}, SyncSafe(body.Length), body, {&HFF, &HFB, &H90, &H64}, audio)
    End Function

    Private Shared Function Mp3V1(title As String, artist As String, album As String, track As Byte) As Byte()
        Dim tag(127) As Byte
        Latin1("TAG").CopyTo(tag, 0) : Latin1(title).CopyTo(tag, 3) : Latin1(artist).CopyTo(tag, 33)
        Latin1(album).CopyTo(tag, 63) : Latin1("1984").CopyTo(tag, 93)
        tag(126) = track : tag(127) = 17
        Return Cat({&HFF, &HFB, &H90, &H64}, Enumerable.Repeat(CByte(&HAA), 400).ToArray(), tag)
    End Function

    ''' <summary>An OpenDocument text: mimetype, meta.xml and content.xml (deflated).</summary>
    Private Shared Function Odt(content As String, Optional seekable As Boolean = True, Optional withContent As Boolean = True) As Byte()
        Dim memory As New MemoryStream()
        Using zip As New ZipArchive(If(seekable, CType(memory, Stream), New ForwardOnlyStream(memory)), ZipArchiveMode.Create, True)
            Dim entries As New List(Of KeyValuePair(Of String, String)) From {
                New KeyValuePair(Of String, String)("mimetype", "application/vnd.oasis.opendocument.text"),
                New KeyValuePair(Of String, String)("meta.xml", "<office:document-meta><meta:generator>made</meta:generator></office:document-meta>")}
            If withContent Then entries.Add(New KeyValuePair(Of String, String)("content.xml", content))
            entries.Add(New KeyValuePair(Of String, String)("styles.xml", "<office:document-styles/>"))
            For Each pair In entries
                Using writer As New StreamWriter(zip.CreateEntry(pair.Key).Open(), New UTF8Encoding(False))
                    writer.Write(pair.Value)
                End Using
            Next
        End Using
        Return memory.ToArray()
    End Function

    ''' <summary>A stream that can't seek, so the archive writes data descriptors.</summary>
    Private NotInheritable Class ForwardOnlyStream : Inherits Stream
        Private ReadOnly _inner As Stream
        Public Sub New(inner As Stream)
            _inner = inner
        End Sub
        Public Overrides ReadOnly Property CanRead As Boolean = False
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = True
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Sub Flush()
            _inner.Flush()
        End Sub
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Throw New NotSupportedException()
        End Function
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            _inner.Write(buffer, offset, count)
        End Sub
    End Class

    Private Shared Function Picture(c As Color) As Bitmap
        Dim bitmap As New Bitmap(24, 24, Imaging.PixelFormat.Format32bppArgb)
        Using gr As Graphics = Graphics.FromImage(bitmap)
            gr.Clear(c)
        End Using
        Return bitmap
    End Function

    Private Shared Function MusicTags() As lib_tags_music
        NameHelper.F1()
        If AppConfig.MusicTags Is Nothing Then AppConfig.MusicTags = New lib_tags_music()
        Return AppConfig.MusicTags
    End Function

    Private Shared Function ReadTag(folder As String, name As String, bytes As Byte()) As lib_tags_music.MusicTag
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllBytes(file, bytes)
        Dim tag As lib_tags_music.MusicTag = Nothing
        Assert.True(MusicTags().TryGet(file, tag) <> 0, name & ": no tag read")
        Return tag
    End Function
#End Region

    <Fact>
    Public Sub SimilaritySortGroupsAFolderWhileTheDialogShowsProgress()
        Init()
        MusicTags()
        Dim folder As String = NewFolder()
        Dim files As New List(Of KeyValuePair(Of String, Object)) From {
            New KeyValuePair(Of String, Object)("forest-a.png", Color.FromArgb(30, 160, 40)),
            New KeyValuePair(Of String, Object)("01.mp3", Mp3(2, 0, Frame22("TT2", Text(0, "Ocean")), Frame22("TP1", Text(0, "Nightwish")))),
            New KeyValuePair(Of String, Object)("02.mp3", Mp3(3, 0, Frame23("TXXX", Text(0, New String("x"c, 300))), Frame23("TIT2", Text(1, "Enter")), Frame23("TPE1", Text(0, "Metallica")))),
            New KeyValuePair(Of String, Object)("sunset-a.png", Color.FromArgb(230, 60, 20)),
            New KeyValuePair(Of String, Object)("05.txt", "Notes about Metallica"),
            New KeyValuePair(Of String, Object)("03.mp3", Mp3(4, 0, Frame24("TIT2", Text(3, "Storm")), Frame24("TPE1", Text(2, "Nightwish")))),
            New KeyValuePair(Of String, Object)("forest-b.png", Color.FromArgb(40, 150, 30)),
            New KeyValuePair(Of String, Object)("06.odt", Odt("<office:document-content><office:body><text:p>Nightwish live</text:p></office:body></office:document-content>")),
            New KeyValuePair(Of String, Object)("04.mp3", Mp3V1("Fuel", "Metallica", "", 2)),
            New KeyValuePair(Of String, Object)("sunset-b.png", Color.FromArgb(220, 40, 30)),
            New KeyValuePair(Of String, Object)("11.webp", New Byte() {1, 2, 3})}

        ' The records as the place window adds them (AddRecord), pictures as its loader leaves them.
        Dim records As New RecordList(), keys As New ValueShiftList(Of Integer)(files.Count)
        For Each file In files
            Dim filePath As String = folder & "\" & file.Key
            Dim item As Record
            If TypeOf file.Value Is Color Then
                Dim bitmap As Bitmap = Picture(DirectCast(file.Value, Color))
                bitmap.Save(filePath.Replace("\"c, "/"c), Imaging.ImageFormat.Png)
                item = New fini_image()
                item.CFW = bitmap : item.ii = New ImageInfo(bitmap) : item.iM = 2
            ElseIf TypeOf file.Value Is String Then
                IO.File.WriteAllText(filePath.Replace("\"c, "/"c), DirectCast(file.Value, String))
                item = New Record(0UI, 0)
            Else
                IO.File.WriteAllBytes(filePath.Replace("\"c, "/"c), DirectCast(file.Value, Byte()))
                item = If(file.Key.EndsWith(".mp3"), New fini_audio(), New Record(0UI, 0))
            End If
            item.SetPath(filePath, False)
            keys.Add(records.Add(item))
        Next

        ' As PlaceSorter.SortBySimilarity: the sort on a thread, the dialog shown until it closes itself.
        Dim closedByItself As Boolean = True
        Using dialog As New dialogSorting()
            Dim started As New EventSignal(False)
            Dim worker As New Threading.Thread(Sub()
                                                   SimilaritySorter.Sort(False, dialog, records, keys, started)
                                                   dialog.MarkComplete()
                                               End Sub)
            worker.IsBackground = True
            worker.Start()
            started.WaitOne()
            Using watchdog As New Threading.Timer(Sub(state)
                                                      closedByItself = False
                                                      dialog.BeginInvoke(New MethodInvoker(Sub()
                                                                                               GetType(dialogSorting).GetField("_canClose", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(dialog, True)
                                                                                               dialog.Close()
                                                                                           End Sub))
                                                  End Sub, Nothing, 30000, Threading.Timeout.Infinite)
                dialog.ShowDialog()
            End Using
            Assert.True(worker.Join(10000))
            Assert.True(closedByItself, "the dialog did not close itself")
            Assert.Equal(files.Count * 2, dialog._progressBar.Maximum)
            Assert.True(dialog._progressBar.Value > 0)
        End Using

        Dim order As String() = Enumerable.Range(0, keys.Count).Select(Function(i) records.KeyIndex(keys._items(i)).AK).ToArray()
        Dim shown As String = String.Join(", ", order)
        Assert.Equal(files.Count, order.Length)
        ' Picture groups by colour (red before green), then the ungrouped item, then the groups of a
        ' word (artists from the tags, text of the .txt and the .odt).
        Assert.True(New HashSet(Of String)(order.Take(2)).SetEquals({"sunset-a.png", "sunset-b.png"}), shown)
        Assert.True(New HashSet(Of String)(order.Skip(2).Take(2)).SetEquals({"forest-a.png", "forest-b.png"}), shown)
        Assert.Equal("11.webp", order(4))
        Dim nightwish As String() = {"01.mp3", "03.mp3", "06.odt"}, metallica As String() = {"02.mp3", "04.mp3", "05.txt"}
        Dim first As New HashSet(Of String)(order.Skip(5).Take(3)), second As New HashSet(Of String)(order.Skip(8).Take(3))
        Assert.True((first.SetEquals(nightwish) AndAlso second.SetEquals(metallica)) OrElse (first.SetEquals(metallica) AndAlso second.SetEquals(nightwish)), shown)
    End Sub

    <Fact>
    Public Sub Id3TagsOfEachVersionReadBack()
        Dim folder As String = NewFolder()
        Dim big As Byte() = Text(0, New String("c"c, 300))

        Dim v1 = ReadTag(folder, "v1.mp3", Mp3V1("Smalltown Boy", "Bronski Beat", "The Age of Consent", 4))
        Assert.Equal({"Smalltown Boy", "Bronski Beat", "The Age of Consent"}, {v1.Title, v1.Artist, v1.Album})
        Assert.Equal(4US, v1.TrackNumber)

        ' v2.2: three-byte sizes (a 300-byte comment first), TP1 the artist (TOA the original one).
        Dim v22 = ReadTag(folder, "v22.mp3", Mp3(2, 0, Frame22("COM", big), Frame22("TT2", Text(0, "Ocean Soul")), Frame22("TOA", Text(0, "Somebody Else")),
                                               Frame22("TP1", Text(0, "Nightwish")), Frame22("TAL", Text(0, "Century Child")), Frame22("TYE", Text(0, "2002")), Frame22("TRK", Text(0, "3/12"))))
        Assert.Equal({"Ocean Soul", "Nightwish", "Century Child"}, {v22.Title, v22.Artist, v22.Album})
        Assert.Equal({2002US, 3US, 12US}, {v22.Year, v22.TrackNumber, v22.TrackTotal})

        ' v2.3: plain four-byte sizes; ISO-8859-1 and UTF-16 with either BOM.
        Dim albumBE As Byte() = Cat({1, &HFE, &HFF}, Encoding.BigEndianUnicode.GetBytes("Dangerously in Love"))
        Dim v23 = ReadTag(folder, "v23.mp3", Mp3(3, 0, Frame23("TXXX", big), Frame23("TIT2", Text(1, "Noël")), Frame23("TPE1", Text(0, "Beyoncé")),
                                               Frame23("TALB", albumBE), Frame23("TYER", Text(0, "2003")), Frame23("TRCK", Text(0, "07/14"))))
        Assert.Equal({"Noël", "Beyoncé", "Dangerously in Love"}, {v23.Title, v23.Artist, v23.Album})
        Assert.Equal({2003US, 7US, 14US}, {v23.Year, v23.TrackNumber, v23.TrackTotal})

        ' v2.4: synchsafe sizes (a 20000-byte frame first); UTF-16BE without BOM and UTF-8.
        Dim v24 = ReadTag(folder, "v24.mp3", Mp3(4, 0, Frame24("PRIV", New Byte(19999) {}), Frame24("TIT2", Text(3, "Jóga")), Frame24("TPE1", Text(2, "Björk")),
                                               Frame24("TALB", Text(3, "Homogenic")), Frame24("TYER", Text(0, "1997")), Frame24("TRCK", Text(0, "2/10"))))
        Assert.Equal({"Jóga", "Björk", "Homogenic"}, {v24.Title, v24.Artist, v24.Album})
        Assert.Equal({1997US, 2US, 10US}, {v24.Year, v24.TrackNumber, v24.TrackTotal})
    End Sub

    <Fact>
    Public Sub Id3UnsynchronisedCompressedAndOddFramesKeepTheTag()
        Dim folder As String = NewFolder()

        ' v2.2 with the tag's unsynchronisation flag: FF 00 in the data stands for FF.
        Dim v22 = ReadTag(folder, "u22.mp3", Mp3(2, &H80, Frame22("TT2", Unsync(Text(1, "Ÿes"))), Frame22("TP1", Unsync(Text(1, "Yello")))))
        Assert.Equal({"Ÿes", "Yello"}, {v22.Title, v22.Artist})

        ' v2.4 frames with their own flags: unsynchronisation with a data length indicator, and
        ' zlib compression.
        Dim title As Byte() = Text(1, "ÿmir")
        Dim packed As New MemoryStream()
        packed.Write({&H78, &H9C}, 0, 2)
        Dim album As Byte() = Text(3, String.Join(" ", Enumerable.Repeat("Deflated", 40)))
        Using deflater As New DeflateStream(packed, CompressionMode.Compress, True)
            deflater.Write(album, 0, album.Length)
        End Using
        packed.Write({0, 0, 0, 0}, 0, 4)
        Dim v24 = ReadTag(folder, "u24.mp3", Mp3(4, 0, Frame24("TIT2", Cat(SyncSafe(title.Length), Unsync(title)), 3),
                                                Frame24("TALB", Cat(SyncSafe(album.Length), packed.ToArray()), 9), Frame24("TPE1", Text(0, "Ymir"))))
        Assert.Equal({"ÿmir", "Ymir"}, {v24.Title, v24.Artist})
        Assert.Equal(String.Join(" ", Enumerable.Repeat("Deflated", 40)), v24.Album)

        ' A year or a track that is not of the expected form is passed over; the rest stays.
        Dim odd = ReadTag(folder, "odd.mp3", Mp3(3, 0, Frame23("TYER", Text(0, "99")), Frame23("TRCK", Text(0, "7")), Frame23("TIT2", Text(0, "Kept"))))
        Assert.Equal("Kept", odd.Title)
        Assert.Equal({0US, 0US}, {odd.Year, odd.TrackNumber})
    End Sub

    <Fact>
    Public Sub ZipEntryOfAnOpenDocumentOrAnArchive()
        Dim folder As String = NewFolder()
        Dim content As String = "<office:document-content><office:body>" &
            String.Concat(Enumerable.Range(0, 3000).Select(Function(i) "<text:p>line " & i & "</text:p>")) & "</office:body></office:document-content>"
        Dim contentEntry As New Regex("^content\.xml$", RegexOptions.IgnoreCase)
        For Each seekable As Boolean In {True, False}
            Dim file As String = Path.Combine(folder, "doc" & seekable.ToString() & ".odt")
            IO.File.WriteAllBytes(file, Odt(content, seekable))
            Using source As Stream = FileHelper.tw(file), entry As MemoryStream = ZipEntryExtractor.ExtractMatchingEntry(source, contentEntry, Nothing)
                Assert.Equal(content, New StreamReader(entry, Encoding.UTF8).ReadToEnd().TrimEnd(ChrW(0)))
            End Using
        Next
        ' No content.xml: nothing, not another entry.
        Dim empty As String = Path.Combine(folder, "nocontent.odt")
        IO.File.WriteAllBytes(empty, Odt(content, True, False))
        Using source As Stream = FileHelper.tw(empty)
            Assert.Null(ZipEntryExtractor.ExtractMatchingEntry(source, contentEntry, Nothing))
        End Using
        ' An archive without a cover: the first image by name, as for its thumbnail, not another entry.
        Dim archive As New MemoryStream()
        Using zip As New ZipArchive(archive, ZipArchiveMode.Create, True)
            For Each name As String In {"page2.png", "page1.png", "info.xml"}
                Using writer As New StreamWriter(zip.CreateEntry(name).Open())
                    writer.Write("data of " & name)
                End Using
            Next
        End Using
        archive.Position = 0
        Using entry As MemoryStream = ZipEntryExtractor.ExtractMatchingEntry(archive, New Regex("^cover\..{3,4}$"), New Regex("\.png$"))
            Assert.Equal("data of page1.png", New StreamReader(entry).ReadToEnd())
        End Using
        ' No entry of either pattern: nothing, not bytes from elsewhere in the file.
        archive = New MemoryStream()
        Using zip As New ZipArchive(archive, ZipArchiveMode.Create, True)
            Using writer As New StreamWriter(zip.CreateEntry("info.xml").Open())
                writer.Write("data of info.xml")
            End Using
        End Using
        archive.Position = 0
        Assert.Null(ZipEntryExtractor.ExtractMatchingEntry(archive, New Regex("^cover\..{3,4}$"), New Regex("\.png$")))
    End Sub

    <Fact>
    Public Sub ColoursHueAndSectors()
        ' Hue on the 0 to 255 scale: red 0, green 85, blue 170.
        Assert.Equal({0, 85, 170}, {New ColorHelper.HslColor(Color.FromArgb(255, 0, 0)).Hue, New ColorHelper.HslColor(Color.FromArgb(0, 255, 0)).Hue, New ColorHelper.HslColor(Color.FromArgb(0, 0, 255)).Hue})
        ' Every hue goes back to a colour of that hue (within the rounding of the 0 to 255 scale).
        For hue As Integer = 0 To 255
            Dim back As New ColorHelper.HslColor(New ColorHelper.HslColor(255, hue, 255, 128).ToColor())
            Dim distance As Integer = Math.Abs(back.Hue - hue)
            Assert.True(Math.Min(distance, 256 - distance) <= 2, "hue " & hue & " came back as " & back.Hue)
        Next
        ' A colour given a new alpha keeps that alpha and its own red, green and blue.
        Assert.Equal(Color.FromArgb(200, 255, 128, 0), ColorHelper.WithAlpha(200, Color.FromArgb(255, 128, 0)))
    End Sub

End Class
