''' <summary>
''' A modal dialog that lets the user choose which cached data to clear, then clears it. Its
''' checkboxes form two groups, each with a three-state parent over its children, plus a separate
''' bounds option. The Sync handlers keep parent and children consistent in both directions, and
''' they share the isSyncing flag so that changes one handler makes do not set off the opposite
''' handler. The Clear button, or Enter on any checkbox, runs ClearSelected, which clears each
''' selected store, closes the dialog and returns OK. Escape or Cancel closes it without clearing.
''' </summary>
Friend NotInheritable Class dialogClearCache
    Dim isSyncing As Boolean, wasShown As Boolean
    Public Sub New()
        OkButton = New Button : CancelButton = New Button
        ThumbnailCheck = New CheckBox : ExtensionsCheck = New CheckBox : ThumbnailsIconsCheck = New CheckBox
        BoundsCheck = New CheckBox : noteLabel = New Label : infoPanel = New AldaRix.Controls.Information
        buttonsPanel = New AldaRix.Controls.ActionsList
        titleLabel = New AldaRix.Controls.HeaderLabel : noteIcon = New AldaRix.Controls.Icon : MuxersCheck = New CheckBox
        ShortcutsCheck = New CheckBox : MusicCheck = New CheckBox : ShellCheck = New CheckBox
        SuspendLayout()
        ' Every position and size is given in design units and passed through ScaledForm, so both
        ' buttons share one scaled size.
        Dim buttonSize As Size = ScaledForm.ScaleSize(75, 23)
        OkButton.Location = ScaledForm.ScalePoint(200, 11)
        OkButton.Size = buttonSize
        OkButton.TabIndex = 1 : OkButton.Text = Localizer.Translate("&Clear") : OkButton.UseVisualStyleBackColor = True
        CancelButton.Location = ScaledForm.ScalePoint(281, 11) : CancelButton.Size = buttonSize : CancelButton.TabIndex = 10
        CancelButton.Text = Localizer.Translate("Cancel") : CancelButton.UseVisualStyleBackColor = True
        ' The checkbox fields have Handles-bound handlers, so setting CheckState here already runs
        ' SyncThumbnailChildren, which checks both children and clears ThreeState. ThreeState is
        ' set back to True after that, so the parent can later show the mixed state.
        ThumbnailCheck.AutoSize = True : ThumbnailCheck.CheckState = CheckState.Checked : ThumbnailCheck.ThreeState = True
        ThumbnailCheck.Location = ScaledForm.ScalePoint(12, 58) : ThumbnailCheck.TabIndex = 2 : ThumbnailCheck.UseMnemonic = True
        ThumbnailCheck.Text = Localizer.Translate("&Thumbnail service") : ThumbnailCheck.UseVisualStyleBackColor = True
        ExtensionsCheck.AutoSize = True : ExtensionsCheck.Checked = True : ExtensionsCheck.CheckState = CheckState.Checked
        ExtensionsCheck.Location = ScaledForm.ScalePoint(31, 104) : ExtensionsCheck.TabIndex = 4 : ExtensionsCheck.UseMnemonic = True
        ExtensionsCheck.Text = Localizer.Translate("&Extensions and menu icons") : ExtensionsCheck.UseVisualStyleBackColor = True
        ThumbnailsIconsCheck.AutoSize = True : ThumbnailsIconsCheck.Checked = True : ThumbnailsIconsCheck.CheckState = CheckState.Checked
        ThumbnailsIconsCheck.Location = ScaledForm.ScalePoint(31, 81) : ThumbnailsIconsCheck.TabIndex = 3 : ThumbnailsIconsCheck.UseMnemonic = True
        ThumbnailsIconsCheck.Text = Localizer.Translate("Thumbnails and &icons") : ThumbnailsIconsCheck.UseVisualStyleBackColor = True
        BoundsCheck.AutoSize = True : BoundsCheck.Location = ScaledForm.ScalePoint(12, 127) : BoundsCheck.TabIndex = 5
        BoundsCheck.UseMnemonic = True : BoundsCheck.CheckState = CheckState.Unchecked
        BoundsCheck.Text = Localizer.Translate("&Remembered container bounds") : BoundsCheck.UseVisualStyleBackColor = True
        noteLabel.Location = ScaledForm.ScalePoint(26, 8) : noteLabel.Size = ScaledForm.ScaleSize(313, 38) : noteLabel.TabIndex = 100
        noteLabel.Text = Localizer.Translate("Some changes might require application restart, window re-opening or container regen to be applied.")
        noteLabel.TextAlign = ContentAlignment.MiddleLeft
        buttonsPanel.Dock = DockStyle.Bottom : buttonsPanel.Size = ScaledForm.ScaleSize(364, 42) : buttonsPanel.TabIndex = 100 : buttonsPanel.TabStop = False
        buttonsPanel.Controls.Add(OkButton) : buttonsPanel.Controls.Add(CancelButton)
        titleLabel.Dock = DockStyle.Top : titleLabel.Size = ScaledForm.ScaleSize(298, 45) : titleLabel.TabIndex = 100 : titleLabel.TabStop = False
        titleLabel.Text = Localizer.Translate("Choose data to be cleared")
        infoPanel.Location = ScaledForm.ScalePoint(8, 240 + 5) : infoPanel.Controls.Add(noteIcon) : infoPanel.Controls.Add(noteLabel)
        infoPanel.Size = ScaledForm.ScaleSize(348, 54) : infoPanel.TabIndex = 100 : infoPanel.TabStop = False
        noteIcon.Location = ScaledForm.ScalePoint(5, 18) : noteIcon.Size = ScaledForm.ScaleSize(18, 18)
        noteIcon.Style = 9 : noteIcon.TabIndex = 100 : noteIcon.TabStop = False
        MuxersCheck.AutoSize = True : MuxersCheck.Location = ScaledForm.ScalePoint(12, 150) : MuxersCheck.Size = ScaledForm.ScaleSize(60, 17)
        ' Setting the parent to Indeterminate runs SyncMuxerChildren, which matches no case and
        ' only clears ThreeState. Checking Shortcuts below then runs SyncMuxerParent. Music and
        ' Shell are still unchecked, so the parent goes back to Indeterminate with ThreeState on.
        MuxersCheck.TabIndex = 6 : MuxersCheck.ThreeState = True : MuxersCheck.CheckState = CheckState.Indeterminate
        MuxersCheck.UseMnemonic = True : MuxersCheck.Text = Localizer.Translate("Mu&xers") : MuxersCheck.UseVisualStyleBackColor = True
        ShortcutsCheck.AutoSize = True : ShortcutsCheck.Location = ScaledForm.ScalePoint(31, 173) : ShortcutsCheck.Size = ScaledForm.ScaleSize(71, 17)
        ShortcutsCheck.TabIndex = 7 : ShortcutsCheck.CheckState = CheckState.Checked
        ShortcutsCheck.Text = Localizer.Translate("&Shortcuts data") : ShortcutsCheck.UseVisualStyleBackColor = True
        MusicCheck.AutoSize = True : MusicCheck.Location = ScaledForm.ScalePoint(31, 196) : MusicCheck.Size = ScaledForm.ScaleSize(75, 17)
        MusicCheck.TabIndex = 8 : MusicCheck.Text = Localizer.Translate("&Music metadata") : MusicCheck.UseVisualStyleBackColor = True
        ShellCheck.AutoSize = True : ShellCheck.Location = ScaledForm.ScalePoint(31, 219) : ShellCheck.Size = ScaledForm.ScaleSize(75, 17)
        ShellCheck.TabIndex = 9 : ShellCheck.Text = Localizer.Translate("S&hell") : ShellCheck.UseVisualStyleBackColor = True
        Controls.Add(MusicCheck) : Controls.Add(ShellCheck) : Controls.Add(ShortcutsCheck) : Controls.Add(MuxersCheck)
        Controls.Add(infoPanel) : Controls.Add(BoundsCheck) : Controls.Add(ThumbnailsIconsCheck)
        Controls.Add(ExtensionsCheck) : Controls.Add(ThumbnailCheck) : Controls.Add(buttonsPanel) : Controls.Add(titleLabel)
        MaximizeBox = False : MinimizeBox = False : Icon = TrayIconFactory.GearIcon : _sizeMode = 3
        StartPosition = FormStartPosition.CenterScreen
        Text = Localizer.Translate("Clear Cache")
        FinalizeLayout(364, 352)
    End Sub
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' The extended style bit is added only when OsVersionIndex is 1. For any other value
            ' the base parameters are returned unchanged.
            If SystemMonitor.OsVersionIndex = 1 Then cp.ExStyle = cp.ExStyle Or 8
            Return cp
        End Get
    End Property
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' Focus starts on Cancel rather than on the first checkbox. wasShown limits this to the
        ' first OnShown call.
        If Not wasShown Then wasShown = True : CancelButton.Focus()
    End Sub
    Private Sub CancelClick(ByVal s As Object, ByVal e As EventArgs) Handles CancelButton.Click
        Close()
    End Sub
    ''' <summary>
    ''' For each key starting with "fld_", this removes the entries under its place id plus "_",
    ''' where PlaceWindowBase keeps the bounds. For example, "fld_7" removes by the prefix "7_". The
    ''' trailing underscore keeps it from matching "70". Nothing happens when no keys are returned.
    ''' </summary>
    Private Shared Sub ClearRememberedBounds()
        With AppConfig.Database
            Dim keys As FastList(Of String) = .GetKeysWithPrefix("fld_")
            If keys IsNot Nothing Then
                Dim s As String
                While keys.Pop(s)
                    Dim ss() As String = {"_"}, g As String = s.Substring(4) & String.Concat(ss)
                    .RemoveByPrefix(g)
                End While
            End If
        End With
    End Sub
    ''' <summary>
    ''' Each store is cleared only if its checkbox reads Checked. A parent in the Indeterminate
    ''' state is not read here; only the children decide what is cleared.
    ''' </summary>
    Private Sub ClearSelected()
        ' Any exception ends the clearing at the failing step, so later stores are left as they
        ' were and no beep plays. The exception is swallowed, and the dialog still closes with OK.
        Try
            ' Bounds is independent of both groups, and it starts unchecked, so it is cleared only
            ' when the user opts in.
            If BoundsCheck.Checked Then ClearRememberedBounds()
            If ThumbnailsIconsCheck.Checked Then ThumbnailCache.ClearPrimaryCache()
            If ExtensionsCheck.Checked Then ThumbnailCache.ClearSecondaryCache()
            If ShortcutsCheck.Checked Then AppConfig.DH8.Clear()
            If MusicCheck.Checked Then AppConfig.MusicTags.Clear()
            If ShellCheck.Checked Then AppConfig.SH.Clear()
            System.Media.SystemSounds.Beep.Play()
        Catch
        End Try
        ' This runs whether or not clearing succeeded, so callers see OK even after a swallowed
        ' failure.
        Me.DialogResult = DialogResult.OK : Close()
    End Sub
    Private Sub ClearClick(ByVal s As Object, ByVal e As EventArgs) Handles OkButton.Click
        ClearSelected()
    End Sub
    ''' <summary>
    ''' Pushes the parent's state down: Checked enables and checks both children, and Unchecked
    ''' disables and unchecks them. Indeterminate leaves them as they are. isSyncing stops
    ''' SyncThumbnailParent from reacting to these child changes.
    ''' </summary>
    Private Sub SyncThumbnailChildren() Handles ThumbnailCheck.CheckStateChanged
        If Not isSyncing Then
            isSyncing = True
            Try
                Select Case ThumbnailCheck.CheckState
                    Case CheckState.Checked : ThumbnailsIconsCheck.Enabled = True : ExtensionsCheck.Enabled = True
                        ThumbnailsIconsCheck.CheckState = CheckState.Checked : ExtensionsCheck.CheckState = CheckState.Checked
                    Case CheckState.Unchecked : ThumbnailsIconsCheck.Enabled = False : ExtensionsCheck.Enabled = False
                        ThumbnailsIconsCheck.CheckState = CheckState.Unchecked : ExtensionsCheck.CheckState = CheckState.Unchecked
                End Select : ThumbnailCheck.ThreeState = False
            Finally : isSyncing = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Does the same as SyncThumbnailChildren for the three children of the muxers group.
    ''' </summary>
    Private Sub SyncMuxerChildren() Handles MuxersCheck.CheckStateChanged
        If Not isSyncing Then
            isSyncing = True
            Try
                Select Case MuxersCheck.CheckState
                    Case CheckState.Checked : ShortcutsCheck.Enabled = True : MusicCheck.Enabled = True : ShellCheck.Enabled = True
                        ShortcutsCheck.CheckState = CheckState.Checked : MusicCheck.CheckState = CheckState.Checked
                        ShellCheck.CheckState = CheckState.Checked
                    Case CheckState.Unchecked : ShortcutsCheck.Enabled = False : MusicCheck.Enabled = False : ShellCheck.Enabled = False
                        ShortcutsCheck.CheckState = CheckState.Unchecked : MusicCheck.CheckState = CheckState.Unchecked
                        ShellCheck.CheckState = CheckState.Unchecked
                End Select : MuxersCheck.ThreeState = False
            Finally : isSyncing = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Derives the parent from its two children. If both are checked, the parent is Checked; if
    ''' exactly one is checked, it is Indeterminate. For example, Thumbnails checked with Extensions
    ''' unchecked gives Indeterminate. The early Return statements still run the Finally block, so
    ''' isSyncing is always reset.
    ''' </summary>
    Private Sub SyncThumbnailParent() Handles ExtensionsCheck.CheckStateChanged, ThumbnailsIconsCheck.CheckStateChanged
        If Not isSyncing Then
            isSyncing = True
            Try
                If ThumbnailsIconsCheck.CheckState = CheckState.Checked Then
                    If ExtensionsCheck.CheckState = CheckState.Checked Then
                        ThumbnailCheck.CheckState = CheckState.Checked : Return
                    Else
                        ThumbnailCheck.ThreeState = True : ThumbnailCheck.CheckState = CheckState.Indeterminate : Return
                    End If
                ElseIf ExtensionsCheck.CheckState = CheckState.Checked Then
                    ThumbnailCheck.ThreeState = True : ThumbnailCheck.CheckState = CheckState.Indeterminate : Return
                Else : ThumbnailCheck.ThreeState = False : ThumbnailCheck.Checked = False : ThumbnailsIconsCheck.Enabled = False
                    ExtensionsCheck.Enabled = False
                End If
            Finally : isSyncing = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Shortcuts, Music and Shell all checked gives Checked. Any one or two of them checked gives
    ''' Indeterminate. For example, Shortcuts unchecked, Music unchecked and Shell checked reaches
    ''' the ElseIf branch and gives Indeterminate. None checked gives Unchecked and disables all
    ''' three.
    ''' </summary>
    Private Sub SyncMuxerParent() Handles ShortcutsCheck.CheckStateChanged, MusicCheck.CheckStateChanged, ShellCheck.CheckStateChanged
        If Not isSyncing Then
            isSyncing = True
            Try
                If ShortcutsCheck.CheckState = CheckState.Checked Then
                    If MusicCheck.CheckState = CheckState.Checked AndAlso ShellCheck.CheckState = CheckState.Checked Then
                        MuxersCheck.CheckState = CheckState.Checked : Return
                    Else
                        MuxersCheck.ThreeState = True : MuxersCheck.CheckState = CheckState.Indeterminate : Return
                    End If
                ElseIf MusicCheck.CheckState = CheckState.Checked OrElse ShellCheck.CheckState = CheckState.Checked Then
                    MuxersCheck.ThreeState = True : MuxersCheck.CheckState = CheckState.Indeterminate : Return
                Else : MuxersCheck.ThreeState = False : MuxersCheck.Checked = False : ShortcutsCheck.Enabled = False
                    MusicCheck.Enabled = False : ShellCheck.Enabled = False
                End If
            Finally : isSyncing = False
            End Try
        End If
    End Sub
    Private Sub ChecksKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ThumbnailCheck.KeyDown, ExtensionsCheck.KeyDown, ThumbnailsIconsCheck.KeyDown, BoundsCheck.KeyDown, MuxersCheck.KeyDown, ShortcutsCheck.KeyDown, MusicCheck.KeyDown, ShellCheck.KeyDown
        ' Masking with KeyCode drops the modifier bits, so Shift+Enter or Ctrl+Escape are treated
        ' the same as the plain keys.
        Dim kcd As Keys = (e.KeyData And Keys.KeyCode)
        If kcd = Keys.Enter Then
            ' Suppressing the key press keeps Enter from reaching the checkbox after the dialog
            ' has started to close.
            e.SuppressKeyPress = True : ClearSelected()
        ElseIf kcd = Keys.Escape Then
            e.SuppressKeyPress = True : Close()
        End If
    End Sub
    ''' <summary>
    ''' Escape is also caught at the preview stage for the form and both buttons, so it closes the
    ''' dialog even when no checkbox has focus.
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown, OkButton.PreviewKeyDown, CancelButton.PreviewKeyDown
        Dim kcd As Keys = (e.KeyData And Keys.KeyCode)
        If kcd = Keys.Escape Then Close()
    End Sub
End Class
