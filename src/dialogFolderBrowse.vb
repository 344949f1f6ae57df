Imports AldaRix.Controls

''' <summary>
''' Asks for a folder. Description is shown above a box that holds the path, which is typed or
''' pasted. OK, also reached by Enter, is enabled only while the box names an existing folder, and
''' SelectedPath then holds it. Cancel, Escape or a plain close leave SelectedPath as it was.
''' </summary>
Friend NotInheritable Class dialogFolderBrowse
    Inherits ThemedForm

    Dim _actions As ActionsList
    Dim _header As HeaderLabel
    Dim _pathLabel As Label
    Private WithEvents PathBox As TextBox
    Private WithEvents OkButton, CloseButton As Button

    ''' <summary>
    ''' The folder the box starts with, and the one chosen after OK.
    ''' </summary>
    Friend SelectedPath As String

    Friend Property Description As String
        Get
            Return _header.Text
        End Get
        Set(value As String)
            _header.Text = value
        End Set
    End Property

    Public Sub New()
        _actions = New ActionsList
        OkButton = New Button
        CloseButton = New Button
        _header = New HeaderLabel
        _pathLabel = New Label
        PathBox = New TextBox
        _actions.SuspendLayout()
        Dim sz As Drawing.Size
        SuspendLayout()

        With _actions.Controls
            .Add(OkButton)
            .Add(CloseButton)
        End With
        With _actions
            .Dock = DockStyle.Bottom
            .Size = ScaleSize(496, 42)
            .TabIndex = 3
        End With

        sz = ScaleSize(75, 23)
        With OkButton
            .Location = ScalePoint(330, 11)
            .Size = sz
            .TabIndex = 0
            .Text = Localizer.Translate("OK")
            .Enabled = False
            .UseVisualStyleBackColor = True
        End With
        With CloseButton
            .Location = ScalePoint(411, 11)
            .Size = sz
            .TabIndex = 1
            .Text = Localizer.Translate("Cancel")
            .UseVisualStyleBackColor = True
        End With

        With _header
            .Dock = DockStyle.Top
            .Size = ScaleSize(496, 45)
            .TabIndex = 0
        End With
        With _pathLabel
            .Location = ScalePoint(12, 60)
            .AutoSize = True
            .MaximumSize = ScaleSize(112, 17)
            .TabIndex = 1
            .Text = Localizer.Translate("Folder:")
        End With
        With PathBox
            .Location = ScalePoint(130, 57)
            .Size = ScaleSize(356, 20)
            .TabIndex = 2
        End With

        With Me
            With .Controls
                .Add(_pathLabel)
                .Add(PathBox)
                .Add(_header)
                .Add(_actions)
            End With
            .Icon = TrayIconFactory.RingDotIcon
            ._sizeMode = 2
            .MaximizeBox = False
            .MinimizeBox = False
            .ShowInTaskbar = False
            .StartPosition = FormStartPosition.CenterScreen
            .Text = Localizer.Translate("Browse For Folder")
            .AcceptButton = OkButton
            .CancelButton = CloseButton
            _actions.ResumeLayout(False)
            FinalizeLayout(496, 134)
        End With
    End Sub

    ''' <summary>
    ''' Shows the dialog over the window owner (a window handle, Zero for none) and returns OK or
    ''' Cancel.
    ''' </summary>
    Friend Overloads Function ShowDialog(ByVal owner As IntPtr) As DialogResult
        PathBox.Text = If(SelectedPath, String.Empty)
        ' A closed show leaves the form stopped (Close, and the handle Mono destroys after a modal
        ' show); a folder browser shows again, as AddPlace asks after a duplicate, so it runs again.
        _state = StateRunning
        Dim result As DialogResult = ShowDialog(Control.FromHandle(owner))
        ' The folder comes back as a Windows folder browser gives it: a full path without a trailing
        ' separator (a root keeps its own), the form the place list holds.
        If result = DialogResult.OK Then
            SelectedPath = IO.Path.GetFullPath(PathBox.Text.Trim())
            If SelectedPath.Length > IO.Path.GetPathRoot(SelectedPath).Length Then SelectedPath = SelectedPath.TrimEnd("\"c, "/"c)
        End If
        Return result
    End Function

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        PathBox.Focus()
        ' A path longer than the box scrolls it (see TextBoxes.XlibLockedTarget).
        SyncLock AldaRix.Controls.TextBoxes.XlibLockedTarget.XlibLock : PathBox.SelectAll() : End SyncLock
    End Sub

    Private Sub PathBox_TextChanged(s As Object, e As EventArgs) Handles PathBox.TextChanged
        Dim path As String = PathBox.Text.Trim()
        OkButton.Enabled = path.Length > 0 AndAlso IO.Directory.Exists(path)
    End Sub

    Private Sub OkButton_Click(s As Object, e As EventArgs) Handles OkButton.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub CloseButton_Click(s As Object, e As EventArgs) Handles CloseButton.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
