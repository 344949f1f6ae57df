Partial Friend NotInheritable Class dialogRenameContainer
    Inherits ThemedForm

    Private ActionsPanel As Controls.ActionsList
    Friend WithEvents NameBox As Controls.TextBoxes.TextBox
    Private NameCaption As Label
    Friend Shadows WithEvents CancelButton As Button
    Friend WithEvents DefaultButton As Button
    Friend WithEvents RenameButton As Button
    Private Header As Controls.HeaderLabel

    Private Sub InitializeComponent()
        NameBox = New Controls.TextBoxes.TextBox
        NameCaption = New Label
        CancelButton = New Button
        DefaultButton = New Button
        RenameButton = New Button
        Header = New Controls.HeaderLabel
        ActionsPanel = New Controls.ActionsList
        SuspendLayout()
        NameBox.Cue = Localizer.Translate("Container title e.g: Games, Documents, ToDo.")
        NameBox.Location = ScaledForm.ScalePoint(89, 60) : NameBox.MaxLength = 260 : NameBox.Size = ScaledForm.ScaleSize(307, 20) : NameBox.TabIndex = 0
        NameCaption.Location = ScaledForm.ScalePoint(12, 57) : NameCaption.Size = ScaledForm.ScaleSize(71, 24) : NameCaption.TabIndex = 100
        NameCaption.Text = Localizer.Translate("New name:") : NameCaption.TextAlign = ContentAlignment.MiddleLeft
        Dim buttonSize As Size = ScaledForm.ScaleSize(75, 23)
        CancelButton.Location = ScaledForm.ScalePoint(322, 11) : CancelButton.Size = buttonSize : CancelButton.TabIndex = 3
        CancelButton.Text = Localizer.Translate("Cancel") : CancelButton.UseVisualStyleBackColor = True
        DefaultButton.Location = ScaledForm.ScalePoint(11, 11) : DefaultButton.Size = buttonSize : DefaultButton.TabIndex = 2 : DefaultButton.UseMnemonic = True
        DefaultButton.Text = Localizer.Translate("&Default...") : DefaultButton.UseVisualStyleBackColor = True
        RenameButton.Enabled = False : RenameButton.Location = ScaledForm.ScalePoint(241, 11) : RenameButton.Size = buttonSize : RenameButton.TabIndex = 1 : RenameButton.UseMnemonic = True
        RenameButton.Text = Localizer.Translate("&Rename") : RenameButton.UseVisualStyleBackColor = True
        Header.Dock = DockStyle.Top : Header.Size = ScaledForm.ScaleSize(407, 45) : Header.TabIndex = 100 : Header.TabStop = False
        Header.Text = Localizer.Translate("Rename container")
        ActionsPanel.Dock = DockStyle.Bottom : ActionsPanel.Location = ScaledForm.ScalePoint(0, 94) : ActionsPanel.Size = ScaledForm.ScaleSize(407, 42) : ActionsPanel.TabIndex = 100 : ActionsPanel.TabStop = False
        ActionsPanel.Controls.Add(DefaultButton) : ActionsPanel.Controls.Add(RenameButton) : ActionsPanel.Controls.Add(CancelButton)

        Controls.Add(Header) : Controls.Add(ActionsPanel) : Controls.Add(NameBox) : Controls.Add(NameCaption)
        MaximizeBox = False : MinimizeBox = False : Icon = TrayIconFactory.RefreshIcon : _sizeMode = 0 : BackColor = SystemColors.Window
        StartPosition = FormStartPosition.Manual : Text = Localizer.Translate("Rename")
    End Sub

End Class
