Partial Class dialogFileFolderRule

#Region " Controls "

    Private TitleHeader As Global.AldaRix.Controls.HeaderLabel
    Private WithEvents ScheduleSelector As Global.AldaRix.Controls.HourspanSelector
    Private WithEvents ScheduleOption As Global.System.Windows.Forms.RadioButton
    Private WithEvents NameOption As Global.System.Windows.Forms.RadioButton
    Private WithEvents PatternBox As Global.AldaRix.Controls.TextBoxes.ComboBox
    Private ActionsPanel As Global.AldaRix.Controls.ActionsList
    Private ActionLabel As Global.System.Windows.Forms.Label
    Private FromLabel As Global.System.Windows.Forms.Label
    Private ToLabel As Global.System.Windows.Forms.Label
    Private WithEvents OkButton As Global.System.Windows.Forms.Button
    Private WithEvents BrowseSourceButton As Global.System.Windows.Forms.Button
    Private WithEvents CancelDialogButton As Global.System.Windows.Forms.Button
    Private WithEvents SourceBox As Global.AldaRix.Controls.TextBoxes.PathBox
    Private WithEvents ActionBox As Global.AldaRix.Controls.TextBoxes.ComboBox
    Private WithEvents DestinationBox As Global.AldaRix.Controls.TextBoxes.PathBox
    Private WithEvents BrowseDestinationButton As Global.System.Windows.Forms.Button
    Private WithEvents PlaceOption As Global.System.Windows.Forms.RadioButton
    Private WithEvents RemotePlaceCheck As Global.System.Windows.Forms.CheckBox
    Private WithEvents MovingPlaceCheck As Global.System.Windows.Forms.CheckBox
    Private WithEvents WorkPlaceCheck As Global.System.Windows.Forms.CheckBox
    Private WithEvents HomePlaceCheck As Global.System.Windows.Forms.CheckBox

#End Region

End Class
