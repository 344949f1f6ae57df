Partial Friend NotInheritable Class dialogPlaceTime
    Inherits ThemedForm

    Friend WithEvents HourlyCheck As CheckBox
    Private actionsList As AldaRix.Controls.ActionsList
    Friend WithEvents OkButton As Button
    Friend Shadows WithEvents CancelButton As Button
    Friend WithEvents TimeSpanSelector As AldaRix.Controls.HourspanSelector
    Friend WithEvents PatternBox As AldaRix.Controls.TextBoxes.ComboBox
    Friend WithEvents WindowTitleCheck As CheckBox
    Friend WithEvents HomePlaceCheck As CheckBox
    Friend WithEvents WorkPlaceCheck As CheckBox
    Friend WithEvents MovingPlaceCheck As CheckBox
    Friend WithEvents RemotePlaceCheck As CheckBox
    Friend WithEvents PlaceGroup As AldaRix.Controls.GroupBox
    Private headerLabel As AldaRix.Controls.HeaderLabel

End Class
