' Offers a choice between staying portable and creating a local install, and does the copying for
' the local install on a background worker. PerformAction starts CreateLocalCopy on an
' InvokerThread. The worker reports progress, cancellation and its result back to the form through
' Invoke on cached delegates. _state3 is the only state shared between the UI and the worker. Its
' changes during copying use Interlocked.CompareExchange so that a cancel and a failure cannot
' overwrite each other. ShowResult reads the final state to choose the result shown.
Imports System.Globalization
Imports System.Threading

Partial Friend NotInheritable Class dialogPortabilityPortable
    Inherits ThemedForm

    '0 - Initialized / Idle
    '1 - Copying
    '2 - Failed / Failing
    '3 - Cancelled
    '4 - Cancelling
    '5 - Closing
    '6 - Success
    '7 - Cancelled
    '8 - Error
    Friend _exePath As String
    ''' <summary>
    ''' In practice 3 comes from the action button, and the result is shown. 4 comes from Escape or
    ''' the close box, and ShowResult closes the form instead of showing a result.
    ''' </summary>
    Friend _state3 As Integer

    Private _autoStart As Boolean

    Private _worker As InvokerThread

    Private _createText As String = Localizer.Translate("&Create")
    Private _closeText As String = Localizer.Translate("&Close")

    ''' <summary>
    ''' Used once per container folder, with a source pattern ending in "*", so the folder's
    ''' contents go into d.
    ''' </summary>
    Friend Shared Sub CopyFolder(ByVal s As String, ByVal d As String)
        ' The shell's copy does what xcopy would, as there is no xcopy here; d is
        ' made first, as xcopy does for a target ending in "\".
        FileHelper.HP(d, 8192)
        ShellFileOps.Copy(s, d, True, False)
    End Sub

    Private Sub CreateLocalCopy()
        Dim s As String = Nothing
        Dim sc As String = Nothing
        ' Maps each stored relative folder path (the fld_ value) to its new absolute target under
        ' sc. The copy loop later walks it as source-to-destination pairs.
        Dim dc As New Dictionary(Of String, String)(16)

        Try
            ' Picks one of two NameHelper bases for the install folder. s stays Nothing if this
            ' throws, which the cleanup in Catch tolerates.
            If SystemMonitor.IsWin64OrServer Then
                s = NameHelper.zP6
            Else
                s = NameHelper.zP8
            End If

            s &= "AldaRix\"

            ' A False from HP is turned into an exception so that the Catch path cleans up and
            ' finishes the dialog.
            If Not FileHelper.HP(s, 8192) Then Throw New Exception
            _exePath = s & "AldaRix.exe"

            ' Copies run on this worker and are done before np.dat is opened below.
            ShellFileOps.Copy(NameHelper.CXO, _exePath, False, False)
            ' Under Mono the program needs its config (dll map) and the stand-ins beside it.
            ShellFileOps.Copy({NameHelper.CXO & ".config", NameHelper.ZDN(NameHelper.CXO) & "lib*.so", NameHelper.ZDN(NameHelper.CXO) & "AldaRix.ComStubs.dll"}, s, False, False)

            sc = NameHelper.ZRD & ".AldaRix\"

            If Not FileHelper.HP(sc, 8192) Then Throw New Exception
            If Not FileHelper.HP(sc & "Containers\", 8192) Then Throw New Exception

            ' "*.dat" copies every store, np.dat included.
            ShellFileOps.Copy({NameHelper.F5 & "Themes\", NameHelper.F5 & "*.dat", NameHelper.C1E}, sc, False, False)

            Dim ss As String = Nothing, d As String = Nothing
            Dim n As Integer

            ' Opens the copied np.dat under sc, so these edits change only the local copy's store.
            Using db As New lib_database(sc & "np.dat", True)
                With db
                    .Remove("mgc")

                    Dim t As SortedArrayMap(Of String, String) = .GetByPrefix(Of String)("fld_")
                    Dim w As Boolean

                    ' GetByPrefix gives Nothing when no key matches.
                    While t IsNot Nothing AndAlso t.PopValue(ss, d)
                        If GraphicsResources.InvariantCompareInfo.IsPrefix(d, "Places\Containers\", CompareOptions.Ordinal) Then
                            ' Substring(7) drops "Places\". For example, d =
                            ' "Places\Containers\Work\" gives v = sc & "Containers\Work\".
                            Dim v As String = sc & d.Substring(7)

                            ' Two entries mapping to the same target would share a folder. The
                            ' second one is sent to a numbered folder instead: Containers\0\, then
                            ' Containers\1\, and so on, with n starting at 0.
                            If dc.ContainsValue(v) Then
                                Dim kind As Byte = .GetOrDefault(Of Byte)("type_" & ss, 0)

                                If Not .ContainsKey("name_" & ss) Then .SetValue("name_" & ss, PlaceSorter.zqr(d))

                                v = sc & "Containers\" & n & "\"

                                n += 1
                            End If

                            ' dc.Add throws on a repeated d, which sends the whole copy to the
                            ' failure path.
                            dc.Add(d, v)
                            .SetValue("fld_" & ss, v)
                        End If

                        ShellFileOps.Copy(NameHelper.F5 & ss & ".dat", sc, False, True)
                    End While

                    Dim vg As MatchRule

                    Dim f As SortedArrayMap(Of String, MatchRule) = .GetByPrefix(Of MatchRule)("rule_")

                    While f IsNot Nothing AndAlso f.PopValue(ss, vg)
                        ' Only rules whose key exactly matches an original fld_ path are
                        ' rewritten. w makes sure only changed rules are written back.
                        ' Looked up by the stored path, the form the fld_ keys of dc have
                        ' (the key read back is made absolute and would not match).
                        If dc.TryGetValue(vg.Primary, d) Then
                            vg.PrimaryKey = d
                            vg.Primary = d
                            w = True
                        End If

                        If dc.TryGetValue(vg.Secondary, d) Then
                            vg.SecondaryKey = d
                            vg.Secondary = d
                            w = True
                        End If

                        If w Then
                            w = False
                            .SetValue("rule_" & ss, vg)
                        End If
                    End While
                End With
            End Using

            ' n is reused here as the number of folders to copy, and it sets the progress bar
            ' maximum.
            n = dc.Count

            If n > 0 Then
                Invoke(_setProgressMaximum, n)

                ' The base folder that the stored relative paths are resolved against when
                ' copying.
                d = NameHelper.F5.Substring(0, NameHelper.F5.Length - 7)

                For Each uo As KeyValuePair(Of String, String) In dc
                    ' The state is checked before each folder, so a cancel takes effect between
                    ' folder copies rather than in the middle of one.
                    If _state3 <> 1 Then Exit For

                    CopyFolder(d & uo.Key & "*", uo.Value)

                    Invoke(_stepProgress)
                Next
            End If

            ' Reaching here after a cancel (state 3 or 4) throws into Catch, so partial copies are
            ' deleted.
            If _state3 <> 1 Then Throw New Exception

            If _autoStart Then
                Try
                    ' Registers the copied exe under the current user's Run key. The path is
                    ' quoted so a path with spaces still launches.
                    Dim rg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)

                    If rg IsNot Nothing Then
                        Try
                            rg.SetValue("AldaRix", """" & _exePath & """", Microsoft.Win32.RegistryValueKind.String)
                        Finally
                            rg.Close()
                        End Try
                    End If
                Catch
                End Try
            End If

            Invoke(_finish)
        Catch
            ' Only a run still in state 1 becomes failed (2). A cancel already in progress keeps
            ' its 3 or 4, so ShowResult reports it as cancelled or closes the form.
            If Interlocked.CompareExchange(_state3, 2, 1) = 1 Then Invoke(_showCancelling)

            Try
                ' Removes both the program folder and the data folder created so far. Errors here
                ' are ignored so that _finish is still invoked.
                ShellFileOps.Delete(s, True, True)
                ShellFileOps.Delete(sc, True, True)
            Catch
            End Try

            ' Outside the Try, so a failure before sc is set still finishes the dialog.
            Invoke(_finish)
        End Try
    End Sub

    ''' <summary>
    ''' These delegates are kept as fields so the worker can pass them to Invoke without creating
    ''' new ones on each progress step.
    ''' </summary>
    Private _setProgressMaximum As Action(Of Integer) = AddressOf SetProgressMaximum
    Private _finish As MethodInvoker = AddressOf ShowResult
    Private _stepProgress As MethodInvoker = AddressOf StepProgress
    Private _showCancelling As MethodInvoker = AddressOf ShowCancelling

    ''' <summary>
    ''' When idle, the form closes at once. While copying, the state moves to 4, and the form closes
    ''' when the worker finishes (see ShowResult). In any other state nothing happens.
    ''' </summary>
    Private Sub RequestCancelOrClose()
        If Interlocked.CompareExchange(_state3, 5, 0) = 0 Then
            Close()
        Else
            If Interlocked.CompareExchange(_state3, 4, 1) = 1 Then ShowCancelling()
        End If
    End Sub

    Private Sub Control_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles AutoStartCheck.KeyDown, CreateLocalRadio.KeyDown, PortableRadio.KeyDown, ActionButton.KeyDown
        Select Case e.KeyData And Keys.KeyCode
            Case Keys.Enter
                e.SuppressKeyPress = True

                PerformAction()

            Case Keys.Escape
                e.SuppressKeyPress = True

                RequestCancelOrClose()
        End Select
    End Sub

    ''' <summary>
    ''' Catches Escape at the form level as well, for when focus is on a control not listed in
    ''' Control_KeyDown.
    ''' </summary>
    Private Sub Form_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        If (e.KeyData And Keys.KeyCode) = Keys.Escape Then
            RequestCancelOrClose()
        End If
    End Sub

    ''' <summary>
    ''' Switches the bar to marquee, since the remaining time is unknown, and disables the button so
    ''' the cancel cannot be repeated.
    ''' </summary>
    Private Sub ShowCancelling()
        ActionButton.Enabled = False

        CopyProgress.Style = ProgressBarStyle.Marquee

        Me.Text = Localizer.Translate("Cancelling Copying ~n").Replace("~n", "AldaRix")
        Header.Text = Me.Text & "..."
    End Sub

    Private Sub ShowResult()
        ' State 4 means the user asked to close, so no result is shown; the state becomes 5 so
        ' that OnFormClosing lets the close through.
        If _state3 = 4 Then
            _state3 = 5

            Me.Close()

            Return
        End If

        ActionButton.Enabled = True

        ' Maps the worker's final state to a terminal one: 1→6 success, 3→7 cancelled, 2→8 failed.
        ' PerformAction closes the form for any of these.
        Select Case _state3
            Case 1
                _state3 = 6

                ResultLabel.Text = Localizer.Translate("~n was successfully copied to local.").Replace("~n", "AldaRix")

                Me.Text = Localizer.Translate("Created Local ~n Copy").Replace("~n", "AldaRix")
                Header.Text = Localizer.Translate("Successfully created local ~n copy").Replace("~n", "AldaRix")

                ActionButton.Text = Localizer.Translate("&Restart")
            Case 3
                _state3 = 7

                ResultLabel.Text = Localizer.Translate("Creating ~n local copy was cancelled.").Replace("~n", "AldaRix")

                Me.Text = Localizer.Translate("Cancelled Copying ~n").Replace("~n", "AldaRix")
                Header.Text = Localizer.Translate("Cancelled creating local ~n copy").Replace("~n", "AldaRix")

                ActionButton.Text = _closeText
            Case 2
                _state3 = 8

                ResultLabel.Text = Localizer.Translate("Unknown error occurred preventing creating local ~n copy.").Replace("~n", "AldaRix")

                Me.Text = Localizer.Translate("Failed Copying ~n").Replace("~n", "AldaRix")
                Header.Text = Localizer.Translate("Failed copying ~n").Replace("~n", "AldaRix")

                ActionButton.Text = _closeText
        End Select

        ProgressPanel.Visible = False
        ResultPanel.Visible = True

        ActionButton.Focus()
    End Sub

    Private Sub StepProgress()
        ' Called once per copied folder, so the value reaches the Maximum set from dc.Count.
        CopyProgress.Value += 1
    End Sub

    Private Sub SetProgressMaximum(ByVal n As Integer)
        With CopyProgress
            .Style = ProgressBarStyle.Blocks

            .Maximum = n
        End With
    End Sub

    Private Sub PerformAction()
        Select Case _state3
            Case 0
                If CreateLocalRadio.Checked Then
                    _state3 = 1

                    ' The button stays enabled during copying because it now acts as Cancel.
                    ActionButton.Enabled = True

                    ProgressPanel.Visible = True
                    OptionsPanel.Visible = False

                    _autoStart = AutoStartCheck.Checked
                    Me.Text = Localizer.Translate("Copying ~n").Replace("~n", "AldaRix")
                    Header.Text = Me.Text & "..."
                    ActionButton.Text = Localizer.Translate("&Cancel")

                    Dim worker As New InvokerThread(AddressOf CreateLocalCopy)
                    _worker = worker

                    ' Runs the copy at lowest thread priority. Every UI update from the worker
                    ' goes through Invoke.
                    worker.Start(ThreadPriority.Lowest)
                Else
                    Me.Close()
                End If
            Case 1
                ' Moves to 3 only if the worker has not already failed, so the result is shown as
                ' cancelled.
                If Interlocked.CompareExchange(_state3, 3, 1) = 1 Then
                    ShowCancelling()
                End If
            ' In these states the worker is still finishing or cancelling, so the button does
            ' nothing until ShowResult runs.
            Case 2, 3, 4
            ' States 5 to 8, after a result or a close request, just close the form.
            Case Else
                Me.Close()
        End Select
    End Sub

    Private Sub ActionButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ActionButton.Click
        PerformAction()
    End Sub

    Private Sub Option_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CreateLocalRadio.CheckedChanged, PortableRadio.CheckedChanged
        If CreateLocalRadio.Checked Then
            ActionButton.Text = _createText

            AutoStartCheck.Enabled = True
        Else
            ActionButton.Text = _closeText

            AutoStartCheck.Enabled = False
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' While copying or cancelling (states 1–4), a user close is always blocked. Only in state
        ' 1 does it offer to cancel, and the form then closes when the worker finishes. Closes not
        ' made by the user, and those when Startup.CrashState is above 1, pass through.
        If _state3 > 0 AndAlso _state3 < 5 AndAlso Startup.CrashState <= 1 AndAlso e.CloseReason = CloseReason.UserClosing Then
            If (_state3 = 1) AndAlso (MsgBox(Localizer.Translate("Cancel copying ~n?").Replace("~n", "AldaRix"), Localizer.LayoutStyle Or MsgBoxStyle.YesNo, _
            Localizer.Translate("Cancel Copying ~n?").Replace("~n", "AldaRix")) = MsgBoxResult.Yes) AndAlso Interlocked.CompareExchange(_state3, 4, 1) = 1 Then ShowCancelling()

            e.Cancel = True
        End If

        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnShutdown()
        Dim worker As InvokerThread = _worker

        ' Stops the worker unless shutdown is running on the worker itself, since a thread cannot
        ' stop and wait for itself.
        If worker IsNot Nothing AndAlso Not worker.IsWorkerThreadCurrent() Then
            worker.StopWorker()
        End If
    End Sub
End Class
