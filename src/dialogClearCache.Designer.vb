Partial Class dialogClearCache
    Inherits ThemedForm
    Dim infoPanel As AldaRix.Controls.Information
    Dim titleLabel As AldaRix.Controls.HeaderLabel
    Dim buttonsPanel As AldaRix.Controls.ActionsList
    Friend WithEvents OkButton As Button
    Friend Shadows WithEvents CancelButton As Button
    Friend WithEvents ThumbnailCheck, ExtensionsCheck, ThumbnailsIconsCheck, BoundsCheck As CheckBox
    Dim noteLabel As Label, noteIcon As AldaRix.Controls.Icon
    Friend WithEvents MuxersCheck, ShortcutsCheck, MusicCheck, ShellCheck As CheckBox
End Class
