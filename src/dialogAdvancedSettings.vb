' Shows five checkboxes for stored on/off settings and writes them back to AppConfig.Database when
' the user confirms. The constructor reads each stored value, keeps it in an initial field and
' puts it in its box. OptionBox_CheckedChanged compares every box against those fields to set
' hasChanges and enable OK. handlersEnabled stays False until the form is first shown, so the
' constructor's own Checked assignments are not counted as edits. Escape closes without saving,
' and Enter on an option box goes through SaveAndClose, which writes only when hasChanges is True.
Imports AldaRix.Controls

Partial Friend NotInheritable Class dialogAdvancedSettings

    ''' <summary>Set to True after form is shown</summary>
    Private isShown As Boolean

    ''' <summary>Is set to True when change handlers react to user input, False during updating UI from code</summary>
    Private handlersEnabled As Boolean

    ''' <summary>Set to True when some setting is changed</summary>
    Private hasChanges As Boolean


    ''' <summary>
    ''' Values shown once the constructor finishes. OptionBox_CheckedChanged compares each box to
    ''' its field, so changing a box back to its loaded value stops it counting as a change.
    ''' </summary>
    Private initialProcessLargeFiles As Boolean
    Private initialEstimateDirectories As Boolean
    Private initialBasicComposition As Boolean
    Private initialAllowComposition As Boolean
    Private initialPreferShell As Boolean


    Public Sub New()

        ' Initialize controls

        SuspendLayout()

        ' One scaled size shared by both buttons so they stay equal at any scale.
        Dim buttonSize As Size = ScaleSize(75, 23)

        With OkButton
            .Location = ScalePoint(200, 11)
            ' OK starts disabled and only OptionBox_CheckedChanged enables it, once some box
            ' differs from its initial field.
            .Enabled = False
            .Size = buttonSize
            .TabIndex = 5
            .Text = Localizer.Translate("OK")
            .UseVisualStyleBackColor = True
        End With
        With CancelButton
            .Location = ScalePoint(281, 11)
            .Size = buttonSize
            .TabIndex = 6
            .Text = Localizer.Translate("Cancel")
            .UseVisualStyleBackColor = True
        End With

        With ProcessLargeFilesBox
            .AutoSize = True
            ' This default is replaced by the stored value loaded later in the constructor.
            .CheckState = CheckState.Checked
            .Location = ScalePoint(12, 58)
            .AutoSize = True
            .TabIndex = 0
            .UseMnemonic = True
            .Text = Localizer.Translate("Process large files")
            .UseVisualStyleBackColor = True
        End With
        With noticeLabel
            .Location = ScalePoint(26, 8)
            .Size = ScaleSize(313, 38)
            .TabIndex = 100
            .Text = Localizer.Translate("Some changes might require application restart, window re-opening or container regen to be applied.")
            .TextAlign = ContentAlignment.MiddleLeft
        End With

        With EstimateDirectoriesBox
            .AutoSize = True
            .CheckState = CheckState.Checked
            .Location = ScalePoint(12, 81)
            .AutoSize = True
            .TabIndex = 1
            .UseMnemonic = True
            .Text = Localizer.Translate("Always &estimate directories")
            .UseVisualStyleBackColor = True
        End With
        With BasicCompositionBox
            .AutoSize = True
            .CheckState = CheckState.Checked
            .Location = ScalePoint(12, 104)
            .AutoSize = True
            .TabIndex = 2
            .UseMnemonic = True
            .Text = Localizer.Translate("Use only &basic composition")
            .UseVisualStyleBackColor = True
        End With
        With AllowCompositionBox
            .AutoSize = True
            .CheckState = CheckState.Checked
            .Location = ScalePoint(12, 127)
            .AutoSize = True
            .TabIndex = 3
            .UseMnemonic = True
            .Text = Localizer.Translate("Allow using &composition")
            .UseVisualStyleBackColor = True
        End With
        With PreferShellBox
            .AutoSize = True
            .CheckState = CheckState.Checked
            .Location = ScalePoint(12, 150)
            .AutoSize = True
            .TabIndex = 4
            .UseMnemonic = True
            .Text = Localizer.Translate("Prefer shell e&xecution")
            .UseVisualStyleBackColor = True
        End With

        warningIcon = New Global.AldaRix.Controls.Icon With {
           .Location = ScalePoint(5, 18),
           .Size = ScaleSize(18, 18),
           .Style = IconStyle.Warning,
           .TabIndex = 100,
           .TabStop = False
       }

        ' Inline panels

        infoPanel = New Information With {
          .Location = ScalePoint(8, 181)
      }
        infoPanel.Controls.Add(warningIcon)
        infoPanel.Controls.Add(noticeLabel)
        infoPanel.Size = ScaleSize(348, 54)
        infoPanel.TabIndex = 100
        infoPanel.TabStop = False

        actionsPanel = New ActionsList With {
            .Dock = DockStyle.Bottom,
            .Size = ScaleSize(364, 42),
            .TabIndex = 100,
            .TabStop = False
        }
        actionsPanel.Controls.Add(CancelButton)
        actionsPanel.Controls.Add(OkButton)

        'Headers

        titleHeader = New HeaderLabel With {
            .Dock = DockStyle.Top,
            .Size = ScaleSize(364, 45),
            .TabIndex = 100,
            .TabStop = False,
            .Text = Localizer.Translate("Advanced options")
        }

        ' Populate form

        Controls.Add(AllowCompositionBox)
        Controls.Add(BasicCompositionBox)
        Controls.Add(EstimateDirectoriesBox)
        Controls.Add(PreferShellBox)
        Controls.Add(infoPanel)
        Controls.Add(ProcessLargeFilesBox)
        Controls.Add(actionsPanel)
        Controls.Add(titleHeader)

        ' Set up form

        Icon = TrayIconFactory.GearIcon

        _sizeMode = 2
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        Text = Localizer.Translate("Advanced Options")

        With AppConfig.Database
            ' Load settings
            initialProcessLargeFiles = .GetOrDefault("ifs", False)
            ProcessLargeFilesBox.Checked = initialProcessLargeFiles

            ' These assignments can come in any order, because handlersEnabled is still False and
            ' no change handler reacts to them.
            initialEstimateDirectories = .GetOrDefault("eds", True)
            initialPreferShell = .GetOrDefault("asl", True)
            PreferShellBox.Checked = initialPreferShell

            EstimateDirectoriesBox.Checked = initialEstimateDirectories

            ' The two composition settings are read here and saved in SaveAndClose only under this
            ' same condition. Otherwise their stored values are left untouched.
            If SystemMonitor.UsesBasicColors Then

                initialAllowComposition = .GetOrDefault("tvi", False)
                AllowCompositionBox.Checked = initialAllowComposition

                ' "chb" is stored inverted: a stored True leaves the box unchecked. With no stored
                ' value the default True gives an unchecked box and initialBasicComposition =
                ' False.
                initialBasicComposition = Not .GetOrDefault("chb", True)
                BasicCompositionBox.Checked = initialBasicComposition
                ' Does at load time what BasicCompositionBox_CheckedChanged does on user input.
                ' The initial field is also cleared, so the forced unchecked state is not seen as
                ' a change against a stored True for "tvi".
                If initialBasicComposition Then
                    initialAllowComposition = False
                    AllowCompositionBox.Enabled = False
                    AllowCompositionBox.Checked = False
                End If

            Else

                ' Without basic colors, both composition boxes are locked and display fixed
                ' values. Their initial fields match those fixed values.
                initialBasicComposition = True
                ' initialAllowComposition keeps its default False here, matching the forced
                ' unchecked box.
                AllowCompositionBox.Enabled = False
                BasicCompositionBox.Enabled = False

                BasicCompositionBox.Checked = True '# Only basic composition
                AllowCompositionBox.Checked = False '# Allow using composition

            End If


        End With

        FinalizeLayout(364, 287)

    End Sub

#Disable Warning BC42105
#Disable Warning BC42353
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
#Enable Warning BC42353
#Enable Warning BC42105
        Get
            Dim w As CreateParams = MyBase.CreateParams
            ' Adds an extra extended window style bit only when OsVersionIndex is 1. Any other
            ' value returns the base parameters unchanged.
            If SystemMonitor.OsVersionIndex = 1 Then
                w.ExStyle = w.ExStyle Or &H8
            End If
            Return w
        End Get
    End Property

    Protected Overrides Sub OnShown(e As System.EventArgs)
        MyBase.OnShown(e)
        ' Handlers are switched on only after the first showing, once the constructor has finished
        ' setting the boxes. The guard keeps a later Shown event from re-running this.
        If isShown = False Then
            isShown = True
            handlersEnabled = True
            CancelButton.Focus()
        End If
    End Sub

    Private Sub CancelButton_Click(s As Object, e As System.EventArgs) Handles CancelButton.Click
        Close()
    End Sub

    Private Sub SaveAndClose()
        ' With no changes nothing is written and the dialog just closes. Clearing the flag first
        ' means a second call before closing finishes will not write again.
        If hasChanges = True Then
            hasChanges = False
            With AppConfig.Database

                .SetValue("ifs", ProcessLargeFilesBox.Checked)
                .SetValue("eds", EstimateDirectoriesBox.Checked)
                .SetValue("asl", PreferShellBox.Checked)

                If SystemMonitor.UsesBasicColors Then

                    ' Inverted, the same as the load: checking "Use only basic composition" stores
                    ' False under "chb".
                    .SetValue("chb", Not BasicCompositionBox.Checked)
                    .SetValue("tvi", AllowCompositionBox.Checked)

                End If

            End With

        End If

        Close()
    End Sub

    Private Sub OkButton_Click(s As Object, e As System.EventArgs) Handles OkButton.Click
        SaveAndClose()
    End Sub

    ''' <summary>
    ''' BasicCompositionBox is also handled by OptionBox_CheckedChanged, which compares all five
    ''' boxes, including this forced change to AllowCompositionBox.
    ''' </summary>
    Private Sub BasicCompositionBox_CheckedChanged(s As Object, e As System.EventArgs) Handles BasicCompositionBox.CheckedChanged

        If handlersEnabled = True Then
            Try
                ' Handlers are turned off so that setting AllowCompositionBox.Checked here does
                ' not run the change handlers for that box. Finally turns them back on even if an
                ' assignment throws.
                handlersEnabled = False
                If BasicCompositionBox.Checked = True Then
                    AllowCompositionBox.Enabled = False
                    AllowCompositionBox.Checked = False
                Else
                    ' Unchecking basic composition only re-enables the other box. Its checked
                    ' state stays False until the user changes it.
                    AllowCompositionBox.Enabled = True
                End If

            Finally
                handlersEnabled = True
            End Try

        End If

    End Sub

    Private Sub OptionBox_CheckedChanged(s As Object, e As System.EventArgs) Handles AllowCompositionBox.CheckedChanged, PreferShellBox.CheckedChanged, BasicCompositionBox.CheckedChanged, EstimateDirectoriesBox.CheckedChanged, ProcessLargeFilesBox.CheckedChanged

        If handlersEnabled = True Then
            ' Recomputed from all five boxes instead of toggled. For example, if ProcessLargeFiles
            ' loaded as False, checking it gives True and OK is enabled; unchecking it again makes
            ' every box match and disables OK.
            hasChanges = (Not ProcessLargeFilesBox.Checked = initialProcessLargeFiles OrElse Not EstimateDirectoriesBox.Checked = initialEstimateDirectories OrElse Not BasicCompositionBox.Checked = initialBasicComposition OrElse Not AllowCompositionBox.Checked = initialAllowComposition OrElse Not PreferShellBox.Checked = initialPreferShell)
            OkButton.Enabled = hasChanges
        End If

    End Sub


    Private Sub OptionBox_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles ProcessLargeFilesBox.PreviewKeyDown, EstimateDirectoriesBox.PreviewKeyDown, BasicCompositionBox.PreviewKeyDown, _
       AllowCompositionBox.PreviewKeyDown, PreferShellBox.PreviewKeyDown
        ' Masking with KeyCode drops modifier bits, so Shift+Escape or Ctrl+Enter act the same as
        ' the plain keys. Enter with nothing changed just closes.
        Select Case e.KeyData And Keys.KeyCode
            Case Keys.Escape
                Close()
            Case Keys.Enter
                SaveAndClose()
        End Select

    End Sub

    Private Sub ActionButton_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles CancelButton.PreviewKeyDown, OkButton.PreviewKeyDown
        ' Only Escape is handled for the buttons. Enter is left to the focused button's own click
        ' handling, so Enter on Cancel does not save.
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then
            Close()
            Exit Sub
        End If
    End Sub


End Class
