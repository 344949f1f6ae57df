Module ClipboardHelper
    Friend CopyFilesAction As AppConfig.Action(Of String(), Boolean) = AddressOf CopyFilesToClipboard
    Private _copyImageAction As New Action(Of Image)(AddressOf CopyImageToClipboard)

    ''' <summary>
    ''' Any failure is swallowed, including a clipboard still busy after the retries, so callers
    ''' never see an exception.
    ''' </summary>
    Friend Sub CopyFilesToClipboard(files As String(), isCut As Boolean)
        Try
            Dim o As New DataObject
            o.SetData(DataFormats.FileDrop, True, files)
            ' The effect is stored as a four-byte integer with only the low byte set.
            ' GetDropEffect reads it back as a DragDropEffects value, so cut gives Move.
            Dim e As Byte() = New Byte(3) {}
            e(0) = If(isCut, CByte(2), CByte(5))
            Using ms As New IO.MemoryStream(e, False)
                o.SetData("Preferred DropEffect", True, ms)
                ' With copy True the data stays on the clipboard after the application exits.
                ' Three attempts 50 ms apart cover a clipboard briefly held by another process.
                ' The stream stays open until this call has returned.
                Clipboard.SetDataObject(o, True, 3, 50)
            End Using
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns None unless the format holds a MemoryStream of exactly four bytes.
    ''' </summary>
    Friend Function GetDropEffect(o As IDataObject) As DragDropEffects
        Using a = TryCast(o.GetData("Preferred DropEffect", False), IDisposable)
            Dim ms = TryCast(a, IO.MemoryStream)
            If ms IsNot Nothing AndAlso ms.Length = 4 Then
                Dim bys As Byte() = New Byte(3) {}
                If ms.Read(bys, 0, 4) = 4 Then Return BitConverter.ToInt32(bys, 0)
            End If
        End Using
        Return DragDropEffects.None
    End Function
    Friend Sub CopyImageToClipboard(img As Image)
        ' img.Tag must hold an ImageInfo. Its Width and Height size the copy, not the image's own
        ' dimensions.
        Dim bi = DirectCast(img.Tag, ImageInfo), d As New DataObject
        Using DTP As New Drawing.Bitmap(bi.Width, bi.Height, Imaging.PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(DTP)
                ' Bitmap and DIB receive this white-backed copy. The PNG below is saved from img
                ' itself, so its transparency is kept.
                g.Clear(GraphicsResources.WhiteColor)
                g.DrawImage(img, 0, 0, bi.Width, bi.Height)
            End Using
            d.SetData(DataFormats.Bitmap, True, DTP.Clone()) ' a copy: Mono's clipboard converts when read, after DTP is disposed
            Dim ln As Integer
            Dim bys As Byte()
            Using ms As New IO.MemoryStream(54 + bi.Height * ((((bi.Width << 2) + 31) \ 32) << 2))
                DTP.Save(ms, GraphicsResources.BmpFormat)
                bys = ms.GetBuffer()
                ' Length rather than the buffer size bounds the copy, since GetBuffer can return
                ' unused capacity.
                ln = CInt(ms.Length) - 14
            End Using
            Using ms As New IO.MemoryStream(ln)
                ' Dropping the 14-byte BMP file header leaves the info header and pixels, which is
                ' the DIB layout.
                ms.Write(bys, 14, ln)
                d.SetData(DataFormats.Dib, True, ms)
                Using pm As New IO.MemoryStream
                    img.Save(pm, GraphicsResources.PngFormat)
                    d.SetData("PNG", True, pm)
                    Clipboard.SetDataObject(d, True, 3, 50)
                End Using
            End Using
        End Using
    End Sub
    Friend Sub CopyImageOnUiThread(img As Image)
        ' Invoke runs the copy on the active window's thread and blocks until it is done, because
        ' clipboard calls need that STA thread.
        Startup.ActiveWindow.Invoke(_copyImageAction, img)
    End Sub
    Friend Structure PackedHeader
        Friend Kind As Integer
        Friend Handle As IntPtr
        Friend Buffer As IntPtr
    End Structure
End Module
