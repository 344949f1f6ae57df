Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class lib_shortcut
    Inherits CacheBase(Of ShortcutData)

    Sub New()
        MyBase.New(64, 24)
    End Sub

    ''' <summary>
    ''' Reads a shortcut through IPersistFile/IShellLinkW and fills data. Flag bit 1 marks a
    ''' shell-namespace target and bit 2 a file path. Bits 4, 32, 128, 64 and 16 mark the optional
    ''' fields that were stored. Any exception gives False.
    ''' </summary>
    Protected Overrides Function TryLoadValue(path As String, ByRef data As ShortcutData) As Boolean
        Dim flags As Byte
        Dim buffer As IntPtr
        Dim iconIndex As Integer
        Try
            Dim lnkF As _IPersistFile = New ShellLink()
            Dim lnk As _IShellLinkW = lnkF

            ' A nonzero HRESULT means the file could not be loaded as a shortcut.
            If lnkF.Load(path, 0) <> 0 Then Return False

            Dim idl As IntPtr
            Dim s As String
            Dim isShellTarget As Boolean
            ' Only targets whose display path starts with "::" take the shell-namespace branch,
            ' and that prefix is dropped before storing.
            Try
                isShellTarget = lnk.GetIDList(idl) = 0 AndAlso ShellLauncher.TryGetDisplayPathFromItem(idl, s) AndAlso s.Length > 1 AndAlso s(0) = ":"c AndAlso s(1) = ":"c
            Finally
                If IntPtr.Zero <> idl Then API.ILFree(idl)
            End Try
            If isShellTarget Then
                s = s.Substring(2)
                data = New ShortcutData(s, 1)
                buffer = API.GlobalAlloc(0, AppConfig.PathBufferBytes)
                Try
                    Dim pIcon As String
                    If lnk.GetIconLocation(buffer, 32768, iconIndex) = 0 Then
                        pIcon = Marshal.PtrToStringUni(buffer)

                        Dim hasIcon As Boolean = pIcon.Length > 0 AndAlso NameHelper.zM(pIcon)

                        ' Icon fields are kept only when they differ from what the shell reports
                        ' for the item itself. If that lookup fails, neither is stored.
                        If hasIcon OrElse iconIndex <> 0 Then
                            Dim itemIconIndex As Integer
                            If ShellLauncher.TryGetShellItemInfo(path, s, s, itemIconIndex) Then
                                If iconIndex <> 0 AndAlso itemIconIndex <> iconIndex Then
                                    data.IconIndex = iconIndex
                                    flags = flags Or 128
                                End If
                                If hasIcon AndAlso Not String.Equals(pIcon, s) Then
                                    data.IconPath = pIcon
                                    flags = flags Or 64
                                End If
                            End If
                        End If
                    End If
                Finally
                    API.GlobalFree(buffer)
                End Try
                ' The Finally block frees the buffer before the jump to L0.
                GoTo L0
            End If

            buffer = API.GlobalAlloc(0, AppConfig.PathBufferBytes)
            Try
                ' Flag 4 asks for the raw path, without expanding environment variables.
                If lnk.GetPath(buffer, 32768, IntPtr.Zero, 4) = 0 Then
                    Dim s1 As String = Marshal.PtrToStringUni(buffer), s2 As String
                    ' Empty paths, or ones NameHelper.zM rejects, fall through to Return False.
                    If s1.Length > 0 AndAlso NameHelper.zM(s1) Then
                        data = New ShortcutData(s1, 2)
                        If lnk.GetWorkingDirectory(buffer, 32768) = 0 Then
                            s2 = Marshal.PtrToStringUni(buffer)
                            If s2.Length > 0 AndAlso NameHelper.zM(s2) Then
                                s2 = NameHelper.ZCb(s2)
                                ' The working directory is stored only when it differs from
                                ' NameHelper.ZDN of the target.
                                If Not String.Equals(s2, NameHelper.ZDN(s1)) Then
                                    data.WorkingDirectory = s2
                                    flags = flags Or 4
                                End If
                            End If
                        End If

                        If lnk.GetArguments(buffer, 32768) = 0 Then
                            s2 = Marshal.PtrToStringUni(buffer)
                            If s2.Length > 0 Then
                                data.Arguments = s2
                                flags = flags Or 32
                            End If
                        End If

                        If lnk.GetIconLocation(buffer, 32768, iconIndex) = 0 Then
                            s2 = Marshal.PtrToStringUni(buffer)
                            ' An icon path equal to the target is not stored, and icon index 0 is
                            ' not stored either.
                            If s2.Length > 0 AndAlso NameHelper.zM(s2) AndAlso Not String.Equals(s2, s1) Then
                                data.IconPath = s2
                                flags = flags Or 64
                            End If
                            If iconIndex <> 0 Then
                                data.IconIndex = iconIndex
                                flags = flags Or 128
                            End If
                        End If

                        GoTo L0
                    End If
                End If
            Finally
                API.GlobalFree(buffer)
            End Try
            Return False
L0:
            Dim nShowCmd As Integer
            If lnk.GetShowCmd(nShowCmd) = 0 Then
                ' Only minimized (2, or 7 as the shell reports it) and maximized (3) are kept. Any
                ' other value leaves bit 16 clear.
                Select Case nShowCmd
                    Case 2, 3, 7
                        data.ShowCommand = CByte(nShowCmd)
                        flags = flags Or 16
                End Select
            End If

            ' Adds the optional-field bits to the kind bit set by the constructor.
            data.Flags = data.Flags Or flags
            Return True
        Catch
        End Try
        Return False
    End Function

    Friend Function TryGetTarget(path As String, ByRef target As String, Optional fromStr As UInt64 = 0) As Boolean
        Dim r As ShortcutData
        ' A miss, or an entry without bit 2, gives False and leaves target unchanged.
        If MyBase.TryGet(path, r, fromStr) = 0 OrElse Not (r.Flags And 2) = 2 Then Return False
        target = r.Target
        Return True
    End Function

    ''' <summary>
    ''' A nonzero SetPath result returns before anything is cached. Other exceptions are swallowed.
    ''' </summary>
    Friend Sub SaveLinkToPath(target As String, linkPath As String)

        Try
            ' Create an instance of a ShellLink object
            Dim lnk As _IShellLinkW
            Dim om As ShellLink = New ShellLink()
            lnk = om
            If lnk.SetPath(target) <> 0 Then Return

            Dim w As _IPersistFile = om
            Put(linkPath, New ShortcutData(target, 2))
            w.Save(linkPath, False)
        Catch
        End Try

    End Sub

    Friend Sub SaveLinkForDisplayName(displayName As String, linkPath As String)
        Dim n1 As IntPtr
        Try
            Dim t4 As IntPtr
            ' Names longer than 40 characters are parsed with a "shell:" prefix. Substring(2)
            ' requires at least two characters, and the name is cached without its first two.
            If API.SHParseDisplayName(If(displayName.Length > 40, "shell:" & displayName, displayName), Nothing, n1, 0, t4) = 0 Then _
                SaveLinkFromIdList(n1, displayName.Substring(2), linkPath)

        Finally
            ' The ID list is freed here, so SaveLinkFromIdList must not keep or free it.
            If IntPtr.Zero <> n1 Then API.ILFree(n1)
        End Try
    End Sub

    ''' <summary>
    ''' idList stays owned by the caller.
    ''' </summary>
    Friend Sub SaveLinkFromIdList(idList As IntPtr, displayName As String, linkPath As String)
        Try
            ' Create an instance of a ShellLink object
            Dim lnk As _IShellLinkW
            Dim om As ShellLink = New ShellLink()
            lnk = om

            If lnk.SetIDList(idList) <> 0 Then Return

            Dim w As _IPersistFile = om
            Put(linkPath, New ShortcutData(displayName, 1))
            w.Save(linkPath, False)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Records without bit 1 or 2 are rejected.
    ''' </summary>
    Protected Overrides Function TryReadRecord(reader As BinaryDataReader, ByRef item As ShortcutData) As Boolean
        Dim flags As Byte
        Dim target As String
        If reader.rByte(flags) <> 1 OrElse (flags And 3) = 0 OrElse reader.rStr16(target) <> 1 Then Return False

        item = New ShortcutData(target, flags)

        ' AndAlso binds tighter than OrElse, so each field is read only when its bit is set, and
        ' any failed read rejects the record. The order must match WriteRecord.
        If (flags And 4) = 4 AndAlso reader.rStr16(item.WorkingDirectory) <> 1 _
        OrElse (flags And 32) = 32 AndAlso reader.rStr16(item.Arguments) <> 1 _
        OrElse (flags And 128) = 128 AndAlso reader.ReadInt32(item.IconIndex) <> 1 _
        OrElse (flags And 64) = 64 AndAlso reader.rStr16(item.IconPath) <> 1 _
        OrElse (flags And 16) = 16 AndAlso reader.rByte(item.ShowCommand) <> 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Writes in the order TryReadRecord reads, so changing either breaks records already written.
    ''' </summary>
    Protected Overrides Sub WriteRecord(writer As BinaryDataWriter, item As ShortcutData)
        writer.wByte(item.Flags)
        writer.wStr16(item.Target)
        If (item.Flags And 4) = 4 Then writer.wStr16(item.WorkingDirectory)
        If (item.Flags And 32) = 32 Then writer.wStr16(item.Arguments)
        If (item.Flags And 128) = 128 Then writer.WriteInt32(item.IconIndex)
        If (item.Flags And 64) = 64 Then writer.wStr16(item.IconPath)
        If (item.Flags And 16) = 16 Then writer.wByte(item.ShowCommand)
    End Sub

    Protected Overrides ReadOnly Property FileBaseName As String
        Get
            Return "LNK"
        End Get
    End Property

    Partial Friend NotInheritable Class ShortcutData
        Implements IEquatable(Of ShortcutData)

        Friend Target As String                    ' path/location
        ''' <summary>
        ''' 2 = path, 1 = shell location; bits above the kind mark the stored optional fields: 4
        ''' WorkingDirectory, 16 ShowCommand, 32 Arguments, 64 IconPath, 128 IconIndex.
        ''' </summary>
        Friend Flags As Byte
        Friend WorkingDirectory As String
        Friend Arguments As String
        Friend IconIndex As Integer
        Friend IconPath As String                  ' icon location: file path or resource path
        Friend ShowCommand As Byte

        Friend Function IsSameAs(o As ShortcutData) As Boolean
            ' Nothing never matches; otherwise every field is compared through operator =.
            If o Is Nothing OrElse Not (Me = o) Then Return False
            Return True
        End Function

        Private Function EquatableEquals(o As ShortcutData) As Boolean Implements IEquatable(Of ShortcutData).Equals
            Return IsSameAs(o)
        End Function

        ''' <summary>
        ''' Strings compare ordinally and case-sensitively. Passing Nothing for either argument
        ''' throws.
        ''' </summary>
        Public Shared Operator <>(a As ShortcutData, b As ShortcutData) As Boolean
            If a.IconIndex <> b.IconIndex OrElse a.Flags <> b.Flags OrElse a.ShowCommand <> b.ShowCommand _
                OrElse Not String.Equals(a.Target, b.Target) _
                OrElse Not String.Equals(a.IconPath, b.IconPath) _
                OrElse Not String.Equals(a.WorkingDirectory, b.WorkingDirectory) _
                OrElse Not String.Equals(a.Arguments, b.Arguments) Then Return True
            Return False
        End Operator

        Public Shared Operator =(a As ShortcutData, b As ShortcutData) As Boolean
            If a.IconIndex <> b.IconIndex OrElse a.Flags <> b.Flags OrElse a.ShowCommand <> b.ShowCommand _
                OrElse Not String.Equals(a.Target, b.Target) _
                OrElse Not String.Equals(a.IconPath, b.IconPath) _
                OrElse Not String.Equals(a.WorkingDirectory, b.WorkingDirectory) _
                OrElse Not String.Equals(a.Arguments, b.Arguments) Then Return False
            Return True
        End Operator

        ''' <summary>
        ''' The kind defaults to 2, a file path target.
        ''' </summary>
        Sub New(p As String, Optional t As Byte = 2)
            Target = p
            Flags = t
        End Sub
    End Class

End Class
