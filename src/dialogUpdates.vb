''' <summary>
''' Lets the user choose how update checks run (never, from the default source, or from a custom
''' pair of version and download addresses), along with the check interval, retry delay and
''' auto-apply option. LoadSettings runs on first show and reads stored values from
''' AppConfig.Database into the saved* fields and the controls. It sets isLoaded only at the end, so
''' events raised while the form is filled are ignored. After that each control handler updates its
''' current value and a *Changed flag against the saved value, then calls UpdateOkState, which
''' enables OK only when something new can be saved. SaveSettings writes the changed values and the
''' mode, then closes with OK, but a rejected custom address stops it and leaves the dialog open.
''' </summary>
Friend Class dialogUpdates
    ''' <summary>
    ''' The saved* fields keep what was read at load time, and their unprefixed twins follow the
    ''' controls. The two length fields track the text boxes even when the matching URL field still
    ''' holds its last text of six or more characters.
    ''' </summary>
    Private savedMode, currentMode, versionUrlLength, downloadUrlLength, savedIntervalIndex, savedRetryIndex, _
        selectedIntervalIndex, selectedRetryIndex As Integer
    Private savedVersionUrl, savedDownloadUrl, versionUrl, downloadUrl As String
    ''' <summary>
    ''' okDisabled is kept as the inverse of OkButton.Enabled, so the button is only touched when
    ''' that state flips.
    ''' </summary>
    Private isLoaded, savedPrivacyAccepted, savedAutoApply, hasSavedSettings, okDisabled, intervalChanged, retryChanged, _
        autoApplyChanged, autoApply, privacyAccepted, settingsFound, versionUrlChanged, downloadUrlChanged As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub LoadSettings()
        Dim db As lib_database = AppConfig.Database
        ' With a stored mode, OK starts disabled because nothing has changed yet. Without one,
        ' currentMode stays 0 and OK stays enabled, so a first-time user can confirm Never check
        ' at once.
        If db.TryGetValue("uce", savedMode) Then
            currentMode = savedMode : okDisabled = True : settingsFound = True : OkButton.Enabled = False
            If db.GetOrDefault("ucc", False) Then
                savedPrivacyAccepted = True : privacyAccepted = True : PrivacyAcceptCheck.Checked = True
            End If
            ' Mode 0 leaves the Select and falls into the Never-check setup below. Mode 1 keeps
            ' the address boxes enabled. Mode 2 only disables the addresses and keeps the advanced
            ' group enabled.
            Select Case savedMode
                Case 0
                Case 1
                    CustomSourceOption.Checked = True : PrivacyLink.Enabled = False : PrivacyAcceptCheck.Enabled = False
                    GoTo loadAddresses
                Case 2
                    DefaultUpdateOption.Checked = True
                    GoTo disableAddresses
                ' An unknown stored mode checks no option button and leaves every control enabled.
                Case Else
                    GoTo loadAddresses
            End Select
        End If
        ' Reached only when there is no stored mode or when the stored mode is 0.
        NeverCheckOption.Checked = True : PrivacyLink.Enabled = False
        PrivacyAcceptCheck.Enabled = False : AdvancedGroup.Enabled = False
disableAddresses:
        VersionUrlBox.Enabled = False : DownloadUrlBox.Enabled = False
        VersionUrlLabel.Enabled = False : DownloadUrlLabel.Enabled = False
loadAddresses:
        If db.TryGetValue("uca", savedVersionUrl) Then
            VersionUrlBox.Text = savedVersionUrl : versionUrl = savedVersionUrl : versionUrlLength = savedVersionUrl.Length
        End If
        If db.TryGetValue("ucb", savedDownloadUrl) Then
            DownloadUrlBox.Text = savedDownloadUrl : downloadUrl = savedDownloadUrl : downloadUrlLength = savedDownloadUrl.Length
        End If
        If db.GetOrDefault("auu", False) Then
            savedAutoApply = True : AutoApplyCheck.Checked = True
        End If
        ' The stored value is bucketed onto the four list entries. For example, 1000000000000 is
        ' above 864000000000 and at most 2592000000000, so it gives index 1. SaveSettings writes
        ' back the upper bound of each bucket, so a saved choice reloads as the same index.
        Dim ticks As ULong = db.GetOrDefault("ucy", 2592000000000UL)
        If ticks <= 864000000000UL Then
            savedIntervalIndex = 0
        ElseIf ticks <= 2592000000000UL Then
            savedIntervalIndex = 1
        ElseIf ticks <= 6048000000000UL Then
            savedIntervalIndex = 2
        Else
            savedIntervalIndex = 3
        End If
        ' The retry delays are the 6 and 12 hours the list offers (216000000000 and 432000000000
        ' ticks).
        ticks = db.GetOrDefault("ucu", 216000000000UL)
        If ticks <= 216000000000UL Then
            savedRetryIndex = 0
        Else
            savedRetryIndex = 1
        End If
        db = Nothing
        ' The combo indices are set while isLoaded is still False, so their handlers do not flag a
        ' change.
        CheckIntervalCombo.SelectedIndex = savedIntervalIndex : RetryCombo.SelectedIndex = savedRetryIndex : CancelButton.Focus()
        isLoaded = True : hasSavedSettings = settingsFound
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        ' isLoaded keeps a second show from reloading and overwriting unsaved edits.
        MyBase.OnShown(e) : If Not isLoaded Then LoadSettings()
    End Sub

    Private Shared Function ValidateAddress(length As Integer, address As String, box As Global.AldaRix.Controls.TextBoxes.TextBox) As Boolean
        Dim colon As Integer = address.IndexOf(":"c, 0, 6)
        If colon >= 0 Then
            If (colon + 3) < length Then
                If address.Chars(colon + 1) = "/"c AndAlso address.Chars(colon + 2) = "/"c Then
                    Select Case GraphicsResources.InvariantTextInfo.ToUpper(address.Substring(0, colon))
                        Case "HTTP", "HTTPS", "FTP", "FTPS" : Return True
                        Case Else : box.ShowBalloon(Localizer.Translate("Not supported protocol"), _
                                         Localizer.Translate("Address protocol is not supported. Must be HTTP(s) or FTP(s)."), 3)
                    End Select
                Else
                    box.ShowBalloon(Localizer.Translate("Invalid address format"), Localizer.Translate("Protocol must be followed with double slashes."), 3)
                End If
            Else
                box.ShowBalloon(Localizer.Translate("Too short"), Localizer.Translate("Address is too short."), 3)
            End If
        Else
            box.ShowBalloon(Localizer.Translate("Protocol is missing"), _
                 Localizer.Translate("Address protocol is not specified. Must be HTTP(s) or FTP(s)."), 3)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gives OK one rule per mode. Never check can be confirmed unless it is already the saved
    ''' mode. Custom needs both addresses longer than five characters. Default needs the privacy box
    ''' checked. A mode that matches the saved one also needs some change.
    ''' </summary>
    Private Sub UpdateOkState()
        Select Case currentMode
            Case 0
                If hasSavedSettings AndAlso savedMode = 0 Then GoTo disableOk
            Case 1
                If versionUrlLength <= 5 OrElse downloadUrlLength <= 5 Then GoTo disableOk
                If hasSavedSettings Then
                    ' A changed address always allows saving. If the saved mode differs from
                    ' Custom, switching modes is enough.
                    If versionUrlChanged OrElse downloadUrlChanged Then
                    ElseIf savedMode = 1 Then
                        If Not (intervalChanged OrElse retryChanged OrElse autoApplyChanged) Then GoTo disableOk
                    End If
                End If
            Case 2
                If Not privacyAccepted Then GoTo disableOk
                If hasSavedSettings AndAlso savedMode = 2 Then
                    ' This is only reached with privacyAccepted True, so it differs only when the
                    ' saved settings had not accepted the privacy terms.
                    If savedPrivacyAccepted <> privacyAccepted Then
                    ElseIf Not (intervalChanged OrElse retryChanged OrElse autoApplyChanged) Then
                        GoTo disableOk
                    End If
                End If
            ' An unknown mode leaves OK as it is.
            Case Else
                Exit Sub
        End Select
        If okDisabled Then
            okDisabled = False : OkButton.Enabled = True
        End If
        Exit Sub
disableOk:
        If Not okDisabled Then
            okDisabled = True : OkButton.Enabled = False
        End If
    End Sub

    Private Sub VersionUrlBox_TextChanged(sender As Object, e As EventArgs) Handles VersionUrlBox.TextChanged
        If isLoaded AndAlso currentMode = 1 Then
            Dim length As Integer = VersionUrlBox.TextLength
            ' Text is captured only at six or more characters. A shorter text still records its
            ' length, so UpdateOkState can disable OK.
            If length >= 6 Then
                versionUrl = VersionUrlBox.Text : versionUrlChanged = Not versionUrl.Equals(savedVersionUrl)
            ElseIf versionUrlLength <= 5 Then
                Exit Sub
            End If
            versionUrlLength = length : UpdateOkState()
        End If
    End Sub

    Private Sub DownloadUrlBox_TextChanged(sender As Object, e As EventArgs) Handles DownloadUrlBox.TextChanged
        If isLoaded AndAlso currentMode = 1 Then
            Dim length As Integer = DownloadUrlBox.TextLength
            If length >= 6 Then
                downloadUrl = DownloadUrlBox.Text : downloadUrlChanged = Not downloadUrl.Equals(savedDownloadUrl)
            ElseIf downloadUrlLength <= 5 Then
                Exit Sub
            End If
            downloadUrlLength = length : UpdateOkState()
        End If
    End Sub

    Private Sub NeverCheckOption_CheckedChanged(sender As Object, e As EventArgs) Handles NeverCheckOption.CheckedChanged
        If isLoaded Then
            ' Each mode handler acts only when leaving one of the modes it lists. It exits when
            ' currentMode already equals its own mode, which is the case for the button that is
            ' being unchecked.
            Select Case currentMode
                Case 1 : VersionUrlLabel.Enabled = False : DownloadUrlLabel.Enabled = False : VersionUrlBox.Enabled = False : DownloadUrlBox.Enabled = False
                Case 2 : PrivacyLink.Enabled = False : PrivacyAcceptCheck.Enabled = False
                Case Else : Exit Sub
            End Select
            AdvancedGroup.Enabled = False : currentMode = 0 : UpdateOkState()
        End If
    End Sub

    Private Sub DefaultUpdateOption_CheckedChanged(sender As Object, e As EventArgs) Handles DefaultUpdateOption.CheckedChanged
        If isLoaded Then
            Select Case currentMode
                Case 0 : AdvancedGroup.Enabled = True
                Case 1 : VersionUrlLabel.Enabled = False : DownloadUrlLabel.Enabled = False : VersionUrlBox.Enabled = False : DownloadUrlBox.Enabled = False
                Case Else : Exit Sub
            End Select
            PrivacyLink.Enabled = True : PrivacyAcceptCheck.Enabled = True : currentMode = 2 : UpdateOkState()
        End If
    End Sub

    Private Sub CustomSourceOption_CheckedChanged(sender As Object, e As EventArgs) Handles CustomSourceOption.CheckedChanged
        If isLoaded Then
            ' There is no Case Else, so mode 0 and unknown modes fall through and switch to
            ' Custom.
            Select Case currentMode
                Case 2 : PrivacyLink.Enabled = False : PrivacyAcceptCheck.Enabled = False
                Case 1 : Exit Sub
            End Select
            AdvancedGroup.Enabled = True : VersionUrlBox.Enabled = True
            DownloadUrlBox.Enabled = True : VersionUrlLabel.Enabled = True : DownloadUrlLabel.Enabled = True : currentMode = 1 : UpdateOkState()
        End If
    End Sub

    Private Sub CheckIntervalCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CheckIntervalCombo.SelectedIndexChanged
        ' The schedule and auto-apply handlers track changes once loading has finished, so a
        ' first save also writes a changed interval, retry delay or auto-apply choice.
        If isLoaded AndAlso currentMode <> 0 Then
            selectedIntervalIndex = CheckIntervalCombo.SelectedIndex : intervalChanged = selectedIntervalIndex <> savedIntervalIndex : UpdateOkState()
        End If
    End Sub

    Private Sub RetryCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles RetryCombo.SelectedIndexChanged
        If isLoaded AndAlso currentMode <> 0 Then
            selectedRetryIndex = RetryCombo.SelectedIndex : retryChanged = selectedRetryIndex <> savedRetryIndex : UpdateOkState()
        End If
    End Sub

    Private Sub PrivacyAcceptCheck_CheckedChanged(sender As Object, e As EventArgs) Handles PrivacyAcceptCheck.CheckedChanged
        If isLoaded AndAlso currentMode = 2 Then
            privacyAccepted = PrivacyAcceptCheck.Checked : UpdateOkState()
        End If
    End Sub

    Private Sub AutoApplyCheck_CheckedChanged(sender As Object, e As EventArgs) Handles AutoApplyCheck.CheckedChanged
        If isLoaded AndAlso currentMode <> 0 Then
            autoApply = AutoApplyCheck.Checked : autoApplyChanged = autoApply <> savedAutoApply : UpdateOkState()
        End If
    End Sub

    Private Sub SaveSettings()
        Dim db As lib_database = AppConfig.Database
        ' Mode 1 runs address checks, then the schedule, then the mode. Mode 2 writes the privacy
        ' flag, then the schedule, then the mode. Mode 0 goes straight to the mode section.
        Select Case currentMode
            Case 0
                db.Remove("aua")
            Case 1
                GoTo saveAddresses
            Case 2
                ' Without acceptance nothing is written and the dialog stays open. UpdateOkState
                ' normally keeps OK disabled in this state.
                If Not privacyAccepted Then GoTo done
                db.SetValue(Of Boolean)("ucc", True)
                GoTo saveSchedule
            Case Else
                GoTo done
        End Select
saveMode:
        ' privacyAccepted can still be True in Custom or Never mode when it was loaded from
        ' storage, and then "ucc" is kept.
        If Not privacyAccepted Then db.Remove("ucc")
        ' The mode key is written only on a first save or when the mode differs from the stored
        ' one.
        If Not hasSavedSettings OrElse currentMode <> savedMode Then db.SetValue(Of Integer)("uce", currentMode)
        DialogResult = DialogResult.OK : Close()
        GoTo done
saveAddresses:
        If versionUrlChanged Then
            ' A rejected address exits before the mode is written or the dialog closes. An earlier
            ' address or schedule that was already written stays stored.
            If Not ValidateAddress(versionUrlLength, versionUrl, VersionUrlBox) Then Exit Sub
            db.SetValue(Of String)("uca", versionUrl)
        End If
        If downloadUrlChanged Then
            If Not ValidateAddress(downloadUrlLength, downloadUrl, DownloadUrlBox) Then Exit Sub
            db.SetValue(Of String)("ucb", downloadUrl)
        End If
saveSchedule:
        If intervalChanged Then
            Dim interval As ULong
            ' Index 3 stores 26784000000000, which is above 6048000000000, so LoadSettings maps it
            ' back to index 3.
            Select Case selectedIntervalIndex
                Case 0 : interval = 864000000000UL
                Case 1 : interval = 2592000000000UL
                Case 2 : interval = 6048000000000UL
                Case Else : interval = 26784000000000UL
            End Select
            db.SetValue(Of ULong)("ucy", interval)
        End If
        If retryChanged Then
            Dim retryDelay As ULong
            Select Case selectedRetryIndex
                Case 0 : retryDelay = 216000000000UL
                Case Else : retryDelay = 432000000000UL
            End Select
            db.SetValue(Of ULong)("ucu", retryDelay)
        End If
        If autoApplyChanged Then db.SetValue(Of Boolean)("auu", autoApply)
        GoTo saveMode
done:
        db = Nothing
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        If Not okDisabled Then SaveSettings()
    End Sub

    Private Sub PrivacyAcceptCheck_KeyDown(sender As Object, e As KeyEventArgs) Handles PrivacyAcceptCheck.KeyDown
        ' Only Escape is handled here, so Enter on the privacy box does not save.
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then
            e.SuppressKeyPress = True : Close()
        End If
    End Sub

    Private Sub Input_KeyDown(sender As Object, e As KeyEventArgs) Handles VersionUrlBox.KeyDown, DownloadUrlBox.KeyDown, DefaultUpdateOption.KeyDown, CustomSourceOption.KeyDown, _
            NeverCheckOption.KeyDown, CheckIntervalCombo.KeyDown, RetryCombo.KeyDown, AutoApplyCheck.KeyDown
        ' SuppressKeyPress stops the focused control from also acting on Enter or Escape. Enter
        ' saves under the same okDisabled check as the OK button.
        Select Case (e.KeyData And Keys.KeyCode)
            Case Keys.Enter
                e.SuppressKeyPress = True
                If Not okDisabled Then SaveSettings()
            Case Keys.Escape
                e.SuppressKeyPress = True : Close()
        End Select
    End Sub

    Private Sub Dialog_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown, CancelButton.PreviewKeyDown, OkButton.PreviewKeyDown
        ' Covers the form and both buttons, which are not in Input_KeyDown's list.
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Close()
    End Sub

    Private Sub PrivacyLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles PrivacyLink.LinkClicked
        ' Only a left-button click opens the privacy page; other buttons are ignored.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then ShellLauncher.ConfirmAndOpen("http://vendor-site.example/Privacy/", Me)
    End Sub
End Class
