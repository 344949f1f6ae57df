Imports AldaRix.Controls

''' <summary>
''' Yes is set only when the check box is ticked and the button is clicked; other exits leave No or
''' the form's default result on closing.
''' </summary>
Friend NotInheritable Class dialogLicenseAgreement

    ''' <summary>
    ''' Built from fixed lines joined with vbCrLf, with vbTab indenting sub-items and a doubled
    ''' vbCrLf between sections. The constructor loads it into LicenseTextBox, and because it is
    ''' Friend Shared it can be read without creating the dialog. Quotes inside the text are
    ''' doubled, as VB string literals require.
    ''' </summary>
    Friend Shared ReadOnly Property LicenseText As String
        Get
            ' The text runs in this order: opening notice, preamble, lettered definitions,
            ' numbered license sections, then recitals whose headings repeat the numbers and
            ' titles of license sections 2 and 4.
            Return "IMPORTANT NOTICE - READ CAREFULLY: This license for USERS of the SOFTWARE is the agreement which governs use of the SOFTWARE. By downloading, installing, copying, or otherwise using the SOFTWARE - you agree to be bound by the terms of this license. If you do not agree to the terms of this license do not download, install, copy, or otherwise use the SOFTWARE." & vbCrLf &
                vbCrLf &
                "PREAMBLE" & vbCrLf &
                vbTab & "Ixratec is maintained by a natural person in the course of a purely personal and household activity - research, educational and artistic craftsmanship oriented - which is undertaken within including but not limited to context of social networking, community maintaining, correspondence and maintaining address." & vbCrLf &
                vbTab & "Ixratec is not an enterprise or organization, is nonprofit, is with no connection to a professional or commercial activity." & vbCrLf &
                vbCrLf &
                "DEFINITIONS" & vbCrLf &
                vbTab & "a. LICENSOR. Licensor means including but not limited to licensor as Ixratec projects including but not limited to its affiliates and developers." & vbCrLf &
                vbTab & "b. COMPONENT PARTS. Component parts means including but not limited to all resources, computer programs or other media." & vbCrLf &
                vbTab & "c. SOFTWARE. Software means including but not limited to the computer program and its COMPONENT PARTS." & vbCrLf &
                vbTab & "d. ANY. Any means all kind of including but not limited to possible or impossible, existing or not existing." & vbCrLf &
                vbTab & "e. NON-COMMERCIAL USE. Non-commercial use means that you are not getting compensated in ANY form for the products and, or services you develop directly using the SOFTWARE." & vbCrLf &
                vbTab & "f. THIRD PARTY. Third party mean ANY not related directly or indirectly including but not limited to LICENSOR." & vbCrLf &
                vbTab & "g. USERS. Users means all including but not limited to those whom or that are using the SOFTWARE." & vbCrLf &
                vbTab & "h. INFORMATION. Information means ANY knowledge, facts or data including but not limited to binary, voice or visual." & vbCrLf &
                vbTab & "i. STORAGE. Storage means ANY including but not limited to devices or services capable of keeping INFORMATION." & vbCrLf &
                vbTab & "j. DOWNLOAD. Download means including but not limited to retrieving INFORMATION from STORAGE." & vbCrLf &
                vbTab & "k. UPLOAD. Upload means including but not limited to submitting INFORMATION to STORAGE." & vbCrLf &
                vbTab & "l. STORE. Store means including but not limited to keeping INFORMATION on STORAGE." & vbCrLf &
                vbTab & "m. PERSONAL DATA. INFORMATION relating to an identified or identifiable person or entity." & vbCrLf &
                vbCrLf &
                "LICENSE" & vbCrLf &
                "1. DISCLAIMER OF WARRANTIES AND LIMITATION ON LIABILITY" & vbCrLf &
                vbTab & "a. No Warranties" & vbCrLf &
                vbTab & "THE SOFTWARE IS PROVIDED by LICENSOR ""AS IS"" WITH ALL FAULTS and LICENSOR DISCLAIM ALL WARRANTIES, EITHERWHETHER EXPRESS OR, IMPLIED, OR STATUTORY, INCLUDING BUT NOT LIMITED TO, IMPLIED WARRANTIES OF MERCHANTABILITY AND, FITNESS FOR A PARTICULAR PURPOSE, TITLE, AND NON-INFRINGEMENT." & vbCrLf &
                vbTab & "b. No Liability for Consequential Damages" & vbCrLf &
                vbTab & "TO THE MAXIMUM EXTENT PERMITTED BY APPLICABLE LAW, IN NO EVENT SHALL LICENSOR BE LIABLE FOR ANY SPECIAL, INCIDENTAL, INDIRECT, OR CONSEQUENTIAL DAMAGES WHATSOEVER (INCLUDING, WITHOUT LIMITATION, DAMAGES FOR LOSS OF BUSINESS PROFITS, LOSS OF DATA, BUSINESS INTERRUPTION, LOSS OF BUSINESS INFORMATION, OR ANY OTHER PECUNIARY LOSS) ARISING OUT OF THE USE OF OR INABILITY TO USE THE SOFTWARE, EVEN IF LICENSOR HAS BEEN ADVISED OF THE POSSIBILITY OF SUCH DAMAGES." & vbCrLf &
                "2. LIMITATIONS" & vbCrLf &
                vbTab & "a. No Reverse Engineering. You may not decompile, reverse engineer, disassemble, attempt to derive the source code of, modify." & vbCrLf &
                vbTab & "b. No Separation of Components. The SOFTWARE is licensed as a single product. Its COMPONENT PARTS may not be separated, nor otherwise used separately from the other parts." & vbCrLf &
                vbTab & "c. Free for NON-COMMERCIAL USE. The SOFTWARE is only for NON-COMMERCIAL USE." & vbCrLf &
                vbTab & "d. No Unauthorized Distribution. The SOFTWARE distribution requires LICENSOR authorization." & vbCrLf &
                vbTab & "e. The SOFTWARE must not be used with ANY PERSONAL DATA, unless you agree to hold solely full liability for use of ANY PERSONAL DATA with the SOFTWARE." & vbCrLf &
                "3. MISCELLANEOUS" & vbCrLf &
                vbTab & "a. ANY direct or indirect, included or not included, explanations and regulations or other not mentioned within this license are to be never used directly or indirectly, or at ANY other form against LICENSOR or the SOFTWARE." & vbCrLf &
                vbTab & "b. If ANY provision of this license is inconsistent with, or cannot be fully enforced under, the law, such provision will be construed as limited to the extent necessary to be consistent with and fully enforceable under the law. This license is the final, complete and exclusive agreement between the parties relating to the subject matter hereof, and supersedes all prior or contemporaneous understandings and agreements relating to such subject matter, whether oral or written. This license may only be modified by LICENSOR." & vbCrLf &
                vbTab & "c. You warrant that you have the legal capacity and authority to adhere to this license." & vbCrLf &
                vbTab & "d. You warrant that your use of the SOFTWARE is compliant with this license and ANY applicable laws, rules, codes and regulations." & vbCrLf &
                vbTab & "e. The SOFTWARE may collect, process, UPLOAD, DOWNLOAD or STORE: ANY INFORMATION without confirmation or prior notice." & vbCrLf &
                vbTab & "f. The SOFTWARE and LICENSOR are not responsible for ANY INFORMATION from and including but not limited to action of ANY THIRD PARTY." & vbCrLf &
                "4. PRIVACY POLICY" & vbCrLf &
                vbTab & "a. You acknowledge and agree that the SOFTWARE may use ANY including but not limited to your or all activity with the SOFTWARE, STORAGE, THIRD PARTY or THIRD PARTY SOFTWARE to adjust its material." & vbCrLf &
                vbTab & "b. You acknowledge and agree that the SOFTWARE may collect, process, UPLOAD, DOWNLOAD or STORE: ANY INFORMATION including but not limited to your or all activity with including but not limited to the SOFTWARE, STORAGE, THIRD PARTY or THIRD PARTY SOFTWARE." & vbCrLf &
                vbTab & "c. You acknowledge and agree that the SOFTWARE may not provide ANY security or privacy for ANY including but not limited to the SOFTWARE, INFORMATION, STORAGE, THIRD PARTY or THIRD PARTY SOFTWARE." & vbCrLf &
                vbTab & "d. On its side LICENSOR do not intend to collect, process, UPLOAD, DOWNLOAD or STORE: ANY PERSONAL DATA." & vbCrLf &
                "5. INDEMNIFICATION" & vbCrLf &
                vbTab & "To the maximum extent permitted by law, you agree to defend, indemnify and hold harmless LICENSOR, its affiliates and their respective staff from and against ANY and all claims, actions, suits or proceedings, as well as ANY and all losses, liabilities, damages, costs and expenses (including ANY fees) arising out of or accruing from (a) your use of the SOFTWARE, (b) anything, including but not limited to, created by using the SOFTWARE that infringes ANY copyright, trademark, trade secret, trade dress, patent or other intellectual property right of ANY person or defames ANY person or violates their rights of publicity or privacy, and (c) ANY non-compliance by you with this license agreement." & vbCrLf &
                "6. TERMINATION" & vbCrLf &
                vbTab & "a. This license will automatically terminate if you fail to comply with any of the terms and conditions hereof. In such event, you must immediately stop using and destroy all copies of the SOFTWARE." & vbCrLf &
                vbTab & "b. When this license agreement comes to an end, all of the legal rights that LICENSOR have benefited from (or which have accrued over time whilst this license agreement has been in force) or which are expressed to continue indefinitely, shall be unaffected by this cessation and continue to apply indefinitely." & vbCrLf &
                vbTab & "c. Defensive Suspension. If you commence or participate in any legal proceeding against LICENSOR then LICENSOR may, in its sole discretion, suspend or terminate all license grants and any other rights provided under this license during the pendency of such legal proceedings." & vbCrLf &
                "7. LEGAL NOTICE" & vbCrLf &
                vbTab & "The SOFTWARE is made with and in research and educational purposes, artistic craftsmanship, and good faith. This license refers to the SOFTWARE being licensed under this license." & vbCrLf &
                vbCrLf &
                "RECITALS" & vbCrLf &
                "2. LIMITATIONS" & vbCrLf &
                vbTab & "LICENSOR intent is to:" & vbCrLf &
                vbTab & "a. make character of LICENSOR as well as character and origins of the SOFTWARE, earlier noted in the preamble explicit:" & vbCrLf &
                vbTab & vbTab & "a. being maintained by a natural person in the course of a purely personal and household activity - research, educational and artistic craftsmanship oriented - which is undertaken within including but not limited to context of social networking, community maintaining, correspondence and maintaining address." & vbCrLf &
                vbTab & vbTab & "b. LICENSOR not being an enterprise or organization - being nonprofit, with no connection to a professional or commercial activity." & vbCrLf &
                vbTab & "b. reduce the SOFTWARE versions fragmentation for faults management." & vbCrLf &
                vbTab & "c. make explicit that the SOFTWARE is not meant for use with ANY PERSONAL DATA." & vbCrLf &
                "4. PRIVACY POLICY" & vbCrLf &
                vbTab & "The SOFTWARE being ""AS IS"" may have faults and consequently ANY security and privacy can not be guaranteed. Depending on the SOFTWARE functionality requirements and characteristics it may collect, process, UPLOAD, DOWNLOAD or STORE: ANY INFORMATION - and those functionality requirements and characteristics may reduce or not allow for ANY security or privacy due to including but not limited to technical limitations or requirements." & vbCrLf &
                vbTab & "As LICENSOR shares care for privacy, on its side LICENSOR do not intend to collect, process, UPLOAD, DOWNLOAD or STORE: ANY PERSONAL DATA."
        End Get
    End Property

    ''' <summary>
    ''' Handles PreviewKeyDown for both the form and DisagreeButton, so Escape is seen before the
    ''' key reaches the button. Masking with Keys.KeyCode drops modifier bits, so Shift+Escape
    ''' (Keys.Shift Or Keys.Escape) still reduces to Keys.Escape and counts. The result is No even
    ''' when the check box is ticked, unlike a click.
    ''' </summary>
    Private Sub Dialog_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown, DisagreeButton.PreviewKeyDown
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then
            DialogResult = DialogResult.No
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Escape while reading the text also refuses. SuppressKeyPress stops the key from going on to
    ''' the text box as input once the dialog has decided to close.
    ''' </summary>
    Private Sub LicenseTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles LicenseTextBox.KeyDown
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then
            e.SuppressKeyPress = True
            DialogResult = DialogResult.No
            Close()
        End If
    End Sub

    ''' <summary>
    ''' The one button serves both answers: the check box decides between Yes and No at click time,
    ''' so the result always matches the label that AgreeCheckBox_CheckedChanged has set.
    ''' </summary>
    Private Sub DisagreeButton_Click(s As Object, e As EventArgs) Handles DisagreeButton.Click
        If AgreeCheckBox.Checked Then
            DialogResult = DialogResult.Yes
        Else
            DialogResult = DialogResult.No
        End If
        Close()
    End Sub

    ''' <summary>
    ''' This parameterless handler is accepted through VB's relaxed delegate binding. It relabels
    ''' the button so the user sees which answer a click will give; the English strings are what
    ''' Localizer.Translate receives.
    ''' </summary>
    Private Sub AgreeCheckBox_CheckedChanged() Handles AgreeCheckBox.CheckedChanged
        If AgreeCheckBox.Checked Then
            DisagreeButton.Text = Localizer.Translate("I agree")
        Else
            DisagreeButton.Text = Localizer.Translate("I disagree")
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole control tree in code. Layout is suspended on the panel and the form while
    ''' properties are set, so each assignment does not trigger its own relayout.
    ''' </summary>
    Public Sub New()
        DisagreeButton = New Button
        LicenseTextBox = New TextBox
        AgreeCheckBox = New CheckBox
        _bottomPanel = New Panel
        _bottomPanel.SuspendLayout()
        SuspendLayout()
        ' 
        ' DisagreeButton
        ' 
        With DisagreeButton
            ' Cancel is only the value the button hands to the form when clicked; the Click
            ' handler then overwrites it with Yes or No.
            .DialogResult = DialogResult.Cancel
            ' Positions and sizes are written for the 594×375 design size and passed through
            ' ScalePoint and ScaleSize. The button sits at x 508, and 508 + 75 = 583 leaves an
            ' 11-unit margin inside the 594-wide panel.
            .Location = ScalePoint(508, 8)
            .Size = ScaleSize(75, 23)
            .TabIndex = 1
            .Text = Localizer.Translate("I disagree")
        End With
        ' 
        ' LicenseTextBox
        ' 
        With LicenseTextBox
            ' Styled to read like a page rather than an input field: no border, a light
            ' background, the default arrow cursor instead of a text cursor, read-only, and a
            ' vertical scroll bar for the long text.
            .BackColor = SystemColors.ControlLightLight
            .BorderStyle = BorderStyle.None
            .Cursor = Cursors.Default
            .Dock = DockStyle.Fill
            .Multiline = True
            .RightToLeft = RightToLeft.No
            .ReadOnly = True
            .Text = LicenseText
            .ScrollBars = ScrollBars.Vertical
            ' 337 is the 375 design height minus the panel's 38; with Dock Fill, layout recomputes
            ' this size anyway.
            .Size = ScaleSize(594, 337)
            .TabIndex = 1
        End With
        ' 
        ' AgreeCheckBox
        ' 
        With AgreeCheckBox
            ' AutoSize lets the translated label decide the width, so the 405×17 size is only a
            ' starting value.
            .AutoSize = True
            .Location = ScalePoint(12, 12)
            .Size = ScaleSize(405, 17)
            .TabIndex = 2
            .Text = Localizer.Translate("I acknowledge that I read and agree to this license terms and agreements")
            .UseVisualStyleBackColor = True
        End With
        ' 
        ' _bottomPanel
        ' 
        With _bottomPanel
            ' The Control color sets the button strip apart from the lighter text area above it.
            .BackColor = SystemColors.Control
            With .Controls
                .Add(AgreeCheckBox)
                .Add(DisagreeButton)
            End With
            .Dock = DockStyle.Bottom
            ' The y of 337 matches the text box height, though Dock Bottom places the panel
            ' regardless of this value.
            .Location = ScalePoint(0, 337)
            .Size = ScaleSize(594, 38)
            .TabIndex = 34
        End With
        ' 
        ' dialogLicenseAgreement
        ' 
        With Me
            ' Escape on a control with no Escape handler of its own, such as the check box, clicks
            ' DisagreeButton through CancelButton, so the Click handler's check box rule decides
            ' the result there.
            .CancelButton = DisagreeButton
            With .Controls
                ' The Fill control is added before the panel. WinForms docks later-added controls
                ' first, so the panel claims its 38 units at the bottom and the text box fills the
                ' remaining 337.
                .Add(LicenseTextBox)
                .Add(_bottomPanel)
            End With
            ' A fixed border with no maximize or minimize box keeps the layout at its design size,
            ' and TopMost with CenterScreen keeps the agreement in front and centered.
            .FormBorderStyle = FormBorderStyle.FixedDialog
            .ImeMode = ImeMode.Off
            .MaximizeBox = False
            .MinimizeBox = False
            .TopMost = True
            .StartPosition = FormStartPosition.CenterScreen
            .Text = Localizer.Translate("License Agreement")
            .Icon = Startup.Icon
            ' The panel resumes with an immediate layout so its docked size is settled before
            ' FinalizeLayout gets the 594×375 design size, that is, the 337 text area plus the 38
            ' panel.
            _bottomPanel.ResumeLayout(True)
            FinalizeLayout(594, 375)
        End With
    End Sub

    ''' <summary>
    ''' Runs the base load logic first, then clears any selection in the text box so it opens with
    ''' the caret at the start rather than with highlighted text.
    ''' </summary>
    Protected Overrides Sub OnLoadCore(e As EventArgs)
        MyBase.OnLoadCore(e)
        LicenseTextBox.Select(0, 0)
    End Sub
End Class
