Imports AldaRix.Controls

Partial Class dialogNavigate
    Inherits ThemedForm

    Dim _actions As ActionsList
    Dim _header As HeaderLabel


    Private WithEvents NoButton, YesButton As Button
    Dim _privacyLabel, _resourceLabel As Label
    Private WithEvents ResourceTextBox As TextBox
End Class
