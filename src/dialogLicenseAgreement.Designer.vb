Imports AldaRix.Controls

Partial Class dialogLicenseAgreement
    Inherits ScaledForm

    Friend WithEvents DisagreeButton As Button
    Friend WithEvents LicenseTextBox As TextBox
    Friend WithEvents AgreeCheckBox As CheckBox

    Private _bottomPanel As Panel
End Class
