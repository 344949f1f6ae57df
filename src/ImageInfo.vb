''' <summary>
''' Holds an image's size and whether it may carry transparency, taken from an image or given
''' directly.
''' </summary>
Friend Structure ImageInfo
    Friend ReadOnly HasAlpha As Boolean
    Friend ReadOnly Width As Integer
    Friend ReadOnly Height As Integer

    ''' <summary>
    ''' 24-bit RGB and 32-bit ARGB are answered at once. For other formats the result is False only
    ''' when the pixel format has neither alpha bit, the format is not indexed or its palette lacks
    ''' flag bit 1, and the image flags have neither bit 2 nor bit 4 set.
    ''' </summary>
    Friend Shared Function HasAlphaChannel(ByVal i As Image) As Boolean
        Dim a As Imaging.PixelFormat = i.PixelFormat

        If a = Imaging.PixelFormat.Format24bppRgb Then Return False
        If a = Imaging.PixelFormat.Format32bppArgb Then Return True

        If (a And (Imaging.PixelFormat.Alpha Or Imaging.PixelFormat.PAlpha)) = 0 Then
            If (a And Imaging.PixelFormat.Indexed) <> Imaging.PixelFormat.Indexed OrElse (i.Palette.Flags And 1) <> 1 Then
                If (i.Flags And 6) = 0 Then Return False
            End If
        End If

        Return True
    End Function

    Public Sub New(ByVal i As Image)
        Width = i.Width
        Height = i.Height
        If HasAlphaChannel(i) Then HasAlpha = True
    End Sub

    ''' <summary>
    ''' Takes the size from the arguments but runs the alpha test on the image.
    ''' </summary>
    Public Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal i As Image)
        Me.Width = Width
        Me.Height = Height
        If HasAlphaChannel(i) Then HasAlpha = True
    End Sub

    Public Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal HasAlpha As Boolean)
        Me.Width = Width
        Me.Height = Height
        Me.HasAlpha = HasAlpha
    End Sub
End Structure
