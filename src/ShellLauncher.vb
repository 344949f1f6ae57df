Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Starts files and programs, asks before network addresses are opened, holds the taskbar list
''' used for progress, and answers the shell questions of the type cache and the shortcut cache:
''' icon locations, indirect strings, program paths and display paths of item lists.
''' </summary>
Friend Module ShellLauncher

    <DllImport("user32.dll", EntryPoint:="FindWindowExW", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Function FindChildWindow(ByVal parent As IntPtr, ByVal after As IntPtr, ByVal className As String, ByVal title As String) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowRect", ExactSpelling:=True)>
    Private Function GetBounds(ByVal hwnd As IntPtr, ByRef bounds As Bounds) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("shell32.dll", EntryPoint:="SHGetNameFromIDList", ExactSpelling:=True)>
    Private Function GetNameFromIDList(ByVal idl As IntPtr, ByVal kind As UInteger, ByRef name As IntPtr) As Integer
    End Function

    <DllImport("shlwapi.dll", EntryPoint:="SHLoadIndirectString", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Function LoadIndirectString(ByVal source As String, ByVal buffer As StringBuilder, ByVal size As UInteger, ByVal reserved As IntPtr) As Integer
    End Function

    <StructLayout(LayoutKind.Sequential)>
    Private Structure Bounds
        Friend Left, Top, Right, Bottom As Integer
    End Structure

    ''' <summary>
    ''' SIGDN_DESKTOPABSOLUTEPARSING: file system items give their path, other items "::{clsid}".
    ''' </summary>
    Private Const DesktopAbsoluteParsing As UInteger = &H80028000UI

    ''' <summary>
    ''' A step a place window runs over the paths of its items (see PlaceWindowBase.TryFindSlot).
    ''' </summary>
    Friend Interface IPathAction
    End Interface

    ''' <summary>
    ''' An icon inside a file: _path is the file, _index the icon's index in it (a negative index
    ''' is a resource id), as a DefaultIcon value "path,index" gives them.
    ''' </summary>
    Friend NotInheritable Class IndexedPath
        Friend _path As String
        Friend _index As Integer

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal path As String, ByVal index As Integer)
            _path = path
            _index = index
        End Sub

        ''' <summary>
        ''' Paths compare ignoring case, like the String icons beside them.
        ''' </summary>
        Public Shared Operator =(ByVal a As IndexedPath, ByVal b As IndexedPath) As Boolean
            Return a._index = b._index AndAlso String.Equals(a._path, b._path, StringComparison.OrdinalIgnoreCase)
        End Operator

        Public Shared Operator <>(ByVal a As IndexedPath, ByVal b As IndexedPath) As Boolean
            Return Not a = b
        End Operator
    End Class

    ''' <summary>
    ''' A shell item dropped on a place: _path its parsing name, _name the file name the shortcut to
    ''' it gets.
    ''' </summary>
    Friend NotInheritable Class DropItem
        Friend _path As String
        Friend _name As String
    End Class

    ''' <summary>
    ''' What TryGetBackgroundActions read from an Internet shortcut. _resultFlags: 1 an icon file
    ''' was named (in _secondData), 4 an icon index was named (in _extraData).
    ''' </summary>
    Friend Structure DragDataResult
        Friend _resultFlags As UInteger
        Friend _secondData As ShortcutIcon
        Friend _extraData As Integer
    End Structure

    ''' <summary>
    ''' Url is the icon file as the shortcut names it. Code bit 1: it is a local path, not a network
    ''' address.
    ''' </summary>
    Friend Structure ShortcutIcon
        Friend Code As Integer
        Friend Url As String
    End Structure

    ''' <summary>
    ''' Raised when the taskbar was created again (the shell restarted), after taskbar is renewed.
    ''' Tray icons add themselves again.
    ''' </summary>
    Friend Event DDT()

    ''' <summary>
    ''' The taskbar list that shows progress on the taskbar buttons of the windows.
    ''' </summary>
    Friend taskbar As _ITaskbarList3 = CreateTaskbarList()

    ''' <summary>
    ''' The list view that shows the desktop icons, looked up once; Zero when there is none.
    ''' </summary>
    Friend _desktopWindow As IntPtr = FindDesktopListView()
    Friend _listViewFound As Boolean = _desktopWindow <> IntPtr.Zero

    Private Function CreateTaskbarList() As _ITaskbarList3
        Dim list As _ITaskbarList3 = New TaskbarList()
        list.HrInit()
        Return list
    End Function

    ''' <summary>
    ''' Called by the window that receives the shell's "TaskbarCreated" message.
    ''' </summary>
    Friend Sub OnTaskbarCreated()
        taskbar = CreateTaskbarList()
        RaiseEvent DDT()
    End Sub

    ''' <summary>
    ''' The icons sit in SysListView32 under SHELLDLL_DefView, a child of Progman or, with a desktop
    ''' slide show, of one of the WorkerW windows.
    ''' </summary>
    Private Function FindDesktopListView() As IntPtr
        Dim view As IntPtr = FindChildWindow(FindChildWindow(IntPtr.Zero, IntPtr.Zero, "Progman", Nothing), IntPtr.Zero, "SHELLDLL_DefView", Nothing)
        Dim worker As IntPtr = IntPtr.Zero
        Do While view = IntPtr.Zero
            worker = FindChildWindow(IntPtr.Zero, worker, "WorkerW", Nothing)
            If worker = IntPtr.Zero Then Return IntPtr.Zero
            view = FindChildWindow(worker, IntPtr.Zero, "SHELLDLL_DefView", Nothing)
        Loop
        Return FindChildWindow(view, IntPtr.Zero, "SysListView32", Nothing)
    End Function

    ''' <summary>
    ''' True while the mouse cursor is over the notification area of the taskbar.
    ''' </summary>
    Friend Function IsCursorOverTray() As Boolean
        Dim tray As IntPtr = FindChildWindow(FindChildWindow(IntPtr.Zero, IntPtr.Zero, "Shell_TrayWnd", Nothing), IntPtr.Zero, "TrayNotifyWnd", Nothing)
        Dim r As Bounds
        If tray = IntPtr.Zero OrElse Not GetBounds(tray, r) Then Return False
        Dim p As Point = Cursor.Position
        Return p.X >= r.Left AndAlso p.X < r.Right AndAlso p.Y >= r.Top AndAlso p.Y < r.Bottom
    End Function

    ''' <summary>
    ''' Brings the window to the front and activates it.
    ''' </summary>
    Friend Sub SendToTop(ByVal hwnd As IntPtr)
        Dim window As Control = Control.FromHandle(hwnd)
        If window Is Nothing Then Return
        window.BringToFront()
        If TypeOf window Is Form Then DirectCast(window, Form).Activate()
    End Sub

    ''' <summary>
    ''' Opens a file, folder or address with the program the system has for it, as the user named
    ''' in credentials when they are given. False when it could not be started; like the shell,
    ''' this throws nothing to the caller.
    ''' </summary>
    Friend Function OpenFile(ByVal path As String, ByVal credentials As dialogCredentials) As Boolean
        ' Local paths are handed on with the separator of the system they run on.
        If IO.Path.DirectorySeparatorChar <> "\"c AndAlso path.IndexOf("://", StringComparison.Ordinal) < 0 Then path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
        Dim info As New ProcessStartInfo(path)
        If credentials Is Nothing Then
            info.UseShellExecute = True
            ' Mono's shell execution runs an existing file itself: off Windows the desktop's opener does the shell's part.
            If IO.Path.DirectorySeparatorChar <> "\"c Then info = New ProcessStartInfo("xdg-open", """" & path & """") With {.UseShellExecute = False}
        Else
            info.UseShellExecute = False
            info.UserName = credentials.UserName
            info.Domain = credentials.Domain
            info.Password = credentials.Password
            info.LoadUserProfile = True
        End If
        Try
            Dim started As Process = Process.Start(info)
            If started IsNot Nothing Then started.Dispose()
            Return True
        Catch e As Exception When TypeOf e Is Win32Exception OrElse TypeOf e Is InvalidOperationException OrElse TypeOf e Is IO.FileNotFoundException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks with dialogNavigate whether url may be opened and opens it on Yes.
    ''' </summary>
    Friend Sub ConfirmAndOpen(ByVal url As String, ByVal owner As IWin32Window)
        Using dialog As New dialogNavigate(url)
            If dialog.ShowDialog(owner) = DialogResult.Yes Then OpenFile(url, Nothing)
        End Using
    End Sub

    ''' <summary>
    ''' Starts the program at path and returns when it has ended. A program that cannot be started
    ''' returns at once.
    ''' </summary>
    Friend Sub RunAndWaitForExit(ByVal path As String)
        Wait(New ProcessStartInfo(path))
    End Sub

    ''' <summary>
    ''' Runs a command line, the program first (quoted when it holds spaces), without a window, and
    ''' returns when it has ended.
    ''' </summary>
    Friend Sub RunCommandAndWait(ByVal commandLine As String)
        Dim program, arguments As String
        commandLine = commandLine.TrimStart()
        If commandLine.StartsWith("""", StringComparison.Ordinal) Then
            Dim quote As Integer = commandLine.IndexOf(""""c, 1)
            If quote < 0 Then quote = commandLine.Length
            program = commandLine.Substring(1, quote - 1)
            arguments = If(quote < commandLine.Length, commandLine.Substring(quote + 1), String.Empty)
        Else
            Dim space As Integer = commandLine.IndexOf(" "c)
            If space < 0 Then space = commandLine.Length
            program = commandLine.Substring(0, space)
            arguments = commandLine.Substring(space)
        End If
        Dim info As New ProcessStartInfo(program, arguments.Trim())
        info.CreateNoWindow = True
        Wait(info)
    End Sub

    Private Sub Wait(ByVal info As ProcessStartInfo)
        info.UseShellExecute = False
        Try
            Using started As Process = Process.Start(info)
                If started IsNot Nothing Then started.WaitForExit()
            End Using
        Catch e As Exception When TypeOf e Is Win32Exception OrElse TypeOf e Is InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Reads a registry text as the shell shows it: an indirect string ("@file,-id") is loaded
    ''' from its file, and Nothing comes back when that fails. Any other text is returned as it is.
    ''' </summary>
    Friend Function ex(ByVal value As String) As String
        If value.Length = 0 OrElse value(0) <> "@"c Then Return value
        Dim buffer As New StringBuilder(1024)
        If LoadIndirectString(value, buffer, CUInt(buffer.Capacity), IntPtr.Zero) <> 0 Then Return Nothing
        Return buffer.ToString()
    End Function

    ''' <summary>
    ''' Reads a DefaultIcon value: "path,index" gives an IndexedPath, a path alone a String
    ''' (environment variables expanded, quotes removed). Nothing when no path is left.
    ''' </summary>
    Friend Function Z83(ByVal value As String) As Object
        Dim path As String = Environment.ExpandEnvironmentVariables(value).Trim()
        Dim index As Integer
        Dim comma As Integer = path.LastIndexOf(","c)
        Dim hasIndex As Boolean = comma >= 0 AndAlso Integer.TryParse(path.Substring(comma + 1).Trim(), Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, index)
        If hasIndex Then path = path.Substring(0, comma).Trim()
        path = path.Trim(""""c)
        If path.Length = 0 Then Return Nothing
        If hasIndex Then Return New IndexedPath(path, index)
        Return path
    End Function

    ''' <summary>
    ''' The program file of a verb's command (arguments as NameHelper.xcf split them off): variables
    ''' expanded, a bare name looked up in the system folder, the Windows folder and PATH. "%1" (the
    ''' file itself) is returned as it is; Nothing when the program is not found.
    ''' </summary>
    Friend Function hx(ByVal command As String, ByVal arguments As String) As String
        command = Environment.ExpandEnvironmentVariables(command).Trim().Trim(""""c)
        If command.Length = 0 Then Return Nothing
        If String.Equals(command, "%1") Then Return command
        If IO.Path.IsPathRooted(command) Then Return If(IO.File.Exists(command), command, Nothing)
        Dim folders As New List(Of String)
        folders.Add(Environment.SystemDirectory)
        folders.Add(Environment.GetEnvironmentVariable("SystemRoot"))
        Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
        If searchPath IsNot Nothing Then folders.AddRange(searchPath.Split(IO.Path.PathSeparator))
        For Each folder As String In folders
            If String.IsNullOrEmpty(folder) Then Continue For
            Dim candidate As String = IO.Path.Combine(folder, command)
            If IO.File.Exists(candidate) Then Return candidate
            If IO.Path.GetExtension(command).Length = 0 AndAlso IO.File.Exists(candidate & ".exe") Then Return candidate & ".exe"
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The icon registered for a file type (extension with or without its dot): the type's own
    ''' DefaultIcon, else that of its default program type. A String is an image file, an
    ''' IndexedPath an icon in a file; Nothing when the type has none.
    ''' </summary>
    Friend Function GetExtensionEntry(ByVal extension As String) As Object
        Dim found As Object = Nothing
        If Not extension.StartsWith(".", StringComparison.Ordinal) Then extension = "." & extension
        If AppConfig.SH.TryGet(extension.ToUpperInvariant(), found) = 0 Then Return Nothing
        Dim info As lib_shell_queries.ri = TryCast(found, lib_shell_queries.ri)
        If info Is Nothing Then Return Nothing
        If info.d IsNot Nothing Then Return info.d
        ' p bit 1: the first entry of r is the type's default program type.
        If (info.p And 1) = 1 AndAlso info.r IsNot Nothing AndAlso info.r.Count > 0 Then
            Dim program As lib_shell_queries.ri = info.r._items(0).r
            If program IsNot Nothing Then Return program.d
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads an Internet shortcut (.url, an INI file with an [InternetShortcut] section) for its
    ''' icon file and icon index. False when the file cannot be read or has no such section.
    ''' </summary>
    Friend Function TryGetBackgroundActions(ByVal path As String, ByRef result As DragDataResult) As Boolean
        Dim lines As String()
        Try
            lines = IO.File.ReadAllLines(path)
        Catch e As Exception When TypeOf e Is IO.IOException OrElse TypeOf e Is UnauthorizedAccessException
            Return False
        End Try
        Dim inSection, found As Boolean
        result = New DragDataResult()
        For Each line As String In lines
            line = line.Trim()
            If line.StartsWith("[", StringComparison.Ordinal) Then
                inSection = String.Equals(line, "[InternetShortcut]", StringComparison.OrdinalIgnoreCase)
                found = found OrElse inSection
                Continue For
            End If
            If Not inSection Then Continue For
            Dim equals As Integer = line.IndexOf("="c)
            If equals <= 0 Then Continue For
            Dim name As String = line.Substring(0, equals).Trim()
            Dim value As String = line.Substring(equals + 1).Trim()
            If String.Equals(name, "IconFile", StringComparison.OrdinalIgnoreCase) AndAlso value.Length > 0 Then
                result._secondData.Url = Environment.ExpandEnvironmentVariables(value)
                result._secondData.Code = If(value.IndexOf("://", StringComparison.Ordinal) < 0, 1, 0)
                result._resultFlags = result._resultFlags Or 1UI
            ElseIf String.Equals(name, "IconIndex", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(value, result._extraData) Then
                result._resultFlags = result._resultFlags Or 4UI
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' The icon the shell shows for a shell-namespace location (name: its "::"-less parsing name,
    ''' "{clsid}" with any "\"-separated parts after it), from the class's DefaultIcon. path is the
    ''' shortcut that points there. False when the class names no icon.
    ''' </summary>
    Friend Function TryGetShellItemInfo(ByVal path As String, ByVal name As String, ByRef iconPath As String, ByRef iconIndex As Integer) As Boolean
        Dim separator As Integer = name.IndexOf("\"c)
        Dim classId As String = If(separator < 0, name, name.Substring(0, separator))
        Dim value As String
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey("CLSID\" & classId & "\DefaultIcon", False)
            If key Is Nothing Then Return False
            value = TryCast(key.GetValue(Nothing, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
        End Using
        If String.IsNullOrEmpty(value) Then Return False
        Dim icon As Object = Z83(value)
        If icon Is Nothing Then Return False
        If TypeOf icon Is IndexedPath Then
            iconPath = DirectCast(icon, IndexedPath)._path
            iconIndex = DirectCast(icon, IndexedPath)._index
        Else
            iconPath = DirectCast(icon, String)
            iconIndex = 0
        End If
        Return True
    End Function

    ''' <summary>
    ''' The parsing name of an item list: a file system path, or "::{clsid}…" for other items.
    ''' </summary>
    Friend Function TryGetDisplayPathFromItem(ByVal idl As IntPtr, ByRef path As String) As Boolean
        If idl = IntPtr.Zero Then Return False
        Dim name As IntPtr
        If GetNameFromIDList(idl, DesktopAbsoluteParsing, name) <> 0 OrElse name = IntPtr.Zero Then Return False
        Try
            path = Marshal.PtrToStringUni(name)
        Finally
            Marshal.FreeCoTaskMem(name)
        End Try
        Return path IsNot Nothing
    End Function
End Module
