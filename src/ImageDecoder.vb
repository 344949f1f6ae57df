Imports AldaRix.API.DW, System.Drawing.Imaging, System.Drawing.Drawing2D, System.Windows.Forms.DragDropEffects, System.Windows.Forms.DragAction
Module ImageDecoder
    ''' <summary>
    ''' Malformed Base64 throws FormatException before any image bytes are loaded.
    ''' </summary>
    Friend Function ImageFromBase64(data As String) As Image
        Dim b As Byte() = Convert.FromBase64String(data)
        Return ImageTransforms.LoadImageBytes(b, 0, b.Length)
    End Function
End Module
