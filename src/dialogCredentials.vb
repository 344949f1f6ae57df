Imports System.Security
Imports AldaRix.Controls

''' <summary>
''' Asks for the account a file is opened as (see ShellLauncher.OpenFile): a user name, written
''' "user", "DOMAIN\user" or "user@domain", and its password. OK, also reached by Enter, is enabled
''' once a user name is given.
''' </summary>
Friend NotInheritable Class dialogCredentials
    Inherits ThemedForm

    Dim _actions As ActionsList
    Dim _header As HeaderLabel
    Dim _userLabel, _passwordLabel As Label
    Private WithEvents UserBox, PasswordBox As TextBox
    Private WithEvents OkButton, CloseButton As Button

    ''' <summary>
    ''' The name without a "DOMAIN\" part.
    ''' </summary>
    Friend ReadOnly Property UserName As String
        Get
            Dim name As String = UserBox.Text.Trim()
            Return name.Substring(name.IndexOf("\"c) + 1)
        End Get
    End Property

    ''' <summary>
    ''' The "DOMAIN\" part of the name, or Nothing.
    ''' </summary>
    Friend ReadOnly Property Domain As String
        Get
            Dim name As String = UserBox.Text.Trim()
            Dim slash As Integer = name.IndexOf("\"c)
            Return If(slash > 0, name.Substring(0, slash), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' A new read-only copy of the password each time it is read.
    ''' </summary>
    Friend ReadOnly Property Password As SecureString
        Get
            Dim secure As New SecureString()
            For Each c As Char In PasswordBox.Text
                secure.AppendChar(c)
            Next
            secure.MakeReadOnly()
            Return secure
        End Get
    End Property

    Public Sub New()
        _actions = New ActionsList
        OkButton = New Button
        CloseButton = New Button
        _header = New HeaderLabel
        _userLabel = New Label
        _passwordLabel = New Label
        UserBox = New TextBox
        PasswordBox = New TextBox
        _actions.SuspendLayout()
        Dim sz As Drawing.Size
        SuspendLayout()

        With _actions.Controls
            .Add(OkButton)
            .Add(CloseButton)
        End With
        With _actions
            .Dock = DockStyle.Bottom
            .Size = ScaleSize(396, 42)
            .TabIndex = 5
        End With

        sz = ScaleSize(75, 23)
        With OkButton
            .Location = ScalePoint(230, 11)
            .Size = sz
            .TabIndex = 0
            .Text = Localizer.Translate("OK")
            .Enabled = False
            .UseVisualStyleBackColor = True
        End With
        With CloseButton
            .Location = ScalePoint(311, 11)
            .Size = sz
            .TabIndex = 1
            .Text = Localizer.Translate("Cancel")
            .UseVisualStyleBackColor = True
        End With

        With _header
            .Dock = DockStyle.Top
            .Size = ScaleSize(396, 45)
            .TabIndex = 0
            .Text = Localizer.Translate("Open as another user")
        End With
        With _userLabel
            .Location = ScalePoint(12, 60)
            .AutoSize = True
            .MaximumSize = ScaleSize(112, 17)
            .Text = Localizer.Translate("User name:")
        End With
        With UserBox
            .Location = ScalePoint(130, 57)
            .Size = ScaleSize(256, 20)
            .TabIndex = 1
        End With
        With _passwordLabel
            .Location = ScalePoint(12, 90)
            .AutoSize = True
            .MaximumSize = ScaleSize(112, 17)
            .Text = Localizer.Translate("Password:")
        End With
        With PasswordBox
            .Location = ScalePoint(130, 87)
            .Size = ScaleSize(256, 20)
            .UseSystemPasswordChar = True
            .TabIndex = 2
        End With

        With Me
            With .Controls
                .Add(_userLabel)
                .Add(UserBox)
                .Add(_passwordLabel)
                .Add(PasswordBox)
                .Add(_header)
                .Add(_actions)
            End With
            .Icon = TrayIconFactory.RingDotIcon
            ._sizeMode = 2
            .MaximizeBox = False
            .MinimizeBox = False
            .StartPosition = FormStartPosition.CenterScreen
            .Text = Localizer.Translate("Credentials")
            .AcceptButton = OkButton
            .CancelButton = CloseButton
            _actions.ResumeLayout(False)
            FinalizeLayout(396, 164)
        End With
    End Sub

    Private Sub UserBox_TextChanged(s As Object, e As EventArgs) Handles UserBox.TextChanged
        OkButton.Enabled = UserName.Length > 0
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
