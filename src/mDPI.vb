''' <summary>
''' Holds layout sizes multiplied by SystemMonitor.DpiScale, both as integers rounded from the
''' product and as unrounded Singles; ComputeScales fills every field, and all of them read 0 until
''' it has run.
''' </summary>
Module mDPI
    ''' <summary>
    ''' Each PxN holds N times the scale, rounded by the implicit Single-to-Integer conversion,
    ''' which rounds halves to even: at scale 1.25, Px1 is 1, Px2 is 2 (from 2.5) and Px3 is 4 (from
    ''' 3.75).
    ''' </summary>
    Friend Px1 As Integer
    Friend Px2 As Integer
    Friend Px3 As Integer
    Friend Px4 As Integer
    Friend Px5 As Integer
    Friend Px6 As Integer
    Friend Px7 As Integer
    Friend Px8 As Integer
    Friend Px9 As Integer
    Friend Px10 As Integer
    Friend Px11 As Integer
    Friend Px12 As Integer
    Friend Px13 As Integer
    Friend Px14 As Integer
    Friend Px15 As Integer
    Friend Px16 As Integer
    Friend Px18 As Integer
    Friend Px19 As Integer
    Friend Px20 As Integer
    Friend Px21 As Integer
    Friend Px22 As Integer
    Friend Px23 As Integer
    Friend Px24 As Integer
    Friend Px25 As Integer
    Friend Px27 As Integer
    Friend Px32 As Integer
    Friend Px36 As Integer
    Friend Px46 As Integer
    Friend Px54 As Integer
    Friend Px62 As Integer
    Friend Px72 As Integer
    Friend Px82 As Integer
    Friend Px84 As Integer

    Friend Scaled108 As Integer
    Friend Scaled163 As Integer
    Friend Scaled252 As Integer
    Friend Scaled288 As Integer
    Friend Scaled324 As Integer
    Friend Scaled100 As Integer

    ''' <summary>
    ''' Float fields keep the exact product, so they can differ from the rounded Px field built from
    ''' the same base value.
    ''' </summary>
    Friend ScaledFloat9 As Single
    Friend ScaledFloat12 As Single
    Friend ScaledFloat14 As Single
    Friend ScaledFloat15 As Single

    Friend HalfBasePx As Single
    Friend BasePx As Single
    Friend DoublePx As Single

    Friend ScaledFloat075 As Single
    Friend UnitFloat As Single
    Friend ScaledFloat15Alt As Single
    Friend ScaledFloat2 As Single
    Friend ScaledFloat3 As Single
    Friend ScaledFloat4 As Single
    Friend ScaledFloat6 As Single
    Friend ScaledFloat7 As Single
    Friend ScaledFloat8 As Single

    Friend ThreePx As Integer
    Friend FivePx As Integer
    Friend LayoutSpan As Integer
    Friend LayoutSpanAdjusted As Single

    Friend MarginPlusOne As Integer
    Friend HalfMarginPx As Integer

    Friend HalfLayoutOffset As Integer

    Friend GapPx As Integer
    Friend GapDouble As Integer
    Friend GapPlus32 As Integer
    Friend HalfLayoutSpan16 As Integer
    Friend HalfLayoutRemainder As Integer

    Friend Height96Float As Single

    Friend Height96 As Integer
    Friend Height96Alt As Integer

    Friend SmallGap As Integer
    Friend TinyGap As Integer

    Friend GapDiffZ As Integer
    Friend GapDiffY As Integer

    Friend Height102 As Integer

    ''' <summary>
    ''' Reads SystemMonitor.DpiScale once; if the scale changes later, the fields keep the old
    ''' values until this runs again.
    ''' </summary>
    Friend Sub ComputeScales()
        Dim scale As Single = SystemMonitor.DpiScale
        Px1 = scale
        Px2 = 2 * scale
        Px3 = 3 * scale
        Px4 = 4 * scale
        Px5 = 5 * scale
        Px6 = 6 * scale
        Px7 = 7 * scale
        Px8 = 8 * scale
        Px9 = 9 * scale
        Px10 = 10 * scale
        Px11 = 11 * scale
        Px12 = 12 * scale
        Px13 = 13 * scale
        Px14 = 14 * scale
        Px15 = 15 * scale
        Px16 = 16 * scale
        Px18 = 18 * scale
        Px19 = 19 * scale
        Px20 = 20 * scale
        Px21 = 21 * scale
        Px22 = 22 * scale
        Px23 = 23 * scale
        Px24 = 24 * scale
        Px25 = 25 * scale
        Px27 = 27 * scale
        Px32 = 32 * scale
        Px36 = 36 * scale
        Px46 = 46 * scale
        Px54 = 54 * scale
        Px62 = 62 * scale
        Px72 = 72 * scale
        Px82 = 82 * scale
        Px84 = 84 * scale
        Scaled108 = 108 * scale
        Scaled163 = 163 * scale
        Scaled252 = 252 * scale
        Scaled288 = 288 * scale
        Scaled324 = 324 * scale
        Scaled100 = 100 * scale
        ScaledFloat9 = 9 * scale
        ScaledFloat12 = 12 * scale
        ScaledFloat14 = 14 * scale
        ScaledFloat15 = 15 * scale
        ' BasePx and DoublePx copy the rounded Px1 and Px2, so HalfBasePx is half a whole pixel
        ' count, not half the raw scale.
        BasePx = Px1
        DoublePx = Px2
        HalfBasePx = BasePx * 0.5
        ScaledFloat075 = 0.75 * scale
        UnitFloat = scale
        ScaledFloat15Alt = 1.5 * scale
        ScaledFloat2 = 2 * scale
        ScaledFloat3 = 3 * scale
        ScaledFloat4 = 4 * scale
        ScaledFloat6 = 6 * scale
        ScaledFloat7 = 7 * scale
        ScaledFloat8 = 8 * scale
        ThreePx = Px3
        FivePx = Px5
        ' At scale 1 this gives 32 + 6 + 5 = 43, and LayoutSpanAdjusted is 42.5.
        LayoutSpan = CInt(32 * scale) + (ThreePx << 1) + FivePx
        LayoutSpanAdjusted = LayoutSpan - HalfBasePx
        MarginPlusOne = CInt(18 * scale) + 1
        ' Shifts bind looser than subtraction, so this is (MarginPlusOne - 1) >> 1, which is (19 -
        ' 1) >> 1 = 9 at scale 1. The half-spans below follow the same rule and give 5, 13 and 3
        ' at scale 1.
        HalfMarginPx = MarginPlusOne - 1 >> 1
        HalfLayoutOffset = LayoutSpan - Px32 >> 1
        GapPx = FivePx
        GapDouble = GapPx << 1
        GapPlus32 = GapDouble + Px32
        HalfLayoutSpan16 = LayoutSpan - Px16 >> 1
        HalfLayoutRemainder = LayoutSpan - (FivePx + Px32) >> 1
        Height96Alt = 96 * scale
        Height96 = 96 * scale
        Height96Float = Height96
        Height102 = Height96 + Px6
        ' An OS version index of 6 or more gets the smaller gaps; GapDiffZ is then 96 - 2 = 94 at
        ' scale 1, against 90 otherwise, and GapDiffY always equals it because both heights are
        ' computed alike.
        If SystemMonitor.OsVersionIndex >= 6 Then
            SmallGap = Px2
            TinyGap = Px1
        Else
            TinyGap = Px3
            SmallGap = Px6
        End If
        GapDiffZ = Height96 - SmallGap
        GapDiffY = Height96Alt - SmallGap
    End Sub
End Module
