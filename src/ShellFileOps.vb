' Copies, moves, deletes and renames files through the shell's SHFileOperationW, and creates
' shortcuts. Each operation goes through Execute, which turns a path or path array into the
' double-null-terminated list the shell expects, picks the flag set, and runs the call on the
' current thread or on a lowest-priority worker. The shell's return value is not checked.
' CreateShortcuts either writes .LNK files through AppConfig.DH8 or copies the sources that LKN
' accepts as they are.
Imports System.Runtime.InteropServices

Friend Module ShellFileOps
    ''' <summary>
    ''' Operation codes stored as they are in the structure's Operation field; they match the
    ''' shell's FO_MOVE, FO_COPY, FO_DELETE and FO_RENAME.
    ''' </summary>
    Friend Const OpMove As UInteger = 1UI
    Friend Const OpCopy As UInteger = 2UI
    Friend Const OpDelete As UInteger = 3UI
    Friend Const OpRename As UInteger = 4UI
    ''' <summary>
    ''' Path lists given to the shell end with one more null after the last entry's own terminator.
    ''' </summary>
    Friend Const DoubleNullTerminator As String = vbNullChar & vbNullChar

    <DllImport("shell32.dll", EntryPoint:="SHFileOperationW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <Security.SuppressUnmanagedCodeSecurity>
    Private Function SHFileOperation(<[In], Out> ByVal Op As ShFileOpStruct) As Integer
    End Function

    ''' <summary>
    ''' The caller returns at once, and the worker receives the same structure object.
    ''' </summary>
    Private Sub RunInBackground(ByVal Op As ShFileOpStruct)
        Dim Worker As New ParameterizedWorker(Of ShFileOpStruct)(AddressOf RunNow)
        Worker.Start(Op, Threading.ThreadPriority.Lowest)
    End Sub

    Private Sub RunNow(ByVal Op As ShFileOpStruct)
        SHFileOperation(Op)
    End Sub

    ''' <summary>
    ''' Strips one trailing backslash, e.g. "C:\Dir\" becomes "C:\Dir"; a root such as "C:\" is kept. Throws ArgumentException for
    ''' "" or a lone "\".
    ''' </summary>
    Private Function TrimSlash(ByVal p As String) As String
        Dim a As Integer = p.Length
        If a > 0 Then
            a -= 1
            If p(a) <> "\"c Then Return p
            If a > 0 Then Return If(p(a - 1) = ":"c, p, p.Substring(0, a))
        End If
        Throw New ArgumentException()
    End Function

    ''' <summary>
    ''' Builds the shell's path list from last to first, each entry trimmed and null-terminated,
    ''' followed by a final null: {"A\", "B"} becomes "B", null, "A", null, null. Sources and
    ''' targets are reversed alike, so array renames keep their pairs. An empty array throws at
    ''' v(0).
    ''' </summary>
    Private Function JoinPaths(ByVal ParamArray v As String()) As String
        Dim a As Integer = v.Length
        If a > 1 Then
            Dim b As New CharBuffer(256)
            Do
                a -= 1
                b.Append(TrimSlash(v(a)))
                b.Append(ChrW(0))
            Loop While a > 0
            b.Append(ChrW(0))
            Return b.ToString()
        End If
        Return TrimSlash(v(0)) & DoubleNullTerminator
    End Function

    Private Sub Execute(ByVal Operation As UInteger, ByVal Source As Object, ByVal Target As Object, ByVal Silent As Boolean, ByVal InBackground As Boolean)
        Dim a As String()
        Dim b As New ShFileOpStruct()

        b.Operation = Operation
        a = TryCast(Source, String())
        ' Source may be one path or an array; any other type fails the DirectCast.
        b.[From] = If(a IsNot Nothing, JoinPaths(a), TrimSlash(DirectCast(Source, String)) & DoubleNullTerminator)

        If Operation = OpDelete Then
            ' Delete ignores Target. Unless Silent is set, holding Shift selects a different flag
            ' set.
            b.Flags = If(Silent, CUShort(540), If(SystemMonitor.IsShiftDown(), CUShort(16896), CUShort(576)))
        Else
            a = TryCast(Target, String())
            ' An array of targets adds 1 to the flag value used for a single target (541 or 577
            ' instead of 540 or 576).
            If a IsNot Nothing Then
                b.[To] = JoinPaths(a)
                b.Flags = If(Silent, CUShort(541), CUShort(577))
            Else
                b.[To] = TrimSlash(DirectCast(Target, String)) & DoubleNullTerminator
                b.Flags = If(Silent, CUShort(540), CUShort(576))
            End If
        End If

        If InBackground Then
            RunInBackground(b)
        Else
            RunNow(b)
        End If
    End Sub

    Friend Sub Copy(ByVal Sources As String(), ByVal Target As String, ByVal Silent As Boolean, ByVal InBackground As Boolean)
        Execute(OpCopy, Sources, Target, Silent, InBackground)
    End Sub

    Friend Sub Copy(ByVal Source As String, ByVal Target As String, ByVal Silent As Boolean, ByVal InBackground As Boolean)
        Execute(OpCopy, Source, Target, Silent, InBackground)
    End Sub

    Friend Sub Delete(ByVal Sources As String(), ByVal Silent As Boolean, ByVal InBackground As Boolean)
        Execute(OpDelete, Sources, Nothing, Silent, InBackground)
    End Sub

    Friend Sub Delete(ByVal Source As String, ByVal Silent As Boolean, ByVal InBackground As Boolean)
        Execute(OpDelete, Source, Nothing, Silent, InBackground)
    End Sub

    Friend Sub Move(ByVal Sources As String(), ByVal Target As String, ByVal Silent As Boolean, ByVal InBackground As Boolean)
        Execute(OpMove, Sources, Target, Silent, InBackground)
    End Sub

    Friend Sub Rename(ByVal Source As String, ByVal Target As String, ByVal Silent As Boolean, ByVal InBackground As Boolean)
        Execute(OpRename, Source, Target, Silent, InBackground)
    End Sub

    Friend Sub Rename(ByVal Sources As String(), ByVal Targets As String(), ByVal Silent As Boolean, ByVal InBackground As Boolean)
        Execute(OpRename, Sources, Targets, Silent, InBackground)
    End Sub

    ''' <summary>
    ''' With CopyLinks, the sources that LKN accepts are gathered and copied to Target in one batch,
    ''' and every other source gets a shortcut. Target is joined to the name without a separator, so
    ''' it needs its own trailing backslash.
    ''' </summary>
    Friend Sub CreateShortcuts(ByVal Sources As String(), ByVal Target As String, ByVal Silent As Boolean, ByVal InBackground As Boolean, ByVal CopyLinks As Boolean)
        Dim a As String()
        Dim b As String
        Dim c, d, e As Integer

        If CopyLinks Then
            d = Sources.Length
            a = New String(d - 1) {}
            For e = 0 To d - 1
                b = Sources(e)
                If NameHelper.LKN(b) Then
                    a(c) = b
                    c += 1
                Else
                    AppConfig.DH8.SaveLinkToPath(b, Target & NameHelper.ZGE(b) & ".LNK")
                End If
            Next

            If c > 0 Then
                ' The array is cut to the gathered count before copying.
                If c < d Then ReDim Preserve a(c - 1)
                Copy(a, Target, Silent, InBackground)
            End If
        Else
            For Each f As String In Sources
                AppConfig.DH8.SaveLinkToPath(f, Target & NameHelper.ZGE(f) & ".LNK")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each dropped item's shortcut is named Target plus its _name, with no extension added.
    ''' </summary>
    Friend Sub CreateShortcuts(ByVal Items As ShellLauncher.DropItem(), ByVal Target As String)
        For a As Integer = 0 To Items.Length - 1
            AppConfig.DH8.SaveLinkForDisplayName(Items(a)._path, Target & Items(a)._name)
        Next
    End Sub

    ''' <summary>
    ''' A class rather than a structure, so it is passed to the shell by reference. Its fields
    ''' follow the shell structure's order, and the In, Out marshalling copies AnyOperationsAborted
    ''' back.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private NotInheritable Class ShFileOpStruct
        Friend Owner As IntPtr
        <MarshalAs(UnmanagedType.U4)> Friend Operation As UInteger
        <MarshalAs(UnmanagedType.LPWStr)> Friend [From] As String
        <MarshalAs(UnmanagedType.LPWStr)> Friend [To] As String
        <MarshalAs(UnmanagedType.U2)> Friend Flags As UShort
        <MarshalAs(UnmanagedType.Bool)> Friend AnyOperationsAborted As Boolean
        Friend NameMappings As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Friend ProgressTitle As String
    End Class
End Module
