' Runs a set up dialog that either turns the tiles of a template layout into container folders
' with stored window placements, or ends with set up left to the user. The layout list feeds the
' desktop preview, and ApplySetup reads the preview's tiles. Finish and Enter call ApplySetup,
' while Escape and the title bar close go through OnFormClosing, which asks before skipping. The
' shared _closeAllowed flag must be set before any close the code itself means to make, or that
' close would prompt too.
Partial Friend NotInheritable Class dialogQuickSetup

    ''' <summary>
    ''' _previewReady stays False until the form is shown, so list selections made during
    ''' initialization never reach the preview.
    ''' </summary>
    Private _closeAllowed, _previewReady As Boolean

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only user-initiated closes are questioned. ApplySetup sets _closeAllowed right
        ' before calling Close, so that close goes through without the prompt.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not _closeAllowed Then
            If MsgBox(Localizer.Translate("~n set up was not finished.").Replace("~n", "AldaRix") & vbCrLf & vbCrLf & Localizer.Translate("Skip set up?"), MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + Localizer.LayoutStyle, Localizer.Translate("Skip Set Up?")) = MsgBoxResult.Yes Then _closeAllowed = True Else e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Sub New()
        InitializeComponent()
        FinalizeLayout(706, 459)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        _previewReady = True
        TemplateRadio.Focus()
    End Sub

    'Preview changing handler
    Private Sub LayoutList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LayoutList.SelectedIndexChanged
        If _previewReady Then DesktopPreview.Layout = LayoutList.SelectedIndex
    End Sub

    'Radio buttons change
    Private Sub TemplateRadio_CheckedChanged(sender As Object, e As EventArgs) Handles TemplateRadio.CheckedChanged
        ' Only the template branch of ApplySetup reads the list and preview, so manual mode
        ' disables them and template mode enables them again.
        LayoutList.Enabled = True : DesktopPreview.Enabled = True
    End Sub
    Private Sub ManualRadio_CheckedChanged(sender As Object, e As EventArgs) Handles ManualRadio.CheckedChanged
        LayoutList.Enabled = False : DesktopPreview.Enabled = False
    End Sub

    ''' <summary>
    ''' Only a run that completes reaches the Close after the Try block. Cancel on the directory
    ''' prompt or Abort on a container prompt returns early and leaves the dialog open, and tiles
    ''' already processed stay stored.
    ''' </summary>
    Private Sub ApplySetup()
        Dim minWidth As Integer, provider As NameHelper.PathProvider = Nothing
        Try
            If TemplateRadio.Checked Then
                Dim dirPath As String
                Dim primary As SystemMonitor.ScreenLayout.MonitorRect = SystemMonitor.CurrentLayout.PrimaryMonitor
                '- define containers directory -
                dirPath = NameHelper.F5 & "Containers\"
                'pre-create it
redoDirU:       If Not FileHelper.HP(dirPath, 8192) Then
                    ' Retry jumps back to redoDirU and tests again, so the prompt repeats until HP
                    ' succeeds or the user cancels.
                    If MsgBox(Localizer.Translate("Containers directory could not be created."), Localizer.LayoutStyle + MsgBoxStyle.Critical + MsgBoxStyle.RetryCancel, Localizer.Translate("Containers Directory Creation Failure")) = MsgBoxResult.Cancel Then Return Else GoTo redoDirU
                End If

                Dim key As String, edge As Integer, path As String, delta, tileHeight, tileWidth, posX, posY As Integer
                With AppConfig.Database
                    Try
                        For Each tile As Controls.DesktopPreviewBox.PreviewTile In DesktopPreview._tiles
                            Try
                                ' Span picks the folder: 2 and 1 come from one provider created on
                                ' first need, and 3 is Downloads, taken from the shell provider
                                ' when OsVersionIndex is 2 or more and otherwise from a translated
                                ' folder under ZRD. Any other span falls through to a subfolder
                                ' named after the tile's label under dirPath.
                                Select Case tile.Span
                                    Case 2 'documents
                                        If provider Is Nothing Then provider = NameHelper.PathProvider.n
                                        path = provider.pM
                                    Case 1 'pictures
                                        If provider Is Nothing Then provider = NameHelper.PathProvider.n
                                        path = provider.pFV
                                    Case 3 'downloads
                                        If SystemMonitor.OsVersionIndex >= 2 Then
                                            If provider Is Nothing Then provider = New NameHelper.ShellPathProvider
                                            path = CType(provider, NameHelper.ShellPathProvider).pDW
                                        Else
                                            path = NameHelper.ZRD & Localizer.Translate("Downloads")
                                            If FileHelper.HP(path, 8192) Then GoTo skipCrDir Else GoTo andSkipSPF
                                        End If
                                    Case Else
                                        GoTo andSkipSPF
                                End Select
                                ' A known folder that HP accepts is used as is and skips the
                                ' creation loop. An empty path or a failed check falls back to a
                                ' container subfolder.
                                If path IsNot Nothing AndAlso path.Length <> 0 Then If FileHelper.HP(path, 8192) Then GoTo skipCrDir
andSkipSPF:                     path = dirPath & tile.Label
                            Catch
                                Continue For
                            End Try
                            ' Retry repeats the check, Ignore leaves this tile unstored and moves
                            ' to the next, and Abort ends the whole set up.
                            While Not FileHelper.HP(path, 8192)
                                Select Case MsgBox(Localizer.Translate("Container directory could not be created."), Localizer.LayoutStyle + MsgBoxStyle.Critical + MsgBoxStyle.AbortRetryIgnore, Localizer.Translate("Container Directory Creation Failure"))
                                    Case MsgBoxResult.Ignore : GoTo newSu
                                    Case MsgBoxResult.Abort : Return
                                    Case Else
                                End Select
                            End While
skipCrDir:                  With primary
                                ' Percentages scale the primary monitor's work area with integer
                                ' division. For example, PercentX 25 on a WorkWidth of 1920 gives
                                ' posX 480.
                                posX = tile.PercentX * .WorkWidth \ 100 : posY = tile.PercentY * .WorkHeight \ 100 : tileWidth = tile.PercentWidth * .WorkWidth \ 100 : tileHeight = tile.PercentHeight * .WorkHeight \ 100
                            End With
                            Select Case tile.type
                                Case 0 : minWidth = mDPI.Scaled108
                            End Select
                            ' minWidth is assigned only for type 0 and otherwise keeps its last
                            ' value. If minWidth is 108, an 80-wide tile becomes 108 with delta
                            ' 28, and it moves 28 left when its new right edge passes
                            ' primary.Right.
                            If tileWidth < minWidth Then
                                delta = minWidth - tileWidth : tileWidth = minWidth : edge = posX + tileWidth : If edge > primary.Right Then posX -= delta
                            End If
                            ' Height gets the same treatment against Scaled163, and the tile
                            ' shifts up when its bottom would pass primary.Bottom.
                            If tileHeight < mDPI.Scaled163 Then
                                delta = mDPI.Scaled163 - tileHeight : tileHeight = mDPI.Scaled163 : edge = posY + tileHeight : If edge > primary.Bottom Then posY -= delta
                            End If
                            path = NameHelper.ZCb(path) : If AppConfig.IsLoaded Then path = NameHelper.Z5a(path)
                            ' Every setting for a folder is keyed by the hash of its final path.
                            ' The rectangle key also carries the monitor's device name, so each
                            ' monitor keeps its own placement.
                            key = HashUtil.CompactHash(path) : .SetValue(Of String)("fld_" & key, path) : .SetValue(Of Byte)("type_" & key, tile.type)
                            .SetValue(Of Rectangle)(key & "_PRM" & primary.DeviceName, New Rectangle(posX, posY, tileWidth, tileHeight))
                            Select Case tile.type
                                Case 0 : If (tile.Flags And 32) = 32 Then .SetValue(Of Boolean)("shownameonbottom_" & key, True)
                                    If (tile.Flags And 4096) = 4096 Then .SetValue(Of Boolean)("showname_" & key, True)
                            End Select
newSu:                  Next
                    Finally
                        If provider IsNot Nothing Then provider.d()
                    End Try
                End With
                Startup.ActiveWindow.CN6()
                ' Mono raises FormClosing (UserClosing) inside the DialogResult setter, so the
                ' flag is set first, or a finished set up would ask "Skip set up?".
                _closeAllowed = True : DialogResult = DialogResult.Yes
            Else : _closeAllowed = True : DialogResult = DialogResult.No
            End If
        Finally
        End Try : _closeAllowed = True : Close()
    End Sub

    'Finish handler
    Private Sub FinishButton_Click(sender As Object, e As EventArgs) Handles FinishButton.Click
        ApplySetup()
    End Sub

    'Key handler
    Private Sub HandleKeyDown(sender As Object, e As KeyEventArgs) Handles DesktopPreview.KeyDown, AutoStartCheck.KeyDown, LayoutList.KeyDown, TemplateRadio.KeyDown, ManualRadio.KeyDown
        ' Masking with KeyCode drops modifiers, so Shift+Enter also applies. Escape calls Close
        ' while _closeAllowed is still False, so it gets the skip prompt.
        Select Case e.KeyData And Keys.KeyCode
            Case Keys.Enter : e.SuppressKeyPress = True : ApplySetup()
            Case Keys.Escape : e.SuppressKeyPress = True : Close()
        End Select
    End Sub

End Class
