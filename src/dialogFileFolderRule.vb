' Modal form for creating or editing a file-and-folder rule: an action (move, duplicate or link)
' from an observed source path to a destination, chosen by a filename regular expression, an
' hourly schedule or a set of places. The constructor creates and positions every control itself,
' then fills them from an existing MatchRule or from defaults. AcceptDialog is reached from the OK
' button or from Enter in any input; it validates the inputs, stores the compiled pattern in
' _compiledPattern or the place bits in _placeFlags, and closes with OK. BuildRule reads those
' fields and the controls to produce the MatchRule, so it gives the edited rule only after
' AcceptDialog has run. _reactToChanges stays off until the form is first shown and is cleared
' while a handler runs, so changes the code makes itself do not re-enter the handlers.
#Region " Imports "

Imports System.Text.RegularExpressions
Imports AldaRix.Controls

#End Region

#Region " dialogFileFolderRule <Class> "

Partial Friend NotInheritable Class dialogFileFolderRule : Inherits ThemedForm

#Region " Private Fields "

    ''' <summary>
    ''' Gate for every CheckedChanged handler. It is False during construction and during a
    ''' handler's own updates, so setting Checked or Enabled from code does not start another round
    ''' of handler logic.
    ''' </summary>
    Private _reactToChanges As Boolean
    ''' <summary>
    ''' Makes the first-show work in OnShown run once, even if OnShown fires again.
    ''' </summary>
    Private _shown As Boolean

#End Region

#Region " Internal Fields "

    ''' <summary>
    ''' Place bitmask handed to MatchRule for place rules. The default 31 (1+2+4+8+16) is used until
    ''' a place rule is loaded or AcceptDialog rebuilds the value from the four place checkboxes.
    ''' </summary>
    Friend _placeFlags As Byte = 31
    ''' <summary>
    ''' Regex for name rules. It is taken from an existing rule or compiled in AcceptDialog, and its
    ''' ToString() is compared with the pattern text so an unchanged pattern is not compiled again.
    ''' </summary>
    Friend _compiledPattern As Regex

#End Region

#Region " Internal Methods "

    ''' <summary>
    ''' Builds the MatchRule from the current inputs. The constructor overload depends on which
    ''' radio option is checked. The result relies on AcceptDialog having already set
    ''' _compiledPattern or _placeFlags.
    ''' </summary>
    Friend Function BuildRule() As MatchRule
        ' Paths are stored expanded through FileHelper.EM. AcceptDialog checks these same expanded
        ' forms, so the path that was validated is the path that is saved.
        Dim source As String = FileHelper.EM(SourceBox.Text)
        Dim destination As String = FileHelper.EM(DestinationBox.Text)
        If AppConfig.IsLoaded Then
            ' Both paths pass through NameHelper.Z5a, but only when AppConfig reports it is
            ' loaded.
            source = NameHelper.Z5a(source)
            destination = NameHelper.Z5a(destination)
        End If
        ' The index follows the ActionBox item order (Move 0, Duplicate 1, Link 2). The
        ' constructor sets SelectedIndex from CInt(rule.Mode), so the mode survives an edit round
        ' trip.
        Dim action As Byte = CByte(ActionBox.SelectedIndex)
        If NameOption.Checked Then
            Return New MatchRule(action, source, destination, _compiledPattern)
        ElseIf ScheduleOption.Checked Then
            ' Selector hours become seconds. For example, 8 and 17 give 28800 and 61200, the same
            ' values the constructor divides by 3600 when it loads a time rule.
            Return New MatchRule(action, source, destination, ScheduleSelector.StartHour * 3600, ScheduleSelector.EndHour * 3600)
        Else
            ' Reached when the Place option is checked. _placeFlags holds the bits AcceptDialog
            ' built from the checkboxes.
            Return New MatchRule(action, source, destination, _placeFlags)
        End If
    End Function

#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Overrides the OnShown() method.
    ''' </summary>
    ''' <param name="e">An EventArgs that contains the event data.</param>

    Protected Overrides Sub OnShown(ByVal e As EventArgs)

        MyBase.OnShown(e)

        ' Runs once, on the first show. Handlers come alive only after the constructor's
        ' programmatic setup is finished.
        If Not Me._shown Then
            Me._shown = True
            Me._reactToChanges = True
            ' Cancel gets the initial focus, so a stray Enter does not accept the dialog at once.
            Me.CancelDialogButton.Focus()
        End If

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Creates new instance of the dialogFileFolderRule class.
    ''' </summary>
    ''' <param name="rule">Optional parameter to read the Rule information from.</param>

    Public Sub New(Optional ByVal rule As MatchRule = Nothing)

        ' Every child control is created and configured here, and the rule's values are loaded
        ' after the layout is built.
        Me.TitleHeader = New HeaderLabel()
        Me.ScheduleSelector = New HourspanSelector()
        Me.ScheduleOption = New RadioButton()
        Me.NameOption = New RadioButton()
        Me.PatternBox = New TextBoxes.ComboBox()
        Me.ActionsPanel = New ActionsList()
        Me.ActionLabel = New Label()
        Me.FromLabel = New Label()
        Me.ToLabel = New Label()
        Me.OkButton = New Button()
        Me.BrowseSourceButton = New Button()
        Me.CancelDialogButton = New Button()
        Me.SourceBox = New TextBoxes.PathBox()
        Me.ActionBox = New TextBoxes.ComboBox()
        Me.DestinationBox = New TextBoxes.PathBox()
        Me.BrowseDestinationButton = New Button()
        Me.PlaceOption = New RadioButton()
        Me.RemotePlaceCheck = New CheckBox()
        Me.MovingPlaceCheck = New CheckBox()
        Me.WorkPlaceCheck = New CheckBox()
        Me.HomePlaceCheck = New CheckBox()

        ' Layout is suspended while controls are configured and added; FinalizeLayout is called at
        ' the end of the constructor.
        Me.SuspendLayout()

        '
        'ScheduleOption
        '
        Me.ScheduleOption.AutoSize = True
        ' All locations and sizes pass through ScaledForm.ScalePoint/ScaleSize, so the numbers in
        ' this block are unscaled layout coordinates.
        Me.ScheduleOption.Location = ScaledForm.ScalePoint(12, 197)
        Me.ScheduleOption.Size = ScaledForm.ScaleSize(101, 17)
        Me.ScheduleOption.TabIndex = 8
        Me.ScheduleOption.UseMnemonic = True
        Me.ScheduleOption.Text = Localizer.Translate("Hourly &schedule")
        Me.ScheduleOption.UseVisualStyleBackColor = True
        '
        'NameOption
        '
        Me.NameOption.AutoSize = True
        Me.NameOption.Location = ScaledForm.ScalePoint(12, 147)
        Me.NameOption.Size = ScaledForm.ScaleSize(53, 17)
        Me.NameOption.TabIndex = 6
        Me.NameOption.TabStop = True
        Me.NameOption.UseMnemonic = True
        Me.NameOption.Text = Localizer.Translate("&Name")
        Me.NameOption.UseVisualStyleBackColor = True
        '
        'ActionLabel
        '
        Me.ActionLabel.Location = ScaledForm.ScalePoint(9, 64)
        Me.ActionLabel.Size = ScaledForm.ScaleSize(61, 15)
        Me.ActionLabel.TabIndex = 7
        Me.ActionLabel.Text = Localizer.Translate("Action")
        Me.ActionLabel.TextAlign = ContentAlignment.MiddleLeft
        '
        'FromLabel
        '
        Me.FromLabel.Location = ScaledForm.ScalePoint(9, 87)
        Me.FromLabel.Size = ScaledForm.ScaleSize(61, 24)
        Me.FromLabel.TabIndex = 8
        Me.FromLabel.Text = Localizer.Translate("From:")
        Me.FromLabel.TextAlign = ContentAlignment.MiddleLeft
        '
        'ToLabel
        '
        Me.ToLabel.Location = ScaledForm.ScalePoint(9, 116)
        Me.ToLabel.Size = ScaledForm.ScaleSize(61, 24)
        Me.ToLabel.TabIndex = 9
        Me.ToLabel.Text = Localizer.Translate("To:")
        Me.ToLabel.TextAlign = ContentAlignment.MiddleLeft
        '
        'OkButton
        '
        Dim sx As Size = ScaledForm.ScaleSize(75, 23)
        Me.OkButton.Location = ScaledForm.ScalePoint(359, 11)
        Me.OkButton.Size = sx
        Me.OkButton.TabIndex = 12
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'BrowseSourceButton
        '
        Me.BrowseSourceButton.Location = ScaledForm.ScalePoint(481, 88)
        Me.BrowseSourceButton.Size = ScaledForm.ScaleSize(34, 24)
        Me.BrowseSourceButton.TabIndex = 3
        Me.BrowseSourceButton.Text = "..."
        Me.BrowseSourceButton.UseVisualStyleBackColor = True
        '
        'CancelDialogButton
        '
        Me.CancelDialogButton.Location = ScaledForm.ScalePoint(440, 11)
        Me.CancelDialogButton.Size = sx
        Me.CancelDialogButton.TabIndex = 13
        Me.CancelDialogButton.Text = Localizer.Translate("Cancel")
        Me.CancelDialogButton.UseVisualStyleBackColor = True
        '
        'BrowseDestinationButton
        '
        Me.BrowseDestinationButton.Location = ScaledForm.ScalePoint(481, 116)
        Me.BrowseDestinationButton.Size = ScaledForm.ScaleSize(34, 24)
        Me.BrowseDestinationButton.TabIndex = 5
        Me.BrowseDestinationButton.Text = "..."
        Me.BrowseDestinationButton.UseVisualStyleBackColor = True
        '
        'PlaceOption
        '
        Me.PlaceOption.AutoSize = True
        Me.PlaceOption.Location = ScaledForm.ScalePoint(11, 330)
        Me.PlaceOption.Size = ScaledForm.ScaleSize(52, 17)
        Me.PlaceOption.TabIndex = 10
        Me.PlaceOption.UseMnemonic = True
        Me.PlaceOption.Text = Localizer.Translate("&Place")
        Me.PlaceOption.UseVisualStyleBackColor = True
        '
        'RemotePlaceCheck
        '
        Me.RemotePlaceCheck.AutoSize = True
        ' The place checkboxes start checked. A new rule, a name rule or a time rule keeps them
        ' all checked and disabled.
        Me.RemotePlaceCheck.CheckState = CheckState.Checked
        Me.RemotePlaceCheck.Location = ScaledForm.ScalePoint(30, 422)
        Me.RemotePlaceCheck.Size = ScaledForm.ScaleSize(87, 17)
        ' TabIndex values 101 to 104 put the place checkboxes after the main inputs in tab order,
        ' in the order Home, Work, Moving, Remote.
        Me.RemotePlaceCheck.TabIndex = 104
        Me.RemotePlaceCheck.UseMnemonic = True
        Me.RemotePlaceCheck.Text = Localizer.Translate("&Remote session")
        Me.RemotePlaceCheck.UseVisualStyleBackColor = True
        '
        'MovingPlaceCheck
        '
        Me.MovingPlaceCheck.AutoSize = True
        Me.MovingPlaceCheck.CheckState = CheckState.Checked
        Me.MovingPlaceCheck.Location = ScaledForm.ScalePoint(30, 399)
        Me.MovingPlaceCheck.Size = ScaledForm.ScaleSize(87, 17)
        Me.MovingPlaceCheck.TabIndex = 103
        Me.MovingPlaceCheck.UseMnemonic = True
        Me.MovingPlaceCheck.Text = Localizer.Translate("On the &move")
        Me.MovingPlaceCheck.UseVisualStyleBackColor = True
        '
        'WorkPlaceCheck
        '
        Me.WorkPlaceCheck.AutoSize = True
        Me.WorkPlaceCheck.CheckState = CheckState.Checked
        Me.WorkPlaceCheck.Location = ScaledForm.ScalePoint(30, 376)
        Me.WorkPlaceCheck.Size = ScaledForm.ScaleSize(52, 17)
        Me.WorkPlaceCheck.TabIndex = 102
        Me.WorkPlaceCheck.UseMnemonic = True
        Me.WorkPlaceCheck.Text = Localizer.Translate("&Work")
        Me.WorkPlaceCheck.UseVisualStyleBackColor = True
        '
        'HomePlaceCheck
        '
        Me.HomePlaceCheck.AutoSize = True
        Me.HomePlaceCheck.CheckState = CheckState.Checked
        Me.HomePlaceCheck.Location = ScaledForm.ScalePoint(30, 353)
        Me.HomePlaceCheck.Size = ScaledForm.ScaleSize(54, 17)
        Me.HomePlaceCheck.TabIndex = 101
        Me.HomePlaceCheck.UseMnemonic = True
        Me.HomePlaceCheck.Text = Localizer.Translate("&Home")
        Me.HomePlaceCheck.UseVisualStyleBackColor = True
        '
        'ScheduleSelector
        '
        Me.ScheduleSelector.Location = ScaledForm.ScalePoint(30, 220)
        Me.ScheduleSelector.Size = ScaledForm.ScaleSize(484, 100)
        Me.ScheduleSelector.TabIndex = 9
        ' Default window of 8 to 17. It stays in effect when a loaded time rule gives zero for
        ' both hours.
        Me.ScheduleSelector.SetRange(8, 17)
        '
        'PatternBox
        '
        Me.PatternBox.Items.AddRange(New Object() {"\.(?:txt|html)$", _
                                                   "[^.]+\.exe$", _
                                                   "\.(?:exe|lnk)$"})
        ' The drop-down offers sample patterns, but any text can be typed. AcceptDialog compiles
        ' it, and MaxLength matches the two path boxes at 145.
        Me.PatternBox.Location = ScaledForm.ScalePoint(31, 170)
        Me.PatternBox.MaxLength = 145
        Me.PatternBox.Cue = Localizer.Translate("Regular expression pattern matched against filename or directory name.")
        Me.PatternBox.Size = ScaledForm.ScaleSize(483, 21)
        Me.PatternBox.TabIndex = 7
        '
        'ActionsPanel
        '
        Me.ActionsPanel.Dock = DockStyle.Bottom
        Me.ActionsPanel.Location = ScaledForm.ScalePoint(0, 422)
        Me.ActionsPanel.Size = ScaledForm.ScaleSize(524, 42)
        Me.ActionsPanel.TabIndex = 100
        Me.ActionsPanel.TabStop = False
        ' OK and Cancel sit inside the bottom-docked ActionsPanel, not directly on the form.
        Me.ActionsPanel.Controls.Add(Me.OkButton)
        Me.ActionsPanel.Controls.Add(Me.CancelDialogButton)
        '
        'SourceBox
        '
        Me.SourceBox.Cue = Localizer.Translate("Path that will be observed for file system changes.")
        Me.SourceBox.Location = ScaledForm.ScalePoint(76, 89)
        Me.SourceBox.MaxLength = 145
        Me.SourceBox.Size = ScaledForm.ScaleSize(401, 20)
        Me.SourceBox.TabIndex = 2
        '
        'ActionBox
        '
        Me.ActionBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' This item order defines the byte action value written by BuildRule and read back through
        ' rule.Mode.
        Me.ActionBox.Items.AddRange(New Object() {Localizer.Translate("Move"), Localizer.Translate("Duplicate"), Localizer.Translate("Link")})
        Me.ActionBox.Location = ScaledForm.ScalePoint(76, 60)
        Me.ActionBox.Size = ScaledForm.ScaleSize(192, 21)
        Me.ActionBox.TabIndex = 1
        '
        'DestinationBox
        '
        Me.DestinationBox.Cue = Localizer.Translate("Destination path for chosen action.")
        Me.DestinationBox.Location = ScaledForm.ScalePoint(76, 117)
        Me.DestinationBox.MaxLength = 145
        Me.DestinationBox.Size = ScaledForm.ScaleSize(401, 20)
        Me.DestinationBox.TabIndex = 4
        '
        'TitleHeader
        '
        Me.TitleHeader.Dock = DockStyle.Top
        Me.TitleHeader.Size = ScaledForm.ScaleSize(524, 45)
        Me.TitleHeader.TabIndex = 100
        Me.TitleHeader.TabStop = False
        Me.TitleHeader.Text = Localizer.Translate("Configure files and folders rule")
        '
        'dialogFileFolderRule
        '
        Me.Controls.Add(Me.RemotePlaceCheck)
        Me.Controls.Add(Me.MovingPlaceCheck)
        Me.Controls.Add(Me.WorkPlaceCheck)
        Me.Controls.Add(Me.HomePlaceCheck)
        Me.Controls.Add(Me.PlaceOption)
        Me.Controls.Add(Me.ScheduleSelector)
        Me.Controls.Add(Me.ScheduleOption)
        Me.Controls.Add(Me.NameOption)
        Me.Controls.Add(Me.PatternBox)
        Me.Controls.Add(Me.ActionsPanel)
        Me.Controls.Add(Me.ActionLabel)
        Me.Controls.Add(Me.FromLabel)
        Me.Controls.Add(Me.ToLabel)
        Me.Controls.Add(Me.BrowseSourceButton)
        Me.Controls.Add(Me.SourceBox)
        Me.Controls.Add(Me.ActionBox)
        Me.Controls.Add(Me.DestinationBox)
        Me.Controls.Add(Me.BrowseDestinationButton)
        Me.Controls.Add(Me.TitleHeader)
        Me.Icon = TrayIconFactory.FlagIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me._sizeMode = 1
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = Localizer.Translate("Files And Folders Rule")
        ' New rule: first action, Name option active, schedule disabled, and the OK button
        ' labelled Create.
        If rule Is Nothing Then
            Me.ActionBox.SelectedIndex = 0
            Me.OkButton.Text = Localizer.Translate("&Create")
            Me.NameOption.Checked = True
            Me.PatternBox.Enabled = True
            Me.ScheduleSelector.Enabled = False
        Else
            Me.OkButton.Text = Localizer.Translate("OK")
            ' Secondary holds the destination and Primary holds the source. BuildRule passes them
            ' to MatchRule in the order source, destination.
            Me.DestinationBox.Text = rule.Secondary
            Me.SourceBox.Text = rule.Primary
            Me.ActionBox.SelectedIndex = CInt(rule.Mode)
            Select Case rule.Kind
                Case RuleModes.Name
                    ' Caching the rule's Regex lets AcceptDialog skip recompiling when the user
                    ' leaves the pattern text unchanged.
                    Me._compiledPattern = rule.Pattern
                    Me.PatternBox.Text = Me._compiledPattern.ToString()
                    Me.NameOption.Checked = True
                    Me.PatternBox.Enabled = True
                    Me.ScheduleSelector.Enabled = False
                Case RuleModes.Time
                    Dim startHour As Integer
                    Dim endHour As Integer
                    With rule
                        ' MinValue and MaxValue are seconds and are used only when within 1 to
                        ' 86400. For example, 30600 \ 3600 gives 8, because integer division drops
                        ' the half hour; a value of 0 or above 86400 leaves the hour at 0.
                        If .MinValue > 0 AndAlso .MinValue <= 86400 Then
                            startHour = .MinValue \ 3600
                        End If
                        If .MaxValue > 0 AndAlso .MaxValue <= 86400 Then
                            endHour = .MaxValue \ 3600
                        End If
                        ' If both hours come out 0, SetRange is skipped and the selector keeps the
                        ' 8 to 17 default set above.
                        If startHour <> 0 OrElse endHour <> 0 Then
                            ' For a swapped rule the hours are passed to SetRange in reverse
                            ' order.
                            If .IsSwapped Then
                                Me.ScheduleSelector.SetRange(endHour, startHour)
                            Else
                                Me.ScheduleSelector.SetRange(startHour, endHour)
                            End If
                        End If
                    End With
                    Me.ScheduleOption.Checked = True
                    Me.ScheduleSelector.Enabled = True
                    Me.PatternBox.Enabled = False
                Case RuleModes.Place
                    Me.PlaceOption.Checked = True
                    Me.PatternBox.Enabled = False
                    Me.ScheduleSelector.Enabled = False
                    ' A place rule's Checksum is reused as the place bitmask, and the same value
                    ' drives the checkboxes through SetPlaceChecks.
                    Me._placeFlags = rule.Checksum
                    dialogPlaceTime.SetPlaceChecks(Me.HomePlaceCheck, Me.WorkPlaceCheck, Me.MovingPlaceCheck, Me.RemotePlaceCheck, Me._placeFlags)
            End Select
        End If

        ' For anything except a place rule, the place checkboxes are forced checked and disabled,
        ' the same state PlaceOption_CheckedChanged applies when Place is unchecked.
        ' UpdatePlaceChecks does not run here because _reactToChanges is still False.
        If rule Is Nothing OrElse rule.Kind = RuleModes.Name OrElse rule.Kind = RuleModes.Time Then
            Me.HomePlaceCheck.Enabled = False
            Me.WorkPlaceCheck.Enabled = False
            Me.MovingPlaceCheck.Enabled = False
            Me.RemotePlaceCheck.Enabled = False
            Me.HomePlaceCheck.Checked = True
            Me.WorkPlaceCheck.Checked = True
            Me.MovingPlaceCheck.Checked = True
            Me.RemotePlaceCheck.Checked = True
        End If

        Me.FinalizeLayout(526, 489)

    End Sub

#End Region

#Region " Create Parameters "

    ''' <summary>
    ''' Specifies creation parameters needed by the control.
    ''' </summary>

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' ExStyle gains bit value 8 only when SystemMonitor.OsVersionIndex equals 1; otherwise
            ' the base parameters are returned unchanged.
            Dim p As CreateParams = MyBase.CreateParams
            If SystemMonitor.OsVersionIndex = 1 Then
                p.ExStyle = p.ExStyle Or 8
            End If
            Return p
        End Get
    End Property

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Keeps at least one place checked. Boxes are tested in the order Home, Work, Moving, Remote.
    ''' If the first checked box has another checked box after it, all four are enabled; if it is
    ''' the only one checked, just that box is disabled so it cannot be cleared. For example, with
    ''' only Work checked, Work is disabled; ticking Moving then enables all four again.
    ''' </summary>
    Private Sub UpdatePlaceChecks()
        If Me.HomePlaceCheck.Checked Then
            If Me.WorkPlaceCheck.Checked OrElse Me.MovingPlaceCheck.Checked OrElse Me.RemotePlaceCheck.Checked Then
                Me.HomePlaceCheck.Enabled = True
                Me.WorkPlaceCheck.Enabled = True
                Me.MovingPlaceCheck.Enabled = True
                Me.RemotePlaceCheck.Enabled = True
                Return
            Else
                Me.HomePlaceCheck.Enabled = False
                Return
            End If
        End If
        If Me.WorkPlaceCheck.Checked Then
            If Me.MovingPlaceCheck.Checked OrElse Me.RemotePlaceCheck.Checked Then
                Me.HomePlaceCheck.Enabled = True
                Me.WorkPlaceCheck.Enabled = True
                Me.MovingPlaceCheck.Enabled = True
                Me.RemotePlaceCheck.Enabled = True
                Return
            End If
            Me.WorkPlaceCheck.Enabled = False
            Return
        End If
        If Me.MovingPlaceCheck.Checked Then
            If Me.RemotePlaceCheck.Checked Then
                Me.HomePlaceCheck.Enabled = True
                Me.WorkPlaceCheck.Enabled = True
                Me.MovingPlaceCheck.Enabled = True
                Me.RemotePlaceCheck.Enabled = True
                Return
            End If
            Me.MovingPlaceCheck.Enabled = False
            Return
        End If
        If Me.RemotePlaceCheck.Checked Then
            Me.RemotePlaceCheck.Enabled = False
        End If
    End Sub

    Private Sub PlaceCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _
        RemotePlaceCheck.CheckedChanged, _
        MovingPlaceCheck.CheckedChanged, _
        WorkPlaceCheck.CheckedChanged, _
        HomePlaceCheck.CheckedChanged

        ' UpdatePlaceChecks changes only Enabled. The flag is still cleared, and the Finally
        ' restores it even if an exception is thrown.
        If Me._reactToChanges Then
            Try
                Me._reactToChanges = False
                Me.UpdatePlaceChecks()
            Finally
                Me._reactToChanges = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Validates in order: source, destination, the two paths differing, then the pattern or the
    ''' place bits. The first failure shows a balloon on the offending box and leaves the dialog
    ''' open. Only a full pass sets DialogResult.OK and closes.
    ''' </summary>
    Private Sub AcceptDialog()

        Dim sourcePath As String
        If Me.SourceBox.TextLength = 0 Then
            Me.SourceBox.ShowBalloon(Localizer.Translate("Empty source path"), Localizer.Translate("Source path must not be empty."), 3)
            Exit Sub
        Else
            ' Tested expanded (FileHelper.EM), as BuildRule saves it.
            sourcePath = FileHelper.EM(Me.SourceBox.Text)
            ' A source whose expanded path fails FileHelper.K5 is rejected with the "does not
            ' exist" balloon.
            If Not FileHelper.K5(sourcePath) Then
                Me.SourceBox.ShowBalloon(Localizer.Translate("Source path does not exist"), Localizer.Translate("Source path must point to existing location."), 3)
                Exit Sub
            End If
        End If
        Dim destinationPath As String
        If Me.DestinationBox.TextLength = 0 Then
            Me.DestinationBox.ShowBalloon(Localizer.Translate("Empty destination path"), Localizer.Translate("Destination path must not be empty."), 3)
            Exit Sub
        Else
            destinationPath = FileHelper.EM(Me.DestinationBox.Text)
            If Not FileHelper.K5(destinationPath) Then
                Me.DestinationBox.ShowBalloon(Localizer.Translate("Destination path does not exist"), Localizer.Translate("Destination path must point to existing location."), 3)
                Exit Sub
            End If
            ' The expanded paths are compared with String.Equals, an exact ordinal match, so paths
            ' that differ only in case or a trailing separator pass this check.
            If destinationPath.Equals(sourcePath) Then
                Me.DestinationBox.ShowBalloon(Localizer.Translate("Paths have to be different"), Localizer.Translate("Monitored and destination paths have to be different."), 3)
                Exit Sub
            End If
        End If

        If Me.NameOption.Checked Then

            Dim t As String = Me.PatternBox.Text
            If t Is Nothing OrElse t.Length = 0 Then
                Me.PatternBox.ShowBalloon(Localizer.Translate("Empty pattern"), Localizer.Translate("Regular expression pattern must not be empty."), 3)
                Exit Sub
            End If

            ' The pattern is compiled only when no Regex is cached yet or the text differs from
            ' the cached pattern's string.
            If Me._compiledPattern Is Nothing OrElse Not t.Equals(Me._compiledPattern.ToString()) Then

                Try
                    Dim compiled As New Regex(t, RegexOptions.None)
                    Me._compiledPattern = compiled
                Catch
                    Me.PatternBox.ShowBalloon(Localizer.Translate("Invalid pattern"), Localizer.Translate("Invalid regular expression pattern."), 3)
                    Exit Sub
                End Try

            End If

        Else

            ' This branch runs for both the Schedule and Place options, though BuildRule uses the
            ' flags only for Place. The base 225 is ORed with one bit per checked box; for
            ' example, Home and Remote give 225 Or 2 Or 16 = 243, and all four give 255.
            Me._placeFlags = 225

            If Me.HomePlaceCheck.Checked Then
                Me._placeFlags = CByte(Me._placeFlags Or 2)
            End If

            If Me.WorkPlaceCheck.Checked Then
                Me._placeFlags = CByte(Me._placeFlags Or 4)
            End If

            If Me.MovingPlaceCheck.Checked Then
                Me._placeFlags = CByte(Me._placeFlags Or 8)
            End If

            If Me.RemotePlaceCheck.Checked Then
                Me._placeFlags = CByte(Me._placeFlags Or 16)
            End If

        End If

        ' Setting DialogResult before Close makes a ShowDialog caller receive OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' Opens the folder browser at the expanded current source path. The choice is accepted only if
    ''' it differs from the destination box text and passes FileHelper.K5.
    ''' </summary>
    Private Sub BrowseSourceButton_Click(ByVal s As Object, ByVal e As EventArgs) Handles BrowseSourceButton.Click
        Dim browser As New dialogFolderBrowse()
        browser.Description = Localizer.Translate("Select folder to be monitored.")
        Dim k As String = Me.SourceBox.Text
        If k IsNot Nothing AndAlso k.Length > 0 Then
            browser.SelectedPath = FileHelper.EM(k)
        End If
        If browser.ShowDialog(Me._handle) = DialogResult.OK Then
            k = browser.SelectedPath
            ' The comparison uses the destination box's raw text, not its expanded form as
            ' AcceptDialog does.
            If Not k.Equals(Me.DestinationBox.Text) Then
                If FileHelper.K5(k) Then
                    Me.SourceBox.Text = k
                End If
            Else
                Me.SourceBox.ShowBalloon(Localizer.Translate("Paths have to be different"), Localizer.Translate("Monitored and destination paths have to be different."), 3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the source browse handler. The selected folder must differ from the source box
    ''' text and pass FileHelper.K5 before it replaces the destination text.
    ''' </summary>
    Private Sub BrowseDestinationButton_Click(ByVal s As Object, ByVal e As EventArgs) Handles BrowseDestinationButton.Click
        Dim browser As New dialogFolderBrowse()
        browser.Description = Localizer.Translate("Select destination folder.")
        Dim k As String = Me.DestinationBox.Text
        If k IsNot Nothing AndAlso k.Length > 0 Then
            browser.SelectedPath = FileHelper.EM(k)
        End If
        If browser.ShowDialog(Me._handle) = DialogResult.OK Then
            k = browser.SelectedPath
            If k.Equals(Me.SourceBox.Text) Then
                Me.DestinationBox.ShowBalloon(Localizer.Translate("Paths have to be different"), Localizer.Translate("Monitored and destination paths have to be different."), 3)
            ElseIf FileHelper.K5(k) Then
                Me.DestinationBox.Text = k
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables the hour selector only while the Schedule option is checked. Unchecking it when
    ''' another option is chosen disables the selector again.
    ''' </summary>
    Private Sub ScheduleOption_CheckedChanged(ByVal s As Object, ByVal e As EventArgs) Handles ScheduleOption.CheckedChanged
        If Me._reactToChanges Then
            Try
                Me._reactToChanges = False
                Me.ScheduleSelector.Enabled = Me.ScheduleOption.Checked
            Finally
                Me._reactToChanges = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Ties PatternBox's Enabled state to the Name option in the same way the Schedule handler ties
    ''' the selector to its option.
    ''' </summary>
    Private Sub NameOption_CheckedChanged(ByVal s As Object, ByVal e As EventArgs) Handles NameOption.CheckedChanged
        If Me._reactToChanges Then
            Try
                Me._reactToChanges = False
                Me.PatternBox.Enabled = Me.NameOption.Checked
            Finally
                Me._reactToChanges = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checking Place restores the checkboxes from the current _placeFlags. Unchecking it resets
    ''' all four to checked and disabled, and because _reactToChanges is False, UpdatePlaceChecks
    ''' does not run for those changes.
    ''' </summary>
    Private Sub PlaceOption_CheckedChanged(ByVal s As Object, ByVal e As EventArgs) Handles PlaceOption.CheckedChanged
        If Me._reactToChanges Then
            Try
                Me._reactToChanges = False
                If Me.PlaceOption.Checked Then
                    dialogPlaceTime.SetPlaceChecks(Me.HomePlaceCheck, Me.WorkPlaceCheck, Me.MovingPlaceCheck, Me.RemotePlaceCheck, Me._placeFlags)
                Else
                    Me.HomePlaceCheck.Enabled = False
                    Me.WorkPlaceCheck.Enabled = False
                    Me.MovingPlaceCheck.Enabled = False
                    Me.RemotePlaceCheck.Enabled = False
                    Me.HomePlaceCheck.Checked = True
                    Me.WorkPlaceCheck.Checked = True
                    Me.MovingPlaceCheck.Checked = True
                    Me.RemotePlaceCheck.Checked = True
                End If
            Finally
                Me._reactToChanges = True
            End Try
        End If
    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Shared by the Cancel button and by Escape, so both close the dialog with a Cancel result.
    ''' </summary>
    Private Sub CancelDialog()
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub CancelDialogButton_Click(ByVal s As Object, ByVal e As EventArgs) Handles CancelDialogButton.Click
        Me.CancelDialog()
    End Sub

    Private Sub OkButton_Click(ByVal s As Object, ByVal e As EventArgs) Handles OkButton.Click
        Me.AcceptDialog()
    End Sub

    ''' <summary>
    ''' Every input accepts on Enter and cancels on Escape. SuppressKeyPress stops the key from also
    ''' reaching the control.
    ''' </summary>
    Private Sub Input_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles _
        PatternBox.KeyDown, _
        SourceBox.KeyDown, _
        ActionBox.KeyDown, _
        DestinationBox.KeyDown, _
        PlaceOption.KeyDown, _
        HomePlaceCheck.KeyDown, _
        WorkPlaceCheck.KeyDown, _
        MovingPlaceCheck.KeyDown, _
        RemotePlaceCheck.KeyDown, _
        ScheduleSelector.KeyDown, _
        ScheduleOption.KeyDown, _
        NameOption.KeyDown

        ' Masking with Keys.KeyCode strips modifiers, so Shift+Enter or Ctrl+Escape act the same
        ' as the plain keys.
        Select Case (e.KeyData And Keys.KeyCode)
            Case Keys.Enter
                e.SuppressKeyPress = True
                Me.AcceptDialog()
            Case Keys.Escape
                e.SuppressKeyPress = True
                Me.CancelDialog()
        End Select

    End Sub

    ''' <summary>
    ''' The Cancel button reacts only to Escape here; Enter is not mapped to AcceptDialog on this
    ''' button.
    ''' </summary>
    Private Sub CancelDialogButton_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles CancelDialogButton.KeyDown
        Select Case (e.KeyData And Keys.KeyCode)
            Case Keys.Escape
                e.SuppressKeyPress = True
                Me.CancelDialog()
        End Select
    End Sub

#End Region

End Class

#End Region
