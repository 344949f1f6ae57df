''' <summary>
''' Shows the license text in a read-only, borderless, multiline text box that fills a fixed dialog
''' centered on screen. Escape closes the window from two handlers, the form's PreviewKeyDown and
''' the text box's KeyDown, and the latter also suppresses the key press.
''' </summary>
Friend NotInheritable Class windowLicense : Inherits ThemedForm
    Private WithEvents LicenseTextBox As New TextBox
    Protected Overrides Sub OnLoadCore(ByVal e As EventArgs)
        MyBase.OnLoadCore(e)
        ' After the base load has run, Select(0, 0) puts the caret at the start with nothing
        ' selected.
        LicenseTextBox.Select(0, 0)
    End Sub   ' OnLoadCore
    Public Sub New()
        SuspendLayout()
        With LicenseTextBox
            .BackColor = SystemColors.ControlLightLight
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Cursor = Cursors.Default
            .Dock = DockStyle.Fill
            .RightToLeft = Windows.Forms.RightToLeft.No
            .Multiline = True
            .Text = dialogLicenseAgreement.LicenseText
            .ReadOnly = True
            .ScrollBars = ScrollBars.Vertical
            .ShortcutsEnabled = False
            .TabIndex = 0
        End With
        With Controls
            .Add(LicenseTextBox)
        End With

        With Me
            .FormBorderStyle = FormBorderStyle.FixedDialog
            .Icon = Startup.Icon
            .MaximizeBox = False
            .MinimizeBox = False
            .StartPosition = FormStartPosition.CenterScreen
            .Text = Localizer.Translate("License")
            .FinalizeLayout(594, 372)
        End With
    End Sub     ' New
    Private Sub FormPreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        ' Masking with Keys.KeyCode strips the modifier bits, so Shift+Escape or Ctrl+Escape also
        ' closes the window.
        Select Case (e.KeyData And Keys.KeyCode)
            Case Keys.Escape
                Close()
        End Select
    End Sub   ' FormPreviewKeyDown
    Private Sub LicenseTextBoxKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles LicenseTextBox.KeyDown
        Select Case (e.KeyData And Keys.KeyCode)
            Case Keys.Escape
                ' Suppressing the key press keeps the text box from getting a KeyPress for Escape
                ' while the form closes.
                e.SuppressKeyPress = True
                Close()
        End Select
    End Sub   ' LicenseTextBoxKeyDown
End Class   ' windowLicense
