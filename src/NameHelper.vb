Imports System.IO

''' <summary>
''' The program's folders and the small path-name helpers. Paths use "\" as the rest of the code
''' does; a folder path always ends with its separator. F1 must run before anything reads a
''' folder field.
''' </summary>
Friend Module NameHelper

    ''' <summary>
    ''' CXO is the program file. F5 is the data folder: "Places\" beside the program file for a
    ''' portable copy (the folder dialogPortabilityLocal creates), else ".AldaRix\" in the user
    ''' profile ZRD (the folder dialogPortabilityPortable installs to). C1E holds the language
    ''' files, CXK the item thumbnails and CXL the extension and menu icons, all under F5. zP6 and
    ''' zP8 are the 64-bit and the plain program files folders.
    ''' </summary>
    Friend CXO, F5, C1E, CXK, CXL, ZRD, zP6, zP8 As String

    ''' <summary>
    ''' True for an installed copy, so the quick setup offers to start with Windows; a portable
    ''' copy does not by default.
    ''' </summary>
    Friend dx As Boolean

    Private _portable As Boolean

    Private ReadOnly _separators As Char() = {"\"c, "/"c}

    ''' <summary>
    ''' Sets every folder field. The data folder and the two thumbnail folders are created when
    ''' missing, since the stores and caches write into them without creating them.
    ''' </summary>
    Friend Sub F1()
        CXO = Reflection.Assembly.GetExecutingAssembly().Location
        Dim folder As String = ZDN(CXO)
        ZRD = ZCb(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile))
        ' Windows gives a 32-bit process the x86 folder as ProgramFiles; ProgramW6432 is the
        ' 64-bit one.
        zP6 = ProgramFolder("ProgramW6432")
        zP8 = ProgramFolder("ProgramFiles")

        _portable = FileHelper.K5(folder & "Places\")
        If _portable Then
            F5 = folder & "Places\"
        Else
            F5 = ZRD & ".AldaRix\"
        End If
        dx = Not _portable

        C1E = F5 & "Languages\"
        CXK = F5 & "Thumbnails\"
        CXL = F5 & "Icons\"

        FileHelper.HP(F5, 8192)
        FileHelper.HP(CXK, 8192)
        FileHelper.HP(CXL, 8192)
    End Sub

    Private Function ProgramFolder(ByVal variable As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(variable)
        If String.IsNullOrEmpty(value) Then value = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        ' A host that names no program folder (Mono on Linux) gives the user's local application
        ' data folder, so a local install still lands in a full path.
        If String.IsNullOrEmpty(value) Then value = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return ZCb(value)
    End Function

    ''' <summary>
    ''' Runs after the settings store is open and before the main window. A portable copy's first
    ''' run ("mgc", set by dialogPortabilityLocal) asks whether to install it locally: after a
    ''' finished local copy the local program is started and False ends this one; choosing to stay
    ''' portable removes "mgc", while a cancelled or failed copy asks again on the next start. True
    ''' goes on to the main window.
    ''' </summary>
    Friend Function F2() As Boolean
        With AppConfig.Database
            If .GetOrDefault(Of Boolean)("mgc", False) Then
                ' The dialog draws with what the main window sets up on load, which comes later.
                GraphicsResources.InitializeGraphicsResources() : FontMetricsHelper.Initialize() : SystemMonitor.InitializeSystemState() : TrayIconFactory.InitializePaths()
                Dim dialog As New dialogPortabilityPortable()
                Try
                    dialog.ShowDialog(Nothing)
                    Select Case dialog._state3
                        Case 6
                            ' The new copy waits for this process to end (the "npmem" check).
                            ' Started as a program, not through the shell (under Mono the shell
                            ' hands an .exe to a file viewer).
                            Process.Start(New ProcessStartInfo(dialog._exePath.Replace("\"c, IO.Path.DirectorySeparatorChar)) With {.UseShellExecute = False})
                            Return False
                        Case 0, 5
                            .Remove("mgc")
                    End Select
                Finally
                    dialog.Dispose()
                End Try
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' The path with a trailing separator; an empty path stays empty.
    ''' </summary>
    Friend Function ZCb(ByVal path As String) As String
        If path Is Nothing OrElse path.Length = 0 Then Return path
        Dim c As Char = path(path.Length - 1)
        If c = "\"c OrElse c = "/"c Then Return path
        Return path & "\"
    End Function

    ''' <summary>
    ''' The relative form stored when the relative paths option is on: a path inside the program's
    ''' folder loses that folder ("Places\Containers\a\"); FileHelper.EM turns it back. Any other
    ''' path is returned as it is.
    ''' </summary>
    Friend Function Z5a(ByVal path As String) As String
        Dim root As String = ZDN(CXO)
        If path IsNot Nothing AndAlso root.Length > 0 AndAlso path.Length > root.Length AndAlso path.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Return path.Substring(root.Length)
        End If
        Return path
    End Function

    ''' <summary>
    ''' The folder holding path, with its trailing separator ("C:\a\b.txt" and "C:\a\b\" give
    ''' "C:\a\"). Empty when path has no folder part.
    ''' </summary>
    Friend Function ZDN(ByVal path As String) As String
        Dim trimmed As String = path.TrimEnd(_separators)
        Dim index As Integer = trimmed.LastIndexOfAny(_separators)
        If index < 0 Then Return String.Empty
        Return trimmed.Substring(0, index + 1)
    End Function

    ''' <summary>
    ''' The last name in path, without trailing separators ("C:\a\b\" gives "b").
    ''' </summary>
    Friend Function ZGM(ByVal path As String) As String
        Dim trimmed As String = path.TrimEnd(_separators)
        If trimmed.Length = 0 Then Return path
        Return trimmed.Substring(trimmed.LastIndexOfAny(_separators) + 1)
    End Function

    ''' <summary>
    ''' The file name without its extension ("C:\a\b.txt" gives "b").
    ''' </summary>
    Friend Function ZGE(ByVal path As String) As String
        Dim name As String = ZGM(path)
        Dim index As Integer = name.LastIndexOf("."c)
        If index > 0 Then Return name.Substring(0, index)
        Return name
    End Function

    ''' <summary>
    ''' The extension in upper case without its dot, or Nothing when the name has none. "LNK" comes
    ''' back as the interned literal, so callers may compare it with Is.
    ''' </summary>
    Friend Function CMK(ByVal path As String) As String
        If path Is Nothing Then Return Nothing
        Dim index As Integer = path.LastIndexOf("."c)
        If index < 0 OrElse index = path.Length - 1 OrElse path.IndexOfAny(_separators, index) >= 0 Then Return Nothing
        Dim extension As String = path.Substring(index + 1).ToUpperInvariant()
        If String.Equals(extension, "LNK") Then Return "LNK"
        Return extension
    End Function

    ''' <summary>
    ''' CMK, with fallback for a name without extension.
    ''' </summary>
    Friend Function C1K(ByVal path As String, ByVal fallback As String) As String
        Return If(CMK(path), fallback)
    End Function

    ''' <summary>
    ''' True for a shortcut file (.LNK).
    ''' </summary>
    Friend Function LKN(ByVal path As String) As Boolean
        Return CMK(path) Is "LNK"
    End Function

    ''' <summary>
    ''' The kind of the drive path lies on: 3 plus the drive type (5 removable, 6 fixed, that is a
    ''' plain folder, 7 network drive, 8 CD, 9 RAM disk), 10 for a "\\server\share" path, 0 when
    ''' the path has no drive. The path itself need not exist.
    ''' </summary>
    Friend Function IST(ByVal path As String) As Integer
        If path Is Nothing OrElse path.Length < 2 Then Return 0
        If (path(0) = "\"c OrElse path(0) = "/"c) AndAlso path(1) = path(0) Then Return 10
        Try
            Return 3 + CInt(New DriveInfo(path).DriveType)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 1 when path is a file, 2 when it is a folder, 0 when it is neither.
    ''' </summary>
    Friend Function YZ(ByVal path As String) As Integer
        If File.Exists(path) Then Return 1
        If Directory.Exists(path) Then Return 2
        Return 0
    End Function

    ''' <summary>
    ''' True while the folder can be reached (a drive plugged in, a share connected).
    ''' </summary>
    Friend Function ZDE(ByVal path As String) As Boolean
        Return FileHelper.K5(path)
    End Function

    ''' <summary>
    ''' True when path holds no character a Windows path cannot have.
    ''' </summary>
    Friend Function zM(ByVal path As String) As Boolean
        For Each c As Char In path
            If AscW(c) < 32 Then Return False
            Select Case c
                Case """"c, "<"c, ">"c, "|"c, "*"c
                    Return False
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Splits a registry command line into its program and its arguments: a quoted program ends
    ''' at its closing quote, an unquoted one after ".exe" or at the first space. False for an
    ''' empty command or an unclosed quote.
    ''' </summary>
    Friend Function xcf(ByRef command As String, ByRef arguments As String) As Boolean
        Dim line As String = command.Trim()
        Dim index As Integer
        If line.Length = 0 Then Return False
        If line(0) = """"c Then
            index = line.IndexOf(""""c, 1)
            If index < 0 Then Return False
            command = line.Substring(1, index - 1)
            arguments = line.Substring(index + 1).Trim()
        Else
            index = line.IndexOf(".exe", StringComparison.OrdinalIgnoreCase)
            If index >= 0 AndAlso (index + 4 = line.Length OrElse line(index + 4) = " "c) Then
                index += 4
            Else
                index = line.IndexOf(" "c)
                If index < 0 Then index = line.Length
            End If
            command = line.Substring(0, index)
            arguments = line.Substring(index).Trim()
        End If
        Return command.Length > 0
    End Function

    ''' <summary>
    ''' The user's special folders. n() makes one and d() releases it when done.
    ''' </summary>
    Friend Class PathProvider
        Friend Shared Function n() As PathProvider
            ' Newer systems name more folders (ShellPathProvider), which the quick setup's Downloads tile asks for.
            Return If(SystemMonitor.OsVersionIndex >= 2, New ShellPathProvider(), New PathProvider())
        End Function

        ''' <summary>
        ''' The desktop folder.
        ''' </summary>
        Friend Function pD() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        End Function

        ''' <summary>
        ''' The documents folder.
        ''' </summary>
        Friend Function pM() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End Function

        ''' <summary>
        ''' The pictures folder.
        ''' </summary>
        Friend Function pFV() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
        End Function

        ''' <summary>
        ''' Nothing is held open by the managed lookups, so there is nothing to free.
        ''' </summary>
        Friend Sub d()
        End Sub
    End Class

    ''' <summary>
    ''' The folders only the shell of newer systems names (OsVersionIndex 2 and up).
    ''' </summary>
    Friend NotInheritable Class ShellPathProvider : Inherits PathProvider
        ''' <summary>
        ''' The downloads folder: "Downloads" in the user profile, its default place.
        ''' </summary>
        Friend Function pDW() As String
            Return ZRD & "Downloads"
        End Function
    End Class

End Module
