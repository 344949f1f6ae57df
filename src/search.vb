' Holds three independent pieces: a record that follows a playback controller through listener
' callbacks, a sorter that reorders record keys by shared words and image colour, and a
' reader-writer gate. The audio record creates its controller on the first OpenViewer call and
' signals it on later calls. The end callback, the failure callback and ResetState each take the
' controller with one atomic exchange, so only the first of them to arrive acts on it.
' SimilaritySorter.Sort builds one item per key, indexes the words of each item's search text,
' ranks keywords into groups, stamps group data on the items, and writes the keys back in sorted
' order. ReadWriteGate keeps reader and writer counts in interlocked integers and uses the monitor
' on itself only for waiting.
Option Strict On
Imports System.IO
Imports System.Threading
Imports System.Runtime.CompilerServices

''' <summary>
''' Record whose field VI is set by the playback callbacks below: 2 when playback starts, then 1 or
''' 0 when it ends, and 0 when it fails. The MarkReady, ResetReady and CanOpen overrides leave VI
''' unchanged while it is 2.
''' </summary>
Class fini_audio
    Inherits Record
    Implements MediaUtil.IPlaybackListener

    ''' <summary>
    ''' OpenViewer sets this field. OnPlaybackEnded, OnPlaybackFailed and ResetState clear it with
    ''' Interlocked.Exchange, and whichever of them clears it first is the only one to act.
    ''' </summary>
    Private _controller As MediaUtil.PlaybackController


    'worker    (it is a callback)
    Friend Overloads Sub OnPlaybackStarted() Implements MediaUtil.IPlaybackListener.OnPlaybackStarted
        ' Unlike the end and failure callbacks, this one leaves _controller in place, so a later
        ' OpenViewer call signals the running controller instead of creating a new one.
        If ilm() Then
            mmm()
            CFQ = True
            VI = 2
            If dlm() = False Then CT.H6(key)
        End If
    End Sub

    Friend Overloads Sub OnPlaybackEnded() Implements MediaUtil.IPlaybackListener.OnPlaybackEnded
        ' Exchange reads and clears the field in one step, so if ResetState or the failure
        ' callback already took the controller, this callback returns without touching VI.
        If Interlocked.Exchange(_controller, Nothing) Is Nothing Then Return
        If ilm() Then
            ' Once this branch runs, VI leaves 2: it becomes 1 when CT.Z2fc equals this record's
            ' key, otherwise 0.
            If CT.Z2fc = key Then
                VI = 1
            Else
                VI = 0
            End If
            If dlm() = False Then CT.H6(key)
        End If
    End Sub

    Friend Overloads Sub OnPlaybackFailed() Implements MediaUtil.IPlaybackListener.OnPlaybackFailed
        If Interlocked.Exchange(_controller, Nothing) Is Nothing Then Return
        If ilm() Then
            ' Failure sets VI to 0 whatever CT.Z2fc holds.
            VI = 0
            If dlm() = False Then CT.H6(key)
        End If
    End Sub

    Friend Overrides Sub MarkReady()
        ' Example: with VI at 0 or 1 this sets 1; with VI at 2 the call has no effect until an end
        ' or failure callback runs.
        If VI <> 2 Then VI = 1
    End Sub

    Friend Overrides Sub ResetReady()
        If VI <> 2 Then VI = 0
    End Sub

    Friend Overrides Function CanOpen() As Boolean
        ' For any value but 2 this resets VI to 0 and returns True; while VI is 2 it returns False
        ' and changes nothing.
        If VI <> 2 Then
            VI = 0
            Return True
        End If
        Return False
    End Function


    'worker / client    

    Friend Overrides Sub OpenViewer()
        ' The field is read once into a local, so a callback that clears _controller between the
        ' test and the Signal call cannot cause a call on Nothing.
        Dim a As MediaUtil.PlaybackController = _controller
        If a IsNot Nothing Then
            a.Signal()
        Else
            CFT = True
            CFQ = False
            ' The new controller gets this record as its listener, so its callbacks arrive at the
            ' three IPlaybackListener methods above.
            _controller = New MediaUtil.PlaybackController(Me)
        End If
    End Sub

    Public Sub New()
        MyBase.New(0UI, 0)
        Q5 = 1UI
        CFQ = True
    End Sub

    Protected Overrides Sub ResetState()
        ' The controller is taken with Exchange before Shutdown is called, so any end or failure
        ' callback that arrives afterwards finds the field empty and returns at once.
        Dim d As MediaUtil.PlaybackController = Interlocked.Exchange(_controller, Nothing)
        If d IsNot Nothing Then d.Shutdown()
    End Sub

End Class

''' <summary>
''' Reorders record keys so that items sharing a ranked keyword sit together. Groups that contain
''' images are ordered by their average hue, and items inside a group are ordered by kind-specific
''' keys.
''' </summary>
NotInheritable Class SimilaritySorter
    Private Const ExtensionClass0 As Integer = 0
    Private Const ExtensionClass1 As Integer = 1
    Private Const ExtensionClass2 As Integer = 2
    Private Const ExtensionClass3 As Integer = 3
    Private Const ExtensionClass4 As Integer = 4
    Private Const ExtensionClass5 As Integer = 5
    Private Const ExtensionClass6 As Integer = 6
    Private Const ExtensionClass7 As Integer = 7
    Private Const ExtensionClass8 As Integer = 8
    Private Const ExtensionClass9 As Integer = 9

    Private Const ItemKind0 As Integer = 0
    Private Const ItemKind1 As Integer = 1
    Private Const ItemKind2 As Integer = 2
    Private Const ItemKind3 As Integer = 3
    Private Const ItemKind4 As Integer = 4
    Private Const ItemKind5 As Integer = 5
    Private Const ItemKind6 As Integer = 6
    Private Const ItemKind7 As Integer = 7
    Private Const ItemKind8 As Integer = 8
    Private Const ItemKind9 As Integer = 9
    Private Const ItemKind10 As Integer = 10
    Private Const ItemKind11 As Integer = 11

    ''' <summary>
    ''' Pairs a ranked keyword with the sorted indexes, into the items list built by Sort, of the
    ''' items filed under it.
    ''' </summary>
    Private Structure KeywordGroup
        Friend ReadOnly Keyword As String
        Friend ReadOnly Items As ValueSortedList(Of Integer)
        Public Sub New(ByVal word As String, ByVal members As ValueSortedList(Of Integer))
            Keyword = word : Items = members
        End Sub
    End Structure

    ''' <summary>
    ''' Orders ranking scores ascending. Any pair that is neither equal nor greater, NaN included,
    ''' gets -1.
    ''' </summary>
    Private NotInheritable Class DoubleComparer : Implements IComparer(Of Double)
        Public Function Compare(ByVal a As Double, ByVal b As Double) As Integer Implements IComparer(Of Double).Compare
            If a = b Then Return 0
            If a > b Then Return 1
            Return -1
        End Function
    End Class

    ''' <summary>
    ''' Ascending table of 40 packed extension codes searched by Sort. The branchless search there
    ''' depends on this order and this length.
    ''' </summary>
    Private Shared kk1() As Integer = New Integer() {
4281929, 4345168, 4476739, 4607062, 4671814, 4740173, 4870215, 5059649, 5065558, 5066803, _
5066804, 5066823, 5194823, 5194832, 5194835, 5194836, 5195591, 5198401, 5262919, 5263444, _
5264196, 5395526, 5461575, 5527636, 5718358, 5721409, 5721414, 5784390, 5786707, 5786956, _
1146045272, 1213484364, 1246774599, 1296647241, 1297106247, 1347441752, 1414088262, _
1464156749, 1464156752, 1481397080}

    ''' <summary>
    ''' Category for the kk1 entry at the same index; Sort's Select Case turns it into an item class
    ''' and kind.
    ''' </summary>
    Private Shared te() As Integer = New Integer() {
2, 9, 1, 2, 9, 5, 9, 3, 2, 4, 2, 2, 0, 0, 0, 0, 2, 8, 9, 1, 8, 1, 7, 6, 3, 3, 9, 7, _
1, 5, 1, 5, 9, 3, 2, 1, 9, 2, 9, 1}

    ''' <summary>
    ''' One record prepared for sorting. Key is written back at the end, and Sort fills the Group
    ''' fields after ranking. GroupHue starts at 384, above every hue ComputeHue returns (0 to 359),
    ''' so ungrouped items and groups without images sort after groups with colour.
    ''' </summary>
    Private Class SortItem : Implements IComparable(Of SortItem)
        Friend Kind As Integer
        Friend Key As Integer
        Friend FileSize As ULong

        Friend GroupCount As Integer
        Friend GroupHue As Integer
        Friend GroupChroma As Integer

        ''' <summary>
        ''' Index of the ranked group that last claimed this item; an item in several groups keeps
        ''' only the last tag written.
        ''' </summary>
        Friend GroupTag As Integer

        Friend FilePath As String
        Friend DisplayName As String

        Public Sub New(ByVal itemKey As Integer, ByVal path As String, ByVal name As String, ByVal size As ULong, Optional ByVal itemKind As Integer = 1)
            With Me
                .Key = itemKey
                .GroupHue = 384
                .Kind = itemKind
                .FilePath = path
                .DisplayName = name
                .FileSize = size
            End With
        End Sub

        ''' <summary>
        ''' Compares group hue, group chroma, group size, group tag and kind in that order, then the
        ''' names through API.lOc, then file size. Each tie passes to the next key, and the first
        ''' unequal integer pair is decided by the test at the bottom. Example: with hue 384 and
        ''' chroma 0 on both sides, an ungrouped item (GroupCount 0) sorts before a member of a
        ''' three-item group without images.
        ''' </summary>
        Friend Function CompareTo(ByVal B As SortItem) As Integer
            Dim t2 As Integer, t1 As Integer

            t1 = GroupHue : t2 = B.GroupHue

            If t1 = t2 Then
                t1 = GroupChroma : t2 = B.GroupChroma
                If t1 = t2 Then
                    t1 = GroupCount : t2 = B.GroupCount
                    If t1 = t2 Then
                        t1 = GroupTag : t2 = B.GroupTag
                        If t1 = t2 Then
                            t1 = Kind : t2 = B.Kind

                            If t1 = t2 Then
                                t1 = API.lOc(DisplayName, B.DisplayName)
                                If t1 = 0 Then
                                    Dim t4 As ULong = FileSize : Dim t3 As ULong = B.FileSize
                                    If t4 = t3 Then Return 0
                                    If t4 > t3 Then Return 1
                                    Return -1
                                End If

                                Return t1
                            End If
                        End If
                    End If
                End If
            End If

            If t1 > t2 Then Return 1
            Return -1
        End Function

        ''' <summary>
        ''' The IComparable entry point routes to the Friend CompareTo, so both paths share one
        ''' ordering.
        ''' </summary>
        Private Function ComparableCompareTo(ByVal B As SortItem) As Integer Implements System.IComparable(Of SortItem).CompareTo
            Return CompareTo(B)
        End Function

        ''' <summary>
        ''' Sort splits this text into words for grouping. The base class gives the display name
        ''' only; subclasses append content or tags.
        ''' </summary>
        Friend Overridable Function GetSearchText() As String
            Return DisplayName
        End Function

    End Class

    Private Class TextItem : Inherits SortItem


        Public Sub New(ByVal itemKey As Integer, ByVal path As String, ByVal name As String, ByVal size As ULong)
            ' Passes kind 10, which HtmlItem and OpenDocumentItem inherit.
            MyBase.New(itemKey, path, name, size, 10)
        End Sub

        Friend Overrides Function GetSearchText() As String
            ' Unless AppConfig.IsDirty is set, a zero-length file keeps just its name; the Decimal
            ' comparison amounts to FileSize = 0.
            If Not AppConfig.IsDirty AndAlso Decimal.Compare(New Decimal(FileSize), Decimal.Zero) = 0 Then Return DisplayName

            Dim s1 As String = Nothing

            ' FileHelper.MV gets the path and the limit &H140000 (1,310,720). A result of 0 or
            ' less leaves the name alone.
            If FileHelper.MV(FilePath, &H140000, s1) <= 0 Then Return DisplayName
            Return DisplayName & " " & s1

        End Function

    End Class

    Private NotInheritable Class HtmlItem : Inherits TextItem
        Public Sub New(ByVal itemKey As Integer, ByVal path As String, ByVal name As String, ByVal size As ULong)
            MyBase.New(itemKey, path, name, size)
        End Sub

        Friend Overrides Function GetSearchText() As String
            ' Unless AppConfig.IsDirty is set, files over &H1400000 bytes (20,971,520) are not
            ' read. OpenDocumentItem and AudioItem use the same cut-off.
            If Not AppConfig.IsDirty AndAlso FileSize > &H1400000UI Then Return DisplayName
            Dim s1 As String = Nothing
            If FileHelper.KZ(FilePath, s1) <= 0 Then Return DisplayName
            ' If the normalised text comes back Nothing or empty, the name alone is returned.
            s1 = HtmlText.NormalizeHtml(s1)
            If s1 Is Nothing OrElse s1.Length <= 0 Then Return DisplayName
            Return DisplayName & " " & s1
        End Function
    End Class

    Private NotInheritable Class OpenDocumentItem : Inherits TextItem
        ''' <summary>
        ''' The pattern is anchored and case-insensitive, so only an entry whose whole name is
        ''' content.xml in any letter case matches, not one with text before or after it.
        ''' </summary>
        Private Shared ContentEntry As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("^content\.xml$", System.Text.RegularExpressions.RegexOptions.Compiled Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Public Sub New(ByVal itemKey As Integer, ByVal path As String, ByVal name As String, ByVal size As ULong)
            MyBase.New(itemKey, path, name, size)
        End Sub

        Friend Overrides Function GetSearchText() As String
            If Not AppConfig.IsDirty AndAlso FileSize > &H1400000UI Then Return DisplayName

            Try

                Dim s As Stream = Nothing
                Dim ms As MemoryStream = Nothing
                Dim len As Integer
                Dim bu As Byte()

                ' The source stream is closed in its own Finally as soon as extraction ends or
                ' fails, before the extracted copy is examined.
                Try
                    Try
                        s = FileHelper.tw(FilePath)
                        ms = ZipEntryExtractor.ExtractMatchingEntry(s, ContentEntry, Nothing)
                    Finally
                        If s IsNot Nothing Then s.Close()
                    End Try

                    If ms Is Nothing Then Return DisplayName

                    ' GetBuffer can return an array longer than the data, so len, taken from
                    ' Length, bounds the decode. The array reference taken here stays usable after
                    ' ms is closed below.
                    len = CInt(ms.Length)
                    bu = ms.GetBuffer
                Finally
                    If ms IsNot Nothing Then ms.Close()
                End Try

                ' The extracted markup is decoded with TextEncodings.AsciiEncoding and then passed
                ' through HtmlText.NormalizeHtml, as HtmlItem does.
                Dim s1 As String = TextEncodings.AsciiEncoding.GetString(bu, 0, len)
                If s1 IsNot Nothing AndAlso s1.Length > 0 Then
                    s1 = HtmlText.NormalizeHtml(s1)
                    If s1 IsNot Nothing AndAlso s1.Length > 0 Then Return DisplayName & " " & s1
                End If

            Catch ex As Exception
                ' Exceptions that API.eR accepts are absorbed and the name alone is returned; any
                ' other exception is rethrown to the caller.
                If Not API.eR(ex) Then Throw
            End Try

            Return DisplayName
        End Function
    End Class

    ''' <summary>
    ''' Kind 3 item that measures its bitmap once, in the constructor, and is ordered by those
    ''' colour figures.
    ''' </summary>
    Private NotInheritable Class ImageItem : Inherits SortItem

        ''' <summary>
        ''' Gives an integer hue in degrees from average channels. The largest channel, with red
        ''' checked first and then green, picks a sector around 0, 120 or 240. Example: (200, 100,
        ''' 150) has range 100 and green below blue, so 60 * -50 \ 100 = -30, plus 360 gives 330.
        ''' Only equal channels give range 0, and those reach just the first branch, so no division
        ''' by zero occurs.
        ''' </summary>
        Private Shared Function ComputeHue(ByVal red As Long, ByVal green As Long, ByVal blue As Long) As Integer
            Dim min As Long = System.Math.Min(red, System.Math.Min(green, blue))
            Dim max As Long = System.Math.Max(red, System.Math.Max(green, blue))
            Dim range As Long = max - min

            If max = red Then
                If green >= blue Then
                    If range = 0 Then Return 0
                    Return CInt((60L * (green - blue)) \ range)
                Else
                    If green < blue Then
                        Return CInt((60L * (green - blue)) \ range) + 360
                    End If
                End If
            Else
                If max = green Then Return CInt((60L * (blue - red)) \ range) + 120
                If max = blue Then Return CInt((60L * (red - green)) \ range) + 240
            End If

            Return 0
        End Function

        ''' <summary>
        ''' For a fully transparent image, Hue, Brightness, Chroma and DarkRatio stay 0.
        ''' </summary>
        Friend Hue As Integer
        Friend Brightness As Integer
        Friend Chroma As Integer
        Friend DarkRatio As Double
        Friend PixelCount As Long
        Friend PixelWidth As Integer
        Friend PixelHeight As Integer
        Friend Coverage As Integer


        Public Sub New(ByVal itemKey As Integer, ByVal path As String, ByVal name As String, ByVal size As ULong, ByVal picture As Bitmap)
            MyBase.New(itemKey, path, name, size, 3)
            PixelWidth = picture.Width
            PixelHeight = picture.Height
            Dim lastColumn As Integer = PixelWidth
            Dim lastRow As Integer = PixelHeight
            With picture
                Dim rc As New Rectangle(0, 0, lastColumn, lastRow)
                ' The whole bitmap is locked as 32-bit ARGB, so every pixel is four bytes whatever
                ' the source format. The bytes are copied out and the bits unlocked in Finally
                ' before any analysis.
                Dim data As Imaging.BitmapData = .LockBits(rc, Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
                Dim stride As Integer
                Dim l As Integer
                Dim bu() As Byte
                Try

                    stride = data.Stride
                    l = PixelHeight * stride

                    ' ReDim gives l + 1 bytes; l = height × stride covers every row, padding
                    ' included.
                    ReDim bu(l)
                    DynamicMemoryCopy.CopyPointerToBytes.Invoke(bu, data.Scan0, l)
                Finally
                    .UnlockBits(data)
                End Try

                Dim i As Integer = 0
                Dim column As Integer = 0
                Dim row As Integer = 0

                Dim r As Integer, g As Integer, b As Integer

                Dim cr As Long = 0
                Dim cg As Long = 0
                Dim cb As Long = 0
                Dim sumAlpha As Long = 0
                Dim total As Long = 0
                Dim dif As Long = 0
                Dim transparent As Long = 0

                ' After the decrements, lastColumn and lastRow are the last valid indexes. Stride
                ' then becomes the jump from the last pixel of one row to the first pixel of the
                ' next. Example: width 3 and stride 12 leave stride 4, so from i = 8 the next row
                ' starts at 12.
                lastColumn -= 1
                lastRow -= 1

                stride -= lastColumn << 2

                While True
                    ' Format32bppArgb lies in memory as B, G, R, A.
                    r = bu(i + 2)
                    g = bu(i + 1)
                    b = bu(i)
                    If bu(i + 3) = 0 Then transparent += 1
                    ' The sums include every pixel, transparent ones too, so the averages below
                    ' are taken over the full pixel count.
                    cr += r : cg += g : cb += b
                    sumAlpha += bu(i + 3)
                    ' Per-pixel chroma is the largest channel minus the smallest. A pixel counts
                    ' as dark only when all three channels are below 127.
                    dif += System.Math.Max(r, System.Math.Max(g, b)) - System.Math.Min(r, System.Math.Min(g, b))
                    If r < 127 AndAlso g < 127 AndAlso b < 127 Then total += 1

                    If column = lastColumn Then
                        If row = lastRow Then Exit While

                        column = 0
                        row += 1
                        i += stride
                    Else
                        column += 1
                        i += 4
                    End If
                End While

                PixelCount = CLng(PixelHeight) * CLng(PixelWidth)
                ' A fully transparent image stops here, since it has no colour to average.
                If PixelCount = transparent Then Brightness = 0 : Chroma = 0 : DarkRatio = 0 : Return

                sumAlpha = sumAlpha \ PixelCount
                ' Example: two opaque pixels (255,0,0) and (0,0,255) give averages (127,0,127),
                ' Chroma 255, Brightness 84 and DarkRatio 0. ComputeHue treats red as largest with
                ' green below blue, giving 60 * -127 \ 127 + 360 = 300.
                cr = cr \ PixelCount : cg = cg \ PixelCount
                cb = cb \ PixelCount : Coverage = CInt((((PixelCount - transparent) * PixelWidth * Coverage) \ PixelCount))
                Chroma = CInt(dif \ PixelCount)

                Brightness = CInt((cr + cg + cb) \ 3)
                Hue = ComputeHue(cr, cg, cb)
                DarkRatio = CDbl(total) / PixelCount

            End With

        End Sub

        ''' <summary>
        ''' Uses the same group keys as the base class, then hue, chroma, dark ratio, pixel count
        ''' and file size. Kind and name are not consulted; both sides are kind 3.
        ''' </summary>
        Friend Overloads Function CompareTo(ByVal B As ImageItem) As Integer
            Dim t2 As Integer, t1 As Integer

            t1 = GroupHue : t2 = B.GroupHue

            If t1 = t2 Then
                t1 = GroupChroma : t2 = B.GroupChroma
                If t1 = t2 Then
                    t1 = GroupCount : t2 = B.GroupCount
                    If t1 = t2 Then
                        t1 = GroupTag : t2 = B.GroupTag
                        If t1 = t2 Then
                            t1 = Hue : t2 = B.Hue
                            If t1 = t2 Then
                                t1 = Chroma : t2 = B.Chroma
                                If t1 = t2 Then
                                    Dim d1 As Double = DarkRatio : Dim d2 As Double = B.DarkRatio
                                    If d1 = d2 Then
                                        Dim l1 As Long = PixelCount : Dim l2 As Long = B.PixelCount
                                        If l1 = l2 Then
                                            Dim ua As ULong = FileSize : Dim ub As ULong = B.FileSize
                                            If ua = ub Then Return 0
                                            If ua > ub Then Return 1
                                            Return -1
                                        End If
                                        If l1 > l2 Then Return 1
                                        Return -1
                                    End If
                                    If d1 > d2 Then Return 1
                                    Return -1
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            If t1 > t2 Then Return 1
            Return -1
        End Function

    End Class

    ''' <summary>
    ''' Picks the richest comparison both items share: ImageItem with ImageItem, AudioItem with
    ''' AudioItem, and SortItem.CompareTo for every other pair. An image and a non-image therefore
    ''' meet on group keys and then kind.
    ''' </summary>
    Private NotInheritable Class ItemComparer : Implements IComparer(Of SortItem)
        Public Function Compare(ByVal x As SortItem, ByVal y As SortItem) As Integer Implements IComparer(Of SortItem).Compare
            If x Is y Then Return 0

            Dim zx As ImageItem = TryCast(x, ImageItem)
            If zx IsNot Nothing Then
                Dim y1 As ImageItem = TryCast(y, ImageItem)
                If y1 IsNot Nothing Then Return zx.CompareTo(y1)
            Else
                Dim z8 As AudioItem = TryCast(x, AudioItem)
                If z8 IsNot Nothing Then
                    Dim s8 As AudioItem = TryCast(y, AudioItem)
                    If s8 IsNot Nothing Then Return z8.CompareTo(s8)
                End If
            End If

            ' x is typed SortItem here, so this call binds to the base CompareTo even when x is an
            ' ImageItem or AudioItem.
            Return x.CompareTo(y)
        End Function
    End Class

    ''' <summary>
    ''' Kind 8 item whose search text and in-group order come from music tags looked up through
    ''' AppConfig.MusicTags.
    ''' </summary>
    Private Class AudioItem : Inherits SortItem

        Private _tags As lib_tags_music.MusicTag
        Private _tagState As Integer '0 uninitialized 1 uninitialized null 2 initialized

        Public Sub New(ByVal itemKey As Integer, ByVal path As String, ByVal name As String, ByVal size As ULong)
            MyBase.New(itemKey, path, name, size, 8)
        End Sub

        ''' <summary>
        ''' Looks the tags up at most once. State 0 calls TryGet and moves to 2 on a nonzero result,
        ''' otherwise to 1; after that the answer is fixed. Unless AppConfig.IsDirty is set, files
        ''' over &amp;H1400000 bytes go straight to 1.
        ''' </summary>
        Protected Function LoadTags() As Boolean
            Select Case _tagState
                Case 0
                    If (AppConfig.IsDirty OrElse FileSize <= &H1400000UI) AndAlso AppConfig.MusicTags.TryGet(FilePath, _tags) <> 0 Then
                        _tagState = 2
                        Return LoadTags()
                    End If

                    _tagState = 1

                Case 2
                    Return True
            End Select

            Return False
        End Function

        Friend Overrides Function GetSearchText() As String
            If LoadTags() Then
                Dim tags As lib_tags_music.MusicTag = _tags
                ' Artist, album and title follow the name, separated by spaces, so their words are
                ' indexed too.
                Return DisplayName & " " & tags.Artist & " " & tags.Album & " " & tags.Title
            End If

            Return DisplayName
        End Function

        Friend Overloads Function CompareTo(ByVal B As AudioItem) As Integer
            Dim t2 As Integer, t1 As Integer

            t1 = GroupHue : t2 = B.GroupHue

            If t1 = t2 Then
                t1 = GroupChroma : t2 = B.GroupChroma
                If t1 = t2 Then
                    t1 = GroupCount : t2 = B.GroupCount
                    If t1 = t2 Then
                        t1 = GroupTag : t2 = B.GroupTag
                        If t1 = t2 Then

                            ' After the group keys: if both are tagged, the tags decide and then
                            ' file size ascending. A tagged item sorts after an untagged one, and
                            ' two untagged items compare equal with no name fallback.
                            If LoadTags() Then
                                If Not B.LoadTags() Then Return 1
                                t1 = _tags.CompareTo(B._tags)
                                If t1 = 0 Then
                                    Dim u1 As ULong = FileSize : Dim u2 As ULong = B.FileSize
                                    If u1 = u2 Then Return 0
                                    If u1 < u2 Then Return -1
                                    Return 1
                                End If
                                Return t1
                            ElseIf B.LoadTags() Then
                                Return -1
                            Else
                                Return 0
                            End If

                        End If
                    End If
                End If
            End If

            If t1 > t2 Then Return 1
            Return -1
        End Function

    End Class

    ''' <summary>
    ''' Does its work in stages that report through dialog. Building items and indexing words each
    ''' advance progress once per item, hence the maximum of twice the record count. started is set
    ''' before any work begins. Keys are rewritten in place, ascending or, with descending,
    ''' reversed.
    ''' </summary>
    Friend Shared Sub Sort(ByVal descending As Boolean, ByVal dialog As dialogSorting, ByVal records As RecordList, ByVal keys As ValueShiftList(Of Integer), ByVal started As EventSignal)
        Dim groupCount, imageCount, itemIndex, progress As Integer
        Dim hueSum, chromaSum As Long
        dialog._progressMaximum = records.Count << 1
        started.Set()
        Dim entry As Record
        Dim items As FastList(Of SortItem)
        Dim wordLength As Integer
        Dim item As SortItem
        Dim lastIndex As Integer
        Dim wordIndex As Dictionary(Of String, ValueSortedList(Of Integer))
        Dim groupTags As Dictionary(Of String, Integer)
        Dim matches As ValueSortedList(Of Integer)
        Dim pos As Integer
        Dim ch As Char
        Dim ext As String
        Dim groupHue As Integer
        Dim word As String

        ' Any exception from here on ends Sort silently through the empty Catch. keys is then left
        ' however far it got, possibly cleared or partly refilled.
        Try
            Dim wordStart, groupChroma, code, slot, groupTag, member, groupSize As Integer
            Dim text As String
            Dim image As ImageItem
            Dim members As Integer()
            Dim groupItems As ValueSortedList(Of Integer)
            Dim groups As KeywordGroup()
            Dim itemArray As SortItem()
            Dim covered As SortedFastList(Of String)
            Dim keywordCount, threshold, sharedCount, totalShared, subsumed, otherSize, keywordSize, k, rank, rankedCount As Integer
            Dim keyword, otherKeyword As String
            Dim keywordItems, otherItems As ValueSortedList(Of Integer)
            Dim ranked As SortedArrayMap(Of Double, KeywordGroup)

            Dim count As Integer = records.Count
            wordIndex = New Dictionary(Of String, ValueSortedList(Of Integer))(count)
            groupTags = New Dictionary(Of String, Integer)(count)
            items = New FastList(Of SortItem)(count)

            'sort all for key lookup
            Dim sortedKeys As Integer() = keys._items
            count = keys.Count
            ' Sorting the key array in place fixes the order in which items are built, and with it
            ' the item indexes that the word index stores.
            Array.Sort(Of Integer)(sortedKeys, 0, count, Nothing)

            While progress < count
                entry = records.KeyIndex(sortedKeys(progress))
                ' Entries with MN set are cast to fini_directory. Their Q5 values 1, 2, 4 and 7
                ' become kinds 7, 4, 2 and 9, and any other value becomes 0; within a group these
                ' kinds interleave with the file kinds 1, 3, 8, 10 and 11.
                If entry.MN Then
                    With CType(entry, fini_directory)
                        Dim kind As Integer
                        Select Case .Q5
                            Case 1
                                kind = 7
                            Case 2
                                kind = 4
                            Case 4
                                kind = 2
                            Case 7
                                kind = 9
                            Case Else
                                kind = 0
                        End Select
                        items.Add(New SortItem(entry.key, entry.E0, entry.CHJ, entry.J2, kind))
                    End With
                Else
                    ' Entries with Q5 = 4 skip the extension table. They become images only when
                    ' FG is False and iM is above 1; otherwise they are plain kind 1 items.
                    If entry.Q5 = 4 Then
                        If entry.FG OrElse entry.iM <= 1 Then
                            items.Add(New SortItem(entry.key, entry.E0, entry.CHJ, entry.J2, 1))
                            GoTo NextRecord
                        End If
                        GoTo AddImage
                    End If

                    ' Only extensions of 3 or 4 characters are looked up. Any other length, or a
                    ' code not in kk1, gives a plain kind 1 item.
                    ext = entry.HZ
                    slot = ext.Length
                    If slot = 3 OrElse slot = 4 Then

                        ' The low byte of each character is packed with the first character
                        ' highest, three characters into 24 bits and a fourth shifted in below
                        ' them. No case folding happens, so matching is exact on those bytes.
                        code = (255 And AscW(ext.Chars(0))) << 16 Or (255 And AscW(ext.Chars(1))) << 8 Or 255 And AscW(ext.Chars(2))
                        If slot = 4 Then code = code << 8 Or 255 And AscW(ext.Chars(3))

                        ' Branchless binary search for the last kk1 index whose value is at most
                        ' code. (x And MinValue) >> 31 is -1 for a negative difference and 0
                        ' otherwise, so each step adds its width only when code is not below the
                        ' probe. The first probe, at 32, starts from 8 or 0, so the steps 16, 8,
                        ' 4, 2 and 1 end in 32..39 or 0..31.
                        slot = (1 + (((code - kk1(32)) And Integer.MinValue) >> 31)) << 3
                        slot += (1 + (((code - kk1(slot + 16)) And Integer.MinValue) >> 31)) << 4
                        slot += (1 + (((code - kk1(slot + 8)) And Integer.MinValue) >> 31)) << 3
                        slot += (1 + (((code - kk1(slot + 4)) And Integer.MinValue) >> 31)) << 2
                        slot += (1 + (((code - kk1(slot + 2)) And Integer.MinValue) >> 31)) << 1
                        slot += 1 + (((code - kk1(slot + 1)) And Integer.MinValue) >> 31)

                        ' Example: for code equal to kk1(20), the probes at 32, 16, 24, 20, 22 and
                        ' 21 add 0, 16, 0, 4, 0 and 0. Slot is 20, the equality holds, and te(20)
                        ' picks the case.
                        If kk1(slot) = code Then
                            ' Table categories map to items: 8 and 9 to an image or kind 3, 7 to
                            ' kind 3, 6 to TextItem, 5 to HtmlItem, 4 to AudioItem, 3 to kind 8, 2
                            ' to kind 11, 1 to kind 10, and anything else to OpenDocumentItem.
                            Select Case te(slot)
                                Case 8, 9
                                    ' This takes the image path only when both conditions hold (a
                                    ' picture of its own, sized); otherwise it stays a kind 3 item
                                    ' without colour data.
                                    If Not entry.FG AndAlso entry.iM > 1 Then GoTo AddImage
                                    items.Add(New SortItem(entry.key, entry.E0, entry.CHJ, entry.J2, 3))
                                Case 7
                                    items.Add(New SortItem(entry.key, entry.E0, entry.CHJ, entry.J2, 3))
                                Case 6
                                    items.Add(New TextItem(entry.key, entry.E0, entry.CHJ, entry.J2))
                                Case 5
                                    items.Add(New HtmlItem(entry.key, entry.E0, entry.CHJ, entry.J2))
                                Case 4
                                    items.Add(New AudioItem(entry.key, entry.E0, entry.CHJ, entry.J2))
                                Case 3
                                    items.Add(New SortItem(entry.key, entry.E0, entry.CHJ, entry.J2, 8))
                                Case 2
                                    items.Add(New SortItem(entry.key, entry.E0, entry.CHJ, entry.J2, 11))
                                Case 1
                                    items.Add(New SortItem(entry.key, entry.E0, entry.CHJ, entry.J2, 10))
                                Case Else
                                    items.Add(New OpenDocumentItem(entry.key, entry.E0, entry.CHJ, entry.J2))
                            End Select
                            GoTo NextRecord
                        End If
                    End If
                    items.Add(New SortItem(entry.key, entry.E0, entry.CHJ, entry.J2, 1))
                    GoTo NextRecord
AddImage:
                    ' The ImageItem constructor reads the whole bitmap from entry.CFW before the
                    ' loop moves on.
                    items.Add(New ImageItem(entry.key, entry.E0, entry.CHJ, entry.J2, CType(entry.CFW, Bitmap)))
                End If
NextRecord:
                progress += 1 : dialog.SetProgress(progress)
            End While

            itemArray = items._items
            count = items.Count
            ' The indexes stored in wordIndex are positions in items.
            While itemIndex < count

                text = itemArray(itemIndex).GetSearchText

                ' Texts of 4 characters or fewer are not scanned; for longer ones lastIndex
                ' becomes the index of the final character.
                lastIndex = text.Length
                If lastIndex > 4 Then
                    lastIndex -= 1
                    wordStart = 0 'proper start index for intermediate words
                    pos = 0 'index

                    While True
                        ch = text.Chars(pos)
                        ' A word character is a letter A-Z or a-z, or any character above '~'.
                        ' Digits, spaces and the other ASCII punctuation end a word. Example:
                        ' 'Blue Sky Photo2' yields BLUE and PHOTO; Sky is too short, and the 2
                        ' acts as a separator.
                        If ch > "@"c Then
                            If ch >= "["c AndAlso ch <= "`"c Then GoTo Separator
                            If ch < "{"c OrElse ch > "~" Then GoTo WordChar
                        End If
Separator:
                        'consider a word only if its length is within [4,64]
                        If pos = wordStart Then GoTo SkipSeparator
                        wordLength = pos - wordStart
                        pos += 1
                        If wordLength < 4 OrElse wordLength > 64 Then GoTo WordDone
                        ' Words are upper-cased with the invariant culture, so Blue and BLUE share
                        ' one entry.
                        word = GraphicsResources.InvariantTextInfo.ToUpper(text.Substring(wordStart, wordLength))
AddWord:
                        ' A word already indexed gets this item through AddIfMissing.
                        If wordIndex.TryGetValue(word, matches) Then
                            matches.AddIfMissing(itemIndex)
                        Else
                            ' A new word is also credited to every key already present that starts
                            ' with it: with SUNSET indexed, a later SUNS adds its item to SUNSET
                            ' too. Keys added later are not credited with items of shorter words
                            ' seen earlier.
                            For Each existing As String In wordIndex.Keys
                                If GraphicsResources.InvariantCompareInfo.IsPrefix(existing, word, Globalization.CompareOptions.Ordinal) Then
                                    CType(wordIndex(existing), SortedFastList(Of Integer)).Add(itemIndex)
                                End If
                            Next
                            matches = New ValueSortedList(Of Integer)(CType(Nothing, IComparer(Of Integer)))
                            CType(matches, SortedFastList(Of Integer)).Add(itemIndex)
                            wordIndex.Add(word, matches)
                        End If
                        GoTo WordDone
SkipSeparator:
                        pos += 1
WordDone:
                        'reached end?
                        If pos >= lastIndex Then Exit While
                        wordStart = pos
                        Continue While
WordChar:
                        ' At the final character the open word is closed here, since no separator
                        ' follows it. If the scan never left index 0, the whole text is the word,
                        ' and lastIndex 3 to 63 means lengths 4 to 64.
                        If pos < lastIndex Then
                            pos += 1
                        Else
                            If wordStart = 0 Then
                                If lastIndex < 3 OrElse lastIndex > 63 Then Exit While
                                word = GraphicsResources.InvariantTextInfo.ToUpper(text)
                                GoTo AddWord
                            End If
                            wordLength = lastIndex - wordStart + 1
                            If wordLength < 4 OrElse wordLength > 64 Then Exit While
                            word = GraphicsResources.InvariantTextInfo.ToUpper(text.Substring(wordStart, wordLength))
                            GoTo AddWord
                        End If
                    End While

                End If

                itemIndex += 1 : progress += 1 : dialog.SetProgress(progress)
            End While

            ' A keyword is ranked only if no earlier keyword has covered it and it has more than
            ' one item.
            groupTag = 0
            covered = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter)
            keywordCount = wordIndex.Count
            ranked = New SortedArrayMap(Of Double, KeywordGroup)(New DoubleComparer(), keywordCount)
            For Each pair As KeyValuePair(Of String, ValueSortedList(Of Integer)) In wordIndex
                keyword = pair.Key
                If Not covered.Contains(keyword) Then
                    keywordItems = pair.Value
                    keywordSize = keywordItems.Count
                    If keywordSize > 1 Then
                        threshold = keywordSize * 3
                        sharedCount = 0
                        totalShared = 0
                        subsumed = 0
                        ' Every keyword, this one included, is tested; sharedCount counts how many
                        ' of this keyword's items the other keyword also holds.
                        For Each other As KeyValuePair(Of String, ValueSortedList(Of Integer)) In wordIndex
                            otherItems = other.Value
                            sharedCount = 0
                            For k = keywordItems.Count - 1 To 0 Step -1
                                If CType(otherItems, SortedFastList(Of Integer)).Contains(keywordItems._items(k)) Then sharedCount += 1
                            Next
                            totalShared += sharedCount
                            ' When the other keyword holds all of them, two cases follow. If it is
                            ' larger but under 100 items, or under three times this size, this
                            ' keyword is dropped unranked. Otherwise, the keyword itself included,
                            ' the other is marked covered and added to subsumed. Example: 5 items
                            ' inside a 12-item keyword are dropped; inside a 150-item keyword they
                            ' subsume it.
                            If sharedCount = keywordSize Then
                                otherSize = otherItems.Count
                                If otherSize > keywordSize Then
                                    If otherSize < 100 OrElse otherSize < threshold Then GoTo NextKeyword
                                End If
                                otherKeyword = other.Key
                                If Not covered.Contains(otherKeyword) Then covered.Add(otherKeyword)
                                subsumed += 1
                            End If
                        Next
                        ' Score example: a 5-letter keyword with 2 items among 10 keywords,
                        ' sharing 1 item with one other keyword and subsuming only itself, has
                        ' totalShared 3. That gives 3 / (1 + 3 - 2) × (1 - 2/10) × (1 - 1/5) = 1.5
                        ' × 0.8 × 0.8 = 0.96.
                        ranked.Add(CDbl(totalShared) / CDbl(1 + totalShared - subsumed * keywordSize) * (1.0R - CDbl(keywordSize) / CDbl(keywordCount)) * (1.0R - 1.0R / keyword.Length), New KeywordGroup(keyword, keywordItems))
                    End If
                End If
NextKeyword:
            Next

            ' Scores are sorted ascending, and wordIndex is refilled in that order for the tagging
            ' loops that follow.
            ranked.SortByKey()
            wordIndex.Clear()
            rankedCount = ranked.Count
            groups = ranked.Values
            For rank = 0 To rankedCount - 1
                wordIndex.Add(groups(rank).Keyword, groups(rank).Items)
            Next

            itemArray = items._items
            For Each pair As KeyValuePair(Of String, ValueSortedList(Of Integer)) In wordIndex
                ' Tags are numbered in walk order and written to every member, so an item in
                ' several groups keeps the tag of the last group walked. Each ranked group has at
                ' least two items, so the bottom-tested loop never meets an empty list.
                groupTags.Add(pair.Key, groupTag)
                groupItems = pair.Value
                members = groupItems._items
                member = groupItems.Count
                Do
                    member -= 1
                    itemArray(members(member)).GroupTag = groupTag
                Loop While member > 0
                groupTag += 1
            Next

            For Each pair As KeyValuePair(Of String, ValueSortedList(Of Integer)) In wordIndex
                groupTag = groupTags(pair.Key)
                groupItems = pair.Value
                members = groupItems._items
                groupSize = groupItems.Count
                member = groupSize
                Do
                    member -= 1
                    item = itemArray(members(member))
                    ' Only members still carrying this group's tag are counted. Hue and chroma
                    ' come only from ImageItem members; the TryCast skips kind 3 items without
                    ' colour data.
                    If item.GroupTag = groupTag Then
                        groupCount += 1
                        If item.Kind = 3 Then
                            image = TryCast(item, ImageItem)
                            If image IsNot Nothing Then
                                hueSum += image.Hue
                                chromaSum += image.Chroma
                                imageCount += 1
                            End If
                        End If
                    End If
                Loop While member > 0

                ' The sums grow only when groupCount does, so resetting them inside this branch is
                ' enough. Example: three tagged members, including images with hue 30 and 50 and
                ' chroma 40 and 60, give GroupHue 40, GroupChroma 50 and GroupCount 3. A group
                ' without images gets hue 384 and chroma 0.
                If groupCount <> 0 Then
                    If imageCount = 0 Then
                        groupHue = 384
                        groupChroma = 0
                    Else
                        groupHue = CInt(hueSum \ imageCount)
                        groupChroma = CInt(chromaSum \ imageCount)
                    End If
                    member = groupSize
                    Do
                        member -= 1
                        item = itemArray(members(member))
                        If item.GroupTag = groupTag Then
                            item.GroupHue = groupHue
                            item.GroupCount = groupCount
                            item.GroupChroma = groupChroma
                        End If
                    Loop While member > 0
                    groupCount = 0
                    hueSum = 0
                    chromaSum = 0
                    imageCount = 0
                End If
            Next

            ' Only the first count slots hold items. keys is then rebuilt from the sorted order,
            ' read backwards when descending is set.
            Array.Sort(Of SortItem)(itemArray, 0, count, New ItemComparer())
            keys.Clear()
            If descending Then
                Do
                    count -= 1
                    keys.Add(itemArray(count).Key)
                Loop While count > 0
                Return
            End If

            For progress = 0 To count - 1
                keys.Add(itemArray(progress).Key)
            Next

        Catch
        End Try


    End Sub


End Class

''' <summary>
''' _state is the reader count, or Integer.MinValue plus the readers that arrived while a writer
''' held the gate. _writers counts writers inside or waiting. A waiting writer does not hold off new
''' readers, because it can take the gate only when _state is exactly 0.
''' </summary>
Class ReadWriteGate
    Public Sub New()
    End Sub

    Private _state As Integer, _writers As Integer

    Friend Sub EnterWrite()

        ' The writer is counted before it tries, so a reader leaving at the same moment sees
        ' _writers above 0 and pulses.
        Interlocked.Increment(_writers)

        ' The exchange succeeds only from 0, meaning no readers and no writer.
        If Interlocked.CompareExchange(_state, Integer.MinValue, 0) <> 0 Then
            WaitForWrite()
        End If

    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub WaitForWrite()
        Monitor.Enter(Me)
        Try
            ' The exchange is retried while this thread holds the monitor, and PulseWaiters takes
            ' the same monitor. A release between this test and Wait therefore cannot be missed:
            ' the pulse is delayed until this thread is inside Wait.
            While Interlocked.CompareExchange(_state, Integer.MinValue, 0) <> 0
                If Not Monitor.Wait(Me, -1, False) Then Throw New Exception
            End While
        Finally
            Monitor.Exit(Me)
        End Try
    End Sub

    Friend Sub EnterRead()
        ' The increment counts this reader even while a writer holds the gate, and ExitWrite later
        ' turns those pending counts into active readers. Example: with a writer inside, two
        ' arriving readers leave _state at MinValue + 2; after ExitWrite it is 2.
        If Interlocked.Increment(_state) <= 0 Then
            WaitForRead()
        End If
    End Sub

    Friend Function TryEnterRead() As Boolean
        ' Unlike EnterRead, this never waits and never counts itself while a writer holds the
        ' gate. It returns False instead.
        Dim current As Integer = _state
        Do
            If current < 0 Then Return False
            ' Each attempt adds one only if _state still equals the value read. After a race the
            ' returned value is retried, and a negative value ends in False.
            Dim found As Integer = Interlocked.CompareExchange(_state, current + 1, current)
            If current = found Then Exit Do
            current = found
        Loop
        Return True
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub WaitForRead()
        Monitor.Enter(Me)
        Try
            ' This reader is already in the count, so it only waits for the writer's part to be
            ' removed and _state to turn positive.
            While _state <= 0
                If Not Monitor.Wait(Me, -1, False) Then Throw New Exception
            End While
        Finally
            Monitor.Exit(Me)
        End Try
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub PulseWaiters()
        Monitor.Enter(Me)
        ' Every waiter wakes, reader or writer, and each rechecks its own condition in its loop.
        Monitor.PulseAll(Me)
        Monitor.Exit(Me)
    End Sub

    Friend Sub ExitWrite()

        Dim h As Integer = _state
        Dim h1 As Integer

        While True
            ' Subtracting Integer.MinValue removes the writer part but keeps readers that counted
            ' themselves in the meantime. The loop retries with the latest value until no other
            ' thread changed _state in between.
            h1 = Interlocked.CompareExchange(_state, h - Integer.MinValue, h)
            If h = h1 Then Exit While
            h = h1
        End While

        ' Waiters are pulsed when another writer is counted, or when h1 shows readers queued
        ' behind this writer.
        If Interlocked.Decrement(_writers) > 0 OrElse h1 > Integer.MinValue Then PulseWaiters()

    End Sub

    Friend Sub ExitRead()
        ' Only the last reader out pulses, and only when a writer is counted.
        If (Interlocked.Decrement(_state) = 0 AndAlso _writers > 0) Then PulseWaiters()

    End Sub


End Class
