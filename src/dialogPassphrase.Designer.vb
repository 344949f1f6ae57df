Imports AldaRix.Controls
Imports AldaRix.Controls.TextBoxes

Partial Class dialogPassphrase
    Inherits ThemedForm

    Dim _actions As ActionsList
    Friend WithEvents _passphraseBox As Passphrase
    Dim _passphraseLabel As Label
    Friend Shadows WithEvents CancelButton As Button
    Friend WithEvents ConfirmButton As Button
    Dim _header As HeaderLabel
    Friend WithEvents _showPassphraseCheckBox As CheckBox
End Class
