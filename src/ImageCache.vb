' Reads the size and depth of each image entry in an icon file, picks the entry that best fills a
' requested box, and turns it into a bitmap. ParseEntry treats an entry as PNG when API.mpg
' accepts it and as a bitmap-header entry otherwise. IconFile stores each ImageInfo in the shared
' Entries map, keyed by directory index, and keeps the raw bytes in a parallel array. GetImage
' asks FindBestKey for a key and hands that entry's bytes to LoadImage, which sends PNG data to a
' fit-to-size loader and all other data to RenderIcon. CreateIconHandle goes the other way,
' packing a bitmap into a 32-bit icon resource.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Threading

Friend MustInherit Class ImageCache(Of ix As IEquatable(Of ix))
    Implements IDisposable

    ''' <summary>
    ''' Starts at 1; Release swaps it to 0 atomically, so only the first call, from any thread,
    ''' clears resources.
    ''' </summary>
    Private _alive As Int32 = 1
    ''' <summary>
    ''' Maps each key to the size and ranking depth from ParseEntry; subclasses fill it, FindBestKey
    ''' reads it, and Release sets it to Nothing.
    ''' </summary>
    Protected Entries As SortedArrayMap(Of ix, ImageInfo)

    Protected MustOverride Sub ReleaseResources()
    ''' <summary>
    ''' BitsPerPixel is a ranking value, not always the stored depth: ParseEntry multiplies PNG
    ''' sample depth by channel count and adds one to most bitmap depths.
    ''' </summary>
    Protected Structure ImageInfo
        Friend Width, Height As Int32
        Friend BitsPerPixel As Byte
        Public Sub New(ByVal w As Int32, ByVal h As Int32, ByVal bc As Byte)
            Me.Width = w
            Me.Height = h
            Me.BitsPerPixel = bc
        End Sub
    End Structure

    ''' <summary>
    ''' Reads width, height and ranking depth from entry bytes d, of which s are valid. Throws
    ''' ArgumentException on a non-positive size, a PNG too short or without the expected fixed
    ''' bytes, or a bitmap bit count outside 1, 4, 8, 16, 24 and 32.
    ''' </summary>
    Protected Shared Function ParseEntry(ByVal d() As Byte, ByVal s As Int32) As ImageInfo

        Dim b As Byte
        Dim ng As Int32
        Dim qe As Int32
        Dim q As Byte

        ' The PNG branch needs more than 37 bytes and four fixed bytes at offsets 12 to 15 before
        ' it trusts the header fields; any failed test falls through to pe and throws.
        If s >= 8 AndAlso API.mpg(d) Then 'png
            '16-19width 20-23height 24bitd    25colt

            If s > 37 AndAlso d(12) = 73 AndAlso d(13) = 72 AndAlso d(14) = 68 AndAlso d(15) = 82 Then
                qe = NumericHelpers.PackBytes(d(16), d(17), d(18), d(19))
                If qe > 0 Then

                    ng = NumericHelpers.PackBytes(d(20), d(21), d(22), d(23))
                    If ng > 0 Then
                        b = d(24)
                        q = d(25)
                        ' Colour-type bit 1 marks palette data, whose pixel depth is the raw bit
                        ' depth, so it is returned unchanged.
                        If (q And 1) = 1 Then GoTo cDon
                        ' Otherwise depth is scaled by channel count: bits 2 and 4 give four
                        ' channels, bit 2 alone three, bit 4 alone two. Depth 8 with colour type 6
                        ' yields 32, with type 2 yields 24.
                        If (q And 2) = 2 Then
                            If (q And 4) = 4 Then
                                b = b << 2
                            Else
                                b *= 3
                            End If
                        ElseIf (q And 4) = 4 Then
                            b = b << 1
                        End If
                        GoTo cDon

                    End If
                End If

            End If
            GoTo pe

        Else 'ico
            ' Non-PNG data is read as a bitmap header: width at offset 4, height at 8, bit count
            ' at 14.
            qe = BitConverter.ToInt32(d, 4)
            If qe > 0 Then

                ' The stored height spans the colour image and its mask, so it is halved; 64
                ' becomes 32.
                ng = BitConverter.ToInt32(d, 8) >> 1
                If ng > 0 Then
                    ' Depths 1, 4, 8, 16 and 24 rank one above their value, so 24 becomes 25,
                    ' while 32 stays 32 and still outranks them all.
                    Select Case BitConverter.ToUInt16(d, 14)
                        Case 1, 4, 8, 16, 24
                            b = CByte(BitConverter.ToUInt16(d, 14) + 1)
                        Case 32
                            b = CByte(BitConverter.ToUInt16(d, 14))
                        Case Else
                            GoTo pe
                    End Select
                    GoTo cDon
                End If
            End If
        End If

pe:     Throw New ArgumentException
cDon:   Return New ImageInfo(qe, ng, b)
    End Function

    ''' <summary>
    ''' Picks, among the keys in ZL, the entry that best fills an nw by nh box. ZL must hold at
    ''' least one key, since the first is read before the count is checked. An exact size match
    ''' stops the area scoring. Otherwise the entry keeping the most area after shrinking to fit
    ''' wins. Returns Nothing if no entry beats the starting score of zero at depth zero.
    ''' </summary>
    Protected Function FindBestKey(ByVal ZL As FastList(Of ix), ByVal nw As Int32, ByVal nh As Int32) As ix

        Dim j As Int32
        Dim oe As FastList(Of ix)
        Dim tg() As ix
        Dim ts As SortedArrayMap(Of ix, ImageInfo)
        Dim j4 As Int32
        Dim A7 As ImageInfo


        Dim t3 As Int32
        Dim t1 As Int32
        Dim b3 As Byte
        Dim b4 As Byte
        Dim rq As ULong
        Dim rf As ULong
        Dim a5, a6 As ULong
        Dim tp As ix
        Dim bk As ix = Nothing

        oe = ZL
        j = oe.Count
        ' Reads the list's backing array directly, so only the first Count items are visited.
        tg = oe._items
        ts = Entries
        j4 = 0
        Do
            tp = tg(j4)
            A7 = ts(tp)
            t1 = A7.Width
            t3 = A7.Height
            b4 = A7.BitsPerPixel
            ' The first exact match jumps to ex; no earlier entry was exact, so only later ones
            ' can replace it.
            If t1 = nw AndAlso t3 = nh Then GoTo ex

            ' Native area, used only to break ties toward the smaller image.
            a6 = CULng(t1) * CUInt(t3)
            ' An entry larger than the box in either dimension scores the area left after
            ' aspect-preserving shrinking: ga is its height at width nw, and if that exceeds nh
            ' the height is pinned to nh. For a 32 by 32 box, 48 by 48 gives ga 32 and score 1024;
            ' 64 by 32 gives ga 16 and score 512.
            If t1 > nw OrElse t3 > nh Then
                Dim ga As Int32
                ga = t3 * nw \ t1
                a5 = If(ga > nh, CULng(nh) * (CULng(CLng(nh) * t1) \ CUInt(t3)), CULng(CLng(ga) * nw))
            Else 'e
                ' An entry that fits scores its own area, so 16 by 16 scores 256 and loses to 48
                ' by 48.
                a5 = a6
            End If
            ' Equal scores switch to a higher ranking depth or to a smaller native area; either
            ' test alone is enough.
            If a5 > rq OrElse (a5 = rq AndAlso (b4 > b3 OrElse a6 < rf)) Then
                b3 = b4
                rf = a6
                rq = a5
                bk = tp
            End If
            j4 += 1
        Loop While j4 < j
        Return bk

' Among exact matches only a strictly higher depth replaces the choice, so the first of
' equal-depth matches is kept.
ex:     b3 = b4
        bk = tp
        Do
            j4 += 1
            If j4 >= j Then Exit Do
            tp = tg(j4)
            A7 = ts(tp)
            If A7.Width = nw AndAlso A7.Height = nh AndAlso A7.BitsPerPixel > b3 Then
                b3 = A7.BitsPerPixel
                bk = tp
            End If
        Loop
        Return bk
    End Function

    ''' <summary>
    ''' Same scoring as the overload above over every entry in Entries. It walks the value array by
    ''' index and maps the winning index back to its key, so Entries must not be empty.
    ''' </summary>
    Protected Function FindBestKey(ByVal nw As Int32, ByVal nh As Int32) As ix

        Dim ts As SortedArrayMap(Of ix, ImageInfo)
        Dim j As Int32
        Dim tg() As ImageInfo
        Dim j4 As Int32

        Dim A7 As ImageInfo
        Dim t1 As Int32
        Dim t3 As Int32

        Dim b3, b4 As Byte
        Dim rq As ULong
        Dim rf As ULong
        Dim a5 As ULong
        Dim a6 As ULong
        Dim bk As Int32


        ts = Entries
        j = ts.Count
        tg = ts.Values
        j4 = 0

        Do
            A7 = tg(j4)
            t1 = A7.Width
            t3 = A7.Height
            b4 = A7.BitsPerPixel
            If t1 = nw AndAlso t3 = nh Then GoTo ex

            a6 = CULng(t1) * CUInt(t3)
            If t1 > nw OrElse t3 > nh Then
                Dim ga As Int32
                ga = t3 * nw \ t1
                a5 = If(ga > nh, CULng(nh) * (CULng(CLng(nh) * t1) \ CUInt(t3)), CULng(CLng(ga) * nw))
            Else 'e
                a5 = a6
            End If
            If a5 > rq OrElse (a5 = rq AndAlso (b4 > b3 OrElse a6 < rf)) Then
                b3 = b4
                rf = a6
                rq = a5
                bk = j4
            End If
            j4 += 1
        Loop While j4 < j

        ' bk stays 0 when nothing beats the initial score, so the first key is returned rather
        ' than Nothing.
        Return ts.Keys(bk)

ex:     b3 = b4
        bk = j4
        Do
            j4 += 1
            If j4 >= j Then Exit Do
            A7 = tg(j4)
            If A7.Width = nw AndAlso A7.Height = nh AndAlso A7.BitsPerPixel > b3 Then
                b3 = A7.BitsPerPixel
                bk = j4
            End If
        Loop
        Return ts.Keys(bk)
    End Function


    ''' <summary>
    ''' Packs the bottom-up rows of b, w by h, into an in-memory 32-bit icon resource and builds an
    ''' icon from it. Layout: a 40-byte header, w*h*4 pixel bytes, then a one-bit mask whose rows
    ''' are padded to four bytes. b is flipped in place and stays flipped.
    ''' </summary>
    Friend Shared Function CreateIconHandle(ByVal b As Bitmap, ByVal w As Int32, ByVal h As Int32) As IntPtr
        Dim bt() As Byte
        Dim l2 As Int32
        Dim pit As Int32
        Dim bgc As Int32
        Dim l19 As Int32
        Dim tpg As GCHandle
        Dim iconHandle As IntPtr

        ' Mask bytes per row: w minus floor(7w/8) is w/8 rounded up, then padded to a multiple of
        ' four, leaving pit as the padding. For w = 10: 2 bytes, padded to 4, padding 2.
        pit = w - (w * 7 >> 3)
        l19 = (pit + 3 >> 2) << 2
        pit = l19 - pit

        l19 *= h
        bgc = w * h << 2

        ' Header plus pixels plus mask: w = h = 10 gives 40 + 400 + 40 = 480. The array starts
        ' zeroed, so unset mask bits stay opaque.
        l2 = 40 + bgc + l19
        ReDim bt(l2 - 1)
        bt(0) = 40
        bt(12) = 1
        bt(14) = 32
        tpg = GCHandle.Alloc(bt, GCHandleType.Pinned)

        Try
            Dim resourcePtr As IntPtr
            resourcePtr = tpg.AddrOfPinnedObject

            Marshal.WriteInt32(resourcePtr, 4, w)
            ' Height is doubled because the header spans both pixel block and mask.
            Marshal.WriteInt32(resourcePtr, 8, h << 1)

            ' After the flip the wanted rows sit at the bottom of b in bottom-up order, hence the
            ' lock at b.Height - h.
            b.RotateFlip(RotateFlipType.RotateNoneFlipY)

            Dim bits As BitmapData = b.LockBits(New Rectangle(0, b.Height - h, w, h), ImageLockMode.[ReadOnly], PixelFormat.Format32bppArgb)
            Try
                For r As Int32 = 0 To h - 1
                    ' Rows are copied one by one because the bitmap stride can differ from the
                    ' packed w*4 bytes of a resource row.
                    DynamicMemoryCopy.CopyPointerWithOffsets.Invoke(resourcePtr, bits.Scan0, 40 + r * (w << 2), r * bits.Stride, w << 2)
                Next

            Finally
                b.UnlockBits(bits)
            End Try

            Dim s As Int32
            s = pit + 1
            Dim tx, fx As Int32
            Dim pf7 As Int32
            Dim ke As Int32
            Dim b9 As Byte

            ' tx walks each pixel's alpha byte, starting at 43; pf7 is the alpha offset of the
            ' current row's last pixel, bgc now points at the first mask byte and ke at the last
            ' pixel's alpha.
            tx = 43
            fx = w << 2
            pf7 = 39 + fx
            bgc += 40
            ke = bgc - 1
            Do

                ' Up to eight pixels fill one mask byte, high bit first; alpha 0 sets the bit, and
                ' the nested tests stop at the row's last pixel so a short final byte keeps its
                ' low bits clear.
                If bt(tx) = 0 Then b9 = 128
                If tx < pf7 Then
                    tx += 4
                    If bt(tx) = 0 Then b9 = b9 Or CByte(64)
                    If tx < pf7 Then
                        tx += 4
                        If bt(tx) = 0 Then b9 = b9 Or CByte(32)
                        If tx < pf7 Then
                            tx += 4
                            If bt(tx) = 0 Then b9 = b9 Or CByte(16)
                            If tx < pf7 Then
                                tx += 4
                                If bt(tx) = 0 Then b9 = b9 Or CByte(8)
                                If tx < pf7 Then
                                    tx += 4
                                    If bt(tx) = 0 Then b9 = b9 Or CByte(4)
                                    If tx < pf7 Then
                                        tx += 4
                                        If bt(tx) = 0 Then b9 = b9 Or CByte(2)
                                        If tx < pf7 Then
                                            tx += 4
                                            If bt(tx) = 0 Then b9 = b9 Or CByte(1)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Only non-zero bytes need writing, since the buffer starts zeroed.
                If b9 <> 0 Then
                    bt(bgc) = b9
                    b9 = 0
                End If

                ' Within a row the next mask byte follows directly; at a row end the loop stops
                ' after the last row, else moves pf7 one row on and skips padding, as s is padding
                ' plus one.
                If pf7 > tx Then
                    bgc += 1
                Else
                    If pf7 >= ke Then Exit Do
                    pf7 += fx
                    bgc += s
                End If

                tx += 4
            Loop
            ' The pinned address goes straight to the call, so the pin must last until it returns;
            ' the Finally frees it either way.
            iconHandle = API.CreateIconFromResourceEx(tpg.AddrOfPinnedObject, l2, True, 196608, w, h, 0)
        Finally
            If tpg.IsAllocated Then
                tpg.Free()
            End If
        End Try
        Return iconHandle
    End Function

    ''' <summary>
    ''' Renders one non-PNG entry as a bitmap within dw by dh. The system icon is drawn once over
    ''' white and once over black, and the difference gives each pixel's alpha. Throws
    ''' ArgumentException for a non-positive size or a failed icon call; other exceptions dispose
    ''' the partial result and are rethrown.
    ''' </summary>
    Private Shared Function RenderIcon(ByVal dw As Int32, ByVal dh As Int32, ByVal bt() As Byte) As Bitmap
        Dim ud As Bitmap = Nothing
        Dim int0z As Bitmap = Nothing
        Dim z3 As Boolean
        Dim hi As IntPtr
        Dim g As Int32
        Dim f As Int32

        ' Size comes from the bitmap header, with the stored height halved as in ParseEntry.
        g = BitConverter.ToInt32(bt, 4)
        If g > 0 Then
            f = BitConverter.ToInt32(bt, 8) >> 1
            If f > 0 Then
                Try
                    Try
                        Dim c As Int32
                        Dim j As Int32
                        Dim bin As BitmapData
                        Dim btt() As Byte
                        Dim iKs() As Byte
                        Dim dr As Rectangle
                        Dim ifrm As GCHandle

                        Try
                            ifrm = GCHandle.Alloc(bt, GCHandleType.Pinned)
                            Try
                                hi = API.CreateIconFromResourceEx(ifrm.AddrOfPinnedObject, bt.Length, True, 196608, g, f, 0)

                            Finally
                                ' The array is pinned only for creation; the icon handle is
                                ' destroyed in the Finally further down.
                                ifrm.Free()
                            End Try

                            If hi = IntPtr.Zero Then GoTo opz

                            ' c is the byte count of one 32-bit frame, the size of each capture
                            ' buffer.
                            c = g * f << 2
                            j = c - 1

                            ReDim btt(j)
                            ReDim iKs(j)
                            int0z = New Bitmap(g, f, PixelFormat.Format32bppArgb)
                            Using gr As Graphics = Graphics.FromImage(int0z)
                                Dim dc1 As IntPtr = gr.GetHdc
                                Try
                                    ' Passing a brush makes DrawIconEx fill the target first, so
                                    ' this pass is the icon over white.
                                    If Not API.DrawIconEx(dc1, 0, 0, hi, 0, 0, 0, GraphicsResources.WhiteBrushHandle, 3) Then GoTo opz
                                Finally
                                    gr.ReleaseHdc(dc1)
                                End Try
                            End Using


                            dr = New Rectangle(0, 0, g, f)
                            bin = int0z.LockBits(dr, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                            Try
                                ' The white-backed pixels are saved in btt before the bitmap is
                                ' overdrawn.
                                DynamicMemoryCopy.CopyPointerToBytes.Invoke(btt, bin.Scan0, c)
                            Finally
                                int0z.UnlockBits(bin)
                            End Try

                            Using gr As Graphics = Graphics.FromImage(int0z)
                                Dim dc1 As IntPtr = gr.GetHdc
                                Try
                                    ' This black-backed pass is what int0z keeps as the output
                                    ' pixels.
                                    If Not API.DrawIconEx(dc1, 0, 0, hi, 0, 0, 0, GraphicsResources.BlackBrushHandle, 3) Then GoTo opz
                                Finally
                                    gr.ReleaseHdc(dc1)
                                End Try
                            End Using
                        Finally
                            If IntPtr.Zero <> hi Then
                                API.DestroyIcon(hi)
                            End If
                        End Try


                        ' The black-backed pixels are read into iKs, adjusted, and written back
                        ' under one lock.
                        bin = int0z.LockBits(dr, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
                        Dim ba, bb As Byte
                        Dim btk As IntPtr

                        Try
                            btk = bin.Scan0
                            DynamicMemoryCopy.CopyPointerToBytes.Invoke(iKs, btk, c)

                            ' Scans from the last pixel toward the first, comparing blue bytes;
                            ' the first pixel darker over black than over white sets z3 and leaves
                            ' j, ba and bb on it.
                            j = c
                            Do
                                j -= 4
                                ba = btt(j)
                                bb = iKs(j)
                                If bb < ba Then
                                    z3 = True
                                    Exit Do
                                End If
                            Loop While 0 < j

                            ' Pixels later in memory than the first difference had none and stay
                            ' as drawn. Alpha is 255 minus the white-black difference, and each
                            ' colour byte is divided by alpha, rounded and capped at 255. White
                            ' 200, black 100 gives alpha 155 and colour (100*255 + 77) \ 155 =
                            ' 165.
                            If z3 Then
                                Do
                                    If bb < ba Then
                                        Dim av As Int32 = (ba - bb) Xor 255
                                        iKs(j + 3) = CByte(av)
                                        ' A difference of 255 gives alpha 0; the guard skips the
                                        ' division and leaves colours as drawn.
                                        If av > 0 Then
                                            iKs(j) = CByte(Math.Min(255, (iKs(j) * 255 + (av >> 1)) \ av))
                                            iKs(j + 1) = CByte(Math.Min(255, (iKs(j + 1) * 255 + (av >> 1)) \ av))
                                            iKs(j + 2) = CByte(Math.Min(255, (iKs(j + 2) * 255 + (av >> 1)) \ av))
                                        End If
                                    End If
                                    If j <= 0 Then Exit Do
                                    j -= 4
                                    ba = btt(j)
                                    bb = iKs(j)
                                Loop
                                ' Written back only when some pixel changed; otherwise the
                                ' black-backed image stands.
                                DynamicMemoryCopy.CopyBytesFromPointer.Invoke(btk, iKs, c)
                            End If
                        Finally
                            int0z.UnlockBits(bin)
                        End Try

                        ' A fitting bitmap is returned at native size, but on high-DPI screens one
                        ' strictly smaller in both dimensions is enlarged by the DPI scale, then
                        ' fitted if that makes it too large.
                        If g <= dw AndAlso f <= dh Then
                            If g < dw AndAlso f < dh AndAlso SystemMonitor.IsHighDpi Then
                                Dim sc As Double
                                sc = SystemMonitor.GraphicsDpiScale
                                g = CInt(g * sc)
                                f = CInt(f * sc)
                                If g > dw OrElse f > dh Then GoTo uib
                                GoTo cfo
                            End If
                            ud = int0z
                            GoTo cr
                        End If


' Fits into dw by dh keeping aspect: c is the height at full width dw, and if it exceeds dh the
' height is pinned instead. 64 by 32 into 32 by 32 gives c = 16, so 32 by 16.
uib:                    c = f * dw \ g
                        If c > dh Then
                            g = g * dh \ f
                            f = dh
                        Else
                            f = c
                            g = dw
                        End If

' SourceCopy makes the scaled draw carry the recovered alpha instead of blending over the blank
' target.
cfo:                    ud = New Bitmap(g, f, PixelFormat.Format32bppPArgb)
                        Using gr As Graphics = Graphics.FromImage(ud)
                            gr.InterpolationMode = InterpolationMode.HighQualityBicubic
                            gr.CompositingMode = CompositingMode.SourceCopy
                            gr.PixelOffsetMode = PixelOffsetMode.HighQuality

                            gr.DrawImage(int0z, 0, 0, g, f)
                        End Using

' The Tag records final size and whether transparency was recovered.
cr:                     ud.Tag = New Global.AldaRix.ImageInfo(g, f, z3)

                        Return ud
                    Finally
                        ' int0z is disposed on every path unless it is the returned bitmap.
                        If int0z IsNot Nothing AndAlso int0z IsNot ud Then
                            int0z.Dispose()
                        End If
                    End Try
                Catch
                    If ud IsNot Nothing Then
                        ud.Dispose()
                    End If
                    Throw
                End Try
            End If
        End If

' Reached for a non-positive size or a failed icon call, after the Finally blocks above have run.
opz:    Throw New ArgumentException
    End Function

    ''' <summary>
    ''' Bytes API.mpg accepts go to the PNG loader fitted to dw by dh; all others are rendered as
    ''' icons.
    ''' </summary>
    Friend Shared Function LoadImage(ByVal bt() As Byte, ByVal dw As Int32, ByVal dh As Int32) As Image

        If bt.Length >= 8 AndAlso API.mpg(bt) Then 'png
            Return ImageTransforms.LoadImageBytesFit(bt, 0, bt.Length, dw, dh)

        Else
            Return RenderIcon(dw, dh, bt)

        End If
    End Function


    ''' <summary>
    ''' c orders the keys in Entries; IconFile passes Nothing.
    ''' </summary>
    Public Sub New(ByVal c As IComparer(Of ix))
        Me.Entries = New SortedArrayMap(Of ix, ImageInfo)(c, 4)
    End Sub
    ''' <summary>
    ''' The exchange lets only the first call release resources and drop Entries; later calls do
    ''' nothing.
    ''' </summary>
    Friend Sub Release()
        If Interlocked.Exchange(_alive, 0) <> 0 Then
            ReleaseResources()
            Entries = Nothing
            GC.SuppressFinalize(Me)
        End If
    End Sub

    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Release()
    End Sub

End Class

''' <summary>
''' Reads an icon file: a 6-byte header, then one 16-byte directory entry per image, each pointing
''' at that image's bytes.
''' </summary>
Friend NotInheritable Class IconFile
    Inherits ImageCache(Of Int32)

    ''' <summary>
    ''' A 6-byte header plus at least one 16-byte directory entry.
    ''' </summary>
    Private Const MinLength As Int64 = 6 + 16
    Private _count As Int32

    ''' <summary>
    ''' Raw bytes per image, indexed by the directory position that keys Entries.
    ''' </summary>
    Private _images()() As Byte

    ''' <summary>
    ''' Picks the best entry for A8 by BK and renders it fitted to that box; keys equal array
    ''' indexes because the constructor adds 0 to n-1.
    ''' </summary>
    Friend Function GetImage(ByVal A8 As Int32, ByVal BK As Int32) As Image
        Return LoadImage(_images(FindBestKey(A8, BK)), A8, BK)
    End Function
    ''' <summary>
    ''' Expects zs seekable and just past the header. Each directory entry's first 8 bytes are
    ''' skipped and its size and offset read, so sizes come from the image data. Any short read, bad
    ''' size or offset, or range beyond the stream gives InvalidDataException; ParseEntry's
    ''' ArgumentException passes through unchanged.
    ''' </summary>
    Private Sub New(ByVal zs As IO.Stream, ByVal n As UInt16)
        MyBase.New(Nothing)


        Dim h As Int32
        Dim st(7) As Byte
        Dim qe() As Int32
        Dim qp() As Int32
        h = n
        ReDim qe(h - 1), qp(h - 1)

        Dim j As Int32
        Do
            zs.Position += 8
            If zs.Read(st, 0, 8) <> 8 Then Exit Do
            qe(j) = BitConverter.ToInt32(st, 0)
            qp(j) = BitConverter.ToInt32(st, 4)
            j += 1
        Loop While j < h

        If j = h Then
            Dim ic() As Byte
            Dim cy As SortedArrayMap(Of Int32, ImageInfo)
            Dim bc((h - 1))() As Byte
            cy = Entries

            j = 0
            Do
                h = qe(j)
                ' The range test is written as h > length - offset in Int64 so the sum cannot
                ' overflow.
                If h <= 0 OrElse qp(j) < 0 OrElse h > zs.Length - qp(j) Then
                    Exit Do
                End If
                zs.Position = qp(j)
                ReDim ic(h - 1)
                If zs.Read(ic, 0, h) <> h Then
                    Exit Do
                End If
                bc(j) = ic

                cy.Add(j, ParseEntry(ic, h))
                j += 1
            Loop While j < n
            ' Fields are set only after every entry has loaded.
            If j = n Then
                _images = bc
                Me._count = n
                Return
            End If
        End If
        Throw New IO.InvalidDataException()
    End Sub

    ''' <summary>
    ''' The stream must be long enough for one directory entry, start with bytes 0, 0, 1, 0 and give
    ''' a non-zero image count; otherwise InvalidDataException.
    ''' </summary>
    Friend Shared Function Open(ByVal fs As IO.Stream) As IconFile
        If fs.Length >= MinLength Then
            Dim A2(5) As Byte

            If fs.Read(A2, 0, 6) = 6 Then
                If A2(0) = 0 AndAlso A2(1) = 0 AndAlso A2(2) = 1 AndAlso A2(3) = 0 Then
                    Dim n As UInt16
                    n = BitConverter.ToUInt16(A2, 4)
                    If n > 0 Then
                        Return New IconFile(fs, n)
                    End If
                End If
            End If
        End If
        Throw New IO.InvalidDataException
    End Function

    Protected Overrides Sub ReleaseResources()
        _images = Nothing
    End Sub
End Class
