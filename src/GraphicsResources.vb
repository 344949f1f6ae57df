' Creates, holds and releases the program's shared drawing resources: brushes, pens, string
' formats, fonts, image attributes, JPEG encoder settings, cursors, two GDI brush handles, one
' native buffer, and string and record comparers. InitializeSolidBrushes has to run before
' InitializeGraphicsResources, because the palette array reads WhiteBrush.
' InitializeGraphicsResources builds the fixed resources and ends by calling
' InitializeThemeBrushes. InitializeThemeBrushes derives the theme colors from SystemMonitor's
' accent color when composition is on, and from SystemColors when it is off. It can be called
' again later, and it disposes the theme objects it replaces. DisposeResources releases the native
' handles first and then disposes every managed object it lists.
Imports System.Drawing.Imaging
Module GraphicsResources
#Region "Variables with single value: handles, brush, font, cursor"
    ''' <summary>
    ''' Set in InitializeGraphicsResources with GlobalAlloc, and its first 8 bytes are zeroed there.
    ''' Freed in DisposeResources with GlobalFree.
    ''' </summary>
    Friend ZeroBuffer As IntPtr
    ''' <summary>
    ''' GDI brush handles from API.CreateSolidBrush. They are deleted with API.DeleteObject, not
    ''' Dispose.
    ''' </summary>
    Friend BlackBrushHandle As IntPtr
    Friend WhiteBrushHandle As IntPtr
    ''' <summary>
    ''' Each format's flags include DirectionRightToLeft only if Localizer.RTL was set when
    ''' InitializeGraphicsResources ran. A later change to RTL is not picked up without building the
    ''' formats again.
    ''' </summary>
    Friend EllipsisLineCenterFormat As StringFormat
    Friend CenteredEllipsisFormat As StringFormat
    Friend CenteredNoWrapFormat As StringFormat
    Friend CenteredClipFormat As StringFormat
    Friend TopLeftClipFormat As StringFormat
    ''' <summary>
    ''' HighlightPen, HighlightThickPen, AccentPen and AccentThickPen are disposed and replaced on
    ''' every InitializeThemeBrushes call. The three outline pens are made once at init.
    ''' </summary>
    Friend SubtleOutlinePen As Pen
    Friend LightOutlinePen As Pen
    Friend WhiteOutlinePen As Pen
    Friend HighlightPen As Pen
    Friend HighlightThickPen As Pen
    Friend AccentPen As Pen
    Friend AccentThickPen As Pen
    Friend GrayscaleImageAttributes As ImageAttributes
    Friend TransparentImageAttributes As ImageAttributes
    Friend SemiTransparentImageAttributes As ImageAttributes
    ''' <summary>
    ''' Recomputed on each InitializeThemeBrushes call. Holders of an older copy keep the old value.
    ''' </summary>
    Friend AccentShadeColor As Color
    Friend AccentTintColor As Color
    Friend ActiveColor As Color
    Friend HighlightShadeColor As Color
    Friend HighlightTintColor As Color
    Friend BackdropColor As Color
    Friend HighlightColor As Color
    Friend CaptionTextColor As Color
    Friend SmallFont As Font
    Friend LargeFont As Font
    ''' <summary>
    ''' Filled once at init in the order white, blue, cream, yellow, green, orange, red tint.
    ''' Element 0 is whatever WhiteBrush held at that moment.
    ''' </summary>
    Friend PaletteBrushes() As Brush
    Friend RedTintBrush As Brush
    Friend GreenTintBrush As Brush
    Friend OrangeTintBrush As Brush
    Friend YellowTintBrush As Brush
    Friend CreamTintBrush As Brush
    Friend BlueTintBrush As Brush
    Friend BlackBrush As Brush
    Friend WhiteBrush As Brush
    Friend TransparentBrush As Brush
    Friend HighlightTintBrush As Brush
    Friend HighlightBrush As Brush
    Friend AccentShadeBrush As Brush
    Friend AccentTintBrush As Brush
    Friend ShadowBrush As Brush
    Friend SoftShadowBrush As Brush
    Friend TextBrush As Brush
    Friend DimOverlayBrush As Brush
    Friend LightOverlayBrush As Brush
    Friend FaintOverlayBrush As Brush
    Friend OverlayBrush As Brush
    Friend SlateBrush As Brush
    ''' <summary>
    ''' Set only by InitializeCultureInfo. Later changes to the thread's UI culture are not
    ''' reflected here.
    ''' </summary>
    Friend UiCulture As Globalization.CultureInfo
    Friend InvariantTextInfo As Globalization.TextInfo
    Friend InvariantCompareInfo As Globalization.CompareInfo
    ''' <summary>
    ''' Quality 85 and quality 100 parameter sets, meant for use with JpegCodecInfo when saving.
    ''' </summary>
    Friend HighQualityEncoderParams, MaxQualityEncoderParams As EncoderParameters
    Friend JpegCodecInfo As ImageCodecInfo
    Friend PngFormat, JpegFormat, BmpFormat As ImageFormat
    ''' <summary>
    ''' These hold the shared instances from Windows.Forms.Cursors, so DisposeResources leaves them
    ''' alone.
    ''' </summary>
    Friend WaitCursor, DefaultCursor, SizeNwseCursor, SizeNeswCursor, SizeWeCursor, SizeNsCursor, VSplitCursor As Windows.Forms.Cursor
#End Region

#Region "Variables with array or collection of values"
    ''' <summary>
    ''' Orders strings by UTF-16 code unit values, with no culture rules.
    ''' </summary>
    Friend OrdinalStringSorter As IComparer(Of String) = New OrdinalStringComparer
    Private NotInheritable Class OrdinalStringComparer : Implements IComparer(Of String)
        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            Return String.CompareOrdinal(x, y)
        End Function
    End Class
    ''' <summary>
    ''' Delegates every comparison to API.lOc with the arguments in their given order.
    ''' </summary>
    Friend NativeStringSorter As IComparer(Of String) = New NativeStringComparer
    Friend NotInheritable Class NativeStringComparer : Implements IComparer(Of String)
        <Security.SuppressUnmanagedCodeSecurity>
        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            Return API.lOc(x, y)
        End Function
    End Class
    ''' <summary>
    ''' Swaps the arguments to API.lOc, which gives the reverse of NativeStringComparer's order. No
    ''' shared instance is kept for it here.
    ''' </summary>
    Friend NotInheritable Class ReverseNativeStringComparer : Implements IComparer(Of String)
        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            Return API.lOc(y, x)
        End Function
    End Class
    Friend NativeKeySorter As IComparer(Of PlaceRecord) = New NativeKeyComparer
    ''' <summary>
    ''' The same reference returns 0 without calling API.lOc. Two distinct records are always
    ''' ordered by API.lOc on their UY values, so both must be non-null.
    ''' </summary>
    Friend NotInheritable Class NativeKeyComparer : Implements IComparer(Of PlaceRecord)
        Public Function Compare(ByVal x As PlaceRecord, ByVal y As PlaceRecord) As Integer Implements IComparer(Of PlaceRecord).Compare
            If x IsNot y Then Return API.lOc(x.UY, y.UY)
            Return 0
        End Function
    End Class
    Friend FiniSorter As IComparer(Of Record) = New FiniComparer
    ''' <summary>
    ''' The same reference returns 0. Distinct records are ordered ordinally by AK, so equal AK
    ''' values also give 0.
    ''' </summary>
    Friend NotInheritable Class FiniComparer : Implements IComparer(Of Record)
        Public Function Compare(ByVal x As Record, ByVal y As Record) As Integer Implements IComparer(Of Record).Compare
            If x IsNot y Then Return String.CompareOrdinal(x.AK, y.AK)
            Return 0
        End Function
    End Class
    ''' <summary>
    ''' Compares a Record to a bare String key in either position, so a string can be searched for
    ''' in a list of records. When x is a Record, y must be a String. When x is not a Record, x must
    ''' be a String and y a Record. Two records or two strings raise InvalidCastException.
    ''' </summary>
    Friend NotInheritable Class ObjectComparer : Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim item As Record = TryCast(x, Record)
            If item Is Nothing Then Return String.CompareOrdinal(DirectCast(x, String), DirectCast(y, Record).AK)
            Return String.CompareOrdinal(item.AK, DirectCast(y, String))
        End Function
    End Class
    Friend ObjectSorter As IComparer = New ObjectComparer
    ''' <summary>
    ''' ARGB 0, which is fully transparent black.
    ''' </summary>
    Friend TransparentColor As Color = Color.FromArgb(0)
    Friend WhiteColor As Color = Color.FromArgb(&HFFFFFFFF)
    Friend BlackColor As Color = Color.FromArgb(&HFF000000)
    ''' <summary>
    ''' Black at alpha 0x28 (40 of 255) for shadows, and at 0xB4 (180) for overlays.
    ''' </summary>
    Friend ShadowColor As Color = Color.FromArgb(&H28000000)
    Friend OverlayColor As Color = Color.FromArgb(&HB4000000)
    ''' <summary>
    ''' Starts with one entry, the transparent color.
    ''' </summary>
    Friend PaletteColors() As Color = {TransparentColor}
#End Region

#Region "Theme brushes and pens"
    ''' <summary>
    ''' Disposes the theme objects left by any earlier call, then builds them again. Callers must
    ''' read the fields again afterward, because any old reference now points to a disposed object.
    ''' On the first call every field is Nothing, so the guards skip all disposal.
    ''' </summary>
    Friend Sub InitializeThemeBrushes()
        If SoftShadowBrush IsNot Nothing Then SoftShadowBrush.Dispose()
        If HighlightTintBrush IsNot Nothing Then HighlightTintBrush.Dispose()
        If HighlightBrush IsNot Nothing Then HighlightBrush.Dispose()
        If ShadowBrush IsNot Nothing Then ShadowBrush.Dispose()
        If HighlightPen IsNot Nothing Then HighlightPen.Dispose()
        If HighlightThickPen IsNot Nothing Then HighlightThickPen.Dispose()
        If AccentShadeBrush IsNot Nothing Then AccentShadeBrush.Dispose()
        If AccentTintBrush IsNot Nothing Then AccentTintBrush.Dispose()
        If AccentPen IsNot Nothing Then AccentPen.Dispose()
        If AccentThickPen IsNot Nothing Then AccentThickPen.Dispose()
        If TextBrush IsNot Nothing Then TextBrush.Dispose()

        ' hsl and saturation are reused across the branches. After each branch, hsl still holds
        ' the accent-based HSL with its saturation halved, and saturation holds the accent's full
        ' saturation; the accent step after the branches relies on both.
        Dim hsl As ColorHelper.HslColor
        Dim lightness, osVersion, saturation, argbInt As Integer, accent As Color
        Dim argb As ColorHelper.ArgbValue
        If SystemMonitor.CompositionOn Then
            osVersion = SystemMonitor.OsVersionIndex
            ' Index 2 and up blend the accent's own alpha into the backdrop. Below index 2 the
            ' accent is used as-is for BackdropColor.
            If osVersion >= 2 Then
                argb.Argb = SystemMonitor.AccentColor.ToArgb
                If osVersion >= 4 Then
                    ' Soft shadow: alpha 100, 70% of the accent's lightness, half its saturation.
                    ' Shadow: alpha 140, a fifth of the lightness, half the saturation.
                    hsl = New ColorHelper.HslColor(SystemMonitor.AccentColor) : lightness = hsl.Lightness : saturation = hsl.Saturation
                    hsl.Alpha = 100
                    hsl.Lightness = hsl.Lightness * 7 \ 10 : hsl.Saturation >>= 1
                    SoftShadowBrush = New SolidBrush(hsl.ToColor)
                    hsl.Alpha = 140
                    hsl.Lightness = lightness \ 5 : hsl.Saturation = saturation >> 1
                    ShadowBrush = New SolidBrush(hsl.ToColor)
                    ' Composites the accent over white using its alpha. For alpha 128: argbInt =
                    ' 127, red 0 gives 127, and red 255 gives 127 + 255*128\255 = 255.
                    argbInt = &HFF - argb.Alpha
                    BackdropColor = ColorHelper.ColorFromArgbParts(&HFF, argbInt + CInt(argb.Red) * argb.Alpha \ &HFF, argbInt + CInt(argb.Green) * argb.Alpha \ &HFF, argbInt + CInt(argb.Blue) * argb.Alpha \ &HFF)
                Else
                    ' Here saturation is reused as a blend weight from the accent alpha. For alpha
                    ' 255: saturation = 15 + 130 = 145, and weight = 145 + 90*110\255 = 183. That
                    ' is below 255, so the divisor argbInt = 273.
                    saturation = 15 + 130 * argb.Alpha \ &HFF : Dim weight As Integer = saturation + 90 * (&HFF - saturation) \ &HFF
                    If weight >= &HFF Then argbInt = &HFF : weight = &HFF Else argbInt = weight + 90
                    ' Each channel's inverse is scaled by saturation/argbInt. argbInt is at least
                    ' saturation + 90, so lightness stays at 1 or more, and the masked sum stores
                    ' lightness - 1. Example: red 255 with weight 145/273 gives lightness 255 -
                    ' 135 = 120, and red becomes 119.
                    lightness = &HFF - argb.Red * saturation \ argbInt : argb.Red = CByte((&HFF + (lightness - (lightness >> &H1F))) And &HFF)
                    lightness = &HFF - argb.Green * saturation \ argbInt : argb.Green = CByte((&HFF + (lightness - (lightness >> &H1F))) And &HFF)
                    lightness = &HFF - argb.Blue * saturation \ argbInt : argb.Blue = CByte((&HFF + (lightness - (lightness >> &H1F))) And &HFF)
                    argb.Alpha = 100
                    SoftShadowBrush = New SolidBrush(Color.FromArgb(argb.Argb))
                    ' Composites the adjusted channels over white with the weight. Example: weight
                    ' 183 gives argbInt 72, and channel 119 becomes 72 + 119*183\255 = 157.
                    argbInt = &HFF - weight
                    BackdropColor = ColorHelper.ColorFromArgbParts(&HFF, argbInt + argb.Red * weight \ &HFF, argbInt + argb.Green * weight \ &HFF, argbInt + argb.Blue * weight \ &HFF)
                    ' Shadow here uses a tenth of the accent's lightness, darker than the fifth
                    ' used in the other two branches.
                    hsl = New ColorHelper.HslColor(SystemMonitor.AccentColor) : lightness = hsl.Lightness : saturation = hsl.Saturation
                    hsl.Alpha = 140
                    hsl.Lightness = lightness \ 10 : hsl.Saturation = saturation >> 1
                    ShadowBrush = New SolidBrush(hsl.ToColor)
                End If
            Else
                hsl = New ColorHelper.HslColor(SystemMonitor.AccentColor) : lightness = hsl.Lightness : saturation = hsl.Saturation
                hsl.Alpha = 100
                hsl.Lightness = lightness * 7 \ 10 : hsl.Saturation = saturation >> 1
                SoftShadowBrush = New SolidBrush(hsl.ToColor)
                hsl.Alpha = 140
                hsl.Lightness = lightness \ 5 : hsl.Saturation = saturation >> 1
                ShadowBrush = New SolidBrush(hsl.ToColor)
                BackdropColor = SystemMonitor.AccentColor
            End If
            ' The check reads the halved saturation, but the replacement uses the full saturation.
            ' Example: accent saturation 200 gives halved 100 > 75, so the new value is 800\10 =
            ' 80. Saturation 120 gives halved 60, so the value is 30. Lightness is fixed at 180.
            hsl.Alpha = &HFF : hsl.Saturation = If(hsl.Saturation <= 75, 30, (saturation << 2) \ 10) : hsl.Lightness = 180
            ' Shade and tint share the accent's color and are passed alphas 30 and 120, the same
            ' pair used for the highlight colors below.
            argbInt = hsl.ToArgb : accent = Color.FromArgb(argbInt) : AccentShadeColor = ColorHelper.ColorFromAlphaValue(30, argbInt) : AccentTintColor = ColorHelper.ColorFromAlphaValue(120, argbInt)
            AccentPen = New Pen(accent, mDPI.BasePx) : AccentThickPen = New Pen(accent, mDPI.DoublePx)
            AccentShadeBrush = New SolidBrush(AccentShadeColor) : AccentTintBrush = New SolidBrush(AccentTintColor)
            ' ActiveColor is the backdrop at 90% lightness and 80% saturation. The same hsl goes
            ' on to give the caption text and highlight colors.
            hsl = New ColorHelper.HslColor(BackdropColor)
            hsl.Lightness = hsl.Lightness * 9 \ 10 : hsl.Saturation = (hsl.Saturation << 2) \ 5 : lightness = hsl.Lightness : saturation = hsl.Saturation
            ActiveColor = hsl.ToColor
            ' Weighted brightness of ActiveColor, using 0.2 R + 0.7 G + 0.07 B. White gives (510 +
            ' 1785)\10 + 1785\100 = 229 + 17 = 246, which is 191 or more, so the text is darkened.
            ' Dark backgrounds get light text at lightness 240.
            If ((CInt(ActiveColor.R) << 1) + 7 * ActiveColor.G) \ 10 + 7 * ActiveColor.B \ 100 < 191 Then
                hsl.Lightness = 240 : hsl.Saturation = (hsl.Saturation << 2) \ 5
            Else
                hsl.Lightness = hsl.Lightness * 3 \ 10 : hsl.Saturation = hsl.Saturation * 3 \ 10
            End If
            ' Highlight is the caption text at 60% lightness. If its saturation is below 80,
            ' lightness is raised to at least 140. Example: text lightness 240 gives 144.
            CaptionTextColor = hsl.ToColor : hsl.Lightness = hsl.Lightness * 3 \ 5 : If hsl.Saturation < 80 AndAlso hsl.Lightness < 140 Then hsl.Lightness = 140
            argbInt = hsl.ToArgb
            HighlightColor = Color.FromArgb(argbInt) : HighlightShadeColor = ColorHelper.ColorFromAlphaValue(30, argbInt) : HighlightTintColor = ColorHelper.ColorFromAlphaValue(120, argbInt)
            HighlightPen = New Pen(HighlightColor, mDPI.BasePx) : HighlightThickPen = New Pen(HighlightColor, mDPI.DoublePx)
            HighlightBrush = New SolidBrush(HighlightColor) : HighlightTintBrush = New SolidBrush(HighlightTintColor)
        Else
            ' Without composition every color comes from SystemColors. The accent reuses the
            ' highlight color, with the same alphas 30 and 120.
            HighlightColor = SystemColors.Highlight
            HighlightShadeColor = ColorHelper.WithAlpha(30, HighlightColor) : HighlightTintColor = ColorHelper.WithAlpha(120, HighlightColor)
            HighlightPen = New Pen(HighlightColor, mDPI.BasePx) : HighlightThickPen = New Pen(HighlightColor, mDPI.DoublePx)
            HighlightBrush = New SolidBrush(HighlightColor) : HighlightTintBrush = New SolidBrush(HighlightTintColor)
            ' Black at alpha 0x64 (100) and 0x8C (140), the same alphas the composed branches give
            ' their shadows.
            SoftShadowBrush = New SolidBrush(Color.FromArgb(&H64000000))
            ShadowBrush = New SolidBrush(Color.FromArgb(&H8C000000))
            BackdropColor = SystemColors.Desktop
            AccentShadeColor = HighlightShadeColor : AccentTintColor = HighlightTintColor
            AccentPen = New Pen(HighlightColor, mDPI.BasePx) : AccentThickPen = New Pen(HighlightColor, mDPI.DoublePx)
            AccentShadeBrush = New SolidBrush(AccentShadeColor) : AccentTintBrush = New SolidBrush(AccentTintColor)
            ActiveColor = SystemColors.ActiveCaption
            CaptionTextColor = SystemColors.ActiveCaptionText
        End If
        ' Built in both branches, so it always follows the current CaptionTextColor.
        TextBrush = New SolidBrush(CaptionTextColor)
    End Sub
#End Region

    ''' <summary>
    ''' Captures the UI culture and the invariant culture's text and compare info, and also sets
    ''' PngFormat.
    ''' </summary>
    Friend Sub InitializeCultureInfo()
        UiCulture = Globalization.CultureInfo.CurrentUICulture
        Dim invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        InvariantTextInfo = invariant.TextInfo : InvariantCompareInfo = invariant.CompareInfo
        invariant = Nothing : PngFormat = ImageFormat.Png
    End Sub

    ''' <summary>
    ''' Must run before InitializeGraphicsResources, because PaletteBrushes takes WhiteBrush as its
    ''' first element.
    ''' </summary>
    Friend Sub InitializeSolidBrushes()
        BlackBrush = New SolidBrush(BlackColor) : WhiteBrush = New SolidBrush(WhiteColor)
    End Sub

#Region "Init"
    ''' <summary>
    ''' Needs SystemMonitor, mDPI and Localizer.RTL to be ready already. Each disposable is stored
    ''' in its field only after it is fully set up. The field check in each Catch stops an object
    ''' that was already stored from being disposed before the exception is rethrown.
    ''' </summary>
    Friend Sub InitializeGraphicsResources()
        ' Searches the encoder list from the end for the JPEG MIME type. An empty list, or one
        ' with no JPEG encoder, throws a plain Exception before any other field is set.
        Dim encoders() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders()
        Dim index As Integer = encoders.Length : Dim codec As ImageCodecInfo
        Do
            If index <= 0 Then Throw New Exception
            index -= 1 : codec = encoders(index)
        Loop Until codec.MimeType.Equals("image/jpeg")
        JpegCodecInfo = codec
        WaitCursor = Cursors.WaitCursor : DefaultCursor = Cursors.Default
        SizeNwseCursor = Cursors.SizeNWSE : SizeNeswCursor = Cursors.SizeNESW
        SizeWeCursor = Cursors.SizeWE : SizeNsCursor = Cursors.SizeNS : VSplitCursor = Cursors.VSplit
        JpegFormat = ImageFormat.Jpeg : BmpFormat = ImageFormat.Bmp
        Dim parameters As EncoderParameters
        parameters = New EncoderParameters(1)
        Try
            ' Quality value on GDI+'s 0–100 scale.
            parameters.Param(0) = New EncoderParameter(Encoder.Quality, 85&)
            HighQualityEncoderParams = parameters
        Catch
            If HighQualityEncoderParams IsNot parameters Then parameters.Dispose()
            Throw
        End Try
        parameters = New EncoderParameters(1)
        Try
            parameters.Param(0) = New EncoderParameter(Encoder.Quality, 100&)
            MaxQualityEncoderParams = parameters
        Catch
            If MaxQualityEncoderParams IsNot parameters Then parameters.Dispose()
            Throw
        End Try
        ' A new ColorMatrix starts as the identity, so setting Matrix33 alone scales only alpha,
        ' here to 30% opacity. The same matrix object is changed step by step, so each step builds
        ' on the one before it.
        Dim matrix As New ColorMatrix
        Dim attributes As ImageAttributes
        matrix.Matrix33 = 0.3F : attributes = New ImageAttributes()
        Try
            attributes.SetColorMatrix(matrix) : TransparentImageAttributes = attributes
        Catch
            If TransparentImageAttributes IsNot attributes Then attributes.Dispose()
            Throw
        End Try
        ' Alpha scale changes to 70%. The color rows are still the identity.
        matrix.Matrix33 = 0.7F : attributes = New ImageAttributes()
        Try
            attributes.SetColorMatrix(matrix) : SemiTransparentImageAttributes = attributes
        Catch
            If SemiTransparentImageAttributes IsNot attributes Then attributes.Dispose()
            Throw
        End Try
        ' Every output channel becomes 0.3 R + 0.6 G + 0.1 B, and Matrix33 goes back to 1 so alpha
        ' is unchanged. Example: pure red 255 turns into 76.5 in all three channels.
        matrix.Matrix00 = 0.3F : matrix.Matrix01 = 0.3F : matrix.Matrix02 = 0.3F : matrix.Matrix10 = 0.6F : matrix.Matrix11 = 0.6F : matrix.Matrix12 = 0.6F : matrix.Matrix20 = 0.1F : matrix.Matrix21 = 0.1F : matrix.Matrix22 = 0.1F : matrix.Matrix33 = 1.0F : attributes = New ImageAttributes()
        Try
            attributes.SetColorMatrix(matrix) : GrayscaleImageAttributes = attributes
        Catch
            If GrayscaleImageAttributes IsNot attributes Then attributes.Dispose()
            Throw
        End Try
        Dim format As New StringFormat()
        Try
            ' Left-aligned (the default), vertically centered, a single line with an ellipsis, and
            ' trailing spaces counted in measurement.
            format.LineAlignment = StringAlignment.Center : format.Trimming = StringTrimming.EllipsisCharacter : format.FormatFlags = If(Localizer.RTL, StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit, StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit) : EllipsisLineCenterFormat = format
        Catch
            If EllipsisLineCenterFormat IsNot format Then format.Dispose()
            Throw
        End Try
        format = New StringFormat()
        Try
            ' Same as the format above, but also centered horizontally.
            format.Alignment = StringAlignment.Center : format.LineAlignment = StringAlignment.Center : format.Trimming = StringTrimming.EllipsisCharacter : format.FormatFlags = If(Localizer.RTL, StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit, StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit) : CenteredEllipsisFormat = format
        Catch
            If CenteredEllipsisFormat IsNot format Then format.Dispose()
            Throw
        End Try
        format = New StringFormat()
        Try
            ' Centered on one line with no clipping. The ellipsis trimming is kept.
            format.Alignment = StringAlignment.Center : format.LineAlignment = StringAlignment.Center : format.Trimming = StringTrimming.EllipsisCharacter : format.FormatFlags = If(Localizer.RTL, StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoClip Or StringFormatFlags.NoWrap, StringFormatFlags.NoClip Or StringFormatFlags.NoWrap) : CenteredNoWrapFormat = format
        Catch
            If CenteredNoWrapFormat IsNot format Then format.Dispose()
            Throw
        End Try
        format = New StringFormat()
        Try
            ' Centered on one line with no clipping and no trimming.
            format.Alignment = StringAlignment.Center : format.LineAlignment = StringAlignment.Center : format.Trimming = StringTrimming.None : format.FormatFlags = If(Localizer.RTL, StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoClip Or StringFormatFlags.NoWrap, StringFormatFlags.NoClip Or StringFormatFlags.NoWrap) : CenteredClipFormat = format
        Catch
            If CenteredClipFormat IsNot format Then format.Dispose()
            Throw
        End Try
        format = New StringFormat()
        Try
            ' Top-left, showing only whole lines, with glyphs allowed to overhang the layout box.
            format.Alignment = StringAlignment.Near : format.LineAlignment = StringAlignment.Near : format.Trimming = StringTrimming.None : format.FormatFlags = If(Localizer.RTL, StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.LineLimit Or StringFormatFlags.FitBlackBox, StringFormatFlags.LineLimit Or StringFormatFlags.FitBlackBox) : TopLeftClipFormat = format
        Catch
            If TopLeftClipFormat IsNot format Then format.Dispose()
            Throw
        End Try
        ' Sizes are in pixels, with the caption font family supplied by SystemMonitor.
        SmallFont = New Font(SystemMonitor.CaptionFontFamily, 21.333334F, FontStyle.Regular, GraphicsUnit.Pixel)
        LargeFont = New Font(SystemMonitor.CaptionFontFamily, 449.2!, FontStyle.Regular, GraphicsUnit.Pixel)
        SubtleOutlinePen = New Pen(Color.FromArgb(&H78FFFFFF), mDPI.DoublePx)
        ' -1258291201 is &HB4FFFFFF, white at alpha 180. The pen above is white at alpha 120.
        LightOutlinePen = New Pen(Color.FromArgb(-1258291201), mDPI.BasePx)
        WhiteOutlinePen = New Pen(WhiteColor, mDPI.DoublePx)
        TransparentBrush = New SolidBrush(TransparentColor)
        OverlayBrush = New SolidBrush(OverlayColor)
        DimOverlayBrush = New SolidBrush(Color.FromArgb(&H5A000000))
        LightOverlayBrush = New SolidBrush(Color.FromArgb(&H78000000))
        FaintOverlayBrush = New SolidBrush(Color.FromArgb(&HA000000))
        SlateBrush = New SolidBrush(Color.FromArgb(&HFF356EA4))
        RedTintBrush = New SolidBrush(Color.FromArgb(&HFFFF2B60)) : GreenTintBrush = New SolidBrush(Color.FromArgb(&HFF2B9EFF)) : OrangeTintBrush = New SolidBrush(Color.FromArgb(&HFFBDFF2B)) : YellowTintBrush = New SolidBrush(Color.FromArgb(&HFFEAADFF)) : CreamTintBrush = New SolidBrush(Color.FromArgb(&HFFFBFB2B)) : BlueTintBrush = New SolidBrush(Color.FromArgb(&HFF19FFDB))
        ' The order here sets the meaning of each palette index for anything that indexes
        ' PaletteBrushes.
        PaletteBrushes = {WhiteBrush, BlueTintBrush, CreamTintBrush, YellowTintBrush, GreenTintBrush, OrangeTintBrush, RedTintBrush}
        ' Called last, so the theme pens can use mDPI widths and the guards find nothing to
        ' dispose on this first call.
        InitializeThemeBrushes()
        ' CreateSolidBrush takes a 0x00BBGGRR COLORREF, so &HFFFFFF is white and 0 is black.
        WhiteBrushHandle = API.CreateSolidBrush(&HFFFFFF) : BlackBrushHandle = API.CreateSolidBrush(0)
        ' Flags 0 means GMEM_FIXED, so the returned handle is a direct pointer that WriteInt64 can
        ' write to. The size must be at least 8 bytes for that write.
        ZeroBuffer = API.GlobalAlloc(0UI, AppConfig.ProcAddress7)
        Runtime.InteropServices.Marshal.WriteInt64(ZeroBuffer, 0, 0&)
    End Sub
#End Region

#Region "Terminate"
    ''' <summary>
    ''' Every field is checked for Nothing, so this can run after a partial init. Fields are not
    ''' cleared, so nothing may use them after this call.
    ''' </summary>
    Friend Sub DisposeResources()
        Dim handle As IntPtr = ZeroBuffer
        ' Memory from GlobalAlloc goes back through GlobalFree, and the GDI brushes below through
        ' DeleteObject.
        If IntPtr.Zero <> handle Then API.GlobalFree(handle)
        handle = BlackBrushHandle : If IntPtr.Zero <> handle Then API.DeleteObject(handle)
        handle = WhiteBrushHandle : If IntPtr.Zero <> handle Then API.DeleteObject(handle)
        ' Managed objects are released through IDisposable, so one variable can handle brushes,
        ' pens, formats, attributes, fonts and encoder parameters alike.
        Dim disposable As IDisposable = BlackBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = WhiteBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = EllipsisLineCenterFormat : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = CenteredEllipsisFormat : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = CenteredNoWrapFormat : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = CenteredClipFormat : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = TopLeftClipFormat : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = SubtleOutlinePen : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = LightOutlinePen : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = WhiteOutlinePen : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = HighlightPen : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = HighlightThickPen : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = AccentPen : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = AccentThickPen : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = GrayscaleImageAttributes : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = TransparentImageAttributes : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = SemiTransparentImageAttributes : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = TransparentBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = HighlightTintBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = HighlightBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = AccentShadeBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = AccentTintBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = ShadowBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = SoftShadowBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = TextBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = DimOverlayBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = LightOverlayBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = FaintOverlayBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = SlateBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = TransparentBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = OverlayBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = RedTintBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = GreenTintBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = OrangeTintBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = YellowTintBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = CreamTintBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = BlueTintBrush : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = SmallFont : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = LargeFont : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = HighQualityEncoderParams : If disposable IsNot Nothing Then disposable.Dispose()
        disposable = MaxQualityEncoderParams : If disposable IsNot Nothing Then disposable.Dispose()
    End Sub
#End Region

End Module
