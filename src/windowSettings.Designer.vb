Partial Class windowSettings
    Inherits ScaledForm

    Friend WithEvents InfoTooltip As ToolTip
    Friend WithEvents MenuButton As Controls.PictogramButton
    Friend WithEvents AddButton As Controls.PictogramButton
    Friend WithEvents PropertiesButton As Controls.PictogramButton
    Friend WithEvents Separator As Controls.LineSeparator
    Friend WithEvents ItemList As Controls.CategorizedListview
    Friend WithEvents Background As Controls.SurfacePanel
    Friend Shadows WithEvents HelpButton As Controls.PictogramButton
    Friend WithEvents FilterButton As Controls.PictogramButton
End Class
