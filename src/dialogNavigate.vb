' Asks whether to open a given network address, showing it in a read-only box next to a privacy
' notice about server logs. The result is Yes only through Accept, which the Yes button and Enter
' in the address box both reach. No, Escape and the window's close button leave DialogResult
' unset, which a modal form reports as Cancel. The No button takes focus when the form first
' appears.
Imports AldaRix.Controls

Friend Class dialogNavigate

    ''' <summary>
    ''' The url is only displayed here, exactly as given.
    ''' </summary>
    Public Sub New(url As String)
        _actions = New ActionsList
        NoButton = New Button
        YesButton = New Button
        _header = New HeaderLabel
        _privacyLabel = New Label
        _resourceLabel = New Label
        ResourceTextBox = New TextBox
        _actions.SuspendLayout()
        Dim sz As Drawing.Size
        SuspendLayout()

        With _actions.Controls
            .Add(NoButton)
            .Add(YesButton)
        End With
        With _actions
            .Dock = DockStyle.Bottom
            .Size = ScaleSize(496, 42)
            .TabIndex = 4
        End With

        ' Both buttons share one scaled 75×23 size; No sits at x 411, and Yes sits 81 units to its
        ' left at 330.
        sz = ScaleSize(75, 23)
        With NoButton
            .Location = ScalePoint(411, 11)
            .Size = sz
            .TabIndex = 0
            .Text = Localizer.Translate("No")
            .UseVisualStyleBackColor = True
        End With
        With YesButton
            .Location = ScalePoint(330, 11)
            .Size = sz
            .TabIndex = 5
            .Text = Localizer.Translate("Yes")
            .UseVisualStyleBackColor = True
        End With

        With _header
            .Dock = DockStyle.Top
            .Size = ScaleSize(496, 45)
            .TabIndex = 1
            .Text = Localizer.Translate("Do you want to open this network resource?")
        End With

        With _privacyLabel
            .Location = ScalePoint(11, 92)
            .Size = ScaleSize(475, 140)
            .TabIndex = 3
            .Text = Localizer.Translate("In context of personal data (information relating to an identified or identifiable person or entity) privacy please mind that when accessing network resource there might be system logs, statistics or any other as well as custom privacy policies and terms of use.") & ControlChars.CrLf & ControlChars.CrLf & Localizer.Translate("System logs are information like for example IP address (unique number defining access point used to connect to given network resource), what made request, date and time of a request and what is requested - that server providing some network resource might store, when attempting to access network resource it might provide.")
        End With
        With _resourceLabel
            .Location = ScalePoint(12, 60)
            .AutoSize = True
            .MaximumSize = ScaleSize(112, 17)
            .TabIndex = 2
            .Text = Localizer.Translate("Network resource:")
        End With
        With ResourceTextBox
            .Location = ScalePoint(130, 57)
            .ReadOnly = True
            .Size = ScaleSize(356, 20)
            .Text = url
            .TabIndex = 2
        End With

        With Me
            With .Controls
                .Add(_resourceLabel)
                .Add(ResourceTextBox)
                .Add(_privacyLabel)
                .Add(_header)
                .Add(_actions)
            End With
            .Icon = TrayIconFactory.RingDotIcon
            ' _sizeMode is set to 2, and the 496×275 design size goes to FinalizeLayout after the
            ' button strip resumes without an immediate layout.
            ._sizeMode = 2
            .MaximizeBox = False
            .MinimizeBox = False
            .StartPosition = FormStartPosition.CenterScreen
            .Text = Localizer.Translate("Open Network Resource?")
            _actions.ResumeLayout(False)
            FinalizeLayout(496, 275)
        End With
    End Sub

    ''' <summary>
    ''' Limits the focus move in OnShown to the first showing.
    ''' </summary>
    Dim _shown As Boolean

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If Not _shown Then
            _shown = True
            ' Starting focus on No means a reflexive Enter declines instead of opening the
            ' resource.
            NoButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Shared by the Yes button and by Enter in the address box, so both give the same Yes result.
    ''' </summary>
    Private Sub Accept()
        DialogResult = Windows.Forms.DialogResult.Yes
        Close()
    End Sub

    ''' <summary>
    ''' SuppressKeyPress stops Enter and Escape from reaching the text box as input once they have
    ''' been acted on.
    ''' </summary>
    Private Sub ResourceTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ResourceTextBox.KeyDown
        Select Case e.KeyData And Keys.KeyCode
            Case Keys.Enter
                e.SuppressKeyPress = True
                Accept()
            Case Keys.Escape
                e.SuppressKeyPress = True
                Close()
        End Select
    End Sub

    ''' <summary>
    ''' Escape closes from the form or from either button, and masking with Keys.KeyCode lets a
    ''' modified Escape such as Shift+Escape count too.
    ''' </summary>
    Private Sub Dialog_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown, NoButton.PreviewKeyDown, YesButton.PreviewKeyDown
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then
            Close()
        End If
    End Sub

    Private Sub YesButton_Click(s As Object, e As EventArgs) Handles YesButton.Click
        Accept()
    End Sub

    Private Sub NoButton_Click(s As Object, e As EventArgs) Handles NoButton.Click
        Close()
    End Sub
End Class
