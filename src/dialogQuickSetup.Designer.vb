Partial Friend NotInheritable Class dialogQuickSetup
    Inherits ThemedForm

    Private ActionsPanel As Controls.ActionsList
    Private Header As Controls.HeaderLabel
    Friend WithEvents DesktopPreview As Controls.DesktopPreviewBox
    Friend WithEvents AutoStartCheck As CheckBox
    Friend WithEvents LayoutList As ListBox
    Friend WithEvents FinishButton As Button
    Friend WithEvents TemplateRadio As Controls.EmphasizedRadioButton
    Friend WithEvents ManualRadio As Controls.EmphasizedRadioButton
    Friend WithEvents DescriptionLabel As Label

    Private Sub InitializeComponent()
        AutoStartCheck = New CheckBox
        LayoutList = New ListBox
        FinishButton = New Button
        DescriptionLabel = New Label
        ManualRadio = New Controls.EmphasizedRadioButton
        TemplateRadio = New Controls.EmphasizedRadioButton
        DesktopPreview = New Controls.DesktopPreviewBox
        ActionsPanel = New Controls.ActionsList
        Header = New Controls.HeaderLabel
        SuspendLayout()
        AutoStartCheck.AutoSize = True : AutoStartCheck.Location = ScaledForm.ScalePoint(12, 13) : AutoStartCheck.TabIndex = 5
        AutoStartCheck.UseMnemonic = True : If NameHelper.dx Then AutoStartCheck.Checked = True
        AutoStartCheck.Text = Localizer.Translate("Run &automatically at startup") : AutoStartCheck.UseVisualStyleBackColor = True
        LayoutList.FormattingEnabled = True
        LayoutList.Items.AddRange(New Object() {Localizer.Translate("Casual (sides)"), Localizer.Translate("Casual (top)"), Localizer.Translate("Casual (bottom)"), Localizer.Translate("Artistic"), Localizer.Translate("Task list (side)"), Localizer.Translate("Organizer (side)")})
        LayoutList.Location = ScaledForm.ScalePoint(32, 94) : LayoutList.SelectedIndex = 0 : LayoutList.Size = ScaledForm.ScaleSize(135, 290) : LayoutList.TabIndex = 2
        FinishButton.Location = ScaledForm.ScalePoint(620, 11) : FinishButton.Size = ScaledForm.ScaleSize(76, 23) : FinishButton.TabIndex = 6
        FinishButton.Text = Localizer.Translate("&Finish") : FinishButton.UseVisualStyleBackColor = True
        DescriptionLabel.Location = ScaledForm.ScalePoint(29, 73) : DescriptionLabel.Size = ScaledForm.ScaleSize(668, 18) : DescriptionLabel.TabIndex = 1
        DescriptionLabel.Text = Localizer.Translate("This option will use existing special folders like My Documents and create missing under ~n data directory.").Replace("~n", "AldaRix")
        ManualRadio.AutoSize = True : ManualRadio.Location = ScaledForm.ScalePoint(12, 391) : ManualRadio.TabIndex = 3 : ManualRadio.UseMnemonic = True
        ManualRadio.Text = Localizer.Translate("Add locations to display &manually") : ManualRadio.UseVisualStyleBackColor = True
        TemplateRadio.AutoSize = True : TemplateRadio.Checked = True : TemplateRadio.Location = ScaledForm.ScalePoint(12, 53) : TemplateRadio.TabIndex = 0 : TemplateRadio.TabStop = True : TemplateRadio.UseMnemonic = True
        TemplateRadio.Text = Localizer.Translate("Use &template") : TemplateRadio.UseVisualStyleBackColor = True
        DesktopPreview.Layout = 0 : DesktopPreview.Location = ScaledForm.ScalePoint(179, 94) : DesktopPreview.Size = ScaledForm.ScaleSize(517, 290) : DesktopPreview.TabIndex = 100
        ActionsPanel.Dock = DockStyle.Bottom : ActionsPanel.Size = ScaledForm.ScaleSize(706, 42) : ActionsPanel.TabIndex = 4 : ActionsPanel.TabStop = False
        ActionsPanel.Controls.Add(AutoStartCheck) : ActionsPanel.Controls.Add(FinishButton)
        Header.Dock = DockStyle.Top : Header.Size = ScaledForm.ScaleSize(706, 45) : Header.TabIndex = 7 : Header.TabStop = False
        Header.Text = Localizer.Translate("Choose desktop layout")

        Controls.Add(ManualRadio) : Controls.Add(TemplateRadio) : Controls.Add(DescriptionLabel) : Controls.Add(LayoutList) : Controls.Add(DesktopPreview) : Controls.Add(ActionsPanel) : Controls.Add(Header)
        MaximizeBox = False : MinimizeBox = False : Icon = Startup.Icon : _sizeMode = 3 : BackColor = SystemColors.Window
        Text = Localizer.Translate("Set Up ~n").Replace("~n", "AldaRix") : StartPosition = FormStartPosition.CenterScreen
    End Sub

End Class
