''' <summary>
''' Extended window styles the controls add for right-to-left layout.
''' </summary>
Friend Enum WS_EX As Integer
    NOINHERITLAYOUT = &H100000
    LAYOUTRTL = &H400000
End Enum

''' <summary>
''' MatchRule.Kind: the constructor taking hours makes Time, the one taking a pattern Name, the one
''' taking locations Place.
''' </summary>
Friend Enum RuleModes As Integer
    Time = 0
    Name = 1
    Place = 2
End Enum

''' <summary>
''' Glyphs of Controls.Icon.Style (TrayIconFactory.RenderKindBitmap). It draws no exclamation
''' mark, so a warning uses the notice glyph, as the other notes do.
''' </summary>
Friend Enum IconStyle As Integer
    Warning = 9
End Enum
