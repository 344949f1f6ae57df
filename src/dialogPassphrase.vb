' Collects a passphrase in one of three modes and turns it into a DialogResult. In lock mode, the
' SHA-512 hex of the entry is written to AppConfig.Database under "pps". In verify and unlock
' modes, the entry's hash is compared with that stored value, and a mismatch shows a balloon and
' keeps the dialog open. Confirming requires at least 4 characters, tracked in _isValid by the
' TextChanged handler. The Cancel button sets Cancel, while Escape closes without setting a
' result.
Imports AldaRix.Controls
Imports AldaRix.Controls.TextBoxes

Friend NotInheritable Class dialogPassphrase

    ''' <summary>
    ''' Mode values passed to the constructor. TryConfirm treats every value other than ModeLock as
    ''' a comparison, and the constructor's Select Case labels only these three.
    ''' </summary>
    Friend Const ModeLock = 0, ModeVerify = 1, ModeUnlock = 2

    Dim _mode As Int32 'lock/verify/unlock

    ''' <summary>
    ''' True when the box holds 4 or more characters. It flips only when the length crosses that
    ''' limit, so ConfirmButton.Enabled changes once per change of state.
    ''' </summary>
    Dim _isValid As Boolean

    Private Sub TryConfirm()
        Dim stored As String
        ' Enter in the box calls this even while the button is disabled, so the validity and
        ' length are checked again here.
        If Not _isValid Then Return
        If _passphraseBox.TextLength < 4 Then Return
        If _mode = ModeLock Then
            'lock
            AppConfig.Database.SetValue(Of String)("pps", HashUtil.Sha512Hex(_passphraseBox.Text))
        Else
            ' If no hash has been stored yet, the comparison is skipped and the dialog confirms
            ' with Yes.
            If AppConfig.Database.TryGetValue(Of String)("pps", stored) Then
                ' Hashes are compared as exact hex strings, so the same passphrase typed with a
                ' different letter case gives a different hash and fails.
                If Not HashUtil.Sha512Hex(_passphraseBox.Text).Equals(stored) Then
                    _passphraseBox.ShowBalloon(Localizer.Translate("Incorrect passphrase"), Localizer.Translate("Entered passphrase does not match stored."), 3)
                    Return
                End If
            End If
        End If
        DialogResult = DialogResult.Yes
        Close()
    End Sub

    Private Sub ConfirmButton_Click(s As Object, e As EventArgs) Handles ConfirmButton.Click
        TryConfirm()
    End Sub

    Private Sub CancelButton_Click(s As Object, e As EventArgs) Handles CancelButton.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Friend Sub New(mode As Int32)
        _mode = mode
        _showPassphraseCheckBox = New CheckBox
        _passphraseBox = New Passphrase
        _passphraseLabel = New Label
        CancelButton = New Button
        ConfirmButton = New Button
        _header = New HeaderLabel
        _actions = New ActionsList
        SuspendLayout()

        With _passphraseBox
            .Cue = Localizer.Translate("Passphrase used to restrict access.")
            .Location = ScalePoint(89, 60)
            ' 127 caps the entry; the lower bound of 4 is enforced by the TextChanged handler and
            ' TryConfirm.
            .MaxLength = 127
            .PasswordChar = "•"c
            .Size = ScaleSize(307, 20)
            .TabIndex = 0
        End With

        With _passphraseLabel
            .Location = ScalePoint(12, 57)
            .Size = ScaleSize(71, 24)
            .TabIndex = 100
            .Text = Localizer.Translate("Passphrase:")
            .TextAlign = ContentAlignment.MiddleLeft
        End With

        With _showPassphraseCheckBox
            .TabIndex = 3
            .Text = Localizer.Translate("Show passphrase")
            .Location = ScalePoint(12, 9)
            .AutoSize = True
            .TextAlign = ContentAlignment.MiddleLeft
        End With

        With CancelButton
            .Location = ScalePoint(322, 11)
            .Size = ScaleSize(75, 23)
            .TabIndex = 2
            .Text = Localizer.Translate("Cancel")
            .UseVisualStyleBackColor = True
        End With

        With ConfirmButton
            ' Starts disabled because the empty box is below the 4-character minimum.
            .Enabled = False
            .Location = ScalePoint(241, 11)
            .Size = ScaleSize(75, 23)
            .TabIndex = 1
            .UseVisualStyleBackColor = True
        End With

        With _header
            .Dock = DockStyle.Top
            .Size = ScaleSize(408, 45)
            .TabIndex = 100
            .TabStop = False
        End With

        With _actions
            .Dock = DockStyle.Bottom
            .Size = ScaleSize(408, 42)
            .TabIndex = 100
            .TabStop = False
            .Controls.Add(_showPassphraseCheckBox)
            .Controls.Add(ConfirmButton)
            .Controls.Add(CancelButton)
        End With

        ' Only the texts differ between modes; a value outside the three constants leaves the
        ' header, title and button text unset.
        Select Case _mode
            Case ModeLock
                _header.Text = Localizer.Translate("Lock access")
                Text = Localizer.Translate("Lock Access")
                ConfirmButton.Text = Localizer.Translate("Lock")
            Case ModeUnlock
                _header.Text = Localizer.Translate("Unlock access")
                Text = Localizer.Translate("Unlock Access")
                ConfirmButton.Text = Localizer.Translate("Unlock")
            Case ModeVerify
                _header.Text = Localizer.Translate("Grant temporary access")
                Text = Localizer.Translate("Grant Access")
                ConfirmButton.Text = Localizer.Translate("Verify")
        End Select

        Controls.Add(_header)
        Controls.Add(_actions)
        Controls.Add(_passphraseBox)
        Controls.Add(_passphraseLabel)
        MaximizeBox = False
        MinimizeBox = False
        Icon = TrayIconFactory.LockIcon
        _sizeMode = 0
        BackColor = Drawing.SystemColors.Window
        StartPosition = FormStartPosition.CenterScreen
        FinalizeLayout(408, 136)
    End Sub

    Dim _shown As Boolean

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If _shown Then Return
        ' Raises the window by passing its handle to ShellLauncher.SendToTop, then puts the caret
        ' in the box with any existing text selected.
        ShellLauncher.SendToTop(_handle)
        With _passphraseBox
            .Focus()
            .SelectAll()
        End With
    End Sub

    Private Sub ShowPassphraseCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles _showPassphraseCheckBox.CheckedChanged
        ' The check box state is passed straight to SetMasking on every change.
        _passphraseBox.SetMasking(_showPassphraseCheckBox.Checked)
    End Sub

    Private Sub PassphraseBox_TextChanged(sender As Object, e As EventArgs) Handles _passphraseBox.TextChanged
        ' For example, typing "abc" keeps the button disabled; the fourth character makes
        ' TextLength 4, enables it and sets _isValid, and deleting back to 3 reverses both.
        If _passphraseBox.TextLength >= 4 Then
            If Not _isValid Then
                ConfirmButton.Enabled = True
                _isValid = True
            End If
        Else
            If _isValid Then
                ConfirmButton.Enabled = False
                _isValid = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter tries to confirm and Escape closes without a result; SuppressKeyPress stops either key
    ''' from reaching the box as input.
    ''' </summary>
    Private Sub PassphraseBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _passphraseBox.KeyDown
        Select Case e.KeyData And Keys.KeyCode
            Case Keys.Enter
                e.SuppressKeyPress = True
                TryConfirm()
            Case Keys.Escape
                e.SuppressKeyPress = True
                Close()
        End Select
    End Sub

    ''' <summary>
    ''' Escape from the form or either button also closes, with modifier bits masked off by
    ''' Keys.KeyCode.
    ''' </summary>
    Private Sub Dialog_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown, CancelButton.PreviewKeyDown, ConfirmButton.PreviewKeyDown
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then
            Close()
        End If
    End Sub
End Class
