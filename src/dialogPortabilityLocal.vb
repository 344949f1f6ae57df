Friend NotInheritable Class dialogPortabilityLocal
	''' <summary>
	''' Set once the form has loaded, so DestinationBox_TextChanged ignores the default path that
	''' the constructor puts into the box.
	''' </summary>
	Private isLoaded As Boolean
	''' <summary>
	''' Mirrors whether the text handler has disabled CreateButton, so the button's Enabled property
	''' is set only when the box changes between empty and non-empty.
	''' </summary>
	Private isCreateDisabled As Boolean
	''' <summary>
	''' Copy lifecycle, changed with Interlocked where the worker and UI threads race: 0 idle, 1
	''' copying, 2 failed, 3 cancelled with the Cancel button, 4 cancelled by Escape or closing (the
	''' form closes when done), 5 closing, 6 succeeded, 7 cancelled and shown, 8 failed and shown.
	''' CompleteCopy turns 1, 2 and 3 into 6, 8 and 7, and turns 4 into 5.
	''' </summary>
	Private copyState As Integer
	Private copyWorker As ParameterizedWorker(Of String)
	''' <summary>
	''' Delegates are built once and passed to Me.Invoke, so the worker thread runs each UI update
	''' on the UI thread and waits for it to finish.
	''' </summary>
	Private setMaximumInvoker As New System.Action(Of Integer)(AddressOf SetProgressMaximum)
	Private completeInvoker As New System.Windows.Forms.MethodInvoker(AddressOf CompleteCopy)
	Private stepInvoker As New System.Windows.Forms.MethodInvoker(AddressOf StepProgress)
	Private cancellingInvoker As New System.Windows.Forms.MethodInvoker(AddressOf ShowCancelling)
	''' <summary>
	''' Runs on copyWorker with the normalized destination root. It copies the program files,
	''' rewrites np.dat in the copy so that container paths and rules point inside the copy, then
	''' copies each container folder. A normal finish returns at the end of the first Try. Only an
	''' exception goes on to delete the partial copy and report completion again.
	''' </summary>
	Private Sub CopyInstance(ByVal p As String)
		'initialize
		Dim counter As Integer = 0
		' Maps each source container folder to its target path, which is relative to p, for
		' example "Places\Containers\x\" copied under p.
		Dim copyMap As New Dictionary(Of String, String)(16)
		Dim target, basePath As String
		Dim key, value As String
		Dim changed As Boolean
		Dim folderMap As SortedArrayMap(Of String, String)
		Dim ruleMap As SortedArrayMap(Of String, MatchRule)
		Dim rule As MatchRule
		Try
			'set vars
			basePath = p & "Places\"
			'write executable
			' Copies run on this worker and are done before np.dat is opened below.
			ShellFileOps.Copy(NameHelper.CXO, p & "AldaRix.exe", True, False)
			' Under Mono the program needs its config (dll map) and the stand-ins beside it.
			ShellFileOps.Copy(New String() {NameHelper.CXO & ".config", NameHelper.ZDN(NameHelper.CXO) & "lib*.so", NameHelper.ZDN(NameHelper.CXO) & "AldaRix.ComStubs.dll"}, p, True, False)
			'write Themes
			ShellFileOps.Copy(New String() {NameHelper.C1E, NameHelper.F5 & "Themes\", NameHelper.F5 & "*.dat"}, basePath, True, False)
			'write containers and setup lib_database
			Using u_lib As New AldaRix.lib_database(basePath & "np.dat", True)
				u_lib.SetValue("mgc", True)
				'get containers
				basePath = basePath & "Containers\"
				' The thrown exception skips to Catch, which marks the copy as failed unless it
				' was already cancelled, and the copied files are then deleted.
				If Not FileHelper.HP(basePath, 8192) Then Throw New Exception 'skip exception
				' Targets are stored relative to the copy root, so the rewritten fld_ values do
				' not depend on p. CopyFolder adds p back below.
				basePath = "Places\Containers\"
				'assamble containers information
				folderMap = u_lib.GetByPrefix(Of String)("fld_")
				' GetByPrefix gives Nothing when no key matches.
				Do While folderMap IsNot Nothing AndAlso folderMap.PopValue(key, value)
					' With its separator, as rule keys and the "*" below take it ("C:\a\" and
					' "C:\a\*", not "C:\a*").
					value = NameHelper.ZCb(FileHelper.EM(value))
					' Only values that pass both checks get a target; any other fld_ entry keeps
					' its old value in the copy.
					If NameHelper.IST(value) = 6 Then
						If FileHelper.K5(value) Then
							target = basePath & NameHelper.ZCb(NameHelper.ZGM(value))
							' When two folders give the same target, the later one gets a numbered
							' folder instead. The first clash gets "Places\Containers\0\", the
							' next "Places\Containers\1\".
							If copyMap.ContainsValue(target) Then 'resolve identical path assign probalems
								'get type
								Dim t As Byte = u_lib.GetOrDefault(Of Byte)("type_" & key, 0)
								'get/set container name
								If Not u_lib.ContainsKey("name_" & key) Then u_lib.SetValue("name_" & key, PlaceSorter.zqr(value))
								'set path
								target = basePath & counter & "\"
								counter += 1
							End If
							' Dictionary.Add throws if the same source folder appears twice, and
							' the Catch below treats that as a failure.
							copyMap.Add(value, target)
							'write path
							u_lib.SetValue("fld_" & key, target)
						End If
					End If
				Loop
				'write rules
				ruleMap = u_lib.GetByPrefix(Of MatchRule)("rule_")
				Do While ruleMap IsNot Nothing AndAlso ruleMap.PopValue(key, rule)
					With rule
						' A rule is remapped only when its key equals a copyMap key exactly, so
						' both the primary and secondary sides point to the copied folder.
						If copyMap.TryGetValue(.PrimaryKey, value) Then
							.PrimaryKey = value
							.Primary = value
							changed = True
						End If
						If copyMap.TryGetValue(.SecondaryKey, value) Then
							.SecondaryKey = value
							.Secondary = value
							changed = True
						End If
					End With
					If changed Then
						' Reset for each rule, so only rules that were changed are written back.
						changed = False
						u_lib.SetValue("rule_" & key, rule)
					End If
				Loop
			End Using
			'copy
			counter = copyMap.Count
			' With no containers the progress bar keeps its marquee style and the copy completes
			' at once.
			If counter > 0 Then
				' The maximum equals the number of loop steps, so StepProgress never passes it.
				Me.Invoke(setMaximumInvoker, counter)
				For Each kvp As KeyValuePair(Of String, String) In copyMap
					' The state is checked before each folder, so a cancel (3 or 4) stops after
					' the current folder finishes copying.
					If Not Me.copyState = 1 Then Exit For 'cancelled
					dialogPortabilityPortable.CopyFolder(kvp.Key & "*", p & kvp.Value)
					Me.Invoke(stepInvoker)
				Next
			End If
			Me.Invoke(completeInvoker)
			Return
		Catch
			' Only a running copy (state 1) becomes failed (2). If the user has already cancelled,
			' the state stays 3 or 4 and CompleteCopy reports the cancel or closes.
			If Threading.Interlocked.CompareExchange(copyState, 2, 1) = 1 Then Me.Invoke(cancellingInvoker)
		Finally
			'cleanup
			counter = Nothing
			basePath = Nothing
			target = Nothing
			key = Nothing
			value = Nothing
			changed = Nothing
			copyMap = Nothing
			folderMap = Nothing
			ruleMap = Nothing
			rule = Nothing
		End Try
		' Reached only after an exception, because the success path returns earlier. Delete errors
		' are swallowed, so the result can still be shown.
		Try
			'delete copy
			ShellFileOps.Delete(p & "AldaRix.exe", True, True)
			ShellFileOps.Delete(p & "Places\", True, True)
		Catch
		End Try
		' Failures are ignored here, for example when the form can no longer be invoked.
		Try
			Me.Invoke(completeInvoker)
		Catch
		End Try
	End Sub
	Public Sub New()
		' The default destination is read from the provider. d runs even when pD throws.
		Dim provider As NameHelper.PathProvider = NameHelper.PathProvider.n()
		Dim defaultPath As String
		Try
			defaultPath = provider.pD()
		Finally
			provider.d()
		End Try
		'setup controls
		actionsList = New AldaRix.Controls.ActionsList()
		CancelButton = New System.Windows.Forms.Button()
		CreateButton = New System.Windows.Forms.Button()
		headerLabel = New AldaRix.Controls.HeaderLabel()
		locationLabel = New System.Windows.Forms.Label()
		descriptionLabel = New System.Windows.Forms.Label()
		DestinationBox = New AldaRix.Controls.TextBoxes.PathBox()
		BrowseButton = New System.Windows.Forms.Button()
		locationPanel = New AldaRix.Controls.Panel()
		progressPanel = New AldaRix.Controls.Panel()
		progressBar = New System.Windows.Forms.ProgressBar()
		resultPanel = New AldaRix.Controls.Panel()
		resultLabel = New System.Windows.Forms.Label()
		' Layout is suspended while the controls are set up and resumed at the end, so the form
		' lays out once instead of after every change.
		actionsList.SuspendLayout()
		locationPanel.SuspendLayout()
		progressPanel.SuspendLayout()
		resultPanel.SuspendLayout()
		Me.SuspendLayout()
		'actionsList
		actionsList.BackColor = System.Drawing.SystemColors.Control
		' Both buttons sit in actionsList, which is docked to the bottom.
		actionsList.Controls.Add(CancelButton)
		actionsList.Controls.Add(CreateButton)
		actionsList.Dock = System.Windows.Forms.DockStyle.Bottom
		actionsList.Size = ScaledForm.ScaleSize(473, 42)
		actionsList.TabIndex = 1
		'CancelButton
		Dim buttonSize As System.Drawing.Size = ScaledForm.ScaleSize(75, 23)
		CancelButton.Location = ScaledForm.ScalePoint(388, 11)
		CancelButton.Size = buttonSize
		CancelButton.TabIndex = 5
		CancelButton.Text = Localizer.Translate("Canc&el")
		CancelButton.UseVisualStyleBackColor = True
		'CreateButton
		CreateButton.Location = ScaledForm.ScalePoint(307, 11)
		CreateButton.Size = buttonSize
		CreateButton.TabIndex = 4
		CreateButton.Text = Localizer.Translate("&Create")
		CreateButton.UseVisualStyleBackColor = True
		'headerLabel
		headerLabel.Dock = System.Windows.Forms.DockStyle.Top
		headerLabel.Size = ScaledForm.ScaleSize(473, 50)
		headerLabel.TabIndex = 100
		headerLabel.TabStop = False
		headerLabel.Text = Localizer.Translate("Where do you want to copy ~n?").Replace("~n", "AldaRix")
		'locationLabel
		locationLabel.Location = ScaledForm.ScalePoint(11, 56)
		locationLabel.Size = ScaledForm.ScaleSize(452, 18)
		locationLabel.TabIndex = 1
		locationLabel.Text = Localizer.Translate("Selected location:")
		'descriptionLabel
		descriptionLabel.Location = ScaledForm.ScalePoint(11, 13)
		descriptionLabel.Size = ScaledForm.ScaleSize(452, 36)
		descriptionLabel.TabIndex = 0
		descriptionLabel.Text = Localizer.Translate("Current ~n instance might be copied to the selected location. Created copy will try to retain containers information and those contents.").Replace("~n", "AldaRix")
		'DestinationBox
		DestinationBox.Cue = Localizer.Translate("Destination path.")
		DestinationBox.Text = defaultPath
		DestinationBox.Location = ScaledForm.ScalePoint(13, 77)
		DestinationBox.Size = ScaledForm.ScaleSize(411, 20)
		DestinationBox.TabIndex = 2
		'BrowseButton
		BrowseButton.Location = ScaledForm.ScalePoint(428, 76)
		BrowseButton.Size = ScaledForm.ScaleSize(34, 24)
		BrowseButton.TabIndex = 3
		BrowseButton.Text = "..."
		BrowseButton.UseVisualStyleBackColor = True
		'locationPanel
		locationPanel.Controls.Add(locationLabel)
		locationPanel.Controls.Add(BrowseButton)
		locationPanel.Controls.Add(descriptionLabel)
		locationPanel.Controls.Add(DestinationBox)
		locationPanel.Dock = System.Windows.Forms.DockStyle.Fill
		locationPanel.TabIndex = 101
		'progressPanel
		progressPanel.Controls.Add(progressBar)
		progressPanel.Dock = System.Windows.Forms.DockStyle.Fill
		progressPanel.TabIndex = 102
		progressPanel.Visible = False
		'progressBar
		progressBar.Location = ScaledForm.ScalePoint(11, 45)
		progressBar.Size = ScaledForm.ScaleSize(451, 23)
		progressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
		progressBar.TabIndex = 103
		'resultPanel
		resultPanel.Controls.Add(resultLabel)
		resultPanel.Dock = System.Windows.Forms.DockStyle.Fill
		resultPanel.TabIndex = 105
		resultPanel.Visible = False
		'resultLabel
		resultLabel.Location = ScaledForm.ScalePoint(11, 13)
		resultLabel.Size = ScaledForm.ScaleSize(452, 82)
		resultLabel.TabIndex = 0
		resultLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'dialogPortabilityLocal
		Me.Controls.Add(resultPanel)
		Me.Controls.Add(locationPanel)
		Me.Controls.Add(progressPanel)
		Me.Controls.Add(headerLabel)
		Me.Controls.Add(actionsList)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Icon = TrayIconFactory.GearIcon
		_sizeMode = 3
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = Localizer.Translate("Copy ~n Instance").Replace("~n", "AldaRix")
		actionsList.ResumeLayout(True)
		locationPanel.ResumeLayout(True)
		progressPanel.ResumeLayout(True)
		resultPanel.ResumeLayout(True)
		Me.FinalizeLayout(473, 201)
	End Sub
	Protected Overrides Sub OnLoadCore(ByVal e As System.EventArgs)
		MyBase.OnLoadCore(e)
		Me.isLoaded = True
	End Sub
	''' <summary>
	''' At state 0 the form closes right away. During a copy the state moves to 4, so CompleteCopy
	''' closes the form after the worker stops. In any other state nothing happens.
	''' </summary>
	Private Sub CancelOrClose()
		If Threading.Interlocked.CompareExchange(copyState, 5, 0) = 0 Then
			Me.Close()
		Else
			If Threading.Interlocked.CompareExchange(copyState, 4, 1) = 1 Then Me.ShowCancelling()
		End If
	End Sub
	Private Sub Input_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CreateButton.KeyDown, DestinationBox.KeyDown
		' Masking with KeyCode drops modifier bits, so Shift+Enter also matches. SuppressKeyPress
		' keeps the control from also handling the key.
		Select Case e.KeyData And Keys.KeyCode
			Case Keys.Enter
				e.SuppressKeyPress = True
				Me.StartCopy()
			Case Keys.Escape
				e.SuppressKeyPress = True
				Me.CancelOrClose()
		End Select
	End Sub
	''' <summary>
	''' Enter on the Cancel button goes through CancelCopy, which cancels without closing. Escape
	''' goes through CancelOrClose, which closes the form once the copy stops.
	''' </summary>
	Private Sub CancelButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CancelButton.KeyDown
		Select Case e.KeyData And Keys.KeyCode
			Case Keys.Enter
				e.SuppressKeyPress = True
				Me.CancelCopy()
			Case Keys.Escape
				e.SuppressKeyPress = True
				Me.CancelOrClose()
		End Select
	End Sub
	Private Sub Form_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
		Select Case e.KeyData And Keys.KeyCode
			Case Keys.Escape
				Me.CancelOrClose()
		End Select
	End Sub
	''' <summary>
	''' Called on the UI thread directly or through cancellingInvoker. The bar goes back to marquee
	''' because the remaining work has no known length.
	''' </summary>
	Private Sub ShowCancelling()
		CancelButton.Enabled = False
		progressBar.Style = ProgressBarStyle.Marquee
		Me.Text = Localizer.Translate("Cancelling Copying ~n").Replace("~n", "AldaRix")
		headerLabel.Text = Me.Text & "..."
	End Sub
	Private Sub CompleteCopy()
		'complete
		If copyState = 4 Then
			copyState = 5
			Me.Close()
			Return
		End If
		Select Case copyState
			Case 1
				copyState = 6
				resultLabel.Text = Localizer.Translate("~n was successfully copied to the selected location.").Replace("~n", "AldaRix")
				Me.Text = Localizer.Translate("Created ~n Copy").Replace("~n", "AldaRix")
				headerLabel.Text = Localizer.Translate("Successfully created ~n copy").Replace("~n", "AldaRix")
			Case 3
				copyState = 7
				resultLabel.Text = Localizer.Translate("Creating ~n copy was cancelled.").Replace("~n", "AldaRix")
				Me.Text = Localizer.Translate("Cancelled Copying ~n").Replace("~n", "AldaRix")
				headerLabel.Text = Localizer.Translate("Cancelled creating ~n copy").Replace("~n", "AldaRix")
			Case 2
				copyState = 8
				resultLabel.Text = Localizer.Translate("Unknown error occurred preventing creating the ~n copy.").Replace("~n", "AldaRix")
				Me.Text = Localizer.Translate("Failed Copying ~n").Replace("~n", "AldaRix")
				headerLabel.Text = Localizer.Translate("Failed copying ~n").Replace("~n", "AldaRix")
		End Select
		' Every outcome switches to the result panel and turns Cancel into Close, which CancelCopy
		' handles because states above 4 close the form.
		progressPanel.Visible = False
		resultPanel.Visible = True
		CreateButton.Visible = False
		CancelButton.Enabled = True
		CancelButton.Text = Localizer.Translate("&Close")
		CancelButton.Focus()
	End Sub
	Private Sub StepProgress()
		' Called once per copied folder after SetProgressMaximum, with the bar starting from its
		' initial value.
		progressBar.Value += 1
	End Sub
	''' <summary>
	''' Switches the bar from marquee to blocks so it can show real progress.
	''' </summary>
	Private Sub SetProgressMaximum(ByVal b As Integer)
		With progressBar
			.Style = ProgressBarStyle.Blocks
			.Maximum = b
		End With
	End Sub
	Private Sub BrowseButton_Click(ByVal s As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
		Dim u_dlg As New AldaRix.dialogFolderBrowse()
		u_dlg.Description = Localizer.Translate("Select location, where current ~n instance will be copied to.").Replace("~n", "AldaRix")
		u_dlg.SelectedPath = DestinationBox.Text
		' The path is changed only when the browser returns OK.
		If u_dlg.ShowDialog(Me._handle) = System.Windows.Forms.DialogResult.OK Then DestinationBox.Text = u_dlg.SelectedPath
	End Sub
	Private Sub CancelCopy()
		' Only a running copy can be cancelled (1 to 3). At 0 or after a result (above 4) the form
		' closes, and states 2 to 4 are ignored while the worker is still finishing.
		Select Case copyState
			Case 1
				If Threading.Interlocked.CompareExchange(copyState, 3, 1) = 1 Then
					ShowCancelling()
				End If
			Case 0, Is > 4
				Me.Close()
		End Select
	End Sub
	Private Sub CancelButton_Click(ByVal s As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
		CancelCopy()
	End Sub
	Private Sub StartCopy()
		' Ignored once a copy has started or finished, so Enter cannot start a second worker.
		If Me.copyState = 0 Then
			'process
			If DestinationBox.TextLength > 0 Then
				Dim destination As String
				Try
					destination = NameHelper.ZCb(DestinationBox.Text)
					If FileHelper.K5(destination) Then
						'check expected place folder
						If FileHelper.HP(destination & "Places\", 8192) Then
							' The state is set before the worker starts, so CopyInstance's checks
							' for state 1 pass from the start.
							copyState = 1
							CreateButton.Enabled = False
							progressPanel.Visible = True
							locationPanel.Visible = False
							Me.Text = Localizer.Translate("Copying ~n").Replace("~n", "AldaRix")
							headerLabel.Text = Me.Text & "..."
							Dim newWorker As New ParameterizedWorker(Of String)(AddressOf CopyInstance)
							' Kept so OnShutdown can stop the worker.
							copyWorker = newWorker
							newWorker.Start(destination, Threading.ThreadPriority.Normal)
						Else
							DestinationBox.ShowBalloon(Localizer.Translate("Inaccessible destination"), Localizer.Translate("Destination path must be accessible."), 3)
						End If
					Else
						DestinationBox.ShowBalloon(Localizer.Translate("Destination path does not exist"), Localizer.Translate("Destination path must point to existing location."), 3)
					End If
				Finally
					destination = Nothing
				End Try
			Else
				DestinationBox.ShowBalloon(Localizer.Translate("Empty destination path"), Localizer.Translate("Destination path must not be empty."), 3)
			End If
		End If
	End Sub
	Private Sub CreateButton_Click(ByVal s As System.Object, ByVal e As System.EventArgs) Handles CreateButton.Click
		StartCopy()
	End Sub
	Private Sub DestinationBox_TextChanged(ByVal s As System.Object, ByVal e As System.EventArgs) Handles DestinationBox.TextChanged
		If Me.isLoaded Then
			If DestinationBox.TextLength > 0 Then
				'enable
				If Me.isCreateDisabled Then
					Me.isCreateDisabled = False
					CreateButton.Enabled = True
				End If
			ElseIf Not Me.isCreateDisabled Then
				'disable
				Me.isCreateDisabled = True
				CreateButton.Enabled = False
			End If
		End If
	End Sub
	Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
		' Only a user close during states 1 to 4, with Startup.CrashState at most 1, is blocked.
		' At 1 the user is asked, and Yes sets 4 so the form closes after the worker stops. Other
		' close reasons are not blocked.
		If copyState > 0 AndAlso copyState < 5 AndAlso Startup.CrashState <= 1 AndAlso e.CloseReason = CloseReason.UserClosing Then 'close event called
			If copyState = 1 AndAlso MsgBox(Localizer.Translate("Cancel copying ~n?").Replace("~n", "AldaRix"), Localizer.LayoutStyle Or MsgBoxStyle.YesNo, Localizer.Translate("Cancel Copying ~n?").Replace("~n", "AldaRix")) = MsgBoxResult.Yes Then
				If Threading.Interlocked.CompareExchange(copyState, 4, 1) = 1 Then Me.ShowCancelling()
			End If
			e.Cancel = True
		End If
		MyBase.OnFormClosing(e)
	End Sub
	Protected Overrides Sub OnShutdown()
		Dim t As ParameterizedWorker(Of String) = Me.copyWorker
		' Skipped when shutdown runs on the worker thread itself, so the worker is never told to
		' stop from its own thread.
		If t IsNot Nothing AndAlso Not t.IsWorkerThreadCurrent() Then
			t.StopWorker()
		End If
	End Sub
End Class
