Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Windows.Forms

' The image viewer opened the way a folder tile opens it (fini_directory → OpenFromList),
' the thumbnails as the items get them (Record.LoadFromPath → ThumbnailCache.GetItemImage), and the
' clear cache dialog.
Public Class ImageTests

    Private Shared Function NewFolder() As String
        ' Under the test run's own HOME, which is a temporary folder.
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "img" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' A made picture saved through a stream, as GDI+ under Mono takes no backslash paths.
    Private Shared Sub SaveImage(ByVal file As String, ByVal w As Integer, ByVal h As Integer, ByVal format As ImageFormat, Optional ByVal colour As Integer = &HFF3060A0)
        Using bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.FromArgb(colour))
                g.FillEllipse(Brushes.Yellow, 0, 0, w \ 2, h \ 2)
            End Using
            Using s As New FileStream(file, FileMode.Create)
                bmp.Save(s, format)
            End Using
        End Using
    End Sub

    Private Shared Sub Key(ByVal viewer As Form, ByVal k As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(viewer, New Object() {New KeyEventArgs(k)})
    End Sub

    Private Shared Function Field(Of T)(ByVal o As Object, ByVal name As String) As T
        Return CType(o.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o), T)
    End Function

    ' Runs the UI until the condition holds (the rescale worker and the pan timer post back).
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim until As Date = Date.UtcNow.AddSeconds(5)
        Do
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(10)
        Loop While Date.UtcNow < until
        Return False
    End Function

    ' Answers the next question box (Rewind? / Jump?) with the given button, as a user would.
    Private Shared Sub AnswerNextQuestion(ByVal title As String, ByVal yes As Boolean, ByVal asked As List(Of String))
        Dim t As New Timer() With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                   If f.Text <> title Then Continue For
                                   t.Stop() : asked.Add(title)
                                   Dim b As Button = FindButton(f, If(yes, DialogResult.Yes, DialogResult.No))
                                   b.PerformClick()
                                   Return
                               Next
                           End Sub
        t.Start()
    End Sub

    Private Shared Function FindButton(ByVal c As Control, ByVal result As DialogResult) As Button
        For Each child As Control In c.Controls
            Dim b As Button = TryCast(child, Button)
            If b IsNot Nothing AndAlso b.Text.Replace("&", "") = result.ToString() Then Return b
            b = FindButton(child, result)
            If b IsNot Nothing Then Return b
        Next
        Return Nothing
    End Function

    Private Shared Function Message(ByVal viewer As Form, ByVal msg As Integer, ByVal wParam As Integer, ByVal x As Integer, ByVal y As Integer) As Message
        Dim m As Message = Windows.Forms.Message.Create(viewer.Handle, msg, New IntPtr(wParam), New IntPtr((y << 16) Or (x And &HFFFF)))
        Dim args As Object() = {m}
        viewer.GetType().GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(viewer, args)
        Return CType(args(0), Message)
    End Function

    Private Shared Function Owner(ByVal folder As String) As PlaceSorter
        Return New PlaceSorter(New PlaceRecord(HashUtil.CompactHash(folder), folder))
    End Function

    ' The viewer as a folder tile runs it (fini_directory.ShowDirectoryViewer): the folder's images, one
    ' of them through a shortcut, open in the viewer and page through, with zoom and pan on the way.
    <Fact>
    Public Sub FolderOfImagesOpensInTheViewerAndPagesThroughAll()
        Init()
        Dim folder As String = NewFolder(), elsewhere As String = NewFolder()
        SaveImage(Path.Combine(folder, "a.png"), 400, 300, ImageFormat.Png)
        SaveImage(Path.Combine(folder, "b.jpg"), 3000, 2000, ImageFormat.Jpeg)
        SaveImage(Path.Combine(folder, "c.bmp"), 64, 64, ImageFormat.Bmp)
        File.WriteAllText(Path.Combine(folder, "notes.c"), "not an image")
        SaveImage(Path.Combine(elsewhere, "d.gif"), 120, 80, ImageFormat.Gif)
        AppConfig.DH8.SaveLinkToPath(Path.Combine(elsewhere, "d.gif"), Path.Combine(folder, "d.lnk"))
        Dim viewer As windowImageViewer = windowImageViewer.OpenFromList(folder, Owner(folder))
        Try
            viewer.Show()
            Dim seen As New List(Of String)
            For i As Integer = 1 To 4
                If i > 1 Then Key(viewer, Keys.Space)
                seen.Add(viewer.Text.Substring(0, 5))
                If Not viewer.Text.StartsWith("b.jpg") Then Continue For
                Dim fitted As Double = Field(Of Double)(viewer, "_scale")
                Key(viewer, Keys.Oemplus)
                Assert.True(WaitFor(Function() Field(Of Double)(viewer, "_scale") > fitted), "zoom")
                Key(viewer, Keys.D0)
                Assert.True(WaitFor(Function() Field(Of Double)(viewer, "_scale") = 1), "1:1")
                Dim x As Integer = Field(Of Integer)(viewer, "_offsetX")
                Key(viewer, Keys.Right)
                Assert.True(WaitFor(Function() Field(Of Integer)(viewer, "_offsetX") = x - 100), "pan")
            Next
            Assert.Equal(New String() {"a.png", "b.jpg", "c.bmp", "d.gif"}, seen.OrderBy(Function(n) n).ToArray())
        Finally
            viewer.Close()
        End Try
    End Sub

    ' Navigate's rules: a file that fails to load is passed over; Backspace at the first image asks
    ' to jump to the end, Space at the last asks to rewind (No stays), and the viewer has the keys again
    ' once the question box closes. 512 images fill the list's array, where reading one past the last
    ' entry throws.
    <Fact>
    Public Sub PagingSkipsBadFilesAndAsksAtBothEnds()
        Init()
        Dim folder As String = NewFolder()
        Dim png As Byte() = PngBytes(2, 2)
        For i As Integer = 0 To 511
            File.WriteAllBytes(Path.Combine(folder, "p" & i.ToString("000") & ".png"), png)
        Next
        File.WriteAllBytes(Path.Combine(folder, "p001.png"), New Byte() {1, 2, 3, 4, 5})
        Dim viewer As windowImageViewer = windowImageViewer.OpenFromList(folder, Owner(folder))
        Try
            viewer.Show()
            Dim asked As New List(Of String)
            Assert.StartsWith("p000.png", viewer.Text)
            Key(viewer, Keys.Space)
            Assert.StartsWith("p002.png", viewer.Text)
            Key(viewer, Keys.Back)
            Assert.StartsWith("p000.png", viewer.Text)
            AnswerNextQuestion("Jump?", True, asked)
            Key(viewer, Keys.Back)
            Assert.StartsWith("p511.png", viewer.Text)
            AnswerNextQuestion("Rewind?", False, asked)
            Key(viewer, Keys.Space)
            Assert.StartsWith("p511.png", viewer.Text)
            AnswerNextQuestion("Rewind?", True, asked)
            Key(viewer, Keys.Space)
            Assert.StartsWith("p000.png", viewer.Text)
            Assert.Equal(New String() {"Jump?", "Rewind?", "Rewind?"}, asked.ToArray())
            Assert.True(WaitFor(Function() viewer.Focused), "viewer has the keys")
        Finally
            viewer.Close()
        End Try
    End Sub

    ' Zoom: Ctrl+wheel and +/- step the scale (a step and its reverse end where they began), 0 and a
    ' double-click go to 1:1, a second double-click fits the window; the scale stays within its
    ' limits (here at most 1:1 for a 3000 px picture), and a picture under 100 px has no zoom.
    <Fact>
    Public Sub ZoomFollowsWheelKeysAndDoubleClickWithinLimits()
        Init()
        Dim folder As String = NewFolder()
        SaveImage(Path.Combine(folder, "big.jpg"), 3000, 2000, ImageFormat.Jpeg)
        SaveImage(Path.Combine(folder, "small.png"), 64, 64, ImageFormat.Png)
        Dim viewer As windowImageViewer = windowImageViewer.OpenFromList(folder, Owner(folder))
        Dim scale As Func(Of Double) = Function() Field(Of Double)(viewer, "_scale")
        Try
            viewer.Show()
            Dim fitted As Double = scale()
            Assert.True(fitted < 1)
            Message(viewer, 522, (120 << 16) Or 8, 10, 10)
            Assert.True(WaitFor(Function() Math.Abs(scale() - (fitted + 0.005)) < 0.000001), "Ctrl+wheel")
            Key(viewer, Keys.OemMinus)
            Assert.True(WaitFor(Function() Math.Abs(scale() - (fitted - 0.045)) < 0.000001), "minus")
            Message(viewer, 515, 0, 10, 10)
            Assert.True(WaitFor(Function() scale() = 1), "double-click to 1:1")
            Assert.StartsWith("big.jpg - [3000:2000]", viewer.Text)
            Key(viewer, Keys.OemMinus) : Key(viewer, Keys.Oemplus)
            Assert.False(WaitFor(Function() scale() <> 1), "minus and plus again stay at 1:1")
            Key(viewer, Keys.Oemplus)
            Assert.Equal(1.0, Field(Of Double)(viewer, "_requestedScale"))
            Message(viewer, 515, 0, 10, 10)
            Dim client As Size = viewer.ClientSize
            Assert.True(WaitFor(Function() scale() = Math.Min(client.Width / 3000, client.Height / 2000)), "double-click to fit")
            Key(viewer, Keys.Space)
            Assert.StartsWith("small.png", viewer.Text)
            Key(viewer, Keys.Oemplus)
            Message(viewer, 515, 0, 10, 10)
            Assert.Equal(1.0, Field(Of Double)(viewer, "_requestedScale"))
        Finally
            viewer.Close()
        End Try
    End Sub

    ' Pan: arrows move by 100 px until the edge, where the arrow steps to the other picture; a drag
    ' moves with the mouse and the wheel scrolls up and down.
    <Fact>
    Public Sub PanFollowsArrowsDragAndWheelAndStepsAtTheEdge()
        Init()
        Dim folder As String = NewFolder()
        SaveImage(Path.Combine(folder, "a.png"), 200, 200, ImageFormat.Png)
        SaveImage(Path.Combine(folder, "b.jpg"), 3000, 2000, ImageFormat.Jpeg)
        Dim viewer As windowImageViewer = windowImageViewer.OpenFromList(folder, Owner(folder))
        Dim x As Func(Of Integer) = Function() Field(Of Integer)(viewer, "_offsetX")
        Dim y As Func(Of Integer) = Function() Field(Of Integer)(viewer, "_offsetY")
        Try
            viewer.Show()
            Key(viewer, Keys.Space)
            Key(viewer, Keys.D0)
            Assert.True(WaitFor(Function() Field(Of Double)(viewer, "_scale") = 1))
            Dim x0 As Integer = x(), y0 As Integer = y()
            Key(viewer, Keys.Right)
            Assert.True(WaitFor(Function() x() = x0 - 100), "arrow")
            Message(viewer, 513, 0, 500, 300)
            Message(viewer, 512, 1, 460, 280)
            Assert.True(WaitFor(Function() x() = x0 - 140 AndAlso y() = y0 - 20), "drag")
            Message(viewer, 514, 0, 460, 280)
            Message(viewer, 522, CInt(-120 << 16), 10, 10)
            Assert.True(WaitFor(Function() y() < y0 - 20), "wheel")
            Do While Field(Of Integer)(viewer, "_targetX") < 0
                Key(viewer, Keys.Left)
            Loop
            Assert.True(WaitFor(Function() x() = 0), "left edge")
            Key(viewer, Keys.Left)
            Assert.StartsWith("a.png", viewer.Text)
        Finally
            viewer.Close()
        End Try
    End Sub

    ' Ctrl and a drag draw a circle, Shift a freehand shape; on release the picture inside it goes to
    ' the clipboard, its outside transparent.
    <Fact>
    Public Sub CircleCutOutIsCopiedToTheClipboard()
        Init()
        If Startup.ActiveWindow Is Nothing Then
            Startup.ActiveWindow = New AppCore()
            Dim h As IntPtr = Startup.ActiveWindow.Handle
        End If
        Dim folder As String = NewFolder()
        SaveImage(Path.Combine(folder, "a.png"), 400, 300, ImageFormat.Png, &HFF2080C0)
        Dim viewer As windowImageViewer = windowImageViewer.OpenFile(Path.Combine(folder, "a.png"), Owner(folder))
        Try
            viewer.Show()
            Clipboard.Clear()
            Message(viewer, 513, 8, 300, 200)
            Threading.Thread.Sleep(40)
            Message(viewer, 512, 9, 330, 200)
            Threading.Thread.Sleep(40)
            Message(viewer, 512, 9, 340, 200)
            Message(viewer, 514, 8, 340, 200)
            Dim png As Byte() = CType(Clipboard.GetDataObject().GetData("PNG"), MemoryStream).ToArray()
            Dim copied As New Bitmap(New MemoryStream(png))
            Assert.Equal(New Size(80, 80), copied.Size)
            Assert.True(copied.GetPixel(40, 40).A > 250)
            Assert.Equal(0, copied.GetPixel(1, 1).A)
            ' Shift draws freehand: a stroke of 3 points or fewer copies nothing, and the next one copies only its own.
            Dim stroke As Action(Of Point()) = Sub(points)
                                                   Message(viewer, 513, 4, points(0).X, points(0).Y)
                                                   For Each p As Point In points.Skip(1)
                                                       Threading.Thread.Sleep(40) : Message(viewer, 512, 5, p.X, p.Y)
                                                   Next
                                                   Message(viewer, 514, 4, points.Last().X, points.Last().Y)
                                               End Sub
            stroke({New Point(200, 150), New Point(215, 150)})
            Clipboard.Clear()
            stroke({New Point(260, 160), New Point(300, 160), New Point(300, 200), New Point(260, 200)})
            copied = New Bitmap(New MemoryStream(CType(Clipboard.GetDataObject().GetData("PNG"), MemoryStream).ToArray()))
            Assert.True(copied.Width < 60, "freehand copies its own points only: " & copied.Width)
        Finally
            viewer.Close()
        End Try
    End Sub

    Private Shared Function PngBytes(ByVal w As Integer, ByVal h As Integer) As Byte()
        Using bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.FromArgb(128, 200, 40, 40))
            End Using
            Using s As New MemoryStream()
                bmp.Save(s, ImageFormat.Png)
                Return s.ToArray()
            End Using
        End Using
    End Function

    Private Shared Function JpegBytes(ByVal w As Integer, ByVal h As Integer) As Byte()
        Using bmp As New Bitmap(w, h, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.SeaGreen)
            End Using
            Using s As New MemoryStream()
                bmp.Save(s, ImageFormat.Jpeg)
                Return s.ToArray()
            End Using
        End Using
    End Function

    ' An icon file whose one image is PNG data, as icons of 256 px are stored.
    Private Shared Sub SaveIcon(ByVal file As String, ByVal size As Integer)
        Dim png As Byte() = PngBytes(size, size)
        Using s As New FileStream(file, FileMode.Create), b As New BinaryWriter(s)
            b.Write(0US) : b.Write(1US) : b.Write(1US)
            b.Write(CByte(size And 255)) : b.Write(CByte(size And 255)) : b.Write(CByte(0)) : b.Write(CByte(0))
            b.Write(1US) : b.Write(32US) : b.Write(png.Length) : b.Write(22)
            b.Write(png)
        End Using
    End Sub

    Private Shared Sub BE(ByVal b As BinaryWriter, ByVal v As Integer, ByVal n As Integer)
        For i As Integer = n - 1 To 0 Step -1
            b.Write(CByte((v >> (8 * i)) And 255))
        Next
    End Sub

    ' A Photoshop file: header, empty colour data, image resources (two named ones, then the
    ' thumbnail resource 1036 with its JPEG), empty layers and a little image data.
    Private Shared Sub SavePsd(ByVal file As String, ByVal w As Integer, ByVal h As Integer)
        Dim jpeg As Byte() = JpegBytes(w, h)
        Using res As New MemoryStream(), r As New BinaryWriter(res)
            For Each name As String In New String() {"a", "ab"}
                r.Write(System.Text.Encoding.ASCII.GetBytes("8BIM")) : BE(r, 1005, 2)
                r.Write(CByte(name.Length)) : r.Write(System.Text.Encoding.ASCII.GetBytes(name))
                If (name.Length + 1) Mod 2 = 1 Then r.Write(CByte(0))
                BE(r, 3, 4) : r.Write(New Byte() {1, 2, 3, 0})
            Next
            r.Write(System.Text.Encoding.ASCII.GetBytes("8BIM")) : BE(r, 1036, 2) : r.Write(New Byte() {0, 0})
            Dim size As Integer = 28 + jpeg.Length
            BE(r, size, 4)
            BE(r, 1, 4) : BE(r, w, 4) : BE(r, h, 4) : BE(r, (w * 24 + 31) \ 32 * 4, 4)
            BE(r, h * ((w * 24 + 31) \ 32 * 4), 4) : BE(r, jpeg.Length, 4) : BE(r, 24, 2) : BE(r, 1, 2)
            r.Write(jpeg) : If size Mod 2 = 1 Then r.Write(CByte(0))
            r.Flush()
            Using s As New FileStream(file, FileMode.Create), b As New BinaryWriter(s)
                b.Write(System.Text.Encoding.ASCII.GetBytes("8BPS")) : BE(b, 1, 2) : b.Write(New Byte(5) {})
                BE(b, 3, 2) : BE(b, h, 4) : BE(b, w, 4) : BE(b, 8, 2) : BE(b, 3, 2)
                BE(b, 0, 4)
                BE(b, CInt(res.Length), 4) : b.Write(res.ToArray())
                BE(b, 0, 4) : BE(b, 0, 2) : b.Write(New Byte(63) {})
            End Using
        End Using
    End Sub

    ' A zip archive of deflated entries (local headers and central directory).
    Private Shared Sub SaveZip(ByVal file As String, ParamArray ByVal entries As Object())
        Using s As New FileStream(file, FileMode.Create), b As New BinaryWriter(s)
            Dim central As New MemoryStream(), c As New BinaryWriter(central)
            For i As Integer = 0 To entries.Length - 1 Step 2
                Dim name As Byte() = System.Text.Encoding.ASCII.GetBytes(CStr(entries(i))), data As Byte() = CType(entries(i + 1), Byte())
                Dim packed As Byte()
                Using m As New MemoryStream()
                    Using d As New IO.Compression.DeflateStream(m, IO.Compression.CompressionMode.Compress, True)
                        d.Write(data, 0, data.Length)
                    End Using
                    packed = m.ToArray()
                End Using
                Dim crc As UInteger = Crc32(data), offset As Integer = CInt(s.Position)
                b.Write(&H4034B50) : b.Write(20US) : b.Write(0US) : b.Write(8US) : b.Write(0UI)
                b.Write(crc) : b.Write(packed.Length) : b.Write(data.Length) : b.Write(CUShort(name.Length)) : b.Write(0US)
                b.Write(name) : b.Write(packed)
                c.Write(&H2014B50) : c.Write(20US) : c.Write(20US) : c.Write(0US) : c.Write(8US) : c.Write(0UI)
                c.Write(crc) : c.Write(packed.Length) : c.Write(data.Length) : c.Write(CUShort(name.Length))
                c.Write(0US) : c.Write(0US) : c.Write(0US) : c.Write(0US) : c.Write(0UI) : c.Write(offset) : c.Write(name)
            Next
            Dim start As Integer = CInt(s.Position)
            b.Write(central.ToArray())
            b.Write(&H6054B50) : b.Write(0US) : b.Write(0US) : b.Write(CUShort(entries.Length \ 2)) : b.Write(CUShort(entries.Length \ 2))
            b.Write(CInt(central.Length)) : b.Write(start) : b.Write(0US)
        End Using
    End Sub

    Private Shared Function Crc32(ByVal data As Byte()) As UInteger
        Dim crc As UInteger = &HFFFFFFFFUI
        For Each v As Byte In data
            crc = crc Xor v
            For k As Integer = 0 To 7
                crc = If((crc And 1UI) = 1UI, (crc >> 1) Xor &HEDB88320UI, crc >> 1)
            Next
        Next
        Return Not crc
    End Function

    ' Makes one file of every kind ThumbnailCache knows in folder; "l.lnk" and "u.url" point into
    ' elsewhere.
    Private Shared Sub MakeKinds(ByVal folder As String, ByVal elsewhere As String)
        SaveImage(Path.Combine(folder, "p.png"), 300, 200, ImageFormat.Png)
        SaveImage(Path.Combine(folder, "j.jpg"), 200, 300, ImageFormat.Jpeg)
        SaveImage(Path.Combine(folder, "g.gif"), 50, 50, ImageFormat.Gif)
        SaveImage(Path.Combine(folder, "b.bmp"), 20, 60, ImageFormat.Bmp)
        SaveImage(Path.Combine(folder, "t.tiff"), 120, 60, ImageFormat.Tiff)
        SaveIcon(Path.Combine(folder, "i.ico"), 48)
        SavePsd(Path.Combine(folder, "s.psd"), 160, 120)
        SaveZip(Path.Combine(folder, "d.odt"), "mimetype", System.Text.Encoding.ASCII.GetBytes("application/vnd.oasis.opendocument.text"), "Thumbnails/thumbnail.png", PngBytes(90, 128))
        SaveZip(Path.Combine(folder, "o.ora"), "mimetype", System.Text.Encoding.ASCII.GetBytes("image/openraster"), "Thumbnails/thumbnail.png", PngBytes(200, 100))
        SaveZip(Path.Combine(folder, "c.cbz"), "page02.jpg", JpegBytes(70, 100), "page01.png", PngBytes(60, 90))
        File.WriteAllText(Path.Combine(folder, "n.txt"), "Hello thumbnails" & vbCrLf & "second line")
        SaveImage(Path.Combine(elsewhere, "target.png"), 100, 100, ImageFormat.Png)
        AppConfig.DH8.SaveLinkToPath(Path.Combine(elsewhere, "target.png"), Path.Combine(folder, "l.lnk"))
        SaveImage(Path.Combine(elsewhere, "icon.png"), 32, 32, ImageFormat.Png)
        File.WriteAllText(Path.Combine(folder, "u.url"), "[InternetShortcut]" & vbCrLf & "URL=http://example.org/" & vbCrLf & "IconFile=" & Path.Combine(elsewhere, "icon.png") & vbCrLf)
        File.WriteAllBytes(Path.Combine(folder, "x.exe"), New Byte() {&H4D, &H5A, 0, 0, 0, 0, 0, 0})
        File.WriteAllText(Path.Combine(folder, "q.xyz"), "?")
    End Sub

    ' The picture of each item as Record.LoadFromPath gets it: size, and whether it is the shared
    ' picture of the extension.
    Private Shared Function Pictures(ByVal folder As String) As SortedDictionary(Of String, String)
        Dim result As New SortedDictionary(Of String, String)
        For Each f As String In Directory.GetFiles(folder)
            Dim isShared As Boolean = False
            Dim picture As Image = ThumbnailCache.GetItemImage(f, NameHelper.CMK(f), isShared)
            result.Add(Path.GetFileName(f), picture.Width & "x" & picture.Height & If(isShared, " shared", ""))
        Next
        Return result
    End Function

    ' Every kind gets its own thumbnail, kept in the thumbnail folder; icons inside programs
    ' (resources read through LoadLibraryEx, which the stand-in fails) and unknown extensions get
    ' the placeholder of their extension.
    <Fact>
    Public Sub EachKindGetsItsThumbnail()
        Init()
        Dim folder As String = NewFolder(), elsewhere As String = NewFolder()
        MakeKinds(folder, elsewhere)
        Dim got As SortedDictionary(Of String, String) = Pictures(folder)
        Dim page As String = got("q.xyz").Replace(" shared", "")
        Assert.Equal(New String() {
            "b.bmp 20x60", "c.cbz 62x92", "d.odt 68x96", "g.gif 50x50", "i.ico 48x48", "j.jpg 64x96",
            "l.lnk 96x96", "n.txt 68x96", "o.ora 96x48", "p.png 96x64", "q.xyz " & page & " shared",
            "s.psd 94x70", "t.tiff 96x48", "u.url 32x32", "x.exe " & page & " shared"},
            got.Select(Function(p) p.Key & " " & p.Value).ToArray())
        For Each name As String In New String() {"b.bmp", "c.cbz", "i.ico", "l.lnk", "s.psd", "t.tiff", "u.url"}
            Assert.True(File.Exists(NameHelper.CXK & HashUtil.CompactHash(Path.Combine(folder, name)) & ".dat"), name)
        Next
        ' A mosaic cell after a shared picture whose own picture cannot be stored (the thumbnail
        ' folder gone) leaves that shared picture whole for its later users.
        Dim lone As String = NewFolder(), other As String = NewFolder(), items(1), one(0) As NativeFileEnumerator.FileStamp
        File.WriteAllText(Path.Combine(lone, "q.xyz"), "?")
        SaveImage(Path.Combine(other, "m.png"), 40, 40, ImageFormat.Png)
        NativeFileEnumerator.MA(lone, one) : items(0) = one(0)
        NativeFileEnumerator.MA(other, one) : items(1) = one(0)
        Dim cache As String = NameHelper.CXK.TrimEnd("\"c)
        Directory.Move(cache, cache & ".away")
        Try
            Assert.ThrowsAny(Of IOException)(Function() ThumbnailCache.ComposeMosaic(96, 2, items))
        Finally
            Directory.Move(cache & ".away", cache)
        End Try
        Dim isShared As Boolean, picture As Image = ThumbnailCache.GetItemImage(items(0).Path, items(0).Extension, isShared)
        Assert.Equal(page, picture.Width & "x" & picture.Height)
    End Sub

    ' The kind of each extension comes from a branch-free search of a sorted table: every entry,
    ' the last ones too, must be found, and a near miss must not.
    <Fact>
    Public Sub EveryExtensionInTheTableFindsItsKind()
        Init()
        Dim expected As String() = {"AVI 12", "BMP 4", "CBZ 14", "EXE 2", "FLV 12", "GIF 4", "ICO 3", "JPG 4", "LNK 1",
            "MKV 12", "MP4 12", "MPG 12", "ODG 8", "ODP 8", "ODS 8", "ODT 8", "ORA 6", "PNG 4", "PSD 5", "TXT 10",
            "URL 13", "WMF 4", "WMV 12", "JPEG 4", "MPEG 12", "TIFF 4", "PNH 0", "ZZZZ 0", "A 0"}
        Dim found As New List(Of String)
        For Each entry As String In expected
            Dim extension As String = entry.Split(" "c)(0), kind As Integer
            ThumbnailCache.TryGetFolderType(extension, kind)
            found.Add(extension & " " & kind)
        Next
        Assert.Equal(expected, found.ToArray())
    End Sub

    ' The extension and menu picture of a path, made at a square size: a tall picture is scaled to
    ' the full height and centred (a 10 x 40 picture at 32 is 8 px wide).
    <Fact>
    Public Sub SquareMenuPictureKeepsATallPicturesShape()
        Init()
        Dim folder As String = NewFolder(), file As String = Path.Combine(folder, "tall.png")
        Using bmp As New Bitmap(10, 40, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
            End Using
            Using s As New FileStream(file, FileMode.Create)
                bmp.Save(s, ImageFormat.Png)
            End Using
        End Using
        Assert.NotEqual(IntPtr.Zero, ThumbnailCache.GetThumbnailHandle(file, 32))
        Using saved As New Bitmap(New MemoryStream(System.IO.File.ReadAllBytes(NameHelper.CXL & "32." & HashUtil.CompactHash(file) & ".dat")))
            Dim opaque As Integer = Enumerable.Range(0, 32).Count(Function(x) saved.GetPixel(x, 16).A > 128)
            Assert.Equal(8, opaque)
        End Using
    End Sub

    ' Clear cache: the thumbnail folders are emptied and the remembered bounds of the places
    ' go (their "<id>_" keys, not the place itself); the thumbnails are made again when asked for.
    <Fact>
    Public Sub ClearCacheEmptiesTheCacheFoldersAndThumbnailsComeBack()
        Init()
        Dim folder As String = NewFolder(), elsewhere As String = NewFolder()
        MakeKinds(folder, elsewhere)
        Dim before As SortedDictionary(Of String, String) = Pictures(folder)
        Dim db As lib_database = AppConfig.Database
        db.SetValue(Of String)("fld_cc1", folder)
        db.SetValue(Of Rectangle)("cc1_Screen0", New Rectangle(1, 2, 300, 200))
        db.SetValue(Of Rectangle)("cc10_Screen0", New Rectangle(1, 2, 300, 200))
        Assert.NotEmpty(Directory.GetFiles(NameHelper.CXK))
        Assert.NotEmpty(Directory.GetFiles(NameHelper.CXL))
        Using dialog As New dialogClearCache()
            dialog.Show()
            dialog.BoundsCheck.Checked = True
            dialog.OkButton.PerformClick()
        End Using
        Assert.Empty(Directory.GetFiles(NameHelper.CXK))
        Assert.Empty(Directory.GetFiles(NameHelper.CXL))
        Assert.False(db.ContainsKey("cc1_Screen0"))
        Assert.True(db.ContainsKey("cc10_Screen0"))
        Assert.True(db.ContainsKey("fld_cc1"))
        Dim after As SortedDictionary(Of String, String) = Pictures(folder)
        Assert.Equal(before, after)
        Assert.True(File.Exists(NameHelper.CXK & HashUtil.CompactHash(Path.Combine(folder, "p.png")) & ".dat"))
    End Sub
End Class
