' Produces, caches and hands out icon and thumbnail images for files, extensions and folders. Two
' on-disk folders back the cache, holding .dat images and .ignore markers whose names are tracked
' in sorted key lists. GetItemImage maps an extension to a tier with TryGetFolderType, then tries
' a disk copy, GenerateThumbnail and CreateThumbnail, and finally a shared per-extension image
' from GetOrCreateImage; GetThumbnailHandle does the same work for square GDI bitmap handles kept
' in _handleCache. The loaders pick an icon-file, resource-library or FileHelper.rI reader from
' DetectFormat, and the drawing helpers frame, letterbox or synthesize an image when nothing
' loads. Concurrent builds of one key are serialized through _pendingKeys, which serves both as a
' lock and as a wait set, and every builder hands its key to API.mpr when done. InitializeCaches
' must run before the cache members, since it creates every collection and fills the key lists
' from the folders.
Imports System.Text.RegularExpressions, System.Drawing.Imaging, System.Drawing.Drawing2D, System.Runtime.InteropServices
Imports System.Threading
Friend Module ThumbnailCache

    ''' <summary>
    ''' Key pairing a pixel size with a path; equality needs width, height and path to match, with
    ''' paths compared ordinally by String.Equals.
    ''' </summary>
    Friend Structure ThumbnailKey
        Implements IEquatable(Of ThumbnailKey)
        Friend ReadOnly Width As Integer, Height As Integer
        Friend ReadOnly Path As String
        Public Overloads Function Equals(o As ThumbnailKey) As Boolean Implements IEquatable(Of ThumbnailKey).Equals
            Return Width = o.Width AndAlso Height = o.Height AndAlso String.Equals(Path, o.Path)
        End Function
        Public Sub New(widthValue As Integer, heightValue As Integer, pathValue As String)
            Width = widthValue
            Height = heightValue
            Path = pathValue
        End Sub
    End Structure
    ''' <summary>
    ''' Orders ThumbnailKey values for SizedImages and SizedKeys. When widths differ, x sorts after
    ''' y only if it is both at least as wide and at least as tall, and a wider but shorter x sorts
    ''' before. Equal widths fall through to an ordinal path comparison that ignores height, so keys
    ''' that differ only in height compare as equal. Example: 32x32 against 16x16 gives 1, while
    ''' 32x8 against 16x16 gives -1.
    ''' </summary>
    Private NotInheritable Class SizeComparer
        Implements IComparer(Of ThumbnailKey)
        Public Function Compare(x As ThumbnailKey, y As ThumbnailKey) As Integer Implements IComparer(Of ThumbnailKey).Compare
            Dim a = x.Width, b = y.Width
            If a <> b Then
                If (a >= b AndAlso x.Height >= y.Height) Then
                    Return 1
                Else
                    Return -1
                End If
            End If
            Return String.CompareOrdinal(x.Path, y.Path)
        End Function
    End Class
    Private _sizeComparer As SizeComparer
    ''' <summary>
    ''' Ordered by SizeComparer; ReleaseSizedImage takes entries back out of it and disposes the
    ''' image when the list reports 2.
    ''' </summary>
    Friend SizedImages As SortedPairList(Of ThumbnailKey, Image)
    ''' <summary>
    ''' Hashed keys that have a .dat image in the folder NameHelper.CXK; DeleteDatEntry,
    ''' RenameCacheEntry and LoadDiskCopy rely on this list rather than probing the disk.
    ''' </summary>
    Private _primaryDatKeys As SortedFastList(Of String)
    ''' <summary>
    ''' The same record for the folder NameHelper.CXL, used by GetThumbnailHandle and
    ''' GetOrCreateImage.
    ''' </summary>
    Friend DatKeys As SortedFastList(Of String)
    ''' <summary>
    ''' Keys whose image some thread is building right now. The list doubles as the monitor: waiters
    ''' call Monitor.Wait on it and recheck membership each time they wake.
    ''' </summary>
    Private _pendingKeys As SortedFastList(Of String)
    ''' <summary>
    ''' Hashed keys with a .ignore marker in NameHelper.CXK, meaning an attempt produced no image;
    ''' GetItemImage does not try to build such paths again.
    ''' </summary>
    Private _primaryIgnoreKeys As SortedFastList(Of String)
    ''' <summary>
    ''' Keys marked as having no image in NameHelper.CXL; GetThumbnailHandle returns IntPtr.Zero for
    ''' them at once.
    ''' </summary>
    Private _secondaryIgnoreKeys As SortedFastList(Of String)
    Friend SizedKeys As SortedFastList(Of ThumbnailKey)
    ''' <summary>
    ''' GDI bitmap handles keyed by "size.key"; each is created once per key, and only
    ''' ReleaseHandles deletes them.
    ''' </summary>
    Private _handleCache As SortedArrayMap(Of String, IntPtr)
    ''' <summary>
    ''' Shared images keyed by extension and handed out with isShared set; callers lock such an
    ''' image while drawing it and must not dispose it.
    ''' </summary>
    Friend MemoryImages As Dictionary(Of String, Image)
    Private _thumbnailEntryPattern As Regex
    Private _coverEntryPattern As Regex
    Private _imageExtensionPattern As Regex
    ''' <summary>
    ''' The Format constants hold the same -1 to 2 values that DetectFormat returns.
    ''' </summary>
    Friend Const SizeTier0 = 0, SizeTier1 = 1, SizeTier2 = 2, ExtensionSlot0 = 0, ExtensionSlot1 = 1, ExtensionSlot2 = 2, ExtensionSlot3 = 3, ExtensionSlot4 = 4, ExtensionSlot5 = 5, ExtensionSlot6 = 6, ExtensionSlot7 = 7, ExtensionSlot8 = 8, ExtensionSlot9 = 9, ExtensionSlot10 = 10, ExtensionSlot11 = 11, ExtensionSlot12 = 12, ExtensionSlot13 = 13, ExtensionSlot14 = 14, ExtensionSlot15 = 15, FormatUnknown = -1, FormatStreamImage = 0, FormatPathImage = 1, FormatRawImage = 2
    Private _extensionCodes As Integer()
    Private _extensionFormats As Integer()
    Friend Const LevelTwo = 2, LevelThree = 3, LevelSix = 6
    Private _typeCodes As Integer()
    Private _typeTiers As Integer()
    Sub New()
        ' Sorted ascending, as the branchless search in DetectFormat needs; that search splits the
        ' 13 entries into the ranges 0 to 7 and 5 to 12.
        _extensionCodes = {16728, 4344142, 4345168, 4411468, 4475980, 4544581, 4671814, 4801359, 4870215, 5262919, 5721414, 1246774599, 1414088262}
        ' 0, 1 and 2 select the icon-file, resource-library and FileHelper.rI loaders in
        ' LoadFrameImage and LoadImageFile.
        _extensionFormats = {1, 1, 2, 1, 1, 1, 2, 0, 2, 2, 2, 2, 2}
        ' Sorted ascending for the branchless search in TryGetFolderType; its 26 entries pair
        ' index by index with _typeTiers.
        _typeCodes = {4281929, 4345168, 4407898, 4544581, 4607062, 4671814, 4801359, 4870215, 5000779, 5065558, 5066804, 5066823, 5194823, 5194832, 5194835, 5194836, 5198401, 5262919, 5264196, 5527636, 5591628, 5721414, 5721430, 1246774599, 1297106247, 1414088262}
        ' The tier for the _typeCodes entry at the same index; CreateThumbnail switches on it, and
        ' every value here has a Case there.
        _typeTiers = {12, 4, 14, 2, 12, 4, 3, 4, 1, 12, 12, 12, 8, 8, 8, 8, 6, 4, 5, 10, 13, 4, 12, 4, 12, 4}
    End Sub

    ''' <summary>
    ''' The marker file is deleted only when RemoveSync reports the key was listed, so the list
    ''' stays the record of what the folder holds.
    ''' </summary>
    Friend Sub DeleteIgnoreMarker(key As String)
        If _primaryIgnoreKeys.RemoveSync(key) Then
            ShellFileOps.Delete(NameHelper.CXK + key + ".ignore", True, False)
        End If
    End Sub
    ''' <summary>
    ''' Same pattern for the .dat image in NameHelper.CXK; LoadDiskCopy calls it when reading a copy
    ''' fails.
    ''' </summary>
    Friend Sub DeleteDatEntry(key As String)
        If _primaryDatKeys.RemoveSync(key) Then
            ShellFileOps.Delete(NameHelper.CXK + key + ".dat", True, False)
        End If
    End Sub
    ''' <summary>
    ''' Moves the cache entry of oldName to the hash of newName and returns that hash on every path.
    ''' An ignore marker takes precedence: if oldName had one, it is renamed and the .dat list is
    ''' not consulted. The lists change under their own locks, and files are renamed only after the
    ''' lock is released. If the new key is already listed, the method returns without renaming any
    ''' file.
    ''' </summary>
    Friend Function RenameCacheEntry(oldName As String, newName As String) As String
        Dim newKey = HashUtil.CompactHash(newName), oldKey = HashUtil.CompactHash(oldName)
        Dim moveIgnore As Boolean
        SyncLock _primaryIgnoreKeys
            If _primaryIgnoreKeys.Remove(oldKey) Then
                If Not _primaryIgnoreKeys.TryAdd(newKey) Then Return newKey
                moveIgnore = True
            End If
        End SyncLock
        ' The marker file is renamed outside the lock, so the lock is not held during file work.
        If moveIgnore Then
            ShellFileOps.Rename(NameHelper.CXK + oldKey + ".ignore", NameHelper.CXK + newKey + ".ignore", True, False)
            Return newKey
        End If
        SyncLock _primaryDatKeys
            ' Remove runs first, and TryAdd runs only when the old key was present; either one
            ' failing ends the method before any file is renamed.
            If Not (_primaryDatKeys.Remove(oldKey) AndAlso _primaryDatKeys.TryAdd(newKey)) Then Return newKey
        End SyncLock
        ShellFileOps.Rename(NameHelper.CXK + oldKey + ".dat", NameHelper.CXK + newKey + ".dat", True, False)
        Return newKey
    End Function
    ''' <summary>
    ''' Empties the NameHelper.CXL side. When FileHelper.K5 is true for the folder, its .dat and
    ''' .ignore files are deleted; otherwise FileHelper.HP is called with the folder and 8192. Only
    ''' the two key lists are cleared, while _handleCache and MemoryImages keep what they hold.
    ''' </summary>
    Friend Sub ClearSecondaryCache()
        Dim folder = NameHelper.CXL
        If FileHelper.K5(folder) Then
            DeleteCacheFiles(folder)
        Else
            FileHelper.HP(folder, 8192)
        End If
        SyncLock DatKeys
            DatKeys.Clear()
        End SyncLock
        SyncLock _secondaryIgnoreKeys
            _secondaryIgnoreKeys.Clear()
        End SyncLock
    End Sub
    ''' <summary>
    ''' The folder is joined directly to each wildcard, just as key names are appended to
    ''' NameHelper.CXK and CXL elsewhere, so it is expected to end with a path separator.
    ''' </summary>
    Friend Sub DeleteCacheFiles(folder As String)
        ShellFileOps.Delete(folder + "*.dat", True, False)
        ShellFileOps.Delete(folder + "*.ignore", True, False)
    End Sub
    ''' <summary>
    ''' Same steps as ClearSecondaryCache, applied to NameHelper.CXK and the two primary lists.
    ''' </summary>
    Friend Sub ClearPrimaryCache()
        Dim folder = NameHelper.CXK
        If FileHelper.K5(folder) Then
            DeleteCacheFiles(folder)
        Else
            FileHelper.HP(folder, 8192)
        End If
        SyncLock _primaryDatKeys
            _primaryDatKeys.Clear()
        End SyncLock
        SyncLock _primaryIgnoreKeys
            _primaryIgnoreKeys.Clear()
        End SyncLock
    End Sub
    ''' <summary>
    ''' The stream is closed as soon as IconFile.Open returns, before GetImage runs. The IconFile is
    ''' released whether or not GetImage throws; if Open itself throws, icon stays Nothing and
    ''' nothing is released.
    ''' </summary>
    Private Function LoadIconFile(path As String, w As Integer, h As Integer) As Image
        Dim icon As IconFile = Nothing
        Try
            Dim stream = FileHelper.tw(path)
            Try
                icon = IconFile.Open(stream)
            Finally
                stream.Close()
            End Try
            Return icon.GetImage(w, h)
        Finally
            If icon IsNot Nothing Then icon.Release()
        End Try
    End Function
    ''' <summary>
    ''' Takes the image at index, sized w by h, and releases the library even when GetImage throws.
    ''' </summary>
    Private Function LoadResourceImage(path As String, index As Integer, w As Integer, h As Integer) As Image
        Dim library = ResourceLibrary.Open(path)
        Try
            Return library.GetImage(index, w, h)
        Finally
            library.Release()
        End Try
    End Function

    ''' <summary>
    ''' Picks the loader for path, returning 0, 1 or 2 as LoadFrameImage dispatches them, or -1. The
    ''' extension is tried first, and only an unknown or missing extension costs a read of the
    ''' file's first 8 bytes.
    ''' </summary>
    Private Function DetectFormat(path As String) As Integer
        ' LastIndexOf searches only the last 5 characters, so a dot is found only for extensions
        ' of up to 4 characters.
        Dim header As Byte(), length = path.Length, index = path.LastIndexOf("."c, length - 1, 5)
        If index >= 0 Then
            index += 1
            length -= index
            ' Each character is masked with &HDF, which clears the ASCII lower-case bit, and
            ' packed one byte per character, so letter case does not matter.
            If length = 3 OrElse length = 4 Then
                Dim code = (AscW(path(index)) And &HDF) << 16 Or (AscW(path(index + 1)) And &HDF) << 8 Or (AscW(path(index + 2)) And &HDF)
                If length = 4 Then code = code << 8 Or (AscW(path(index + 3)) And &HDF)
                Dim table = _extensionCodes
                ' Branchless binary search: (code - t) >> 31 is -1 when code < t and 0 otherwise,
                ' so 1 plus it gives 0 or 1. The first step starts at 0 or 5, and steps of 4, 2
                ' and 1 follow. Example: a code equal to table(6) is below table(8) (start 0), at
                ' or above table(4) (index 4), at or above table(6) (index 6) and below table(7)
                ' (stays 6), so table(6) matches.
                index = (1 + ((code - table(8)) >> 31)) * 5
                index += (1 + ((code - table(index + 4)) >> 31)) << 2
                index += (1 + ((code - table(index + 2)) >> 31)) << 1
                index += 1 + ((code - table(index + 1)) >> 31)
                If table(index) = code Then Return _extensionFormats(index)
            End If
        End If
        ' Without an extension match the header decides; fewer than 4 bytes read means -1.
        ReDim header(7)
        index = FileHelper.r(path, header, 8)
        If index >= 4 Then
            Select Case header(0)
                Case 0
                    ' Header bytes 0, 0, 1, 0 route to the icon-file loader, and the two-byte
                    ' signatures below route to the FileHelper.rI and resource-library loaders.
                    If header(1) = 0 AndAlso header(2) = 1 AndAlso header(3) = 0 Then Return 0
                Case &H42S
                    If header(1) <> &H4DS Then Exit Select
                    Return 2
                Case &H4DS
                    If header(1) <> &H5AS Then Exit Select
                    Return 1
                Case Else
                    ' Any other first byte needs all 8 header bytes read and a True from API.mpg
                    ' to count as format 2.
                    If index = 8 AndAlso API.mpg(header) Then Return 2
            End Select
        End If
        Return -1
    End Function
    Friend Function CreatePlaceholder(text As String, w As Integer, h As Integer) As Image
        Dim hsl As ColorHelper.HslColor, hue As Integer, length As Integer, weightSum As Integer
        Dim placeholder As Image
        If text IsNot Nothing Then
            length = text.Length
            If length > 0 Then
                Dim index = length
                ' Character i (counting from 0) gets weight i + 1. Digits add (57 - code) * 26,
                ' other characters add (code Mod 65) * 9, and hue is the weighted mean taken Mod
                ' 255. Example "AB": 0 * 1 + 9 * 2 = 18 with weights summing to 3, so hue is 18 \
                ' 3 = 6.
                Do
                    Dim weight = index
                    index -= 1
                    Dim code = AscW(text(index))
                    hue += weight * If(code >= 48 AndAlso code <= 57, (57 - code) * 26, (code Mod 65) * 9)
                    weightSum += weight
                Loop While index > 0
                hue = hue \ weightSum Mod 255
            End If
        End If
        ' Null or empty text gets this fixed HslColor, which both branches then use instead of a
        ' derived hue.
        If length = 0 Then hsl = New ColorHelper.HslColor(255, 0, 0, 250)
        If w <= mDPI.Px16 AndAlso h <= mDPI.Px16 Then
            ' The width becomes four fifths of the height; for example, h = 16 gives 64 \ 5 = 12.
            w = (h << 2) \ 5
            Dim middle As Single = w / 2.0F, edgeX As Single = w - mDPI.HalfBasePx, edgeY As Single = h - mDPI.HalfBasePx, fold As Single = w - middle
            If length > 0 Then hsl = New ColorHelper.HslColor(255, hue, 190, 210)
            Dim fillColor = hsl.ToColor()
            hsl.Lightness = 140
            Dim lineColor = hsl.ToColor()
            placeholder = ImageTransforms.CreateTaggedBitmap(w, h)
            Try
                Using gr = Graphics.FromImage(placeholder)
                    gr.PixelOffsetMode = PixelOffsetMode.HighQuality
                    gr.SmoothingMode = SmoothingMode.AntiAlias
                    gr.CompositingQuality = CompositingQuality.HighQuality
                    gr.InterpolationMode = InterpolationMode.NearestNeighbor
                    ' The outline runs down the left edge, along the bottom, up the right edge to
                    ' middle, then diagonally to fold at the top, leaving the top-right corner cut
                    ' off.
                    Using outline As New GraphicsPath()
                        outline.AddLine(mDPI.HalfBasePx, mDPI.HalfBasePx, mDPI.HalfBasePx, edgeY)
                        outline.AddLine(mDPI.HalfBasePx, edgeY, edgeX, edgeY)
                        outline.AddLine(edgeX, edgeY, edgeX, middle)
                        outline.AddLine(edgeX, middle, fold, mDPI.HalfBasePx)
                        outline.AddLine(fold, mDPI.HalfBasePx, mDPI.HalfBasePx, mDPI.HalfBasePx)
                        outline.CloseFigure()
                        Using brush As New SolidBrush(fillColor)
                            gr.FillPath(brush, outline)
                        End Using
                        Using pen As New Pen(lineColor, mDPI.BasePx)
                            gr.DrawPath(pen, outline)
                            ' With OsVersionIndex at 6 or more, the folded flap is only outlined;
                            ' otherwise it is filled with the line color. Both paths return from
                            ' inside the Using blocks, which still dispose their objects.
                            If SystemMonitor.OsVersionIndex >= 6 Then
                                gr.DrawPolygon(pen, {New PointF(fold, mDPI.HalfBasePx), New PointF(fold, middle), New PointF(edgeX, middle)})
                                Return placeholder
                            End If
                        End Using
                        Using brush As New SolidBrush(lineColor)
                            gr.FillPolygon(brush, {New PointF(fold, mDPI.HalfBasePx), New PointF(fold, middle), New PointF(edgeX, middle)})
                            Return placeholder
                        End Using
                    End Using
                End Using
            Catch
                ' Only the half-built bitmap is disposed, and the exception still reaches the
                ' caller.
                placeholder.Dispose()
                Throw
            End Try
        End If
        ' Longer text keeps only its first 5 characters, and both cases use lightness 200; empty
        ' text keeps the color set earlier.
        If length >= 1 AndAlso length <= 5 Then
            hsl = New ColorHelper.HslColor(255, hue, 190, 200)
        ElseIf length <> 0 Then
            text = text.Substring(0, 5)
            hsl = New ColorHelper.HslColor(255, hue, 190, 200)
        End If
        Dim backColor = hsl.ToColor()
        ' The page is 210/297 as wide as it is high, and then both sides shrink by mDPI.TinyGap.
        ' Example: h = 96 gives 20160 \ 297 = 67 before the gap is taken off.
        w = (h * 210) \ 297
        w -= mDPI.TinyGap
        h -= mDPI.TinyGap
        Dim page = ImageTransforms.CreateTaggedBitmap(w, h)
        Try
            Using gr = Graphics.FromImage(page)
                gr.PixelOffsetMode = PixelOffsetMode.HighQuality
                gr.SmoothingMode = SmoothingMode.AntiAlias
                gr.CompositingQuality = CompositingQuality.HighQuality
                gr.InterpolationMode = InterpolationMode.HighQualityBilinear
                gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                gr.Clear(backColor)
                If length > 0 Then
                    ' Drawing is scaled so that 1123 units span the page height, then rotated by
                    ' 56 degrees and shifted, so the text lies diagonally across the page within
                    ' LayoutMetrics.ScreenBoundsF.
                    Dim scale = h / 1123.0F
                    gr.ScaleTransform(scale, scale, MatrixOrder.Prepend)
                    gr.RotateTransform(56.0F)
                    gr.TranslateTransform(518.2477F, -224.6F)
                    hsl.Saturation = 220
                    hsl.Lightness = 230
                    ' Under the places' paint lock: pango is not safe from several threads at once.
                    Using brush As New SolidBrush(hsl.ToColor())
                        SyncLock PlaceSorter._paintLock
                            gr.DrawString(text, GraphicsResources.LargeFont, brush, LayoutMetrics.ScreenBoundsF, GraphicsResources.CenteredClipFormat)
                        End SyncLock
                    End Using
                End If
            End Using
            ' The page is disposed in Finally once DrawFramedThumbnail has drawn it into a new
            ' bitmap, and that new bitmap is what the caller gets.
            placeholder = DrawFramedThumbnail(page, backColor)
        Finally
            page.Dispose()
        End Try
        Return placeholder
    End Function
    ''' <summary>
    ''' The entry from ShellLauncher.GetExtensionEntry is either a file path or an IndexedPath. Load
    ''' errors for which API.eR returns True are swallowed. A failed or empty load falls back to a
    ''' placeholder of mDPI.Height96 by mDPI.Height96Alt.
    ''' </summary>
    Private Function CreateExtensionImage(extension As String, w As Integer, h As Integer) As Image
        Dim entry = ShellLauncher.GetExtensionEntry(extension)
        If entry IsNot Nothing Then
            Dim picture As Image = Nothing
            Try
                Dim path = TryCast(entry, String)
                If path IsNot Nothing Then
                    picture = LoadImageFile(path, w, h)
                ElseIf TypeOf entry Is ShellLauncher.IndexedPath Then
                    Dim item = DirectCast(entry, ShellLauncher.IndexedPath)
                    picture = LoadFrameImage(item._path, item._index, w, h)
                End If
            Catch ex As Exception
                If Not API.eR(ex) Then Throw
            End Try
            If picture IsNot Nothing Then Return picture
        End If
        Return CreatePlaceholder(extension, mDPI.Height96, mDPI.Height96Alt)
    End Function
    ''' <summary>
    ''' Reads the shortcut's data through ShellLauncher.TryGetBackgroundActions and loads the image
    ''' it names. Bit 1 of _resultFlags and bit 1 of Code must both be set, and bit 4 selects
    ''' LoadFrameImage with _extraData as the index.
    ''' </summary>
    Private Function LoadUrlShortcutImage(path As String) As Image
        ' Paths longer than 248 characters throw PathTooLongException rather than returning
        ' Nothing.
        If path.Length <= 248 Then
            Dim result As ShellLauncher.DragDataResult
            If ShellLauncher.TryGetBackgroundActions(path, result) Then
                Dim flags = result._resultFlags
                If (flags And 1UI) = 1UI Then
                    With result._secondData
                        If (.Code And 1) = 1 Then
                            If (flags And 4UI) = 4UI Then
                                Return LoadFrameImage(.Url, result._extraData, mDPI.Height96, mDPI.Height96Alt)
                            End If
                            Return LoadImageFile(.Url, mDPI.Height96, mDPI.Height96Alt)
                        End If
                    End With
                End If
            End If
        Else
            Throw New IO.PathTooLongException
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The index selects the image inside a resource library; the icon-file and FileHelper.rI
    ''' loaders do not receive it.
    ''' </summary>
    Friend Function LoadFrameImage(path As String, index As Integer, w As Integer, h As Integer) As Image
        Select Case DetectFormat(path)
            Case 0
                Return LoadIconFile(path, w, h)
            Case 1
                Return LoadResourceImage(path, index, w, h)
            Case 2
                Return FileHelper.rI(path, w, h)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Same dispatch as LoadFrameImage, with index 0 for resource libraries.
    ''' </summary>
    Friend Function LoadImageFile(path As String, w As Integer, h As Integer) As Image
        Select Case DetectFormat(path)
            Case 0
                Return LoadIconFile(path, w, h)
            Case 1
                Return LoadResourceImage(path, 0, w, h)
            Case 2
                Return FileHelper.rI(path, w, h)
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Fits source into mDPI.GapDiffZ by mDPI.GapDiffY, keeping its aspect ratio, and draws it on a
    ''' canvas with a margin and a folded top-right corner. source.Tag must hold an ImageInfo. The
    ''' caller keeps ownership of source; the returned bitmap is new and is disposed here only if
    ''' drawing throws.
    ''' </summary>
    Private Function DrawFramedThumbnail(source As Image, backColor As Color) As Image
        Dim framed As Image = Nothing
        Try
            Dim info = DirectCast(source.Tag, ImageInfo), w = info.Width, h = info.Height
            Dim canvasWidth, canvasHeight As Integer
            ' Example with limits of 80 wide and 90 high and a 200 x 100 source: canvasHeight =
            ' 100 * 80 \ 200 = 40, which is not above 90. The image is therefore drawn at 80 x 40
            ' on a canvas mDPI.Height96 wide and 40 + mDPI.SmallGap high. A result taller than the
            ' limit switches to fitting the height instead.
            If w > mDPI.GapDiffZ OrElse h > mDPI.GapDiffY Then
                canvasHeight = (h * mDPI.GapDiffZ) \ w
                If canvasHeight > mDPI.GapDiffY Then
                    w = (w * mDPI.GapDiffY) \ h
                    h = mDPI.GapDiffY
                    canvasHeight = mDPI.Height96Alt
                    canvasWidth = w + mDPI.SmallGap
                Else
                    w = mDPI.GapDiffZ
                    h = canvasHeight
                    canvasWidth = mDPI.Height96
                    canvasHeight = h + mDPI.SmallGap
                End If
            Else
                canvasWidth = w + mDPI.SmallGap
                canvasHeight = h + mDPI.SmallGap
            End If
            framed = ImageTransforms.CreateTaggedBitmap(canvasWidth, canvasHeight)
            Using gr = Graphics.FromImage(framed)
                gr.InterpolationMode = InterpolationMode.HighQualityBicubic
                gr.SmoothingMode = SmoothingMode.AntiAlias
                gr.CompositingQuality = CompositingQuality.HighQuality
                gr.PixelOffsetMode = PixelOffsetMode.Half
                If SystemMonitor.OsVersionIndex >= 6 Then
                    ' The border color is the back color at 70 percent of its lightness and two
                    ' thirds of its saturation.
                    Dim hsl As New ColorHelper.HslColor(backColor), foldX = canvasWidth - mDPI.Px22
                    hsl.Lightness = (hsl.Lightness * 7) \ 10
                    hsl.Saturation = (hsl.Saturation * 2) \ 3
                    Dim borderColor = hsl.ToColor(), area = New Rectangle(mDPI.Px1, mDPI.Px1, w, h)
                    ' Clearing to the border color and then clipping to the image area leaves an
                    ' mDPI.Px1 frame of border color. Inside the clip, the first draw is wiped by
                    ' Clear(backColor) and the image is drawn again, so its transparent parts show
                    ' backColor.
                    gr.Clear(borderColor)
                    gr.SetClip(area)
                    gr.DrawImage(source, mDPI.Px1, mDPI.Px1, w, h)
                    gr.Clear(backColor)
                    gr.DrawImage(source, mDPI.Px1, mDPI.Px1, w, h)
                    ' The corner square is made transparent, and then the triangle below its
                    ' diagonal is filled with the border color, giving a folded corner.
                    area = New Rectangle(foldX, 0, mDPI.Px22, mDPI.Px22)
                    gr.SetClip(area)
                    gr.Clear(GraphicsResources.TransparentColor)
                    Using corner As New GraphicsPath()
                        corner.AddLine(foldX, 0, foldX, mDPI.Px22)
                        corner.AddLine(canvasWidth, mDPI.Px22, foldX, 0)
                        Using brush As New SolidBrush(borderColor)
                            gr.FillPath(brush, corner)
                        End Using
                    End Using
                    Return framed
                End If
                ' Older systems get the image inset by mDPI.Px3, a vertical shadow gradient, two
                ' gradient glows and a corner cut out to transparent.
                Dim bounds = New Rectangle(0, 0, canvasWidth, canvasHeight)
                gr.Clear(backColor)
                gr.DrawImage(source, mDPI.Px3, mDPI.Px3, w, h)
                Using shade As New LinearGradientBrush(bounds, GraphicsResources.TransparentColor, GraphicsResources.ShadowColor, LinearGradientMode.Vertical)
                    gr.FillRectangle(shade, 0, 0, canvasWidth, canvasHeight)
                End Using
                Using outline As New GraphicsPath()
                    outline.AddCurve({New PointF(CSng(canvasWidth - mDPI.Px25), CSng(-mDPI.Px6)), New PointF(CSng(w - mDPI.Px21), CSng(mDPI.Px27)), New PointF(CSng(canvasWidth + mDPI.Px6), CSng(mDPI.Px25))})
                    outline.CloseFigure()
                    Using glow As New PathGradientBrush(outline)
                        glow.CenterColor = GraphicsResources.BlackColor
                        glow.SurroundColors = GraphicsResources.PaletteColors
                        glow.SetBlendTriangularShape(0.5F)
                        gr.FillPath(glow, outline)
                    End Using
                    Dim foldX = canvasWidth - mDPI.Px25
                    Using brush As New SolidBrush(backColor)
                        gr.FillRectangle(brush, foldX, mDPI.Px3, mDPI.Px22, mDPI.Px22)
                    End Using
                    Dim cornerArea = New Rectangle(foldX, mDPI.Px3, mDPI.Px22, mDPI.Px22)
                    Using cornerShade As New LinearGradientBrush(cornerArea, GraphicsResources.ShadowColor, GraphicsResources.TransparentColor, LinearGradientMode.BackwardDiagonal)
                        gr.FillRectangle(cornerShade, foldX, mDPI.Px3, mDPI.Px22, mDPI.Px22)
                    End Using
                    outline.Reset()
                    outline.AddLine(mDPI.Px3, mDPI.Px3, w - mDPI.Px19, mDPI.Px3)
                    outline.AddLine(canvasWidth - mDPI.Px3, mDPI.Px25, canvasWidth - mDPI.Px3, canvasHeight - mDPI.Px3)
                    outline.AddLine(mDPI.Px3, canvasHeight - mDPI.Px3, mDPI.Px3, mDPI.Px3)
                    outline.CloseFigure()
                    ' With the whole bounds added to the path, the alternate fill makes the clip
                    ' the area between the page outline and the canvas edge, so the Clear below
                    ' blanks only the margin.
                    outline.AddRectangle(bounds)
                    gr.SetClip(outline)
                    gr.Clear(GraphicsResources.TransparentColor)
                    outline.Reset()
                    outline.AddLine(0, 0, canvasWidth - mDPI.Px24, 0)
                    outline.AddLine(canvasWidth, mDPI.Px24, canvasWidth, canvasHeight)
                    outline.AddLine(0, canvasHeight, 0, 0)
                    outline.CloseFigure()
                    Using glow As New PathGradientBrush(outline)
                        glow.CenterColor = GraphicsResources.BlackColor
                        glow.SurroundColors = GraphicsResources.PaletteColors
                        glow.SetBlendTriangularShape(0.5F)
                        gr.FillPath(glow, outline)
                    End Using
                End Using
            End Using
        Catch
            If framed IsNot Nothing Then framed.Dispose()
            Throw
        End Try
        Return framed
    End Function
    ''' <summary>
    ''' Picks a back color from the image's corner pixels and frames the image with
    ''' DrawFramedThumbnail. The four corners are sorted by ComputeWeight and the middle two are
    ''' averaged channel by channel, so the extreme corner at each end is dropped. Alpha is not
    ''' used.
    ''' </summary>
    Friend Function DrawAutoFramedThumbnail(source As Image) As Image
        Dim info = DirectCast(source.Tag, ImageInfo), w = info.Width, h = info.Height
        Dim backColor As Color
        Dim bmp = DirectCast(source, Bitmap), samples(3) As ColorHelper.ArgbValue
        samples(0).Argb = bmp.GetPixel(0, 0).ToArgb()
        ' Width and height become the last valid indices. A 1-pixel-wide image still takes the
        ' four-sample path, with its corners repeated, and the two-sample branches serve only a
        ' zero width or height.
        If h > 0 Then
            h -= 1
            If w > 0 Then
                w -= 1
                samples(1).Argb = bmp.GetPixel(0, h).ToArgb()
                samples(2).Argb = bmp.GetPixel(w, 0).ToArgb()
                samples(3).Argb = bmp.GetPixel(w, h).ToArgb()
                Dim weights = New Integer() {samples(0).ComputeWeight(), samples(1).ComputeWeight(), samples(2).ComputeWeight(), samples(3).ComputeWeight()}
                Array.Sort(Of Integer, ColorHelper.ArgbValue)(weights, samples, 0, 4, Nothing)
                backColor = ColorHelper.ColorFromRgb((CInt(samples(2).Red) + samples(1).Red) >> 1, (CInt(samples(2).Green) + samples(1).Green) >> 1, (CInt(samples(2).Blue) + samples(1).Blue) >> 1)
            Else
                samples(1).Argb = bmp.GetPixel(0, h).ToArgb()
                backColor = ColorHelper.ColorFromRgb((CInt(samples(0).Red) + samples(1).Red) >> 1, (CInt(samples(0).Green) + samples(1).Green) >> 1, (CInt(samples(0).Blue) + samples(1).Blue) >> 1)
            End If
        ElseIf w > 1 Then
            samples(1).Argb = bmp.GetPixel(w - 1, 0).ToArgb()
            backColor = ColorHelper.ColorFromRgb((CInt(samples(0).Red) + samples(1).Red) >> 1, (CInt(samples(0).Green) + samples(1).Green) >> 1, (CInt(samples(0).Blue) + samples(1).Blue) >> 1)
        Else
            backColor = ColorHelper.ColorFromAlphaValue(255, samples(0).Argb)
        End If
        bmp = Nothing
        Return DrawFramedThumbnail(source, backColor)
    End Function
    ''' <summary>
    ''' Fits a captured frame into mDPI.Px82 by mDPI.Height96Alt and places it between two black
    ''' film strips punched with transparent holes. The frame is disposed in every case, and the
    ''' result only when drawing throws. A Nothing frame gives Nothing.
    ''' </summary>
    Private Function CreateVideoThumbnail(path As String) As Image
        Dim thumb As Image = Nothing, frame As Bitmap = Nothing
        Try
            frame = MediaUtil.CaptureVideoFrame(path)
            If frame IsNot Nothing Then
                Dim frameWidth = frame.Width, frameHeight = frame.Height, maxWidth = mDPI.Px82, maxHeight = mDPI.Height96Alt
                Dim w, h As Integer
                If frameWidth > maxWidth OrElse frameHeight > maxHeight Then
                    ' Example with limits of 82 and 96: a 320 x 240 frame gives 240 * 82 \ 320 =
                    ' 61, which fits, so it is drawn at 82 x 61.
                    h = (frameHeight * maxWidth) \ frameWidth
                    If h > maxHeight Then
                        h = maxHeight
                        w = (frameWidth * maxHeight) \ frameHeight
                    Else
                        w = maxWidth
                    End If
                Else
                    w = frameWidth
                    h = frameHeight
                End If
                Dim canvasWidth = w + mDPI.Px14, stripeX = w + mDPI.Px9
                thumb = ImageTransforms.CreateTaggedBitmap(canvasWidth, h)
                Using gr = Graphics.FromImage(thumb)
                    ' SourceCopy makes the transparent brush write transparent pixels; under
                    ' SourceOver, filling with a transparent color would leave the black
                    ' unchanged.
                    gr.CompositingMode = CompositingMode.SourceCopy
                    gr.PixelOffsetMode = PixelOffsetMode.None
                    gr.InterpolationMode = InterpolationMode.NearestNeighbor
                    gr.CompositingQuality = CompositingQuality.HighSpeed
                    gr.Clear(GraphicsResources.BlackColor)
                    ' Holes are mDPI.Px3 by mDPI.Px2, spaced every mDPI.Px5 downward from
                    ' mDPI.Px3, at x = 2 and at w + mDPI.Px9, with the frame itself placed at
                    ' mDPI.Px7.
                    Dim stepY = mDPI.Px5, holeWidth = mDPI.Px3, holeHeight = mDPI.Px2
                    Dim y = mDPI.Px3
                    Dim brush = GraphicsResources.TransparentBrush
                    ' The brush is shared through GraphicsResources, so its monitor is held while
                    ' it is in use.
                    Monitor.Enter(brush)
                    Do While y < h
                        gr.FillRectangle(brush, 2, y, holeWidth, holeHeight)
                        gr.FillRectangle(brush, stripeX, y, holeWidth, holeHeight)
                        y += stepY
                    Loop
                    Monitor.Exit(brush)
                    gr.PixelOffsetMode = PixelOffsetMode.HighQuality
                    gr.InterpolationMode = InterpolationMode.HighQualityBicubic
                    gr.SmoothingMode = SmoothingMode.HighQuality
                    gr.CompositingQuality = CompositingQuality.HighQuality
                    gr.DrawImage(frame, mDPI.Px7, 0, w, h)
                End Using
            End If
        Catch
            If thumb IsNot Nothing Then thumb.Dispose()
            Throw
        Finally
            If frame IsNot Nothing Then frame.Dispose()
        End Try
        Return thumb
    End Function
    ''' <summary>
    ''' Returns the preview embedded in a file that carries the checked 6-byte signature. It walks
    ''' the resource blocks that follow a big-endian section length at offset 30. For block ID 1033
    ''' or 1036, it hands the embedded bytes to LoadImageBytesFit at mDPI.GapDiffZ by mDPI.GapDiffY.
    ''' Files under 100 bytes, other signatures and walks that run past the end give Nothing.
    ''' </summary>
    Private Function LoadPsdThumbnail(path As String) As Image
        Dim stream = FileHelper.tw(path)
        Try
            Dim buffer(6) As Byte
            Dim length = stream.Length
            If length >= 100 AndAlso stream.Read(buffer, 0, 6) = 6 AndAlso buffer(0) = &H38S AndAlso buffer(1) = &H42S AndAlso buffer(2) = &H50S AndAlso buffer(3) = &H53S AndAlso buffer(4) = 0 AndAlso buffer(5) = 1 Then
                stream.Position = 30
                If stream.Read(buffer, 0, 4) = 4 Then
                    Dim size = CInt(buffer(0)) << 24 Or CInt(buffer(1)) << 16 Or CInt(buffer(2)) << 8 Or buffer(3)
                    If size > 0 Then
                        Dim sectionEnd = 34L + size
                        If sectionEnd <= length Then
                            stream.Position = 34
                            Dim position = 34L
                            ' Each block is read as 7 bytes: a 4-byte signature, a 2-byte ID and
                            ' the first byte of the name. position tracks the block start, so 4 is
                            ' added for the signature.
                            Do While stream.Read(buffer, 0, 7) = 7
                                position += 4
                                If (buffer(0) = &H38S AndAlso buffer(1) = &H42S AndAlso buffer(2) = &H49S AndAlso buffer(3) = &H4DS) OrElse (buffer(0) = &H4DS AndAlso buffer(1) = &H65S AndAlso buffer(2) = &H53S AndAlso buffer(3) = &H61S) Then
                                    ' An empty name takes 2 bytes with its padding, so 4 more
                                    ' skips the ID and the name to reach the size field.
                                    If buffer(6) = 0 Then
                                        position += 4
                                    Else
                                        ' The 2-byte ID, the length byte and the name, padded to an
                                        ' even length.
                                        size = buffer(6)
                                        If size Mod 2 <> 0 Then
                                            position = position + 3 + size
                                        Else
                                            position = position + 4 + size
                                        End If
                                    End If
                                    If position < length Then
                                        stream.Position = position
                                        If stream.Read(buffer, 0, 4) = 4 Then
                                            size = CInt(buffer(0)) << 24 Or CInt(buffer(1)) << 16 Or CInt(buffer(2)) << 8 Or buffer(3)
                                            If size > 0 Then
                                                ' Only 4 bytes were read into buffer, so buffer(4)
                                                ' and buffer(5) still hold the block ID from the
                                                ' 7-byte read.
                                                Select Case CShort(CInt(buffer(4)) << 8) Or buffer(5)
                                                    Case 1033, 1036
                                                        ' The field read next lies 20 bytes into the block's
                                                        ' data (24 past the size field), and the embedded
                                                        ' bytes begin 8 bytes after it, 28 bytes into the
                                                        ' data.
                                                        position += 24
                                                        If position < length Then
                                                            stream.Position = position
                                                            If stream.Read(buffer, 0, 4) = 4 Then
                                                                size = CInt(buffer(0)) << 24 Or CInt(buffer(1)) << 16 Or CInt(buffer(2)) << 8 Or buffer(3)
                                                                If size > 0 Then
                                                                    position += 8
                                                                    ' The embedded bytes must end inside the file.
                                                                    If position < length AndAlso position + size < length Then
                                                                        stream.Position = position
                                                                        Dim data(size - 1) As Byte
                                                                        Try
                                                                            size = stream.Read(data, 0, size)
                                                                        Finally
                                                                            stream.Close()
                                                                            stream = Nothing
                                                                        End Try
                                                                        If size <> -1 Then Return ImageTransforms.LoadImageBytesFit(data, 0, size, mDPI.GapDiffZ, mDPI.GapDiffY)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Case Else
                                                        Select Case size
                                                            Case -1
                                                                Exit Do
                                                            Case 0
                                                                position += 5
                                                            Case Else
                                                                ' Skips the size field and the data padded to an
                                                                ' even length; for example, size 5 advances 4 + 5 +
                                                                ' 1 = 10.
                                                                position += 4 + size + size Mod 2
                                                        End Select
                                                        If position >= length Then Exit Do
                                                        stream.Position = position
                                                End Select
                                            End If
                                        End If
                                    End If
                                ElseIf position >= length Then
                                    Exit Do
                                End If
                            Loop
                        End If
                    End If
                End If
            End If
        Finally
            If stream IsNot Nothing Then stream.Close()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A page is rendered only when FileHelper.MV returns more than zero, and it is disposed once
    ''' framed.
    ''' </summary>
    Private Function CreateTextThumbnail(path As String) As Image
        If FileHelper.MV(path, 1826, path) > 0 Then
            Using page = TXT.RenderTextPage(path, mDPI.GapDiffZ, mDPI.GapDiffY)
                Return DrawFramedThumbnail(page, GraphicsResources.WhiteColor)
            End Using
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Extracts the first archive entry that matches entryPattern (or fallbackPattern) into memory,
    ''' decodes it and frames it with DrawAutoFramedThumbnail. The file stream is closed before
    ''' decoding. The decoded image is disposed by Using before the Finally closes the memory
    ''' stream, since Image.FromStream needs that stream for as long as the image lives.
    ''' </summary>
    Private Function LoadArchiveThumbnail(path As String, entryPattern As Regex, fallbackPattern As Regex) As Image
        Dim entry As IO.MemoryStream = Nothing
        Try
            Dim stream = FileHelper.tw(path)
            Try
                entry = ZipEntryExtractor.ExtractMatchingEntry(stream, entryPattern, fallbackPattern)
            Finally
                stream.Close()
            End Try
            If entry IsNot Nothing Then
                Using picture = Image.FromStream(entry, True, True)
                    ' DrawAutoFramedThumbnail and DrawFramedThumbnail read the size from Tag.
                    picture.Tag = New ImageInfo(picture)
                    Return DrawAutoFramedThumbnail(picture)
                End Using
            End If
        Finally
            If entry IsNot Nothing Then entry.Close()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same extraction as LoadArchiveThumbnail, but the entry is scaled to mDPI.Height96 by
    ''' mDPI.Height96Alt without a frame.
    ''' </summary>
    Private Function LoadArchiveImage(path As String, entryPattern As Regex, fallbackPattern As Regex) As Image
        Dim entry As IO.MemoryStream = Nothing
        Try
            Dim stream = FileHelper.tw(path)
            Try
                entry = ZipEntryExtractor.ExtractMatchingEntry(stream, entryPattern, fallbackPattern)
            Finally
                stream.Close()
            End Try
            If entry IsNot Nothing Then Return ImageTransforms.LoadImageStreamFit(entry, mDPI.Height96, mDPI.Height96Alt)
        Finally
            If entry IsNot Nothing Then entry.Close()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Draws count items into a 3 x 3 grid of size x size, each fitted into a square cell and
    ''' centered. Example size 48: inner is 42, cell is 14, stride is 14 + (48 - 42) \ 2 = 17 and
    ''' lastColumn is 28, so the columns sit at 0, 17 and 34, and the third ends at 48.
    ''' </summary>
    Friend Function ComposeMosaic(size As Integer, count As Integer, items As NativeFileEnumerator.FileStamp()) As Image
        Dim picture As Image = Nothing, isShared As Boolean, x, y As Integer
        Dim inner = size - 6, cell = inner \ 3, stride = cell + (size - cell * 3) \ 2, lastColumn = cell << 1
        Dim mosaic = ImageTransforms.CreateTaggedBitmap(size, size)
        Try
            Using gr = Graphics.FromImage(mosaic)
                ' SourceOver on the empty bitmap gives the same cells as SourceCopy, alpha included;
                ' libgdiplus's SourceCopy clears the rest of the bitmap on each draw.
                gr.CompositingMode = CompositingMode.SourceOver
                gr.InterpolationMode = InterpolationMode.HighQualityBicubic
                gr.SmoothingMode = SmoothingMode.HighQuality
                gr.PixelOffsetMode = PixelOffsetMode.Half
                For index = 0 To count - 1
                    Dim item = items(index), drawWidth, drawHeight, fitted As Integer
                    Try
                        ' GetItemImage sets isShared for images owned by MemoryImages; those are
                        ' locked while drawn and left alive, and all others are disposed after one
                        ' use. isShared is reset in Finally because it is passed ByRef and
                        ' GetItemImage only ever sets it to True.
                        picture = GetItemImage(item.Path, item.Extension, isShared)
                        Dim info = DirectCast(picture.Tag, ImageInfo)
                        drawWidth = info.Width
                        drawHeight = info.Height
                        ' Fitting keeps the aspect ratio; for example, a 28 x 14 image in a
                        ' 14-pixel cell becomes 14 x 7.
                        If drawWidth > cell OrElse drawHeight > cell Then
                            fitted = (drawHeight * cell) \ drawWidth
                            If fitted > cell Then
                                drawWidth = (drawWidth * cell) \ drawHeight
                                drawHeight = cell
                            Else
                                drawWidth = cell
                                drawHeight = fitted
                            End If
                        End If
                        ' Centering uses half the spare space; a 14 x 7 image in a 14-pixel cell
                        ' is drawn 3 pixels below the cell top.
                        Dim drawX = x + ((cell - drawWidth) >> 1), drawY = y + ((cell - drawHeight) >> 1)
                        If isShared Then
                            SyncLock picture
                                gr.DrawImage(picture, drawX, drawY, drawWidth, drawHeight)
                            End SyncLock
                        Else
                            gr.DrawImage(picture, drawX, drawY, drawWidth, drawHeight)
                        End If
                    Finally
                        If isShared Then
                            isShared = False
                        ElseIf picture IsNot Nothing Then
                            picture.Dispose()
                        End If
                        picture = Nothing
                    End Try
                    ' After the third column, x returns to 0 and y advances one row.
                    If x < lastColumn Then
                        x += stride
                    Else
                        x = 0
                        y += stride
                    End If
                Next
            End Using
        Catch
            mosaic.Dispose()
            Throw
        End Try
        Return mosaic
    End Function

    ''' <summary>
    ''' items has room for 9 stamps, matching the 3 x 3 grid. The value NativeFileEnumerator.MA
    ''' returns is used as the count, and 0 or less leaves mosaic unassigned and returns False.
    ''' </summary>
    Friend Function TryCreateMosaic(folder As String, size As Integer, <Out> ByRef mosaic As Image) As Boolean
        Dim items(8) As NativeFileEnumerator.FileStamp, count = NativeFileEnumerator.MA(folder, items)
        If count > 0 Then
            mosaic = ComposeMosaic(size, count, items)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Only a result of 2 from ReleaseValueSynchronized leads to disposal; ReRegisterForFinalize
    ''' makes the image finalizable again before Dispose is called.
    ''' </summary>
    Friend Sub ReleaseSizedImage(key As ThumbnailKey)
        Dim picture As Image = Nothing
        If SizedImages.ReleaseValueSynchronized(key, picture) = 2 Then
            GC.ReRegisterForFinalize(picture)
            picture.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Returns a cached GDI bitmap handle of size x size for a path, an IndexedPath or, failing
    ''' both, an extension; otherwise it returns IntPtr.Zero. Each "size.key" is built once: from a
    ''' matching .dat in NameHelper.CXL when possible, otherwise by loading and letterboxing the
    ''' source. In the second case, the PNG of the result is written back as the .dat. Handles stay
    ''' owned by _handleCache until ReleaseHandles runs.
    ''' </summary>
    Friend Function GetThumbnailHandle(source As Object, size As Integer, Optional extension As String = Nothing) As IntPtr
        Dim fromDisk As Boolean, buffer As FileHelper.MemoryBuffer = Nothing, item As ShellLauncher.IndexedPath = Nothing, datPath As String = Nothing, thumb As Image = Nothing
        Dim key = TryCast(source, String)
        If key IsNot Nothing Then
            key = HashUtil.CompactHash(key)
        ElseIf TypeOf source Is ShellLauncher.IndexedPath Then
            item = DirectCast(source, ShellLauncher.IndexedPath)
            key = HashUtil.CompactHash(item._path & "," & item._index)
        ElseIf extension IsNot Nothing Then
            key = extension
        Else
            Return IntPtr.Zero
        End If
        ' Example: size 32 with extension "TXT" gives the key "32.TXT", while paths give "32."
        ' followed by their CompactHash.
        key = size & "." & key
        Dim handle As IntPtr
        ' _pendingKeys is entered before the _handleCache lock is left, so no other thread can get
        ' between the cache miss and the claim on the key. A thread that finds the key pending
        ' waits, and once the key is gone it restarts at the cache lookup, where the finished
        ' handle normally is.
        Do
            SyncLock _handleCache
                If _handleCache.TryGetValue(key, handle) Then Return handle
                Monitor.Enter(_pendingKeys)
            End SyncLock
            Try
                If _pendingKeys.Contains(key) Then
                    While Monitor.Wait(_pendingKeys, -1, False)
                        If Not _pendingKeys.Contains(key) Then Continue Do
                    End While
                    Throw New Exception
                End If
                _pendingKeys.Add(key)
            Finally
                Monitor.Exit(_pendingKeys)
            End Try
            Exit Do
        Loop
        Try
            Try
                If Not _secondaryIgnoreKeys.ContainsSync(key) Then
                    Try
                        datPath = NameHelper.CXL & key & ".dat"
                        If DatKeys.ContainsSync(key) Then
                            fromDisk = True
                            Try
                                thumb = FileHelper.qI(datPath)
                            Catch ex As Exception
                                If Not API.eR(ex) Then Throw
                            End Try
                            If thumb IsNot Nothing Then
                                With DirectCast(thumb.Tag, ImageInfo)
                                    ' A disk copy is used directly, its handle cached as below, only
                                    ' when it is exactly size x size; otherwise the image is rebuilt.
                                    ' The Finally below disposes thumb on this return too.
                                    If .Width = size AndAlso .Height = size Then handle = DirectCast(thumb, Bitmap).GetHbitmap(GraphicsResources.TransparentColor) : _handleCache.AddSynchronized(key, handle) : Return handle
                                End With
                            End If
                        End If
                        ' After a wrong-sized disk copy, fromDisk stays True, so the rebuilt PNG
                        ' replaces the .dat and DatKeys is not added to again.
                        Dim path = TryCast(source, String), loaded As Boolean
                        Try
                            If path IsNot Nothing Then
                                thumb = LoadImageFile(path, size, size)
                                loaded = thumb IsNot Nothing
                            ElseIf TypeOf source Is ShellLauncher.IndexedPath Then
                                thumb = LoadFrameImage(item._path, item._index, size, size)
                                loaded = thumb IsNot Nothing
                            End If
                        Catch ex As Exception
                            If Not API.eR(ex) Then Throw
                        End Try
                        ' When nothing loaded, an extension still gets a placeholder. A path
                        ' without one is marked ignored in _secondaryIgnoreKeys, its stale .dat is
                        ' removed, and the .ignore path goes to FileHelper.CB.
                        If Not loaded Then
                            If extension IsNot Nothing Then
                                thumb = CreatePlaceholder(extension, size, size)
                            Else
                                _secondaryIgnoreKeys.AddSync(key)
                                If fromDisk AndAlso DatKeys.RemoveSync(key) Then ShellFileOps.Delete(datPath, True, False)
                                FileHelper.CB(NameHelper.CXL & key & ".ignore")
                                Return IntPtr.Zero
                            End If
                        End If
                        Dim imageWidth, imageHeight As Integer
                        ' Tag must hold an ImageInfo, and the letterbox sizes come from it.
                        With DirectCast(thumb.Tag, ImageInfo)
                            imageWidth = .Width
                            imageHeight = .Height
                        End With
                        ' Images that are not exactly size x size are redrawn onto a transparent
                        ' canvas. If either side is below size, the image is scaled to fit and
                        ' centered. Example with size 32 and a 16 x 24 image: 24 * 32 \ 16 = 48 is
                        ' too tall, so the width 16 * 32 \ 24 = 21 is drawn at x = 5. An image at
                        ' least size on both sides is instead drawn at its own size, centered, so
                        ' the canvas keeps its middle.
                        If imageWidth <> size OrElse imageHeight <> size Then
                            Using canvas As New Bitmap(size, size, PixelFormat.Format32bppArgb)
                                Using gr = Graphics.FromImage(canvas)
                                    gr.CompositingQuality = CompositingQuality.HighQuality
                                    gr.InterpolationMode = InterpolationMode.HighQualityBicubic
                                    gr.SmoothingMode = SmoothingMode.HighQuality
                                    gr.PixelOffsetMode = PixelOffsetMode.HighQuality
                                    If size > imageWidth OrElse size > imageHeight Then
                                        imageHeight = (imageHeight * size) \ imageWidth
                                        If imageHeight > size Then
                                            ' Divided by the image's own height, not the one scaled
                                            ' above, so a tall image keeps its proportions.
                                            imageHeight = (imageWidth * size) \ DirectCast(thumb.Tag, ImageInfo).Height
                                            gr.DrawImage(thumb, (size - imageHeight) >> 1, 0, imageHeight, size)
                                        Else
                                            gr.DrawImage(thumb, 0, (size - imageHeight) >> 1, size, imageHeight)
                                        End If
                                    Else
                                        gr.DrawImage(thumb, (size - imageWidth) >> 1, (size - imageHeight) >> 1, imageWidth, imageHeight)
                                    End If
                                End Using
                                handle = canvas.GetHbitmap(GraphicsResources.TransparentColor)
                                buffer = New FileHelper.MemoryBuffer(131072L)
                                canvas.Save(buffer, GraphicsResources.PngFormat)
                            End Using
                        Else
                            handle = DirectCast(thumb, Bitmap).GetHbitmap(GraphicsResources.TransparentColor)
                            buffer = New FileHelper.MemoryBuffer(131072L)
                            thumb.Save(buffer, GraphicsResources.PngFormat)
                        End If
                    Finally
                        If thumb IsNot Nothing Then thumb.Dispose()
                    End Try
                    ' The handle is cached before the pending key is released, so woken waiters
                    ' find it at once.
                    _handleCache.AddSynchronized(key, handle)
                Else
                    ' An ignored key has no picture, and nothing is written for it.
                    Return IntPtr.Zero
                End If
            Finally
                API.mpr(_pendingKeys, key)
            End Try
            ' The .dat buffer goes to FileHelper.KW only after the key is handed to API.mpr, so
            ' waiters are not held up by it; the early returns above skip this step.
            FileHelper.KW(datPath, buffer)
            If Not fromDisk Then DatKeys.AddSync(key)
        Finally
            If buffer IsNot Nothing Then buffer.Close()
        End Try
        Return handle
    End Function
    Friend Function TryGetCachedImage(key As String, <Out> ByRef picture As Image) As Boolean
        SyncLock MemoryImages
            Return MemoryImages.TryGetValue(key, picture)
        End SyncLock
    End Function
    Friend Function IsIgnored(key As String) As Boolean
        Return _primaryIgnoreKeys.ContainsSync(key)
    End Function
    ''' <summary>
    ''' The entry is dropped through DeleteDatEntry before API.eR decides whether to rethrow, so an
    ''' unreadable .dat loses its entry either way.
    ''' </summary>
    Friend Function LoadDiskCopy(key As String) As Image
        If _primaryDatKeys.ContainsSync(key) Then
            Try
                Return FileHelper.qI(NameHelper.CXK + key + ".dat")
            Catch ex As Exception
                DeleteDatEntry(key)
                If Not API.eR(ex) Then Throw
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Resolves the image for a file. Its tier comes from TryGetFolderType; then a .dat copy or a
    ''' newly generated thumbnail is tried, once more with a shortcut's target, and otherwise the
    ''' shared image for its extension is used. The caller owns the result unless isShared comes
    ''' back True.
    ''' </summary>
    Friend Function GetItemImage(path As String, extension As String, ByRef isShared As Boolean) As Image
        Dim hasTarget As Boolean, target As String = Nothing, usedTarget As Boolean, key As String, picture As Image = Nothing, resolved As Boolean
        ' A Nothing extension skips all per-file work and uses the "." entry of the shared images.
        If extension Is Nothing Then
            extension = "."
        Else
            Dim folderType As Integer, shortcut As lib_shortcut.ShortcutData
            If extension Is "LNK" AndAlso AppConfig.DH8.TryGet(path, shortcut, 0UL) <> 0 AndAlso (shortcut.Flags And 2) = 2 Then
                hasTarget = True
                target = shortcut.Target
            End If
            ' The loop runs at most twice: once for path and, if that key is ignored, once for the
            ' shortcut target.
            Do While TryGetFolderType(extension, folderType)
                ' Tier 1 is the shortcut tier in CreateThumbnail; when bit 2 of Flags is set, its
                ' Target is kept for a second try.
                If folderType = 1 AndAlso Not usedTarget AndAlso AppConfig.DH8.TryGet(path, shortcut, 0UL) <> 0 AndAlso (shortcut.Flags And 2) = 2 Then
                    hasTarget = True
                    target = shortcut.Target
                End If
                key = HashUtil.CompactHash(path)
                If Not IsIgnored(key) Then
                    picture = LoadDiskCopy(key)
                    If picture Is Nothing Then
                        ' When generation yields nothing, the target is tried once, unless its
                        ' extension has no tier or its key is already ignored.
                        Do
                            picture = GenerateThumbnail(path, folderType, key)
                            If picture IsNot Nothing OrElse Not hasTarget OrElse usedTarget Then Exit Do
                            usedTarget = True
                            path = target
                            extension = NameHelper.CMK(path)
                            If Not TryGetFolderType(extension, folderType) Then Exit Do
                            key = HashUtil.CompactHash(path)
                        Loop Until IsIgnored(key)
                    End If
                    resolved = picture IsNot Nothing
                    Exit Do
                End If
                If Not hasTarget OrElse usedTarget Then Exit Do
                usedTarget = True
                path = target
                extension = NameHelper.CMK(target)
            Loop
        End If
        ' Unresolved items share one image per extension, built on first use, and isShared tells
        ' the caller not to dispose it.
        If Not resolved Then
            If Not TryGetCachedImage(extension, picture) Then picture = GetOrCreateImage(extension)
            isShared = True
        End If
        Return picture
    End Function
    ''' <summary>
    ''' Maps a 3- or 4-character extension to its tier in _typeTiers. Unlike DetectFormat,
    ''' characters are masked with 255 instead of being case-folded, so upper and lower case give
    ''' different codes. Any other length, a Nothing extension or no match returns False with
    ''' folderType set to 0.
    ''' </summary>
    Friend Function TryGetFolderType(extension As String, <Out> ByRef folderType As Integer) As Boolean
        If extension IsNot Nothing Then
            folderType = extension.Length
            If folderType = 3 OrElse folderType = 4 Then
                Dim code = (AscW(extension(0)) And 255) << 16 Or (AscW(extension(1)) And 255) << 8 Or (AscW(extension(2)) And 255)
                If folderType = 4 Then code = code << 8 Or (AscW(extension(3)) And 255)
                Dim table = _typeCodes
                ' Same branchless search as DetectFormat, with steps of 8, 4, 2 and 1 from 0 or 10,
                ' chosen by the comparison at index 16, so from 10 the steps reach 24 and 25 (MPEG
                ' and TIFF).
                folderType = (1 + ((code - table(16)) >> 31)) * 10
                folderType += (1 + ((code - table(folderType + 8)) >> 31)) << 3
                folderType += (1 + ((code - table(folderType + 4)) >> 31)) << 2
                folderType += (1 + ((code - table(folderType + 2)) >> 31)) << 1
                folderType += 1 + ((code - table(folderType + 1)) >> 31)
                If table(folderType) = code Then
                    folderType = _typeTiers(folderType)
                    Return True
                End If
            End If
        End If
        folderType = 0
        Return False
    End Function
    ''' <summary>
    ''' Returns the shared image for key, an extension, building it only once. It comes from the
    ''' .dat in NameHelper.CXL when that is listed, and otherwise from CreateExtensionImage, whose
    ''' PNG then becomes the .dat. The image is added to MemoryImages before the key is released, so
    ''' waiters restarting at the lookup find it.
    ''' </summary>
    Friend Function GetOrCreateImage(key As String) As Image
        Dim failed As Boolean, buffer As FileHelper.MemoryBuffer = Nothing, picture As Image = Nothing
        Do
            SyncLock MemoryImages
                If MemoryImages.TryGetValue(key, picture) Then Return picture
                Monitor.Enter(_pendingKeys)
            End SyncLock
            Try
                If _pendingKeys.Contains(key) Then
                    Do
                        ' Unlike GetThumbnailHandle, this waits until the key has left the list
                        ' and only then restarts at the lookup.
                        If Not Monitor.Wait(_pendingKeys, -1, False) Then Throw New Exception
                    Loop While _pendingKeys.Contains(key)
                    Continue Do
                End If
                _pendingKeys.Add(key)
            Finally
                Monitor.Exit(_pendingKeys)
            End Try
            Exit Do
        Loop
        Try
            Dim datPath As String
            Try
                datPath = NameHelper.CXL & key & ".dat"
                Dim loaded As Boolean
                If DatKeys.ContainsSync(key) Then
                    Try
                        picture = FileHelper.qI(datPath)
                        loaded = True
                    Catch ex As Exception
                        If Not API.eR(ex) Then Throw
                        ' failed is set only when DatKeys already listed the key, so the rebuilt
                        ' file replaces it and the final AddSync is skipped.
                        failed = True
                    End Try
                End If
                If Not loaded Then
                    ' CreateExtensionImage ends in a placeholder when loading fails, so picture is
                    ' set before it is saved.
                    picture = CreateExtensionImage(key, mDPI.Height96, mDPI.Height96Alt)
                    buffer = New FileHelper.MemoryBuffer(131072L)
                    picture.Save(buffer, GraphicsResources.PngFormat)
                End If
                SyncLock MemoryImages
                    MemoryImages.Add(key, picture)
                End SyncLock
            Finally
                API.mpr(_pendingKeys, key)
            End Try
            If buffer IsNot Nothing Then FileHelper.KW(datPath, buffer)
        Finally
            If buffer IsNot Nothing Then buffer.Close()
        End Try
        If buffer IsNot Nothing AndAlso Not failed Then DatKeys.AddSync(key)
        Return picture
    End Function

    ''' <summary>
    ''' Builds a thumbnail for one tier, stores it as a .dat in NameHelper.CXK and lists the key, or
    ''' records an ignore marker when nothing is produced. pending holds key on entry, and the key
    ''' is handed to API.mpr on every path. An IOException returns Nothing without an ignore marker,
    ''' so the file can be tried again. Other errors for which neither API.eD nor API.eF returns
    ''' True propagate.
    ''' </summary>
    Private Function CreateThumbnail(pending As SortedFastList(Of String), path As String, folderType As Integer, key As String) As Image
        Dim picture As Image = Nothing
        Try
            Dim buffer As FileHelper.MemoryBuffer
            Try
                Select Case folderType
                    Case 1
                        Dim shortcut As lib_shortcut.ShortcutData
                        ' The shortcut's own icon comes first when bit 64 is set, using IconIndex
                        ' when bit 128 is set. Otherwise, bit 1 sends the target through
                        ' ShellLauncher.TryGetShellItemInfo, and without that bit the target file
                        ' itself is loaded. An unreadable shortcut returns Nothing without an
                        ' ignore marker.
                        If AppConfig.DH8.TryGet(path, shortcut, 0UL) <> 0 Then
                            Dim flags As Byte = shortcut.Flags
                            If (flags And 64) = 64 Then
                                picture = If((flags And 128) = 128, LoadFrameImage(shortcut.IconPath, shortcut.IconIndex, mDPI.Height96, mDPI.Height96Alt), LoadImageFile(shortcut.IconPath, mDPI.Height96, mDPI.Height96Alt))
                            End If
                            If picture Is Nothing Then
                                If (flags And 1) = 1 Then
                                    Dim itemIndex As Integer, itemPath As String = Nothing
                                    If ShellLauncher.TryGetShellItemInfo(path, shortcut.Target, itemPath, itemIndex) Then picture = LoadFrameImage(itemPath, If((flags And 128) = 128, shortcut.IconIndex, itemIndex), mDPI.Height96, mDPI.Height96Alt)
                                Else
                                    picture = If((flags And 128) = 128, LoadFrameImage(shortcut.Target, shortcut.IconIndex, mDPI.Height96, mDPI.Height96Alt), LoadImageFile(shortcut.Target, mDPI.Height96, mDPI.Height96Alt))
                                End If
                            End If
                        Else
                            Return Nothing
                        End If
                    Case 2
                        picture = LoadResourceImage(path, 0, mDPI.Height96, mDPI.Height96Alt)
                    Case 3
                        picture = LoadIconFile(path, mDPI.Height96, mDPI.Height96Alt)
                    Case 4
                        picture = FileHelper.rI(path, mDPI.Height96, mDPI.Height96Alt)
                    Case 5
                        picture = LoadPsdThumbnail(path)
                    Case 6
                        picture = LoadArchiveImage(path, _thumbnailEntryPattern, Nothing)
                    Case 8
                        picture = LoadArchiveThumbnail(path, _thumbnailEntryPattern, Nothing)
                    Case 10
                        picture = CreateTextThumbnail(path)
                    Case 12
                        picture = CreateVideoThumbnail(path)
                    Case 13
                        picture = LoadUrlShortcutImage(path)
                    Case 14
                        picture = LoadArchiveThumbnail(path, _coverEntryPattern, _imageExtensionPattern)
                End Select
            Catch ex As Exception
                If TypeOf ex Is IO.IOException Then Return Nothing
                If Not (API.eD(ex) OrElse API.eF(ex)) Then Throw
            End Try
            If picture IsNot Nothing Then
                buffer = New FileHelper.MemoryBuffer(131072L)
                Try
                    ' Images with alpha are kept as PNG, and the rest as JPEG with the
                    ' high-quality encoder parameters.
                    If DirectCast(picture.Tag, ImageInfo).HasAlpha Then
                        picture.Save(buffer, GraphicsResources.PngFormat)
                    Else
                        picture.Save(buffer, GraphicsResources.JpegCodecInfo, GraphicsResources.HighQualityEncoderParams)
                    End If
                    FileHelper.KW(NameHelper.CXK & key & ".dat", buffer)
                Finally
                    buffer.Close()
                End Try
                ' The key is listed only after its buffer has gone to FileHelper.KW and been
                ' closed.
                _primaryDatKeys.AddSync(key)
                Return picture
            End If
            _primaryIgnoreKeys.AddSync(key)
        Finally
            API.mpr(pending, key)
        End Try
        ' The .ignore path reaches FileHelper.CB only after the pending key has been released.
        FileHelper.CB(NameHelper.CXK & key & ".ignore")
        Return Nothing
    End Function
    ''' <summary>
    ''' Claims key in _pendingKeys and builds the image through CreateThumbnail. If another thread
    ''' is already building it, this waits for that thread and then reads the .dat it left, if there
    ''' is one. A build that produced nothing leaves the waiter with Nothing.
    ''' </summary>
    Friend Function GenerateThumbnail(path As String, folderType As Integer, key As String) As Image
        Dim waited As Boolean
        SyncLock _pendingKeys
            If _pendingKeys.Contains(key) Then
                Do While Monitor.Wait(_pendingKeys, -1, False)
                    If Not _pendingKeys.Contains(key) Then
                        waited = True
                        Exit Do
                    End If
                Loop
                If Not waited Then Return Nothing
            Else
                _pendingKeys.Add(key)
            End If
        End SyncLock
        If Not waited Then Return CreateThumbnail(_pendingKeys, path, folderType, key)
        If _primaryDatKeys.ContainsSync(key) Then
            Try
                ' Read errors for which API.eR returns True give Nothing instead of propagating.
                Return FileHelper.qI(NameHelper.CXK & key & ".dat")
            Catch ex As Exception
                If Not API.eR(ex) Then Throw
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates every collection and reads the existing .dat and .ignore names from both folders
    ''' into the key lists, which the other cache members assume has happened. The archive patterns
    ''' match an entry named Thumbnails/thumbnail.png, a cover entry with a 3- or 4-character
    ''' extension and, as the fallback, any .jpg, .jpeg, .png or .bmp name, all ignoring case.
    ''' </summary>
    Friend Sub InitializeCaches()
        _thumbnailEntryPattern = New Regex("^Thumbnails/thumbnail\.png$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        _coverEntryPattern = New Regex("^cover\..{3,4}$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        _imageExtensionPattern = New Regex("\.(?:(?:jpe?|pn)g|bmp)$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        _sizeComparer = New SizeComparer
        MemoryImages = New Dictionary(Of String, Image)(32)
        SizedImages = New SortedPairList(Of ThumbnailKey, Image)(_sizeComparer, 512)
        _handleCache = New SortedArrayMap(Of String, IntPtr)(GraphicsResources.OrdinalStringSorter, 32)
        _primaryDatKeys = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter, 1024)
        DatKeys = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter, 256)
        _primaryIgnoreKeys = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter, 32)
        _secondaryIgnoreKeys = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter)
        SizedKeys = New SortedFastList(Of ThumbnailKey)(_sizeComparer, 64)
        _pendingKeys = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter, 8)
        NativeFileEnumerator.EnumerateFiles(NameHelper.CXK, "dat", _primaryDatKeys)
        NativeFileEnumerator.EnumerateFiles(NameHelper.CXK, "ignore", _primaryIgnoreKeys)
        NativeFileEnumerator.EnumerateFiles(NameHelper.CXL, "dat", DatKeys)
        NativeFileEnumerator.EnumerateFiles(NameHelper.CXL, "ignore", _secondaryIgnoreKeys)
    End Sub
    ''' <summary>
    ''' Deletes every cached GDI handle from last to first, skipping zero handles; any exception
    ''' stops the loop and is swallowed. The map itself keeps its entries.
    ''' </summary>
    Friend Sub ReleaseHandles()
        Dim cache = _handleCache
        If cache IsNot Nothing Then
            Dim index = cache.Count
            If index > 0 Then
                Dim handle As IntPtr, [handles]() As IntPtr = cache.Values
                Try
                    Do
                        index -= 1
                        handle = [handles](index)
                        If IntPtr.Zero <> handle Then API.DeleteObject(handle)
                    Loop While index > 0
                Catch
                End Try
            End If
        End If
    End Sub
End Module
