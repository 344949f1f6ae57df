' Asks for a new container name and reports the outcome through DialogResult: Yes from Rename, No
' from the Default button, and Cancel from the Cancel button. Each text change keeps the Rename
' button in step with whether the name is non-empty and differs from _originalName. _originalName
' is a Friend field that this class never assigns.
Partial Friend NotInheritable Class dialogRenameContainer

    Private Sub ConfirmRename()
        ' Enter and the Rename button both come here, so the Enabled check keeps Enter from
        ' confirming an empty or unchanged name.
        If RenameButton.Enabled Then DialogResult = DialogResult.Yes : Close()
    End Sub

    'Rename
    Private Sub RenameButton_Click(s As Object, e As EventArgs) Handles RenameButton.Click
        ConfirmRename()
    End Sub

    'Cancel
    Private Sub CancelButton_Click(s As Object, e As EventArgs) Handles CancelButton.Click
        DialogResult = DialogResult.Cancel : Close()
    End Sub

    'Default
    Private Sub DefaultButton_Click(s As Object, e As EventArgs) Handles DefaultButton.Click
        DialogResult = DialogResult.No : Close()
    End Sub

    Public Sub New()
        InitializeComponent()
        FinalizeLayout(408, 136)
    End Sub

    Private Sub Dialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        With NameBox : .Focus() : .SelectAll() : End With
    End Sub

    ''' <summary>
    ''' Bit 1 of _state mirrors RenameButton.Enabled, and bit 2 marks that the empty-name balloon
    ''' was requested. And -2 clears only bit 1.
    ''' </summary>
    Private _state As Integer
    Private _balloonTitle, _balloonText As String
    Friend _originalName As String

    'Name text checker
    Private Sub NameBox_TextChanged(sender As Object, e As EventArgs) Handles NameBox.TextChanged
        If NameBox.TextLength = 0 Then 'blank text
            If (_state And 1) = 1 Then _state = _state And -2 : RenameButton.Enabled = False
            ' The balloon is shown again if it has closed since. Its strings are translated once
            ' and then reused.
            If Not NameBox.BalloonShown OrElse (_state And 2) <> 2 Then
                _state = _state Or 2
                If _balloonTitle Is Nothing Then _balloonTitle = Localizer.Translate("Empty name field") : _balloonText = Localizer.Translate("Container name must not be empty.")
                NameBox.ShowBalloon(_balloonTitle, _balloonText, 3)
            End If
        Else 'not blank text

            If NameBox.BalloonShown AndAlso (_state And 2) = 2 Then NameBox.HideBalloon()

            ' Equals compares the strings by ordinal, so a change of case alone enables Rename.
            If Not Equals(_originalName, NameBox.Text) Then 'name changed
                If (_state And 1) <> 1 Then _state = _state Or 1 : RenameButton.Enabled = True
            Else
                If (_state And 1) = 1 Then _state = _state And -2 : RenameButton.Enabled = False
            End If
        End If
    End Sub

    'Key handlers
    Private Sub NameBox_KeyDown(sender As Object, e As KeyEventArgs) Handles NameBox.KeyDown
        Select Case e.KeyData And Keys.KeyCode
            Case Keys.Enter : e.SuppressKeyPress = True : ConfirmRename()
            Case Keys.Escape : e.SuppressKeyPress = True : Close()
        End Select
    End Sub

    Private Sub HandlePreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles CancelButton.PreviewKeyDown, DefaultButton.PreviewKeyDown, RenameButton.PreviewKeyDown, Me.PreviewKeyDown
        ' Escape on any button or on the form itself closes without setting DialogResult.
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then Close()
    End Sub

End Class
