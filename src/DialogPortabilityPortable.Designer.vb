Partial Friend NotInheritable Class dialogPortabilityPortable
    Inherits ThemedForm

    Private ActionsBar As AldaRix.Controls.ActionsList
    Private Header As AldaRix.Controls.HeaderLabel
    Private OptionsPanel As AldaRix.Controls.Panel
    Private ProgressPanel As AldaRix.Controls.Panel
    Private CopyProgress As ProgressBar
    Private ResultPanel As AldaRix.Controls.Panel
    Private ResultLabel As Label
    Friend WithEvents AutoStartCheck As CheckBox
    Private DescriptionLabel As Label
    Friend WithEvents CreateLocalRadio As AldaRix.Controls.EmphasizedRadioButton
    Friend WithEvents PortableRadio As RadioButton
    Friend WithEvents ActionButton As Button

    Public Sub New()
        Me.ActionsBar = New AldaRix.Controls.ActionsList
        Me.ActionButton = New Button
        Me.Header = New AldaRix.Controls.HeaderLabel
        Me.OptionsPanel = New AldaRix.Controls.Panel
        Me.AutoStartCheck = New CheckBox
        Me.DescriptionLabel = New Label
        Me.CreateLocalRadio = New AldaRix.Controls.EmphasizedRadioButton
        Me.PortableRadio = New RadioButton
        Me.ProgressPanel = New AldaRix.Controls.Panel
        Me.CopyProgress = New ProgressBar
        Me.ResultPanel = New AldaRix.Controls.Panel
        Me.ResultLabel = New Label

        Me.ActionsBar.SuspendLayout()
        Me.OptionsPanel.SuspendLayout()
        Me.ProgressPanel.SuspendLayout()
        Me.ResultPanel.SuspendLayout()
        Me.SuspendLayout()

        ' 
        'ActionsBar
        ' 
        Me.ActionsBar.BackColor = SystemColors.Control
        Me.ActionsBar.Controls.Add(Me.ActionButton)
        Me.ActionsBar.Dock = DockStyle.Bottom
        Me.ActionsBar.Size = ScaleSize(473, 42)
        Me.ActionsBar.TabIndex = 1
        ' 
        'ActionButton
        ' 
        Me.ActionButton.Location = ScalePoint(388, 11)
        Me.ActionButton.Size = ScaleSize(75, 23)
        Me.ActionButton.TabIndex = 4
        Me.ActionButton.UseVisualStyleBackColor = True
        ' 
        'Header
        '
        Me.Header.Dock = DockStyle.Top
        Me.Header.Size = ScaleSize(473, 45)
        Me.Header.TabIndex = 100
        Me.Header.TabStop = False
        Me.Header.Text = Localizer.Translate("Create a local ~n copy.").Replace("~n", "AldaRix")
        ' 
        'OptionsPanel
        ' 
        Me.OptionsPanel.Controls.Add(Me.AutoStartCheck)
        Me.OptionsPanel.Controls.Add(Me.DescriptionLabel)
        Me.OptionsPanel.Controls.Add(Me.CreateLocalRadio)
        Me.OptionsPanel.Controls.Add(Me.PortableRadio)
        Me.OptionsPanel.Dock = DockStyle.Fill
        Me.OptionsPanel.TabIndex = 101
        ' 
        'AutoStartCheck
        ' 
        Me.AutoStartCheck.Checked = True
        Me.AutoStartCheck.CheckState = CheckState.Checked
        Me.AutoStartCheck.Location = ScalePoint(33, 70)
        Me.AutoStartCheck.AutoSize = True
        Me.AutoStartCheck.TabIndex = 2
        Me.AutoStartCheck.Text = Localizer.Translate("Run automatically at startup")
        Me.AutoStartCheck.UseVisualStyleBackColor = True
        ' 
        'DescriptionLabel
        ' 
        Me.DescriptionLabel.Location = ScalePoint(29, 31)
        Me.DescriptionLabel.Size = ScaleSize(432, 38)
        Me.DescriptionLabel.TabIndex = 1
        Me.DescriptionLabel.Text = Localizer.Translate("Stored containers and application will be tried to be copied to " _
                & "current computer storage.")
        ' 
        'CreateLocalRadio
        ' 
        Me.CreateLocalRadio.Location = ScalePoint(13, 9)
        Me.CreateLocalRadio.Checked = True
        Me.CreateLocalRadio.AutoSize = True
        Me.CreateLocalRadio.TabIndex = 0
        Me.CreateLocalRadio.TabStop = True
        Me.CreateLocalRadio.Text = Localizer.Translate("Create a local copy.")
        Me.CreateLocalRadio.UseVisualStyleBackColor = True
        ' 
        'PortableRadio
        ' 
        Me.PortableRadio.Location = ScalePoint(13, 95)
        Me.PortableRadio.TabIndex = 3
        Me.PortableRadio.AutoSize = True
        Me.PortableRadio.TabStop = True
        Me.PortableRadio.Text = Localizer.Translate("Continue using as a portable.")
        Me.PortableRadio.UseVisualStyleBackColor = True
        ' 
        'ProgressPanel
        ' 
        Me.ProgressPanel.Controls.Add(Me.CopyProgress)
        Me.ProgressPanel.Dock = DockStyle.Fill
        Me.ProgressPanel.TabIndex = 102
        Me.ProgressPanel.Visible = False
        ' 
        'CopyProgress
        ' 
        Me.CopyProgress.Location = ScalePoint(11, 45)
        Me.CopyProgress.Size = ScaleSize(451, 23)
        Me.CopyProgress.Style = ProgressBarStyle.Marquee
        Me.CopyProgress.TabIndex = 103
        ' 
        'ResultPanel
        ' 
        Me.ResultPanel.Controls.Add(Me.ResultLabel)
        Me.ResultPanel.Dock = DockStyle.Fill
        Me.ResultPanel.TabIndex = 105
        Me.ResultPanel.Visible = False
        ' 
        'ResultLabel
        ' 
        Me.ResultLabel.Location = ScalePoint(11, 13)
        Me.ResultLabel.Size = ScaleSize(452, 82)
        Me.ResultLabel.TabIndex = 0
        Me.ResultLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        'dialogPortabilityPortable
        ' 
        Me.Controls.Add(Me.OptionsPanel)
        Me.Controls.Add(Me.ResultPanel)
        Me.Controls.Add(Me.ProgressPanel)
        Me.Controls.Add(Me.Header)
        Me.Controls.Add(Me.ActionsBar)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me._sizeMode = 3
        Me.Icon = TrayIconFactory.GearIcon
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = Localizer.Translate("Copy ~n Instance").Replace("~n", "AldaRix")

        Me.ActionsBar.ResumeLayout(True)
        Me.OptionsPanel.ResumeLayout(True)
        Me.ProgressPanel.ResumeLayout(True)
        Me.ResultPanel.ResumeLayout(True)

        FinalizeLayout(473, 212)
    End Sub
End Class
