''' <summary>
''' Queues the names of files created or renamed in the watched folder and applies the named rules
''' to them when a batch of events ends. A rule's Mode chooses the action: 0 moves, 1 copies, and
''' any other value creates shortcuts. Its Kind chooses the test: 1 matches names against a pattern,
''' 0 compares T with MinValue and MaxValue, and 2 checks AppConfig.ActiveFlags. OnFinished runs the
''' copy and shortcut rules first, then the pattern move rules, which take their files out of the
''' queue. It then moves every remaining file with one Kind 0 or 2 move rule and clears the queue;
''' rules are visited from the last value to the first.
''' </summary>
Friend NotInheritable Class RuleBasedFileWatcher : Inherits FileWatcherBase
    Friend Rules As New SortedArrayMap(Of String, MatchRule)(GraphicsResources.OrdinalStringSorter)
    ''' <summary>
    ''' File names relative to Path, without duplicates, waiting for the end of the batch.
    ''' </summary>
    Private ProcFifo As New ShiftList(Of String)(32)

    Friend Sub SetRule(ByVal Name As String, ByVal R As MatchRule)
        Rules(Name) = R
    End Sub

    Friend Function TryAddRule(ByVal Name As String, ByVal R As MatchRule) As Boolean
        Return Rules.Put(Name, R)
    End Function

    Friend Function RemoveRule(ByVal Name As String) As Boolean
        Return Rules.Remove(Name)
    End Function

    Protected Friend Overrides Sub OnDeleted(ByVal name As String)
        ' A file deleted before the batch ends is not acted on.
        ProcFifo.Remove(name)
    End Sub

    Protected Friend Overrides Sub OnCreated(ByVal name As String)
        If Not ProcFifo.Contains(name) Then ProcFifo.Add(name)
    End Sub

    ''' <summary>
    ''' A queued old name is replaced in place and False is returned; an old name that is not queued
    ''' adds the new name and returns True.
    ''' </summary>
    Protected Friend Overrides Function OnRenamed(ByVal oldName As String, ByVal newName As String) As Boolean
        If Not ProcFifo.Replace(oldName, newName) Then
            ProcFifo.Add(newName)
            Return True
        End If

        Return False
    End Function

    Protected Friend Overrides Function OnChanged(ByVal name As String) As Boolean
        ' Changes to existing files never queue them.
        Return False
    End Function

    Protected Friend Overrides Sub OnFinished()
        Dim T As Integer
        Dim SortFld As String
        Dim N As Integer
        Dim FA As MatchRule()
        Dim E As Integer
        Dim R As MatchRule
        Dim L As Integer
        Dim _4 As String()

        ' A batch can end with nothing queued (a delete, also of a file a rule just moved away);
        ' then there is nothing to do, and JoinPaths would throw on an empty list.
        If ProcFifo.Count = 0 Then Return
        With Rules
            N = .Count
            FA = .Values
        End With

        Dim RX As Text.RegularExpressions.Regex
        Dim EIC As Integer

        With ProcFifo
            ' _4 is the queue's backing array, and only indices 0 to L hold queued names.
            L = .Count - 1
            _4 = ._items
            Dim I As Integer
            ' Sized for every queued name and reused between rules.
            Dim FAA = New String(L) {}

            E = N
            T = API.hrs()

            While E > 0
                E -= 1
                R = FA(E)
                ' First pass: copy and shortcut rules only, which leave the queue as it is.
                If R.Mode = 0 Then Continue While

                If R.Kind = 1 Then
                    RX = R.Pattern
                    EIC = 0
                    ' Names are collected from last to first, each joined to Path.
                    For I = L To 0 Step -1
                        SortFld = _4(I)
                        If RX.IsMatch(SortFld) Then
                            FAA(EIC) = Path & SortFld
                            EIC += 1
                        End If
                    Next

                    If EIC > 0 Then
                        ' EIC <= L means fewer than all L + 1 names matched, so the array is cut
                        ' down to the matched ones.
                        If EIC <= L Then ReDim Preserve FAA(EIC - 1)

                        If R.Mode = 1 Then
                            ShellFileOps.Copy(FAA, R.SecondaryKey, False, True)
                        Else
                            ShellFileOps.CreateShortcuts(FAA, R.SecondaryKey, False, True, True)
                        End If

                        ' A full-size array replaces it, since the ReDim above may have shrunk it.
                        FAA = New String(L) {}
                    End If
                Else
                    ' Kind 0 and 2 rules that pass apply to every queued name, and a Kind with no
                    ' Case here passes unconditionally.
                    Select Case R.Kind
                        Case 0
                            ' A swapped window passes outside the range with both ends included:
                            ' with MinValue 6 and MaxValue 22, T = 23 and T = 6 pass and T = 12 is
                            ' skipped.
                            If R.IsSwapped Then
                                If Not (T <= R.MinValue OrElse T >= R.MaxValue) Then Continue While
                            ElseIf Not (T >= R.MinValue AndAlso T < R.MaxValue) Then
                                ' Within the hours means Min <= T < Max.
                                Continue While
                            End If
                        Case 2
                            ' Every bit set in ActiveFlags must also be set in Checksum.
                            If (R.Checksum And AppConfig.ActiveFlags) <> AppConfig.ActiveFlags Then Continue While
                    End Select

                    For I = 0 To L
                        FAA(I) = Path & _4(I)
                    Next

                    If R.Mode = 1 Then
                        ShellFileOps.Copy(FAA, R.SecondaryKey, False, True)
                    Else
                        ShellFileOps.CreateShortcuts(FAA, R.SecondaryKey, False, True, True)
                    End If
                End If
            End While

            E = N

            While E > 0
                E -= 1
                R = FA(E)
                ' Second pass: pattern move rules. A moved name is removed, so later rules never
                ' see it.
                If R.Mode <> 0 OrElse R.Kind <> 1 Then Continue While

                RX = R.Pattern
                EIC = 0
                ' Walking from the highest index down, each RemoveAt leaves the entries still to
                ' visit at their positions.
                For I = L To 0 Step -1
                    SortFld = _4(I)
                    If RX.IsMatch(SortFld) Then
                        FAA(EIC) = Path & SortFld
                        EIC += 1
                        L -= 1
                        .RemoveAt(I)
                    End If
                Next

                If EIC > 0 Then
                    If EIC < FAA.Length Then ReDim Preserve FAA(EIC - 1)
                    ShellFileOps.Move(FAA, R.SecondaryKey, False, True)

                    ' When every name has been moved the queue is already empty, so this early
                    ' return skips nothing needed.
                    If L < 0 Then Return

                    ' The new array fits the remaining L + 1 names.
                    FAA = New String(L) {}
                End If
            End While

            ' Third pass: counting from the last rule, the first Kind 0 or 2 move rule whose
            ' condition holds moves every remaining name; pattern rules and other kinds are
            ' skipped here.
            While N > 0
                N -= 1
                R = FA(N)
                If R.Mode <> 0 Then Continue While

                Select Case R.Kind
                    Case 0
                        If R.IsSwapped Then
                            If Not (T <= R.MinValue OrElse T >= R.MaxValue) Then Continue While
                        ElseIf Not (T >= R.MinValue AndAlso T < R.MaxValue) Then
                            ' As above: within the hours means Min <= T < Max.
                            Continue While
                        End If
                    Case 2
                        If (R.Checksum And AppConfig.ActiveFlags) <> AppConfig.ActiveFlags Then Continue While
                    Case Else
                        Continue While
                End Select

                ' FAA has exactly L + 1 slots here, so filling from L down to 0 covers all of it.
                Do While L >= 0
                    FAA(L) = Path & _4(L)
                    L -= 1
                Loop

                ShellFileOps.Move(FAA, R.SecondaryKey, False, True)
                Exit While
            End While

            ' Empties the queue so the next batch starts fresh.
            .Clear()
        End With
    End Sub

    Protected Overrides Sub ResetState()
        ProcFifo = Nothing
    End Sub
    Protected Overrides ReadOnly Property NotifyFilter() As Integer
        Get
            Return 67
        End Get
    End Property
End Class
