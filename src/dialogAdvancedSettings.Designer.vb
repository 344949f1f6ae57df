Imports AldaRix.Controls

Partial Friend NotInheritable Class dialogAdvancedSettings
    Inherits ThemedForm

#Region "Controls"
#Disable Warning BC42105
#Disable Warning BC42353
    Dim titleHeader As HeaderLabel
    Private actionsPanel As ActionsList
    Friend WithEvents OkButton As New Button
    Friend Shadows WithEvents CancelButton As New Button
    Friend WithEvents ProcessLargeFilesBox As New CheckBox
    Private infoPanel As Information
    Private noticeLabel As New Label
    Private warningIcon As Global.AldaRix.Controls.Icon
    Friend WithEvents EstimateDirectoriesBox As New CheckBox
    Friend WithEvents BasicCompositionBox As New CheckBox
    Friend WithEvents AllowCompositionBox As New CheckBox
    Friend WithEvents PreferShellBox As New CheckBox
#Enable Warning BC42353
#Enable Warning BC42105
#End Region

End Class
