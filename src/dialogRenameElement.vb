' Shows a borderless rename box on its own thread and blocks the caller until the box closes.
' ShowDialog starts the thread and waits on the dialogRenameElement instance, and RunDialog pulses
' that instance when the form's message loop ends. Before closing, the form writes ResultName,
' _accepted and _restoreOwner into its owner, and ShowDialog reads them after waking.
Imports System.Threading

Friend NotInheritable Class dialogRenameElement
	Friend ResultName As String
	Private _accepted As Boolean

	Private _restoreOwner As Boolean, _bounds As Rectangle

	Private Sub RunDialog()
		' The box has its own thread, whose windows are only its own. (Mono's ShowDialog disables and
		' repaints the forms of every thread, and those paints drew the box's caret while it went.)
		Using dialog As New RenameForm(Me)
			Application.Run(dialog)
		End Using

		Monitor.Enter(Me) : Monitor.Pulse(Me) : Monitor.Exit(Me)
	End Sub

	Friend Overloads Function ShowDialog(ByVal owner As IntPtr, ByVal bounds As Rectangle) As DialogResult
		_bounds = bounds
		Dim t As New InvokerThread(New MethodInvoker(AddressOf RunDialog))
		' The lock is taken before the thread starts, so RunDialog's pulse cannot arrive before
		' Wait has released the lock.
		Monitor.Enter(Me) : t.Start(ThreadPriority.Lowest) : Monitor.Wait(Me, -1, False) : Monitor.Exit(Me)

		' Only Enter and Escape ask for the owner to be brought forward; losing focus does not.
		If _restoreOwner Then API.SetForegroundWindow(owner)

		If _accepted Then
			Return DialogResult.OK
		Else : Return DialogResult.Cancel
		End If
	End Function

	Private NotInheritable Class RenameForm : Inherits StatefulForm

		Private WithEvents nameBox As New NameTextBox()

		Private _owner As dialogRenameElement
		Protected Overrides ReadOnly Property CreateParams() As CreateParams
			Get
				Dim d As CreateParams = MyBase.CreateParams
				d.Style = &H80000000
				d.ExStyle = &H84
				Return d
			End Get
		End Property
		Public Sub New(ByVal owner As dialogRenameElement)
			_owner = owner

			' nameBox...
			With nameBox
				.SuspendLayout()
				.BorderStyle = BorderStyle.FixedSingle
				.TextAlign = HorizontalAlignment.Center
				.WordWrap = True
				.Dock = DockStyle.Fill
				.MaxLength = 250
				.Multiline = True
				.TabIndex = 0
				' The box starts with the current ResultName, which Finish replaces on accept or
				' clears on cancel.
				.Text = _owner.ResultName
				.ResumeLayout(False)
			End With

			' RenameForm...
			With Me
				.SuspendLayout()
				.StartPosition = FormStartPosition.Manual
				' Mono draws a caption for the tool window style unless the form has no border.
				.FormBorderStyle = FormBorderStyle.None
				.SizeGripStyle = SizeGripStyle.Hide
				.Icon = TrayIconFactory.RefreshIcon
				.Controls.Add(nameBox)
				.ResumeLayout(False)
			End With
		End Sub
		Protected Overrides Sub CreateHandle()
			MyBase.CreateHandle()

			With _owner
				' The caller's rectangle is applied as soon as the handle exists, before the
				' form is shown. Manual start position keeps it there.
				' API.SetWindowPos moves nothing under Mono; the framework's Bounds does.
				Bounds = ._bounds
			End With
		End Sub
		''' <summary>
		''' Clicking elsewhere cancels the rename.
		''' </summary>
		Protected Overrides Sub OnDeactivate(ByVal e As EventArgs)
			Finish(False, False)
		End Sub
		Protected Overrides Sub OnShown(ByVal e As EventArgs)
			With nameBox
				.Focus()
				.SelectAll()
			End With
		End Sub

		Private _closing As Integer

		''' <summary>
		''' The Exchange lets only the first call act, because Close can raise Deactivate after
		''' Enter or Escape has already finished. Empty text counts as a cancel and leaves
		''' ResultName as Nothing.
		''' </summary>
		Private Sub Finish(ByVal accept As Boolean, Optional ByVal restoreOwner As Boolean = False)
			If Interlocked.Exchange(_closing, 1) = 0 Then
				With _owner
					._restoreOwner = restoreOwner

					If accept Then .ResultName = nameBox.Text

					If accept AndAlso .ResultName IsNot Nothing AndAlso .ResultName.Length <> 0 Then
						._accepted = True
					Else
						._accepted = False
						.ResultName = Nothing
					End If
				End With

				Close()
			End If
		End Sub

		Protected Overrides Sub OnShutdown()
			' The clean-up runs once even if this is called again.
			If nameBox IsNot Nothing Then
				nameBox.Dispose() : nameBox = Nothing
				_owner = Nothing
			End If
		End Sub

		Private Sub nameBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles nameBox.KeyDown
			With e
				Select Case .KeyData And Keys.KeyCode
					Case Keys.Escape
						.SuppressKeyPress = True : .Handled = True : Finish(False, True)

					' SuppressKeyPress keeps Enter from adding a line break to the multiline box.
					Case Keys.Enter
						.SuppressKeyPress = True : .Handled = True : Finish(True, True)
				End Select
			End With
		End Sub

		Private NotInheritable Class NameTextBox : Inherits AldaRix.Controls.TextBoxes.TextBox

			Private _warned As Boolean, _textsReady As Boolean
			Private _title, _message As String
			Private Sub ShowReservedWarning()
				If Not _textsReady Then
					' The texts are translated once, on first use.
					_textsReady = True : _message = Localizer.Translate("Name cannot contain reserved characters:" & vbCrLf & "~c").Replace("~c", ": \ / | * ? < > """)
					_title = Localizer.Translate("Reserved characters used")
				End If

				ShowBalloon(_title, _message, 3)
			End Sub
			Protected Overrides ReadOnly Property CreateParams() As CreateParams
				Get
					Dim d As CreateParams = MyBase.CreateParams
					If Localizer.RTL Then d.ExStyle = d.ExStyle Or &H500000
					Return d
				End Get
			End Property
			''' <summary>
			''' Blocks the keys that type reserved characters on a US layout. With Shift these are
			''' the comma, period, semicolon, 8 and quote keys; without Shift they are the slash,
			''' divide, multiply and backslash keys. The warning balloon shows once per run of
			''' blocked keys, and the next allowed key hides it.
			''' </summary>
			Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
				Dim reserved As Boolean

				Select Case e.KeyData And Keys.KeyCode
					Case Keys.Oemcomma, Keys.OemPeriod, Keys.OemSemicolon, Keys.D8, Keys.OemQuotes
						reserved = e.Shift

					Case Keys.OemQuestion, Keys.Divide, Keys.Multiply, Keys.OemPipe
						reserved = True

					Case Keys.A
						If e.Control Then
							' Ctrl+A selects all text and skips the base handling.
							e.SuppressKeyPress = True : SelectAll()
						Else
							MyBase.OnKeyDown(e)
						End If
						Return
				End Select

				If reserved Then
					e.SuppressKeyPress = True
					If Not _warned Then _warned = True : ShowReservedWarning()
				Else
					If _warned Then _warned = False : HideBalloon()
					MyBase.OnKeyDown(e)
				End If
			End Sub
		End Class
	End Class
End Class
