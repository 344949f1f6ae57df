Partial Class dialogUpdates
    Inherits ThemedForm

    Friend WithEvents PrivacyLink As Global.AldaRix.Controls.LinkLabel
    Friend WithEvents CustomSourceOption As RadioButton
    Friend WithEvents DefaultUpdateOption As RadioButton
    Friend WithEvents VersionUrlBox As Global.AldaRix.Controls.TextBoxes.TextBox
    Friend WithEvents DownloadUrlBox As Global.AldaRix.Controls.TextBoxes.TextBox
    Friend WithEvents PrivacyAcceptCheck As CheckBox
    Private VersionUrlLabel As Label
    Private DownloadUrlLabel As Label
    Friend WithEvents NeverCheckOption As RadioButton
    Private RetryLabel As Label
    Friend WithEvents RetryCombo As ComboBox
    Friend WithEvents AutoApplyCheck As CheckBox
    Private CheckIntervalLabel As Label
    Friend WithEvents CheckIntervalCombo As ComboBox
    Private TitleHeader As Global.AldaRix.Controls.HeaderLabel
    Private ActionsPanel As Global.AldaRix.Controls.ActionsList
    Friend Shadows WithEvents CancelButton As Button
    Friend WithEvents OkButton As Button
    Private AdvancedGroup As GroupBox

    Private Sub InitializeComponent()
        PrivacyLink = New Global.AldaRix.Controls.LinkLabel : CustomSourceOption = New RadioButton : DefaultUpdateOption = New RadioButton
        VersionUrlBox = New Global.AldaRix.Controls.TextBoxes.TextBox : DownloadUrlBox = New Global.AldaRix.Controls.TextBoxes.TextBox : PrivacyAcceptCheck = New CheckBox
        VersionUrlLabel = New Label : DownloadUrlLabel = New Label : NeverCheckOption = New RadioButton : RetryLabel = New Label
        RetryCombo = New ComboBox : AutoApplyCheck = New CheckBox : CheckIntervalLabel = New Label : CheckIntervalCombo = New ComboBox
        TitleHeader = New Global.AldaRix.Controls.HeaderLabel : ActionsPanel = New Global.AldaRix.Controls.ActionsList : OkButton = New Button
        CancelButton = New Button : AdvancedGroup = New GroupBox : ActionsPanel.SuspendLayout()
        AdvancedGroup.SuspendLayout() : SuspendLayout()
        PrivacyLink.Location = ScalePoint(27, 102) : PrivacyLink.Size = ScaleSize(457, 32) : PrivacyLink.TabIndex = 3
        DirectCast(PrivacyLink, Label).TabStop = True
        PrivacyLink.SetLinkText(Localizer.Translate("By using this option you acknowledge and agree to the ~official website privacy policy~. ~Read the official website privacy policy~."))
        CustomSourceOption.AutoSize = True : CustomSourceOption.Location = ScalePoint(12, 162) : CustomSourceOption.TabIndex = 5
        CustomSourceOption.TabStop = True : CustomSourceOption.Text = Localizer.Translate("Check for and apply updates from custom source (advanced).")
        CustomSourceOption.UseVisualStyleBackColor = True : DefaultUpdateOption.AutoSize = True : DefaultUpdateOption.Checked = True
        DefaultUpdateOption.Location = ScalePoint(12, 79) : DefaultUpdateOption.TabIndex = 2 : DefaultUpdateOption.TabStop = True
        DefaultUpdateOption.Text = Localizer.Translate("Check for and apply updates.") : DefaultUpdateOption.UseVisualStyleBackColor = True
        VersionUrlBox.Location = ScalePoint(184, 185) : VersionUrlBox.Cue = Localizer.Translate("HTTP(S) or FTP(S) network resource address for update information.")
        VersionUrlBox.Size = ScaleSize(300, 20) : VersionUrlBox.TabIndex = 7 : DownloadUrlBox.Location = ScalePoint(184, 214)
        DownloadUrlBox.Cue = Localizer.Translate("HTTP(S) or FTP(S) network resource address for downloading update.")
        DownloadUrlBox.Size = ScaleSize(300, 20) : DownloadUrlBox.TabIndex = 9 : PrivacyAcceptCheck.AutoSize = True
        PrivacyAcceptCheck.Location = ScalePoint(30, 139) : PrivacyAcceptCheck.TabIndex = 4
        PrivacyAcceptCheck.Text = Localizer.Translate("I acknowledge that I read and accept the official website privacy policy.")
        PrivacyAcceptCheck.UseVisualStyleBackColor = True : VersionUrlLabel.Location = ScalePoint(28, 188)
        VersionUrlLabel.Size = ScaleSize(150, 15) : VersionUrlLabel.TabIndex = 6 : VersionUrlLabel.Text = Localizer.Translate("Version checking address:")
        DownloadUrlLabel.Location = ScalePoint(28, 217) : DownloadUrlLabel.Size = ScaleSize(150, 15) : DownloadUrlLabel.TabIndex = 8
        DownloadUrlLabel.Text = Localizer.Translate("Download address:") : NeverCheckOption.AutoSize = True : NeverCheckOption.Location = ScalePoint(12, 54)
        NeverCheckOption.TabIndex = 1 : NeverCheckOption.TabStop = True : NeverCheckOption.Text = Localizer.Translate("Never check for updates.")
        NeverCheckOption.UseVisualStyleBackColor = True : RetryLabel.Location = ScalePoint(11, 74)
        RetryLabel.Size = ScaleSize(160, 15) : RetryLabel.TabIndex = 15 : RetryLabel.Text = Localizer.Translate("Retry applying on failure:")
        Dim buttonSize As Size : Dim itemFormat As String = Localizer.Translate("after ~h hours") : RetryCombo.DropDownStyle = ComboBoxStyle.DropDownList
        RetryCombo.Items.AddRange(New Object() {itemFormat.Replace("~h", "6"), itemFormat.Replace("~h", "12")}) : RetryCombo.Location = ScalePoint(177, 71)
        RetryCombo.Size = ScaleSize(121, 21) : RetryCombo.TabIndex = 16 : AutoApplyCheck.AutoSize = True
        AutoApplyCheck.Location = ScalePoint(13, 20) : AutoApplyCheck.TabIndex = 12 : AutoApplyCheck.Text = Localizer.Translate("Automatically apply updates.")
        AutoApplyCheck.UseVisualStyleBackColor = True : CheckIntervalLabel.Location = ScalePoint(11, 47)
        CheckIntervalLabel.Size = ScaleSize(160, 15) : CheckIntervalLabel.TabIndex = 13 : CheckIntervalLabel.Text = Localizer.Translate("Check for updates:") : CheckIntervalCombo.DropDownStyle = ComboBoxStyle.DropDownList
        CheckIntervalCombo.ItemHeight = 15 : itemFormat = Localizer.Translate("every ~d days")
        CheckIntervalCombo.Items.AddRange(New Object() {Localizer.Translate("everyday"), itemFormat.Replace("~d", "3"), itemFormat.Replace("~d", "7"), itemFormat.Replace("~d", "31")})
        CheckIntervalCombo.Location = ScalePoint(177, 44) : CheckIntervalCombo.Size = ScaleSize(121, 21) : CheckIntervalCombo.TabIndex = 13
        TitleHeader.Dock = DockStyle.Top : TitleHeader.Size = ScaleSize(496, 45) : TitleHeader.TabIndex = 0
        TitleHeader.Text = Localizer.Translate("Choose how AldaRix updates") : ActionsPanel.Controls.Add(OkButton)
        ActionsPanel.Controls.Add(CancelButton) : ActionsPanel.Dock = DockStyle.Bottom : ActionsPanel.Size = ScaleSize(496, 42)
        ActionsPanel.TabIndex = 15 : buttonSize = ScaleSize(75, 23) : OkButton.Location = ScalePoint(330, 11) : OkButton.Size = buttonSize
        OkButton.TabIndex = 16 : OkButton.Text = Localizer.Translate("OK") : OkButton.UseVisualStyleBackColor = True
        CancelButton.Location = ScalePoint(411, 11) : CancelButton.Size = buttonSize : CancelButton.TabIndex = 17
        CancelButton.Text = Localizer.Translate("Cancel") : CancelButton.UseVisualStyleBackColor = True
        With AdvancedGroup.Controls
            .Add(AutoApplyCheck) : .Add(RetryLabel) : .Add(CheckIntervalLabel) : .Add(RetryCombo) : .Add(CheckIntervalCombo)
        End With
        AdvancedGroup.Location = ScalePoint(12, 244) : AdvancedGroup.Size = ScaleSize(472, 105)
        AdvancedGroup.TabIndex = 11 : AdvancedGroup.TabStop = False : AdvancedGroup.Text = Localizer.Translate("Advanced settings")
        With Me.Controls
            .Add(PrivacyLink) : .Add(PrivacyAcceptCheck) : .Add(AdvancedGroup) : .Add(DefaultUpdateOption) : .Add(CustomSourceOption) : .Add(VersionUrlBox)
            .Add(ActionsPanel) : .Add(TitleHeader) : .Add(DownloadUrlBox) : .Add(DownloadUrlLabel) : .Add(NeverCheckOption) : .Add(VersionUrlLabel)
        End With
        Text = Localizer.Translate("Update Options") : MaximizeBox = False
        MinimizeBox = False : Icon = TrayIconFactory.GearIcon : _sizeMode = 2
        BackColor = SystemColors.Window : StartPosition = FormStartPosition.CenterScreen
        ActionsPanel.ResumeLayout(False) : AdvancedGroup.ResumeLayout(False) : AdvancedGroup.PerformLayout()
        FinalizeLayout(496, 403)
    End Sub
End Class
