' Lists and measures folder contents through the Win32 find calls, copying each native find record
' into a managed FindData or, in one method, into a raw buffer read by field offset. Because each
' FindNextFile overwrites the record in place, every method copies what it keeps into strings or
' the FileEntry, DirectoryEntry and FileStamp structures before moving on. The walks cover several
' cases: single-folder listings, a full count that visits subfolders through a stack, and an
' estimate that follows one subfolder per level and scales by sibling counts. Two abstract
' collectors walk a tree, follow shortcuts and keep paths whose extension a subclass accepts or
' scores.
Option Strict

Imports System.Runtime.InteropServices.Marshal
Imports System.Security
Imports System.Runtime.InteropServices

''' <summary>
''' Walks folders through the Win32 find functions. Each method opens and closes its own search
''' handles. A handle equal to AppConfig.InvalidHandleValue counts as a failed search: nothing is read and
''' FindClose is not called.
''' </summary>
Module NativeFileEnumerator
    ''' <summary>
    ''' Retrieves the time and date that a file or directory was created; the time and date that the file or directory was last accessed; and the time and date that the file or directory was last written to.
    ''' </summary>
    ''' <param name="path">
    ''' A pointer to the name of a file or directory.
    ''' This parameter must be "\\?\C:\path\..." or "\\?\UNC\server\...".
    ''' </param>
    ''' <param name="infoLevel">
    ''' The level of information about the file or directory. This parameter is always 0 (STANDARD)
    ''' </param>
    ''' <param name="data">
    '''  A pointer to a STANDARD structure.
    ''' </param>
    ''' <returns>
    ''' Returns TRUE if successful, FALSE otherwise.
    ''' To get extended error information, check GetLastError()
    ''' </returns>
    <DllImport("kernel32.dll", EntryPoint:="GetFileAttributesExW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <SuppressUnmanagedCodeSecurity()>
    Friend Function GetFileAttributesEx(ByVal path As String, ByVal infoLevel As Integer, <Out()> ByVal data As FileAttributeData) As Boolean
    End Function

    ''' <summary>
    ''' Overloads taking IntPtr let the native call write the raw find record into a caller-owned
    ''' buffer, which CountFilesRecursive reads by field offset; the FindData overloads below
    ''' marshal the same record into a managed object instead.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="FindFirstFileExW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <SuppressUnmanagedCodeSecurity()>
    Private Function FindFirstFileEx(ByVal path As String, ByVal infoLevel As Integer, ByVal data As IntPtr, ByVal searchOp As Integer, ByVal filter As Integer, ByVal flags As Integer) As IntPtr
    End Function
    <DllImport("kernel32.dll", EntryPoint:="FindFirstFileW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <SuppressUnmanagedCodeSecurity()>
    Private Function FindFirstFile(ByVal fileName As String, ByVal data As IntPtr) As IntPtr
    End Function
    <DllImport("kernel32.dll", EntryPoint:="FindNextFileW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <SuppressUnmanagedCodeSecurity()>
    Private Function FindNextFile(ByVal h As IntPtr, ByVal data As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Out with LPStruct passes the FindData instance by pointer and copies the native record back
    ''' into it, so each call overwrites the fields of the previous entry.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="FindFirstFileExW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <SuppressUnmanagedCodeSecurity()>
    Private Function FindFirstFileEx(ByVal path As String, ByVal infoLevel As Integer, <Out()> <MarshalAs(UnmanagedType.LPStruct)> ByVal data As FindData, ByVal searchOp As Integer, ByVal filter As Integer, ByVal flags As Integer) As IntPtr
    End Function
    <DllImport("kernel32.dll", EntryPoint:="FindFirstFileW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <SuppressUnmanagedCodeSecurity()>
    Private Function FindFirstFile(ByVal fileName As String, <Out()> <MarshalAs(UnmanagedType.LPStruct)> ByVal data As FindData) As IntPtr
    End Function
    <DllImport("kernel32.dll", EntryPoint:="FindNextFileW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <SuppressUnmanagedCodeSecurity()>
    Private Function FindNextFile(ByVal h As IntPtr, <Out()> <MarshalAs(UnmanagedType.LPStruct)> ByVal data As FindData) As Boolean
    End Function
    <DllImport("kernel32.dll", EntryPoint:="FindClose", ExactSpelling:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    <SuppressUnmanagedCodeSecurity()>
    Private Function FindClose(ByVal h As IntPtr) As Boolean
    End Function


    ''' <summary>
    ''' Marshaled size of FindData and byte offsets of its name and size fields, computed once when
    ''' the module loads so CountFilesRecursive can read entries from unmanaged memory without
    ''' marshaling a FindData per entry.
    ''' </summary>
    Private feT As Type = GetType(FindData)
    Private fetS As Integer = SizeOf(feT)
    Private fetN As Integer = OffsetOf(feT, "FileName").ToInt32
    Private fetH As Integer = OffsetOf(feT, "SizeHigh").ToInt32
    Private fetL As Integer = OffsetOf(feT, "SizeLow").ToInt32

    ''' <summary>
    ''' True when the shorter path is an ordinal prefix of the longer one, so either argument may be
    ''' the ancestor; with equal lengths this is plain equality. Example: "C:\A\" and "C:\A\B\"
    ''' overlap, while "C:\A\" and "C:\AB\" do not, because their fifth characters differ.
    ''' </summary>
    Private Function PathsOverlap(ByVal a As String, b As String) As Boolean
        If a.Length > b.Length Then Return GraphicsResources.InvariantCompareInfo.IsPrefix(a, b, Globalization.CompareOptions.Ordinal)
        Return GraphicsResources.InvariantCompareInfo.IsPrefix(b, a, Globalization.CompareOptions.Ordinal)
    End Function

    ''' <summary>
    ''' Lists non-directory entries matching "*." &amp; AZ in BJ, with the dot and extension cut
    ''' off. AZ = "txt" gives suffixLength 4, so "notes.txt" becomes "notes". An EL passed in is
    ''' appended to; a Nothing EL is created only when a first file turns up, so it stays Nothing
    ''' when the search fails or finds no file.
    ''' </summary>
    Friend Sub EnumerateFiles(ByVal BJ As String, ByVal AZ As String, ByRef EL As SortedFastList(Of String))
        Dim findData As New FindData

        Dim suffixLength As Integer
        Dim handle As IntPtr

        ' Newer systems (index above 2) use the Ex call with the basic info level and the
        ' large-fetch flag; both forms leave the first match in findData.
        handle = If(SystemMonitor.OsVersionIndex > 2,
            FindFirstFileEx(FileHelper.aNC(NameHelper.ZCb(BJ) & "*." & AZ), 1, findData, 0, 0, 2),
            FindFirstFile(FileHelper.aNC(NameHelper.ZCb(BJ) & "*." & AZ), findData)
            )

        Try
            If AppConfig.InvalidHandleValue <> handle Then
                suffixLength = AZ.Length + 1

                ' Skips leading folders until the first file, so the list is allocated only when
                ' something will be added; Exit Sub still runs the Finally and closes the handle.
                If EL Is Nothing Then
                    Do
                        If (findData.FileAttributes And 16) <> 16 Then
                            EL = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter, 64)
                            Exit Do
                        End If
                        If Not FindNextFile(handle, findData) Then Exit Sub
                    Loop
                End If

                ' The entry left in findData by the loop above, or by the first find call, is
                ' handled before the next FindNextFile.
                Do
                    If (findData.FileAttributes And 16) <> 16 Then
                        With findData.FileName
                            EL.Add(.Substring(0, .Length - suffixLength))
                        End With
                    End If
                Loop While FindNextFile(handle, findData)
            End If
        Finally
            If AppConfig.InvalidHandleValue <> handle Then FindClose(handle)
        End Try
    End Sub
    ''' <summary>
    ''' Same as EnumerateFiles, but size must also lie between m and i, both inclusive: with m = 0
    ''' and i = 1024, a 1024-byte file is kept and a 1025-byte one is not. The list, when created
    ''' here, is an unsorted FastList.
    ''' </summary>
    Friend Sub EnumerateFilesBySize(ByVal BJ As String, ByVal AZ As String, ByVal m As ULong, ByVal i As ULong, ByRef EL As FastList(Of String))
        Dim findData As New FindData

        Dim suffixLength As Integer
        Dim handle As IntPtr

        handle = If(SystemMonitor.OsVersionIndex > 2,
            FindFirstFileEx(FileHelper.aNC(NameHelper.ZCb(BJ) & "*." & AZ), 1, findData, 0, 0, 2),
            FindFirstFile(FileHelper.aNC(NameHelper.ZCb(BJ) & "*." & AZ), findData)
            )

        Try
            If AppConfig.InvalidHandleValue <> handle Then
                suffixLength = AZ.Length + 1

                If EL Is Nothing Then
                    Do
                        If (findData.FileAttributes And 16) <> 16 AndAlso findData.Size >= m AndAlso findData.Size <= i Then
                            EL = New FastList(Of String)(16)
                            Exit Do
                        End If
                        If Not FindNextFile(handle, findData) Then Exit Sub
                    Loop
                End If

                Do
                    If (findData.FileAttributes And 16) <> 16 AndAlso findData.Size >= m AndAlso findData.Size <= i Then
                        With findData.FileName
                            EL.Add(.Substring(0, .Length - suffixLength))
                        End With
                    End If
                Loop While FindNextFile(handle, findData)
            End If
        Finally
            If AppConfig.InvalidHandleValue <> handle Then FindClose(handle)
        End Try
    End Sub
    ''' <summary>
    ''' Splits BJ's entries into files (r) and folders (d), copying each into a FileEntry or
    ''' DirectoryEntry because findData is refilled by every FindNextFile. Each list is created on
    ''' its first entry; a list that never gets one is not assigned, so the caller's variable keeps
    ''' its value.
    ''' </summary>
    Friend Sub EnumerateEntries(ByVal BJ As String, <Out()> ByRef r As FastList(Of FileEntry), <Out()> ByRef d As FastList(Of DirectoryEntry))
        Dim findData As New FindData
        Dim handle As IntPtr

        handle = If(SystemMonitor.OsVersionIndex > 2,
            FindFirstFileEx(FileHelper.aNC(NameHelper.ZCb(BJ) & "*"), 1, findData, 0, 0, 2),
            FindFirstFile(FileHelper.aNC(NameHelper.ZCb(BJ) & "*"), findData)
            )

        Try
            If AppConfig.InvalidHandleValue <> handle Then
                ' This loop runs until the first entry is stored, and dot entries are skipped here
                ' and among the files gathered first. If a file comes first, files are gathered
                ' until the first directory appears.
                Do
                    If (findData.FileAttributes And 16) <> 16 Then
                        r = New FastList(Of FileEntry)(64)
                        r.Add(New FileEntry(findData))
                        Do While FindNextFile(handle, findData)
                            If (findData.FileAttributes And 16) = 16 Then
                                Dim dirName As String = findData.FileName
                                If dirName.Length <= 2 AndAlso dirName(0) = "."c AndAlso (dirName.Length <= 1 OrElse dirName(1) = "."c) Then Continue Do
                                d = New FastList(Of DirectoryEntry)(16)
                                d.Add(New DirectoryEntry(findData))
                                GoTo L3
                            End If
                            r.Add(New FileEntry(findData))
                        Loop
                        Exit Do
                    End If

                    Dim name As String = findData.FileName
                    If name.Length <= 2 AndAlso name(0) = "."c AndAlso (name.Length <= 1 OrElse name(1) = "."c) Then Continue Do

                    ' The first stored entry is a folder: L4 is the state where only d exists.
                    d = New FastList(Of DirectoryEntry)(16)
                    d.Add(New DirectoryEntry(findData))
                    GoTo L4
' Reached with only d: another folder stays in this state, while the first file creates r and
' moves to L3, where both lists exist.
L1:
                    If (findData.FileAttributes And 16) = 16 Then
                        d.Add(New DirectoryEntry(findData))
                        GoTo L4
                    End If
                    r = New FastList(Of FileEntry)(64)
                    r.Add(New FileEntry(findData))
                    GoTo L3
' Both lists exist from here on, so each remaining entry goes straight to its list; dot entries
' are not filtered at this point.
L2:
                    If (findData.FileAttributes And 16) = 16 Then
                        d.Add(New DirectoryEntry(findData))
                    Else
                        r.Add(New FileEntry(findData))
                    End If
' Returning from inside the Try still runs the Finally, which closes the handle.
L3:
                    If FindNextFile(handle, findData) Then GoTo L2
                    Return
L4:
                    If FindNextFile(handle, findData) Then GoTo L1
                    ' No entry follows. Leaving the Do skips its Loop While, which is reached only
                    ' through Continue Do for dot entries at the top.
                    Exit Do
                Loop While FindNextFile(handle, findData)
            End If
        Finally
            If AppConfig.InvalidHandleValue <> handle Then FindClose(handle)
        End Try
    End Sub
    ''' <summary>
    ''' Counts every file under BJ and sums their sizes, adding to the incoming CK and A7 rather
    ''' than resetting them. No recursion is used: each non-dot subfolder path is pushed onto
    ''' pending. After a folder's handle is closed, the outer loop scans again with the BJ set by
    ''' pending.Pop, until Pop returns False.
    ''' </summary>
    Friend Sub CountFilesAndSize(ByVal BJ As String, <Out()> ByRef CK As UInteger, <Out()> ByRef A7 As ULong)
        Dim hasPending As Boolean
        Dim pending As FastList(Of String) = Nothing
        Dim useEx As Boolean
        Dim findData As New FindData
        useEx = SystemMonitor.OsVersionIndex > 2
        ' Normalized once; subfolder paths built below already end with a backslash, so they are
        ' searched without passing through ZCb again.
        BJ = NameHelper.ZCb(BJ)
        Do
            Dim handle As IntPtr = If(useEx,
                FindFirstFileEx(FileHelper.aNC(BJ & "*"), 1, findData, 0, 0, 2),
                FindFirstFile(FileHelper.aNC(BJ & "*"), findData)
                )
            Try
                If AppConfig.InvalidHandleValue <> handle Then
                    Do
                        If (findData.FileAttributes And 16) <> 16 Then
                            CK = CK + 1UI
                            A7 = A7 + findData.Size()
                        Else
                            Dim name As String = findData.FileName
                            If name.Length <= 2 AndAlso name(0) = "."c AndAlso (name.Length <= 1 OrElse name(1) = "."c) Then Continue Do
                            ' pending is created on the first subfolder; with none, hasPending
                            ' stays False and the outer loop ends after one folder.
                            If Not hasPending Then
                                hasPending = True
                                pending = New FastList(Of String)(16)
                            End If
                            pending.Add(BJ & name & "\")
                        End If
                    Loop While FindNextFile(handle, findData)
                End If
            Finally
                If AppConfig.InvalidHandleValue <> handle Then FindClose(handle)
            End Try
        Loop While hasPending AndAlso pending.Pop(BJ)
    End Sub
    ''' <summary>
    ''' Estimates file count and total size for BJ's tree by descending only into the first non-dot
    ''' subfolder at each level and scaling each level's totals by the product of folder counts
    ''' above it. Returns True when some level held more than one folder, meaning the figures are
    ''' extrapolated. Example: a root with 3 files and folders A and B, where A holds 4 files: the
    ''' root adds 3 × 1, factor becomes 2, then A adds 4 × 2, so CK grows by 11.
    ''' </summary>
    Friend Function CountFilesRecursive(ByVal BJ As String, <Out()> ByRef CK As UInteger, <Out()> ByRef A7 As ULong) As Boolean
        Dim fileCount As UInteger
        Dim totalSize As ULong
        Dim size As API.Node
        Dim useEx As Boolean
        Dim dirCount As UInteger
        Dim sizeHighOffset As Integer
        Dim buffer As IntPtr
        Dim sizeLowOffset As Integer
        Dim handle As IntPtr
        Dim nameOffset As Integer = fetN
        sizeHighOffset = fetH
        sizeLowOffset = fetL
        Dim factor As UInteger = 1UI
        dirCount = 1UI
        useEx = SystemMonitor.OsVersionIndex > 2
        BJ = NameHelper.ZCb(BJ)
        ' One unmanaged block sized for a find record is reused for every search and freed in the
        ' outer Finally; flag 0 requests fixed memory, so the returned handle is the address
        ' passed to the find calls.
        buffer = New IntPtr(fetS)
        buffer = API.GlobalAlloc(0UI, buffer)
        Try
            ' namePtr stays valid for every entry, because each find call writes the name at the
            ' same offset within the buffer.
            Dim namePtr As New IntPtr(buffer.ToInt64() + nameOffset)
L0:
            ' Each deeper level jumps back here; leaving the inner Try by GoTo L0 runs its
            ' Finally, so the previous level's handle is closed before the new search opens.
            handle = If(useEx,
                FindFirstFileEx(FileHelper.aNC(BJ & "*"), 1, buffer, 0, 0, 2),
                FindFirstFile(FileHelper.aNC(BJ & "*"), buffer)
                )
            Try
                If AppConfig.InvalidHandleValue <> handle Then
                    Do
                        ' Attributes is the first field of the record, so offset 0 reads it;
                        ' entries that are not folders go to L2 to be counted.
                        If (ReadInt32(buffer, 0) And 16) <> 16 Then GoTo L2
                        Dim firstChars As Integer = ReadInt32(namePtr, 0)
                        ' Compares the first characters of the name in place, without building a
                        ' string; on a match the entry is skipped and the search moves on.
                        If firstChars = 46 OrElse (firstChars = 3014702 AndAlso ReadInt16(namePtr, 4) = 0) Then Continue Do
L1:
                        ' The first folder that passes is the one descended into; the rest of this
                        ' level is still read, but only to count folders and files.
                        BJ = BJ & PtrToStringUni(namePtr) & "\"
                        While FindNextFile(handle, buffer)
                            If (ReadInt32(buffer, 0) And 16) = 16 Then
                                dirCount += 1UI
                            Else
                                size.b = ReadInt32(buffer, sizeHighOffset)
                                size.a = ReadInt32(buffer, sizeLowOffset)
                                totalSize += size.vU
                                fileCount += 1UI
                            End If
                        End While
                        ' This level's files count once per folder of the levels above; then the
                        ' running factor takes in this level's folder count, which includes the
                        ' folder being entered.
                        If fileCount > 0UI Then
                            CK = CK + fileCount * factor
                            A7 = A7 + totalSize * factor
                            fileCount = 0UI
                            totalSize = 0UL
                        End If
                        factor *= dirCount
                        ' Restarts at 1 for the subfolder the next level will enter through L1,
                        ' which the counting loop there does not add.
                        dirCount = 1UI
                        GoTo L0
L2:
                        size.b = ReadInt32(buffer, sizeHighOffset)
                        size.a = ReadInt32(buffer, sizeLowOffset)
                        totalSize += size.vU
                        fileCount += 1UI
                        While FindNextFile(handle, buffer)
                            If (ReadInt32(buffer, 0) And 16) = 16 Then
                                Dim dirChars As Integer = ReadInt32(namePtr, 0)
                                If dirChars = 46 OrElse (dirChars = 3014702 AndAlso ReadInt16(namePtr, 4) = 0) Then Continue While
                                ' A non-dot folder found after files switches to L1, carrying the
                                ' fileCount and totalSize already gathered at this level.
                                GoTo L1
                            End If
                            size.b = ReadInt32(buffer, sizeHighOffset)
                            size.a = ReadInt32(buffer, sizeLowOffset)
                            totalSize += size.vU
                            fileCount += 1UI
                        End While
                        ' No subfolder at this level, so the walk ends here; the totals left over
                        ' are added after both Try blocks.
                        Exit Do
                    Loop While FindNextFile(handle, buffer)
                End If
            Finally
                If AppConfig.InvalidHandleValue <> handle Then FindClose(handle)
            End Try
        Finally
            API.GlobalFree(buffer)
        End Try

        ' Adds the deepest level's totals, which never reached the scaling block inside the loop.
        If fileCount > 0UI Then
            CK = CK + fileCount * factor
            A7 = A7 + totalSize * factor
        End If
        Return factor > 1UI
    End Function

    ''' <summary>
    ''' Samples the folder for a mosaic: fills items from index 0 with the first files found (up to
    ''' items.Length, nine for a tile) and returns how many. Hidden entries (bit 2) and folders are
    ''' skipped.
    ''' </summary>
    Friend Function MA(ByVal BJ As String, ByVal items As FileStamp()) As Integer
        Dim findData As New FindData
        Dim count As Integer
        BJ = NameHelper.ZCb(BJ)
        Dim handle As IntPtr = If(SystemMonitor.OsVersionIndex > 2,
            FindFirstFileEx(FileHelper.aNC(BJ & "*"), 1, findData, 0, 0, 2),
            FindFirstFile(FileHelper.aNC(BJ & "*"), findData)
            )
        Try
            If AppConfig.InvalidHandleValue <> handle Then
                Do
                    ' Continue Do jumps to the Loop While test, so a skipped hidden entry or
                    ' folder uses no slot but still advances the search.
                    If (findData.FileAttributes And 18) <> 0 Then Continue Do
                    items(count) = New FileStamp(BJ, findData)
                    count += 1
                Loop While count < items.Length AndAlso FindNextFile(handle, findData)
            End If
        Finally
            If AppConfig.InvalidHandleValue <> handle Then FindClose(handle)
        End Try
        Return count
    End Function

    ''' <summary>
    ''' Snapshot of one file's path, extension, size and raw creation and last-write times. Equality
    ''' and the hash use path, size and both times but ignore Extension, so stamps with different
    ''' extension strings can still compare equal.
    ''' </summary>
    Friend Structure FileStamp
        Friend ReadOnly CreationTime As ULong
        Friend ReadOnly LastWriteTime As ULong
        Friend ReadOnly Size As ULong

        Friend Path As String
        Friend ReadOnly Extension As String

        ''' <summary>
        ''' Overloads taking FileAttributeData use p as the full path, while those taking FindData
        ''' join folder d with the found name. The two-argument forms take the extension from
        ''' NameHelper.C1K; the three-argument forms store the one given. A FindData argument
        ''' selects the FindData overloads as the more specific type.
        ''' </summary>
        Public Sub New(ByVal p As String, ByVal d As String, ByVal c As FileAttributeData)
            Path = p
            Extension = d
            Size = c.Size
            CreationTime = c.CreationTime
            LastWriteTime = c.LastWriteTime
        End Sub
        Public Sub New(ByVal d As String, ByVal k As String, ByVal c As FindData)
            Path = d & c.FileName
            Extension = k
            Size = c.Size
            CreationTime = c.CreationTime
            LastWriteTime = c.LastWriteTime
        End Sub

        Public Sub New(ByVal p As String, ByVal c As FileAttributeData)
            Path = p
            Extension = NameHelper.C1K(p, Nothing)
            Size = c.Size
            CreationTime = c.CreationTime
            LastWriteTime = c.LastWriteTime
        End Sub
        Public Sub New(ByVal d As String, ByVal c As FindData)
            Path = d & c.FileName
            Extension = NameHelper.C1K(c.FileName, Nothing)
            Size = c.Size
            CreationTime = c.CreationTime
            LastWriteTime = c.LastWriteTime
        End Sub

        ''' <summary>
        ''' Compares times and size before the path, so stamps that differ in a number skip the
        ''' string comparison; String.Equals here is ordinal and case-sensitive.
        ''' </summary>
        Public Shared Operator <>(ByVal a As FileStamp, b As FileStamp) As Boolean
            If a.LastWriteTime = b.LastWriteTime AndAlso
               a.CreationTime = b.CreationTime AndAlso
               a.Size = b.Size AndAlso
               a.Path.Equals(b.Path) Then Return False

            Return True
        End Operator
        Public Shared Operator =(ByVal a As FileStamp, b As FileStamp) As Boolean
            If a.LastWriteTime <> b.LastWriteTime OrElse
               a.CreationTime <> b.CreationTime OrElse
               a.Size <> b.Size OrElse
               Not a.Path.Equals(b.Path) Then Return False

            Return True
        End Operator

        ''' <summary>
        ''' XORs the three numbers before hashing and then folds in the path hash; only fields that
        ''' = compares are used, so equal stamps get equal hashes.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return (CreationTime Xor LastWriteTime Xor Size).GetHashCode Xor Path.GetHashCode
        End Function
        Public Overrides Function Equals(ByVal o As Object) As Boolean
            ' Any argument that is not a FileStamp, including Nothing, gives False.
            If o Is Nothing OrElse Not TypeOf o Is FileStamp Then Return False

            Return CType(o, FileStamp) = Me
        End Function
    End Structure

    ''' <summary>
    ''' Keeps one entry's data after the search has moved on; DirectoryEntry below holds the same
    ''' fields without Size.
    ''' </summary>
    Friend Structure FileEntry
        Friend ReadOnly Attributes As Integer
        Friend ReadOnly CreationTime As ULong
        Friend ReadOnly LastWriteTime As ULong
        Friend ReadOnly Size As ULong
        Friend ReadOnly FileName As String

        Public Sub New(ByVal d As FindData)
            FileName = d.FileName
            Attributes = d.FileAttributes
            Size = d.Size
            CreationTime = d.CreationTime
            LastWriteTime = d.LastWriteTime
        End Sub
    End Structure

    Friend Structure DirectoryEntry
        Friend ReadOnly Attributes As Integer
        Friend ReadOnly CreationTime As ULong
        Friend ReadOnly LastWriteTime As ULong
        Friend ReadOnly FileName As String

        Public Sub New(ByVal d As FindData)
            FileName = d.FileName
            Attributes = d.FileAttributes
            CreationTime = d.CreationTime
            LastWriteTime = d.LastWriteTime
        End Sub
    End Structure

    Friend Structure FindInfo
        Friend ReadOnly Attributes As Integer
        Friend ReadOnly CreationTime As ULong
        Friend ReadOnly LastWriteTime As ULong
        Friend ReadOnly Length As ULong
    End Structure

    ''' <summary>
    ''' Sequential layout matching the native file-attribute record: attributes, then the creation,
    ''' last-access and last-write FILETIMEs, then the size as high and low 32-bit halves. Being a
    ''' class, it is passed to native calls by reference and filled in place.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    <BestFitMapping(False)>
    Friend Class FileAttributeData

        Friend FileAttributes As Integer

        Friend CreationTimeFT As FileTime
        Friend LastAccessTimeFT As FileTime
        Friend LastWriteTimeFT As FileTime

        Friend SizeHigh As UInteger
        Friend SizeLow As UInteger

        ''' <summary>
        ''' Joins the halves: SizeHigh 1 and SizeLow 5 give 4,294,967,301 bytes.
        ''' </summary>
        Friend Function Size() As ULong
            Return CULng(SizeHigh) << 32 Or SizeLow
        End Function
        ''' <summary>
        ''' Raw FILETIME counts of 100-nanosecond intervals, joined the same way; no conversion to
        ''' DateTime is done.
        ''' </summary>
        Friend Function LastWriteTime() As ULong
            Return CULng(LastWriteTimeFT.High) << 32 Or LastWriteTimeFT.Low
        End Function
        Friend Function CreationTime() As ULong
            Return CULng(CreationTimeFT.High) << 32 Or CreationTimeFT.Low
        End Function


        ''' <summary>
        ''' Fills this instance's fields for the given path, with level 0 selecting the standard
        ''' record this class mirrors; the native result is returned unchanged.
        ''' </summary>
        Friend Function TryGetAttributes(ByVal AQ As String) As Boolean
            Return GetFileAttributesEx(FileHelper.aNr(AQ), 0, Me)
        End Function
    End Class
    ''' <summary>
    ''' Appends the fields the find calls add after the attribute record: two reserved integers, a
    ''' 260-character name and a 14-character short name. Because of this, the inherited fields keep
    ''' the same offsets in both records.
    ''' </summary>
    <System.Serializable()>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    <BestFitMapping(False)>
    Friend NotInheritable Class FindData
        Inherits FileAttributeData

        Private Reserved0 As Integer
        Private Reserved1 As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Friend FileName As String

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
        Private AlternateFileName As String

    End Class

    ''' <summary>
    ''' Walks a folder tree and gathers full paths of files whose extension the subclass's Accepts
    ''' allows, following shortcuts to their targets.
    ''' </summary>
    Friend MustInherit Class StringPathCollector

        Protected MustOverride Function Accepts(ByVal e As String) As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Scans BJ first, then each queued subfolder, and only when those run out the folders
        ''' reached through shortcuts. One FindData is reused throughout, and the scan restarts at
        ''' L0 for each folder. Hidden entries (attribute 2) are skipped. Returns Nothing when no
        ''' file was accepted.
        ''' </summary>
        Friend Function CollectPaths(ByVal BJ As String) As SortedFastList(Of String)
            Dim hasPaths, hasDirs, hasLinkDirs As Boolean
            Dim linkDirs As SortedFastList(Of String) = Nothing
            Dim dirs As FastList(Of String) = Nothing
            Dim paths As SortedFastList(Of String) = Nothing
            Dim useEx As Boolean = SystemMonitor.OsVersionIndex > 2

            BJ = NameHelper.ZCb(BJ)

            Dim findData As FindData
            Dim handle As IntPtr
            Dim ext, target, name As String
            ' root stays the starting folder, so shortcut targets are tested against it and not
            ' against the folder being scanned.
            Dim root As String = BJ
            findData = New FindData

L0:         handle = If(useEx,
                FindFirstFileEx(FileHelper.aNC(BJ & "*"), 1, findData, 0, 0, 2),
                FindFirstFile(FileHelper.aNC(BJ & "*"), findData)
                )

            Try
                If AppConfig.InvalidHandleValue <> handle Then
                    Do
                        Dim attributes As Integer = findData.FileAttributes
                        If (attributes And 2) = 2 Then Continue Do
                        name = findData.FileName
                        If (attributes And 16) <> 16 Then
                            ext = NameHelper.C1K(name, Nothing)
                            If ext Is Nothing Then Continue Do
                            ' A shortcut whose target AppConfig.DH8 cannot resolve is dropped. A
                            ' kind 1 target is filtered by its own extension and stored in place
                            ' of the shortcut path. A kind above 1 queues the target unless it
                            ' overlaps root, and any other kind is ignored.
                            If ext Is "LNK" Then
                                If Not AppConfig.DH8.TryGetTarget(BJ & name, target, findData.LastWriteTime()) Then Continue Do
                                Dim kind As Integer = NameHelper.YZ(target)
                                If kind = 1 Then
                                    ext = NameHelper.C1K(target, Nothing)
                                    If ext Is Nothing OrElse Not Accepts(ext) Then Continue Do
                                Else
                                    ' Skipping targets that contain or lie inside root keeps the
                                    ' starting tree from being scanned a second time through a
                                    ' shortcut.
                                    If kind > 1 AndAlso Not PathsOverlap(target, root) Then
                                        If Not hasLinkDirs Then
                                            hasLinkDirs = True
                                            linkDirs = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter, 16)
                                            linkDirs.Add(target)
                                        Else
                                            ' AddIfMissing keeps one queued entry per target when
                                            ' several shortcuts point to the same folder.
                                            linkDirs.AddIfMissing(target)
                                        End If
                                    End If
                                    Continue Do
                                End If
                            Else
                                If Not Accepts(ext) Then Continue Do
                                target = BJ & name
                            End If

                            If Not hasPaths Then
                                hasPaths = True
                                ' Created on the first accepted file, so a tree with none returns
                                ' Nothing.
                                paths = New SortedFastList(Of String)(GraphicsResources.NativeStringSorter, 512)
                            End If

                            paths.Add(target)
                        Else
                            If name.Length <= 2 AndAlso name(0) = "."c AndAlso (name.Length <= 1 OrElse name(1) = "."c) Then Continue Do
                            target = BJ & name & "\"
                            If Not hasDirs Then
                                hasDirs = True
                                dirs = New FastList(Of String)(32)
                            End If

                            dirs.Add(target)
                        End If
                    Loop While FindNextFile(handle, findData)
                End If
            Finally
                If AppConfig.InvalidHandleValue <> handle Then FindClose(handle)
            End Try

            ' Ordinary subfolders are drained before any shortcut folder. Resetting hasDirs makes
            ' a subfolder found inside a shortcut folder start a new list.
            If hasDirs Then
                If dirs.Pop(BJ) Then GoTo L0
                hasDirs = False
            End If

            ' While Pop2 returns True, the walk restarts at L0 with the BJ it sets; subfolders
            ' found there feed dirs again.
            If hasLinkDirs AndAlso linkDirs.Pop2(BJ) Then GoTo L0

            Return paths
        End Function
    End Class

    ''' <summary>
    ''' Same walk as StringPathCollector, but each extension is passed to Score and the path is
    ''' stored with its score; a score of 0 rejects the file.
    ''' </summary>
    Friend MustInherit Class BytePathCollector

        Protected MustOverride Function Score(ByVal e As String) As Byte

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns a map from path to score, or Nothing when no file scored above 0. A shortcut to
        ''' a file is scored by the target's extension and stored under the target path.
        ''' </summary>
        Friend Function CollectScores(ByVal BJ As String) As SortedArrayMap(Of String, Byte)
            Dim hasPaths, hasDirs, hasLinkDirs As Boolean
            Dim linkDirs As SortedFastList(Of String) = Nothing
            Dim dirs As FastList(Of String) = Nothing
            Dim scores As SortedArrayMap(Of String, Byte) = Nothing

            BJ = NameHelper.ZCb(BJ)

            Dim useEx As Boolean
            Dim findData As FindData
            Dim handle As IntPtr
            Dim rank As Byte
            Dim ext, target, name As String
            Dim root As String = BJ
            useEx = SystemMonitor.OsVersionIndex > 2
            findData = New FindData

L0:         handle = If(useEx,
                FindFirstFileEx(FileHelper.aNC(BJ & "*"), 1, findData, 0, 0, 2),
                FindFirstFile(FileHelper.aNC(BJ & "*"), findData)
                )

            Try
                If AppConfig.InvalidHandleValue <> handle Then
                    Do
                        Dim attributes As Integer = findData.FileAttributes
                        If (attributes And 2) = 2 Then Continue Do
                        name = findData.FileName
                        If (attributes And 16) <> 16 Then
                            ext = NameHelper.C1K(name, Nothing)
                            If ext Is Nothing Then Continue Do
                            If ext Is "LNK" Then
                                If Not AppConfig.DH8.TryGetTarget(BJ & name, target, findData.LastWriteTime()) Then Continue Do
                                Dim kind As Integer = NameHelper.YZ(target)
                                If kind = 1 Then
                                    ext = NameHelper.C1K(target, Nothing)
                                    If ext Is Nothing Then Continue Do
                                    rank = Score(ext)
                                    If rank = 0 Then Continue Do
                                Else
                                    If kind > 1 AndAlso Not PathsOverlap(target, root) Then
                                        If Not hasLinkDirs Then
                                            hasLinkDirs = True
                                            linkDirs = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter, 16)
                                            linkDirs.Add(target)
                                        Else
                                            linkDirs.AddIfMissing(target)
                                        End If
                                    End If
                                    Continue Do
                                End If
                            Else
                                rank = Score(ext)
                                If rank = 0 Then Continue Do

                                target = BJ & name
                            End If

                            If Not hasPaths Then
                                hasPaths = True
                                scores = New SortedArrayMap(Of String, Byte)(GraphicsResources.NativeStringSorter, 512)
                            End If

                            scores.Add(target, rank)
                        Else
                            If name.Length <= 2 AndAlso name(0) = "."c AndAlso (name.Length <= 1 OrElse name(1) = "."c) Then Continue Do
                            target = BJ & name & "\"
                            If Not hasDirs Then
                                hasDirs = True
                                dirs = New FastList(Of String)(32)
                            End If

                            dirs.Add(target)
                        End If
                    Loop While FindNextFile(handle, findData)
                End If
            Finally
                If AppConfig.InvalidHandleValue <> handle Then FindClose(handle)
            End Try

            If hasDirs Then
                If dirs.Pop(BJ) Then GoTo L0
                hasDirs = False
            End If

            If hasLinkDirs AndAlso linkDirs.Pop2(BJ) Then GoTo L0

            Return scores
        End Function
    End Class

    ''' <summary>
    ''' Low half first, as in the native FILETIME, so it lines up inside the sequential records
    ''' above.
    ''' </summary>
    Friend Structure FileTime
        Friend Low As UInteger
        Friend High As UInteger
    End Structure

End Module
