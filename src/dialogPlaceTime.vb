' Edits when and where one item, keyed by the id passed to the constructor, is shown: four place
' flags, an optional hour range and an optional window-title regular expression. OnLoadCore reads
' the cached record for that id while holding a lock on AppConfig.ImageInfoCache, and pushes it
' into the controls through ApplyRecord, which also keeps the loaded values in fields.
' SaveSettings compares the controls with those fields and writes or removes database keys for the
' parts that changed. It then updates the cached record under the same lock and sets DialogResult
' to Yes, No or Cancel before closing. The _ready flag, first set in OnShown, keeps the
' CheckedChanged handlers from acting during loading and from re-entering.
Imports System.Threading
Partial Friend NotInheritable Class dialogPlaceTime
#Region "Fields"
    ''' <summary>
    ''' Key suffix for the "matches_", "timefrom_", "timeto_" and "place_" database entries and the
    ''' lookup key into AppConfig.ImageInfoCache.
    ''' </summary>
    Private _id As String
    ''' <summary>
    ''' Last pattern text loaded or attempted; SaveSettings builds a new Regex only when the box
    ''' text differs from it.
    ''' </summary>
    Private _pattern As String
    ''' <summary>
    ''' False until the first OnShown, so the CheckedChanged handlers ignore the Checked changes
    ''' made by ApplyRecord; also cleared briefly by those handlers to block re-entry.
    ''' </summary>
    Private _ready As Boolean
    Private _usePattern As Boolean
    Private _useSchedule As Boolean
    ''' <summary>
    ''' Stays True after a failed Regex build, so saving the same text again shows the error balloon
    ''' without retrying the build.
    ''' </summary>
    Private _patternInvalid As Boolean
    ''' <summary>
    ''' Hours as loaded or last saved; SaveSettings writes the schedule only when the selector
    ''' differs from them.
    ''' </summary>
    Private _fromHour As Int32
    Private _toHour As Int32
    ''' <summary>
    ''' Place bit mask as loaded, compared with the mask rebuilt from the checks in SaveSettings.
    ''' </summary>
    Private _places As Byte
#End Region

#Region "Methods"
    ''' <summary>
    ''' Checks the box when its bit is set, and disables it when that bit is the only one of the
    ''' four place bits (mask 30 = 2+4+8+16). For example places 4 gives 4 And 30 = 4, so the Work
    ''' box is checked and disabled; places 6 leaves both boxes enabled.
    ''' </summary>
    Private Shared Sub SetPlaceCheck(ByVal check As CheckBox, ByVal places As Byte, ByVal flag As Byte)

        If (places And flag) = flag Then
            check.Checked = True
            check.Enabled = (places And 30) <> flag
        Else
            check.Checked = False
            check.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Bits 2, 4, 8 and 16 map to Home, Work, Moving and Remote; the same values are OR-ed back in
    ''' SaveSettings.
    ''' </summary>
    Friend Shared Sub SetPlaceChecks(ByVal homeCheck As CheckBox, ByVal workCheck As CheckBox, ByVal movingCheck As CheckBox, ByVal remoteCheck As CheckBox, ByVal places As Byte)

        SetPlaceCheck(homeCheck, places, 2)
        SetPlaceCheck(workCheck, places, 4)
        SetPlaceCheck(movingCheck, places, 8)
        SetPlaceCheck(remoteCheck, places, 16)

    End Sub
    ''' <summary>
    ''' Runs before _ready is set, so setting Checked here raises no handler work; that is why the
    ''' pattern box and time selector are enabled directly. The pattern is read only when usePattern
    ''' is True.
    ''' </summary>
    Private Sub ApplyRecord(ByVal usePattern As Boolean, ByRef pattern As System.Text.RegularExpressions.Regex, ByVal places As Byte, ByVal useSchedule As Boolean, ByVal startHour As Int32, ByVal endHour As Int32, ByVal swapped As Boolean)

        If usePattern Then
            Me._usePattern = True
            Me.WindowTitleCheck.Checked = True
            Me._pattern = pattern.ToString()
            Me.PatternBox.Text = Me._pattern
            Me.WindowTitleCheck.Enabled = True
            Me.PatternBox.Enabled = True
        End If

        If useSchedule Then
            ' When swapped is True the two hours are exchanged before being stored, so _fromHour
            ' and _toHour hold the order the selector is given.
            If swapped Then
                Me._fromHour = endHour
                Me._toHour = startHour
            Else
                Me._fromHour = startHour
                Me._toHour = endHour
            End If
            Me._useSchedule = True
            Me.HourlyCheck.Checked = True
            With Me.TimeSpanSelector
                .Enabled = True
                .SetRange(Me._fromHour, Me._toHour)
            End With
        End If

        ' Stored so SaveSettings can tell whether the place checks were changed.
        Me._places = places

        SetPlaceChecks(Me.HomePlaceCheck, Me.WorkPlaceCheck, Me.MovingPlaceCheck, Me.RemotePlaceCheck, Me._places)

    End Sub
#End Region

#Region "Overrides"
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get

            Dim pms As CreateParams = MyBase.CreateParams
            ' &H8 is the Win32 WS_EX_TOPMOST extended style, added only when OsVersionIndex is 1.
            If SystemMonitor.OsVersionIndex = 1 Then pms.ExStyle = (pms.ExStyle Or &H8)
            Return pms

        End Get
    End Property
    Protected Overrides Sub OnLoadCore(ByVal e As EventArgs)

        MyBase.OnLoadCore(e)

        ' The same lock is taken in SaveSettings, so the record is not read here while it is being
        ' updated there.
        Monitor.Enter(AppConfig.ImageInfoCache)

        Try

            Dim record As PlaceRecord
            ' With no cached record the constructor defaults remain: pattern and schedule off,
            ' selector range 7 to 18 and all place boxes unchecked.
            If AppConfig.ImageInfoCache.TryGetValue(Me._id, record) Then
                Me.ApplyRecord(record.U3, record.zr, record.EP, record.JA, record.KS, record.KN, record.C0J)
            End If

        Catch

        Finally
            Monitor.Exit(AppConfig.ImageInfoCache)
        End Try

    End Sub
    Protected Overrides Sub OnShown(ByVal e As EventArgs)

        MyBase.OnShown(e)

        ' Only the first Show sets _ready and moves focus to Cancel; later Shown events change
        ' nothing.
        If Not Me._ready Then
            Me._ready = True
            Me.CancelButton.Focus()
        End If

    End Sub
#End Region

#Region "Constructor"
    Public Sub New(ByVal id As String)

        ' The id is only stored here; the record is read later in OnLoadCore.
        Me._id = id

        Me.HourlyCheck = New CheckBox()
        Me.OkButton = New Button()
        Me.CancelButton = New Button()
        Me.WindowTitleCheck = New CheckBox()
        Me.HomePlaceCheck = New CheckBox()
        Me.WorkPlaceCheck = New CheckBox()
        Me.MovingPlaceCheck = New CheckBox()
        Me.RemotePlaceCheck = New CheckBox()
        Me.PlaceGroup = New AldaRix.Controls.GroupBox()
        Me.actionsList = New AldaRix.Controls.ActionsList()
        Me.TimeSpanSelector = New AldaRix.Controls.HourspanSelector()
        Me.headerLabel = New AldaRix.Controls.HeaderLabel()
        Me.PatternBox = New AldaRix.Controls.TextBoxes.ComboBox()
        Me.PlaceGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'HourlyCheck
        '
        Me.HourlyCheck.AutoSize = True
        Me.HourlyCheck.Location = ScaledForm.ScalePoint(12, 172)
        Me.HourlyCheck.TabIndex = 8
        Me.HourlyCheck.UseMnemonic = True
        Me.HourlyCheck.Text = Localizer.Translate("Hourly &schedule")
        Me.HourlyCheck.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Dim buttonSize As Size = ScaledForm.ScaleSize(75, 23)
        Me.OkButton.Location = ScaledForm.ScalePoint(356, 11)
        Me.OkButton.Size = buttonSize
        Me.OkButton.TabIndex = 12
        Me.OkButton.Text = Localizer.Translate("OK")
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Location = ScaledForm.ScalePoint(437, 11)
        Me.CancelButton.Size = buttonSize
        Me.CancelButton.TabIndex = 13
        Me.CancelButton.Text = Localizer.Translate("Cancel")
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'WindowTitleCheck
        '
        Me.WindowTitleCheck.AutoSize = True
        Me.WindowTitleCheck.Location = ScaledForm.ScalePoint(12, 306)
        Me.WindowTitleCheck.TabIndex = 10
        Me.WindowTitleCheck.UseMnemonic = True
        Me.WindowTitleCheck.Text = Localizer.Translate("Foreground window &title")
        Me.WindowTitleCheck.UseVisualStyleBackColor = True
        '
        'HomePlaceCheck
        '
        Me.HomePlaceCheck.AutoSize = True
        Me.HomePlaceCheck.Location = ScaledForm.ScalePoint(10, 19)
        Me.HomePlaceCheck.TabIndex = 4
        Me.HomePlaceCheck.UseMnemonic = True
        Me.HomePlaceCheck.Text = Localizer.Translate("&Home")
        Me.HomePlaceCheck.UseVisualStyleBackColor = True
        '
        'WorkPlaceCheck
        '
        Me.WorkPlaceCheck.AutoSize = True
        Me.WorkPlaceCheck.Location = ScaledForm.ScalePoint(10, 42)
        Me.WorkPlaceCheck.TabIndex = 5
        Me.WorkPlaceCheck.UseMnemonic = True
        Me.WorkPlaceCheck.Text = Localizer.Translate("&Work")
        Me.WorkPlaceCheck.UseVisualStyleBackColor = True
        '
        'MovingPlaceCheck
        '
        Me.MovingPlaceCheck.AutoSize = True
        Me.MovingPlaceCheck.Location = ScaledForm.ScalePoint(10, 65)
        Me.MovingPlaceCheck.Size = ScaledForm.ScaleSize(87, 17)
        Me.MovingPlaceCheck.TabIndex = 6
        Me.MovingPlaceCheck.UseMnemonic = True
        Me.MovingPlaceCheck.Text = Localizer.Translate("On the &move")
        Me.MovingPlaceCheck.UseVisualStyleBackColor = True
        '
        'RemotePlaceCheck
        '
        Me.RemotePlaceCheck.AutoSize = True
        Me.RemotePlaceCheck.Location = ScaledForm.ScalePoint(10, 88)
        Me.RemotePlaceCheck.Size = ScaledForm.ScaleSize(87, 17)
        Me.RemotePlaceCheck.TabIndex = 7
        Me.RemotePlaceCheck.UseMnemonic = True
        Me.RemotePlaceCheck.Text = Localizer.Translate("&Remote session")
        Me.RemotePlaceCheck.UseVisualStyleBackColor = True
        '
        'PlaceGroup
        '
        Me.PlaceGroup.Controls.Add(Me.HomePlaceCheck)
        Me.PlaceGroup.Controls.Add(Me.MovingPlaceCheck)
        Me.PlaceGroup.Controls.Add(Me.WorkPlaceCheck)
        Me.PlaceGroup.Controls.Add(Me.RemotePlaceCheck)
        Me.PlaceGroup.Location = ScaledForm.ScalePoint(12, 52)
        Me.PlaceGroup.Size = ScaledForm.ScaleSize(499, 112)
        Me.PlaceGroup.TabIndex = 101
        Me.PlaceGroup.TabStop = False
        Me.PlaceGroup.Text = Localizer.Translate("Place")
        '
        'PatternBox
        '
        Me.PatternBox.Items.AddRange(New Object() {"- " & Localizer.Translate("Application Name") & "$", "^" & Localizer.Translate("Pictures") & "$", "^" & Localizer.Translate("Downloads") & "$"})
        Me.PatternBox.Enabled = False
        Me.PatternBox.Location = ScaledForm.ScalePoint(31, 329)
        ' Limits how long a typed pattern can be; the listed items are sample patterns the user
        ' can pick and edit.
        Me.PatternBox.MaxLength = 145
        Me.PatternBox.Cue = Localizer.Translate("Regular expression pattern matched against foreground window title.")
        Me.PatternBox.Size = ScaledForm.ScaleSize(481, 21)
        Me.PatternBox.TabIndex = 11
        '
        'actionsList
        '
        Me.actionsList.Dock = DockStyle.Bottom
        Me.actionsList.Size = ScaledForm.ScaleSize(522, 42)
        Me.actionsList.TabIndex = 100
        Me.actionsList.TabStop = False
        Me.actionsList.Controls.Add(Me.OkButton)
        Me.actionsList.Controls.Add(Me.CancelButton)
        '
        'TimeSpanSelector
        '
        Me.TimeSpanSelector.Enabled = False
        Me.TimeSpanSelector.Location = ScaledForm.ScalePoint(31, 195)
        Me.TimeSpanSelector.Size = ScaledForm.ScaleSize(480, 100)
        Me.TimeSpanSelector.TabIndex = 8
        ' Default hour range shown until ApplyRecord sets a stored one.
        Me.TimeSpanSelector.SetRange(7, 18)
        '
        'headerLabel
        '
        Me.headerLabel.Dock = DockStyle.Top
        Me.headerLabel.Size = ScaledForm.ScaleSize(522, 45)
        Me.headerLabel.TabIndex = 105
        Me.headerLabel.TabStop = False
        Me.headerLabel.Text = Localizer.Translate("Choose when and where container is displayed")
        '
        'dialogPlaceTime
        '
        Me.Controls.Add(Me.PlaceGroup)
        Me.Controls.Add(Me.WindowTitleCheck)
        Me.Controls.Add(Me.PatternBox)
        Me.Controls.Add(Me.HourlyCheck)
        Me.Controls.Add(Me.actionsList)
        Me.Controls.Add(Me.TimeSpanSelector)
        Me.Controls.Add(Me.headerLabel)
        Me.Icon = TrayIconFactory.DiscIcon
        Me._sizeMode = 1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = SystemColors.Window
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = Localizer.Translate("Display Properties")
        Me.PlaceGroup.ResumeLayout(False)
        Me.PlaceGroup.PerformLayout()
        ' Final size passed here is the unscaled client layout of 522 by 402 that the Scale calls
        ' above are based on.
        Me.FinalizeLayout(522, 402)
    End Sub
#End Region

#Region "Event Handlers"
#Region "Private"
    ''' <summary>
    ''' Every path that passes validation ends with Close, including when a step throws. The two
    ''' early Exit Sub returns for an empty or invalid pattern skip Close, so the dialog stays open
    ''' for correction.
    ''' </summary>
    Private Sub SaveSettings()

        Try

            Dim placeChanged As Boolean
            Dim pattern As System.Text.RegularExpressions.Regex
            Dim patternChanged As Boolean
            Dim changed As Boolean
            Dim scheduleChanged As Boolean
            Dim record As PlaceRecord

            Dim db As lib_database = AppConfig.Database

            If Me.WindowTitleCheck.Checked Then

                ' Cast to the WinForms ComboBox so the base Text property is read.
                Dim patternText As String = DirectCast(Me.PatternBox, System.Windows.Forms.ComboBox).Text
                If patternText Is Nothing OrElse (patternText.Length = 0) Then
                    Me.PatternBox.ShowBalloon(Localizer.Translate("Empty pattern"), Localizer.Translate("Regular expression pattern must not be empty."), 3)
                    Exit Sub
                ElseIf Not String.Equals(patternText, Me._pattern) Then

                    Try

                        ' _pattern is set before the Regex is built, so a failed text is
                        ' remembered together with _patternInvalid.
                        Me._pattern = patternText
                        pattern = New System.Text.RegularExpressions.Regex(patternText, System.Text.RegularExpressions.RegexOptions.None)
                        changed = True
                        patternChanged = True
                        Me._usePattern = True
                        Me._patternInvalid = False

                    Catch
                        Me._patternInvalid = True
                    End Try
                End If

                If Me._patternInvalid Then
                    Me.PatternBox.ShowBalloon(Localizer.Translate("Invalid pattern"), Localizer.Translate("Invalid regular expression pattern."), 3)
                    Exit Sub
                End If

                If patternChanged Then db.SetValue(Of System.Text.RegularExpressions.Regex)("matches_" & Me._id, pattern)

            ElseIf Me._usePattern Then
                Me._usePattern = False
                patternChanged = True
                changed = True
                db.Remove("matches_" & Me._id)
            End If

            If Me.HourlyCheck.Checked Then

                ' A checked box alone is not a change; only hours that differ from the loaded ones
                ' are written.
                If (Me._fromHour <> Me.TimeSpanSelector.StartHour) OrElse (Me._toHour <> Me.TimeSpanSelector.EndHour) Then
                    Me._useSchedule = True
                    changed = True
                    scheduleChanged = True
                    db.SetValue(Of Int32)("timefrom_" & Me._id, Me.TimeSpanSelector.StartHour)
                    db.SetValue(Of Int32)("timeto_" & Me._id, Me.TimeSpanSelector.EndHour)
                End If

            ElseIf Me._useSchedule Then
                Me._useSchedule = False
                scheduleChanged = True
                changed = True
                db.Remove("timefrom_" & Me._id)
                db.Remove("timeto_" & Me._id)
            End If

            ' 225 has every bit outside the four place bits set, so checking all four gives 225 Or
            ' 30 = 255; Home and Work alone give 231.
            Dim places As Byte = 225

            If Me.HomePlaceCheck.Checked Then places = (places Or 2)
            If Me.WorkPlaceCheck.Checked Then places = (places Or 4)
            If Me.MovingPlaceCheck.Checked Then places = (places Or 8)
            If Me.RemotePlaceCheck.Checked Then places = (places Or 16)

            If places <> Me._places Then
                changed = True
                placeChanged = True
                ' A full mask of 255 is not stored; removing the key stands for all places.
                If places = 255 Then
                    db.Remove("place_" & Me._id)
                Else
                    db.SetValue(Of Byte)("place_" & Me._id, places)
                End If
            End If

            If changed Then

                ' When nothing restricts the item and the mask is full, the place key is removed
                ' even if the places themselves did not change.
                If Not (placeChanged OrElse Me._useSchedule OrElse Me._usePattern) AndAlso places = 255 Then db.Remove("place_" & Me._id)

                Monitor.Enter(AppConfig.ImageInfoCache)

                Try

                    ' The cached record is changed only if one exists for the id; the database
                    ' writes above happen either way.
                    If AppConfig.ImageInfoCache.TryGetValue(Me._id, record) Then

                        If placeChanged Then record.EP = places

                        If scheduleChanged Then
                            If Me._useSchedule Then
                                ' With the schedule on, the selector's current hours are passed to
                                ' the record; turning it off sets JA to False.
                                record.PK(Me.TimeSpanSelector.StartHour, Me.TimeSpanSelector.EndHour)
                            Else
                                record.JA = False
                            End If
                        End If

                        If patternChanged Then
                            ' When the pattern is on, the Regex built above is stored on the
                            ' record; turning it off clears the Regex and the flag only if the
                            ' flag was set.
                            If Me._usePattern Then
                                record.zr = pattern
                                record.U3 = True
                            ElseIf record.U3 Then
                                record.zr = Nothing
                                record.U3 = False
                            End If
                        End If

                    End If

                Finally
                    Monitor.Exit(AppConfig.ImageInfoCache)
                End Try

                ' No means no pattern, no schedule and all four places; Yes means some restriction
                ' remains; Cancel below means nothing changed.
                Me.DialogResult = If(Not Me._usePattern AndAlso Not Me._useSchedule AndAlso places = 255, Windows.Forms.DialogResult.No, Windows.Forms.DialogResult.Yes)
            Else
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If

            db = Nothing

        Catch

        End Try

        Me.Close()

    End Sub
    Private Sub CancelButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CancelButton.KeyDown

        ' KeyCode strips modifier bits, so Escape closes the dialog even with Shift or Ctrl held.
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then
            e.SuppressKeyPress = True
            Me.Close()
        End If

    End Sub
    ''' <summary>
    ''' Shared by every input control: Escape closes without saving and Enter saves, and both
    ''' suppress the key press so the control does not act on it too.
    ''' </summary>
    Private Sub Control_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles HourlyCheck.KeyDown, OkButton.KeyDown, TimeSpanSelector.KeyDown, PatternBox.KeyDown, WindowTitleCheck.KeyDown, HomePlaceCheck.KeyDown, WorkPlaceCheck.KeyDown, MovingPlaceCheck.KeyDown, RemotePlaceCheck.KeyDown, PlaceGroup.KeyDown

        Dim key As Keys = (e.KeyData And Keys.KeyCode)
        If key = Keys.Escape Then
            e.SuppressKeyPress = True
            Me.Close()
        ElseIf key = Keys.Enter Then
            e.SuppressKeyPress = True
            Me.SaveSettings()
        End If

    End Sub
    Private Sub HourlyCheck_CheckedChanged() Handles HourlyCheck.CheckedChanged

        ' _ready is cleared while the selector is enabled or disabled and restored in Finally, so
        ' an event raised meanwhile is ignored.
        If Me._ready Then
            Me._ready = False

            Try
                Me.TimeSpanSelector.Enabled = Me.HourlyCheck.Checked
            Finally
                Me._ready = True
            End Try

        End If

    End Sub
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click

        Me.SaveSettings()

    End Sub
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click

        Me.Close()

    End Sub
    Private Sub WindowTitleCheck_CheckedChanged() Handles WindowTitleCheck.CheckedChanged

        If Me._ready Then

            Try
                Me._ready = False
                ' The pattern box follows the check; its text is kept so turning the check back on
                ' shows the previous pattern.
                Me.PatternBox.Enabled = Me.WindowTitleCheck.Checked
            Finally
                Me._ready = True
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Keeps at least one place checked: when two or more boxes are checked all four are enabled;
    ''' when only one is checked that box alone is disabled. For example Work and Moving checked
    ''' enables all, while Remote alone disables Remote. With none checked no branch runs.
    ''' </summary>
    Private Sub UpdatePlaceChecks()

        If Me.HomePlaceCheck.Checked Then

            ' Home is checked here, so any second checked box means more than one place.
            If (Me.WorkPlaceCheck.Checked OrElse Me.MovingPlaceCheck.Checked OrElse Me.RemotePlaceCheck.Checked) Then
                Me.HomePlaceCheck.Enabled = True
                Me.WorkPlaceCheck.Enabled = True
                Me.MovingPlaceCheck.Enabled = True
                Me.RemotePlaceCheck.Enabled = True
            Else
                Me.HomePlaceCheck.Enabled = False
            End If

        ElseIf Me.WorkPlaceCheck.Checked Then

            ' Home is unchecked here, so only Moving and Remote can be a second place beside Work.
            If Me.MovingPlaceCheck.Checked OrElse Me.RemotePlaceCheck.Checked Then
                Me.HomePlaceCheck.Enabled = True
                Me.WorkPlaceCheck.Enabled = True
                Me.MovingPlaceCheck.Enabled = True
                Me.RemotePlaceCheck.Enabled = True
            Else
                Me.WorkPlaceCheck.Enabled = False
            End If

        ElseIf Me.MovingPlaceCheck.Checked Then

            ' Only Remote remains as a possible second place beside Moving.
            If Me.RemotePlaceCheck.Checked Then
                Me.HomePlaceCheck.Enabled = True
                Me.WorkPlaceCheck.Enabled = True
                Me.MovingPlaceCheck.Enabled = True
                Me.RemotePlaceCheck.Enabled = True
            Else
                Me.MovingPlaceCheck.Enabled = False
            End If
        ElseIf Me.RemotePlaceCheck.Checked Then
            ' Remote is the only checked box, so it is disabled to keep it from being unchecked.
            Me.RemotePlaceCheck.Enabled = False
        End If

    End Sub
    Private Sub PlaceCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles HomePlaceCheck.CheckedChanged, WorkPlaceCheck.CheckedChanged, MovingPlaceCheck.CheckedChanged, RemotePlaceCheck.CheckedChanged

        ' Ignored before OnShown, so loading the record does not change Enabled states that
        ' SetPlaceChecks already set.
        If Me._ready Then

            Try
                Me._ready = False
                Me.UpdatePlaceChecks()
            Finally
                Me._ready = True
            End Try

        End If

    End Sub
#End Region
#End Region

End Class
