' Stand-in for Windows' shell COM class ShellLink (CLSID 00021401-0000-0000-C000-000000000046)
' and its interfaces IShellLinkW and IPersistFile, which cannot be created under Mono. The
' interfaces keep only the methods AldaRix uses (plain interfaces, not COM ones), and ShellLink
' reads and writes real shortcut (.lnk) files in the binary format Windows uses: ShellLinkHeader,
' an optional LinkTargetIDList, LinkInfo with a local base path, StringData and the environment
' variable blocks of ExtraData. Parts kept: target path, item ID list, working folder, arguments,
' icon location and index, show command.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Public Interface _IShellLinkW
    ''' <summary>flags 4 (SLGP_RAWPATH): the path as stored, environment variables not expanded.</summary>
    Function GetPath(ByVal buffer As IntPtr, ByVal size As Integer, ByVal findData As IntPtr, ByVal flags As Integer) As Integer
    Function GetIDList(ByRef idList As IntPtr) As Integer
    Function SetIDList(ByVal idList As IntPtr) As Integer
    Function GetWorkingDirectory(ByVal buffer As IntPtr, ByVal size As Integer) As Integer
    Function SetWorkingDirectory(ByVal path As String) As Integer
    Function GetArguments(ByVal buffer As IntPtr, ByVal size As Integer) As Integer
    Function SetArguments(ByVal arguments As String) As Integer
    Function GetShowCmd(ByRef showCommand As Integer) As Integer
    Function SetShowCmd(ByVal showCommand As Integer) As Integer
    Function GetIconLocation(ByVal buffer As IntPtr, ByVal size As Integer, ByRef index As Integer) As Integer
    Function SetIconLocation(ByVal path As String, ByVal index As Integer) As Integer
    Function SetPath(ByVal path As String) As Integer
End Interface

Public Interface _IPersistFile
    Function Load(ByVal fileName As String, ByVal mode As Integer) As Integer
    Function Save(ByVal fileName As String, ByVal remember As Boolean) As Integer
End Interface

Public Class ShellLink
    Implements _IShellLinkW, _IPersistFile

    Private Const S_OK As Integer = 0
    Private Const S_FALSE As Integer = 1
    Private Const E_FAIL As Integer = &H80004005
    Private Const E_INVALIDARG As Integer = &H80070057

    ' LinkFlags
    Private Const HasLinkTargetIDList As Integer = &H1
    Private Const HasLinkInfo As Integer = &H2
    Private Const HasName As Integer = &H4
    Private Const HasRelativePath As Integer = &H8
    Private Const HasWorkingDir As Integer = &H10
    Private Const HasArguments As Integer = &H20
    Private Const HasIconLocation As Integer = &H40
    Private Const IsUnicode As Integer = &H80
    Private Const HasExpString As Integer = &H200
    Private Const HasExpIcon As Integer = &H4000

    Private Const HeaderSize As Integer = &H4C
    Private Const EnvironmentBlock As UInteger = &HA0000001UI
    Private Const IconEnvironmentBlock As UInteger = &HA0000007UI
    Private Shared ReadOnly LinkClassId As Byte() = New Guid("00021401-0000-0000-C000-000000000046").ToByteArray()

    Private _idList As Byte()
    Private _target As String
    Private _expTarget As String
    Private _relativePath As String
    Private _workingDirectory As String
    Private _arguments As String
    Private _iconLocation As String
    Private _expIcon As String
    Private _iconIndex As Integer
    Private _showCommand As Integer = 1
    Private _folder As String

    ' ---- IShellLinkW ----

    Public Function GetPath(ByVal buffer As IntPtr, ByVal size As Integer, ByVal findData As IntPtr, ByVal flags As Integer) As Integer Implements _IShellLinkW.GetPath
        Dim path As String = Nothing
        If (flags And 4) = 4 AndAlso Not String.IsNullOrEmpty(_expTarget) Then
            path = _expTarget
        ElseIf Not String.IsNullOrEmpty(_target) Then
            path = _target
        ElseIf Not String.IsNullOrEmpty(_expTarget) Then
            path = Environment.ExpandEnvironmentVariables(_expTarget)
        ElseIf Not String.IsNullOrEmpty(_relativePath) AndAlso _folder IsNot Nothing Then
            path = System.IO.Path.GetFullPath(System.IO.Path.Combine(_folder, _relativePath))
        End If
        WriteText(buffer, size, path)
        Return If(String.IsNullOrEmpty(path), S_FALSE, S_OK)
    End Function

    Public Function GetIDList(ByRef idList As IntPtr) As Integer Implements _IShellLinkW.GetIDList
        If _idList Is Nothing Then
            idList = IntPtr.Zero
            Return S_FALSE
        End If
        idList = Marshal.AllocCoTaskMem(_idList.Length)
        Marshal.Copy(_idList, 0, idList, _idList.Length)
        Return S_OK
    End Function

    ''' <summary>Copies the item ID list (ItemIDs, each led by its 16-bit size, ending in a zero size).</summary>
    Public Function SetIDList(ByVal idList As IntPtr) As Integer Implements _IShellLinkW.SetIDList
        If idList = IntPtr.Zero Then Return E_INVALIDARG
        Dim length As Integer = 0
        Do
            Dim itemSize As Integer = Marshal.ReadInt16(idList, length) And &HFFFF
            If itemSize = 0 Then Exit Do
            length += itemSize
        Loop
        _idList = New Byte(length + 1) {}
        Marshal.Copy(idList, _idList, 0, length + 2)
        _target = Nothing
        _expTarget = Nothing
        Return S_OK
    End Function

    Public Function GetWorkingDirectory(ByVal buffer As IntPtr, ByVal size As Integer) As Integer Implements _IShellLinkW.GetWorkingDirectory
        WriteText(buffer, size, _workingDirectory)
        Return S_OK
    End Function

    Public Function SetWorkingDirectory(ByVal path As String) As Integer Implements _IShellLinkW.SetWorkingDirectory
        _workingDirectory = path
        Return S_OK
    End Function

    Public Function GetArguments(ByVal buffer As IntPtr, ByVal size As Integer) As Integer Implements _IShellLinkW.GetArguments
        WriteText(buffer, size, _arguments)
        Return S_OK
    End Function

    Public Function SetArguments(ByVal arguments As String) As Integer Implements _IShellLinkW.SetArguments
        _arguments = arguments
        Return S_OK
    End Function

    ''' <summary>
    ''' The file knows normal (1), maximized (3) and minimized-not-active (7); 7 is given as
    ''' minimized (2).
    ''' </summary>
    Public Function GetShowCmd(ByRef showCommand As Integer) As Integer Implements _IShellLinkW.GetShowCmd
        showCommand = If(_showCommand = 7, 2, _showCommand)
        Return S_OK
    End Function

    Public Function SetShowCmd(ByVal showCommand As Integer) As Integer Implements _IShellLinkW.SetShowCmd
        _showCommand = showCommand
        Return S_OK
    End Function

    Public Function GetIconLocation(ByVal buffer As IntPtr, ByVal size As Integer, ByRef index As Integer) As Integer Implements _IShellLinkW.GetIconLocation
        WriteText(buffer, size, If(Not String.IsNullOrEmpty(_expIcon), _expIcon, _iconLocation))
        index = _iconIndex
        Return S_OK
    End Function

    Public Function SetIconLocation(ByVal path As String, ByVal index As Integer) As Integer Implements _IShellLinkW.SetIconLocation
        _iconLocation = path
        _expIcon = Nothing
        _iconIndex = index
        Return S_OK
    End Function

    Public Function SetPath(ByVal path As String) As Integer Implements _IShellLinkW.SetPath
        If String.IsNullOrEmpty(path) Then Return E_INVALIDARG
        _target = path
        _expTarget = Nothing
        _idList = Nothing
        Return S_OK
    End Function

    ''' <summary>Writes text and a terminating NUL into a buffer of size characters.</summary>
    Private Shared Sub WriteText(ByVal buffer As IntPtr, ByVal size As Integer, ByVal text As String)
        If buffer = IntPtr.Zero OrElse size <= 0 Then Return
        If text Is Nothing Then text = String.Empty
        Dim count As Integer = Math.Min(text.Length, size - 1)
        If count > 0 Then Marshal.Copy(text.ToCharArray(0, count), 0, buffer, count)
        Marshal.WriteInt16(buffer, count * 2, 0S)
    End Sub

    ' ---- IPersistFile ----

    Public Function Load(ByVal fileName As String, ByVal mode As Integer) As Integer Implements _IPersistFile.Load
        Dim data As Byte()
        Try
            data = File.ReadAllBytes(fileName)
        Catch e As Exception When TypeOf e Is IOException OrElse TypeOf e Is UnauthorizedAccessException
            Return E_FAIL
        End Try
        Try
            Return Parse(data, System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(fileName)))
        Catch e As Exception When TypeOf e Is ArgumentException OrElse TypeOf e Is IndexOutOfRangeException
            ' Sizes or offsets that point outside the file.
            Return E_FAIL
        End Try
    End Function

    Private Function Parse(ByVal data As Byte(), ByVal folder As String) As Integer
        If data.Length < HeaderSize OrElse BitConverter.ToInt32(data, 0) <> HeaderSize Then Return E_FAIL
        For i As Integer = 0 To 15
            If data(4 + i) <> LinkClassId(i) Then Return E_FAIL
        Next
        Dim flags As Integer = BitConverter.ToInt32(data, 20)
        Dim unicode As Boolean = (flags And IsUnicode) = IsUnicode
        _iconIndex = BitConverter.ToInt32(data, 56)
        _showCommand = BitConverter.ToInt32(data, 60)
        If _showCommand <> 3 AndAlso _showCommand <> 7 Then _showCommand = 1
        _folder = folder
        _idList = Nothing
        _target = Nothing
        _expTarget = Nothing
        _expIcon = Nothing
        Dim position As Integer = HeaderSize

        If (flags And HasLinkTargetIDList) = HasLinkTargetIDList Then
            Dim listSize As Integer = BitConverter.ToUInt16(data, position)
            position += 2
            If listSize >= 2 Then
                _idList = New Byte(listSize - 1) {}
                Array.Copy(data, position, _idList, 0, listSize)
            End If
            position += listSize
        End If

        If (flags And HasLinkInfo) = HasLinkInfo Then
            _target = ReadLinkInfo(data, position)
            position += BitConverter.ToInt32(data, position)
        End If

        Dim name As String = Nothing
        If (flags And HasName) = HasName Then name = ReadCountedString(data, position, unicode)
        _relativePath = If((flags And HasRelativePath) = HasRelativePath, ReadCountedString(data, position, unicode), Nothing)
        _workingDirectory = If((flags And HasWorkingDir) = HasWorkingDir, ReadCountedString(data, position, unicode), Nothing)
        _arguments = If((flags And HasArguments) = HasArguments, ReadCountedString(data, position, unicode), Nothing)
        _iconLocation = If((flags And HasIconLocation) = HasIconLocation, ReadCountedString(data, position, unicode), Nothing)

        ' ExtraData: blocks led by their size and signature, ended by a size below 4.
        Do While position + 8 <= data.Length
            Dim blockSize As Integer = BitConverter.ToInt32(data, position)
            If blockSize < 4 Then Exit Do
            Dim signature As UInteger = BitConverter.ToUInt32(data, position + 4)
            If blockSize >= &H314 AndAlso (signature = EnvironmentBlock OrElse signature = IconEnvironmentBlock) Then
                ' TargetAnsi (260 bytes) at 8, TargetUnicode (520 bytes) at 268.
                Dim text As String = ReadZeroString(data, position + 268, 520, True)
                If text.Length = 0 Then text = ReadZeroString(data, position + 8, 260, False)
                If signature = EnvironmentBlock Then
                    If (flags And HasExpString) = HasExpString Then _expTarget = text
                ElseIf (flags And HasExpIcon) = HasExpIcon Then
                    _expIcon = text
                End If
            End If
            position += blockSize
        Loop
        Return S_OK
    End Function

    ''' <summary>
    ''' The target path a LinkInfo structure holds: local base path or network share name, then the
    ''' common path suffix; the Unicode forms when the header is long enough to hold their offsets.
    ''' </summary>
    Private Shared Function ReadLinkInfo(ByVal data As Byte(), ByVal start As Integer) As String
        Dim headerSize As Integer = BitConverter.ToInt32(data, start + 4)
        Dim infoFlags As Integer = BitConverter.ToInt32(data, start + 8)
        Dim basePathOffset As Integer = BitConverter.ToInt32(data, start + 16)
        Dim networkOffset As Integer = BitConverter.ToInt32(data, start + 20)
        Dim suffixOffset As Integer = BitConverter.ToInt32(data, start + 24)
        Dim hasUnicode As Boolean = headerSize >= &H24
        Dim suffix As String = Nothing
        If hasUnicode AndAlso BitConverter.ToInt32(data, start + 32) <> 0 Then suffix = ReadZeroString(data, start + BitConverter.ToInt32(data, start + 32), Integer.MaxValue, True)
        If suffix Is Nothing AndAlso suffixOffset <> 0 Then suffix = ReadZeroString(data, start + suffixOffset, Integer.MaxValue, False)
        If suffix Is Nothing Then suffix = String.Empty
        If (infoFlags And 1) = 1 Then
            Dim basePath As String = Nothing
            If hasUnicode AndAlso BitConverter.ToInt32(data, start + 28) <> 0 Then basePath = ReadZeroString(data, start + BitConverter.ToInt32(data, start + 28), Integer.MaxValue, True)
            If basePath Is Nothing Then basePath = ReadZeroString(data, start + basePathOffset, Integer.MaxValue, False)
            Return basePath & suffix
        End If
        If (infoFlags And 2) = 2 Then
            ' CommonNetworkRelativeLink: NetNameOffset at 8; the Unicode one at 20 when NetNameOffset > 0x14.
            Dim link As Integer = start + networkOffset
            Dim netNameOffset As Integer = BitConverter.ToInt32(data, link + 8)
            Dim netName As String
            If netNameOffset > &H14 Then
                netName = ReadZeroString(data, link + BitConverter.ToInt32(data, link + 20), Integer.MaxValue, True)
            Else
                netName = ReadZeroString(data, link + netNameOffset, Integer.MaxValue, False)
            End If
            If suffix.Length = 0 Then Return netName
            Return netName.TrimEnd("\"c) & "\" & suffix
        End If
        Return Nothing
    End Function

    Private Shared Function ReadCountedString(ByVal data As Byte(), ByRef position As Integer, ByVal unicode As Boolean) As String
        Dim count As Integer = BitConverter.ToUInt16(data, position)
        position += 2
        Dim text As String
        If unicode Then
            text = Encoding.Unicode.GetString(data, position, count * 2)
            position += count * 2
        Else
            text = Encoding.Default.GetString(data, position, count)
            position += count
        End If
        Return text
    End Function

    Private Shared Function ReadZeroString(ByVal data As Byte(), ByVal start As Integer, ByVal limit As Integer, ByVal unicode As Boolean) As String
        Dim last As Integer = CInt(Math.Min(CLng(data.Length), CLng(start) + limit))
        Dim i As Integer = start
        If unicode Then
            Do While i + 1 < last AndAlso (data(i) <> 0 OrElse data(i + 1) <> 0)
                i += 2
            Loop
            Return Encoding.Unicode.GetString(data, start, i - start)
        End If
        Do While i < last AndAlso data(i) <> 0
            i += 1
        Loop
        Return Encoding.Default.GetString(data, start, i - start)
    End Function

    Public Function Save(ByVal fileName As String, ByVal remember As Boolean) As Integer Implements _IPersistFile.Save
        Dim flags As Integer = IsUnicode
        If _idList IsNot Nothing Then flags = flags Or HasLinkTargetIDList
        If Not String.IsNullOrEmpty(_target) Then flags = flags Or HasLinkInfo
        If Not String.IsNullOrEmpty(_relativePath) Then flags = flags Or HasRelativePath
        If Not String.IsNullOrEmpty(_workingDirectory) Then flags = flags Or HasWorkingDir
        If Not String.IsNullOrEmpty(_arguments) Then flags = flags Or HasArguments
        If Not String.IsNullOrEmpty(_iconLocation) Then flags = flags Or HasIconLocation
        If Not String.IsNullOrEmpty(_expTarget) Then flags = flags Or HasExpString
        If Not String.IsNullOrEmpty(_expIcon) Then flags = flags Or HasExpIcon

        Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
            writer.Write(HeaderSize)
            writer.Write(LinkClassId)
            writer.Write(flags)
            writer.Write(0)         ' FileAttributes
            writer.Write(0L)        ' CreationTime
            writer.Write(0L)        ' AccessTime
            writer.Write(0L)        ' WriteTime
            writer.Write(0)         ' FileSize
            writer.Write(_iconIndex)
            ' Only 3 (maximized) and 7 (minimized, not active) are kept besides normal.
            writer.Write(If(_showCommand = 3, 3, If(_showCommand = 2 OrElse _showCommand = 6 OrElse _showCommand = 7, 7, 1)))
            writer.Write(0S)        ' HotKey
            writer.Write(0S)        ' Reserved1
            writer.Write(0)         ' Reserved2
            writer.Write(0)         ' Reserved3

            If _idList IsNot Nothing Then
                writer.Write(CUShort(_idList.Length))
                writer.Write(_idList)
            End If
            If (flags And HasLinkInfo) = HasLinkInfo Then writer.Write(BuildLinkInfo(_target))
            For Each text As String In New String() {_relativePath, _workingDirectory, _arguments, _iconLocation}
                If String.IsNullOrEmpty(text) Then Continue For
                writer.Write(CUShort(text.Length))
                writer.Write(Encoding.Unicode.GetBytes(text))
            Next
            If _expTarget IsNot Nothing AndAlso _expTarget.Length > 0 Then WriteEnvironmentBlock(writer, EnvironmentBlock, _expTarget)
            If _expIcon IsNot Nothing AndAlso _expIcon.Length > 0 Then WriteEnvironmentBlock(writer, IconEnvironmentBlock, _expIcon)
            writer.Write(0)         ' TerminalBlock
            writer.Flush()
            Try
                File.WriteAllBytes(fileName, stream.ToArray())
            Catch e As Exception When TypeOf e Is IOException OrElse TypeOf e Is UnauthorizedAccessException
                Return E_FAIL
            End Try
        End Using
        If remember Then _folder = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(fileName))
        Return S_OK
    End Function

    ''' <summary>
    ''' LinkInfo with a 0x24-byte header (Unicode offsets present), a VolumeID of a fixed drive with
    ''' no label, the path as local base path (ANSI and Unicode) and an empty common path suffix.
    ''' </summary>
    Private Shared Function BuildLinkInfo(ByVal path As String) As Byte()
        Dim volumeId As Byte() = New Byte(16) {}
        BitConverter.GetBytes(17).CopyTo(volumeId, 0)     ' VolumeIDSize
        BitConverter.GetBytes(3).CopyTo(volumeId, 4)      ' DriveType: DRIVE_FIXED
        BitConverter.GetBytes(0).CopyTo(volumeId, 8)      ' DriveSerialNumber
        BitConverter.GetBytes(16).CopyTo(volumeId, 12)    ' VolumeLabelOffset, the empty label
        Dim ansiPath As Byte() = Encoding.Default.GetBytes(path)
        Dim unicodePath As Byte() = Encoding.Unicode.GetBytes(path)
        Const header As Integer = &H24
        Dim basePathOffset As Integer = header + volumeId.Length
        Dim suffixOffset As Integer = basePathOffset + ansiPath.Length + 1
        Dim basePathUnicodeOffset As Integer = suffixOffset + 1
        Dim suffixUnicodeOffset As Integer = basePathUnicodeOffset + unicodePath.Length + 2
        Dim size As Integer = suffixUnicodeOffset + 2
        Using stream As New MemoryStream(size), writer As New BinaryWriter(stream)
            writer.Write(size)
            writer.Write(header)
            writer.Write(1)         ' VolumeIDAndLocalBasePath
            writer.Write(header)    ' VolumeIDOffset
            writer.Write(basePathOffset)
            writer.Write(0)         ' CommonNetworkRelativeLinkOffset
            writer.Write(suffixOffset)
            writer.Write(basePathUnicodeOffset)
            writer.Write(suffixUnicodeOffset)
            writer.Write(volumeId)
            writer.Write(ansiPath) : writer.Write(CByte(0))
            writer.Write(CByte(0))  ' CommonPathSuffix
            writer.Write(unicodePath) : writer.Write(0S)
            writer.Write(0S)        ' CommonPathSuffixUnicode
            writer.Flush()
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>A 0x314-byte block: TargetAnsi (260 bytes) and TargetUnicode (520 bytes), NUL-padded.</summary>
    Private Shared Sub WriteEnvironmentBlock(ByVal writer As BinaryWriter, ByVal signature As UInteger, ByVal text As String)
        Dim ansi As Byte() = New Byte(259) {}
        Dim unicode As Byte() = New Byte(519) {}
        Dim a As Byte() = Encoding.Default.GetBytes(text)
        Array.Copy(a, ansi, Math.Min(a.Length, 259))
        Dim u As Byte() = Encoding.Unicode.GetBytes(text)
        Array.Copy(u, unicode, Math.Min(u.Length, 518))
        writer.Write(&H314)
        writer.Write(signature)
        writer.Write(ansi)
        writer.Write(unicode)
    End Sub
End Class
