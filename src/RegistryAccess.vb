Imports Microsoft.Win32

''' <summary>
''' The class roots the shell queries read, opened read-only on first use and kept until
''' CloseKeys. Roots are asked in the order s, lu, u, e; the check before each (d, b, a, c) opens
''' its key and tells whether it is there. s: the current user's classes, lu: the machine's
''' classes, u: the merged classes root, e: the system file associations.
''' </summary>
Friend NotInheritable Class RegistryAccess

    Friend Shared s, lu, u, e As RegistryKey

    Private Shared _triedS, _triedLu, _triedU, _triedE As Boolean

    Private Shared Function Open(ByVal root As RegistryKey, ByVal name As String) As RegistryKey
        Try
            If name Is Nothing Then Return root
            Return root.OpenSubKey(name, False)
        Catch ex As Exception
            If TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IO.IOException Then Return Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Opens key from root once and tells whether it is there.
    ''' </summary>
    Private Shared Function Ensure(ByRef key As RegistryKey, ByRef tried As Boolean, ByVal root As RegistryKey, ByVal name As String) As Boolean
        SyncLock _keyLock
            If Not tried Then key = Open(root, name) : tried = True
        End SyncLock
        Return key IsNot Nothing
    End Function

    ''' <summary>
    ''' HKEY_CURRENT_USER\Software\Classes.
    ''' </summary>
    Friend Shared Function d() As Boolean
        Return Ensure(s, _triedS, Registry.CurrentUser, "Software\Classes")
    End Function

    ''' <summary>
    ''' HKEY_LOCAL_MACHINE\Software\Classes.
    ''' </summary>
    Friend Shared Function b() As Boolean
        Return Ensure(lu, _triedLu, Registry.LocalMachine, "Software\Classes")
    End Function

    ''' <summary>
    ''' HKEY_CLASSES_ROOT.
    ''' </summary>
    Friend Shared Function a() As Boolean
        Return Ensure(u, _triedU, Registry.ClassesRoot, Nothing)
    End Function

    ''' <summary>
    ''' HKEY_CLASSES_ROOT\SystemFileAssociations.
    ''' </summary>
    Friend Shared Function c() As Boolean
        Return Ensure(e, _triedE, Registry.ClassesRoot, "SystemFileAssociations")
    End Function

    Private Shared ReadOnly _keyLock As New Object

    ''' <summary>
    ''' Closes the opened keys at exit; a later check opens them again.
    ''' </summary>
    Friend Shared Sub CloseKeys()
        SyncLock _keyLock
            For Each key As RegistryKey In New RegistryKey() {s, lu, e}
                If key IsNot Nothing Then key.Close()
            Next
            s = Nothing : lu = Nothing : u = Nothing : e = Nothing
            _triedS = False : _triedLu = False : _triedU = False : _triedE = False
        End SyncLock
    End Sub

End Class
