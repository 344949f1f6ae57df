' Caches Windows shell association data read from the registry. Keys take forms such as ".TXT", a
' ProgID, "App\NOTEPAD.EXE", "*\Dir" and "*\New". TryLoadValue walks the registry roots in a fixed
' order and merges verbs, icon, default verb, friendly name, related ProgIDs and ShellNew data
' into one ri record, and entries from earlier roots win. cs parses a ShellNew key, and cx lists
' the extensions that can create new files. WriteRecord and TryReadRecord store ri records and
' string lists in a tagged binary format, and both sides must keep the same field order. Related
' ProgIDs are kept as ad references that hold only a name and are resolved later through
' AppConfig.SH.
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports shll = AldaRix.ShellLauncher

''' <summary>
''' Values held are either ri records or FastList(Of String), the only two types WriteRecord and
''' TryReadRecord handle. TryLoadValue calls TryGet with ProgID and "App\" names, which are key
''' forms TryLoadValue itself parses, so one lookup can bring in several related entries.
''' </summary>
Friend NotInheritable Class lib_shell_queries
    Inherits CacheBase(Of Object)

    ''' <summary>
    ''' All entries are upper case, matching the verb names that TryLoadValue upper-cases before it
    ''' searches this array.
    ''' </summary>
    Private Shared kk1 As String() = New String() {"EDIT", "EXPLORE", "FIND", "OPEN", "OPENAS", "OPENNEW", "PREVIEW", "PRINT", "PRINTTO", "PROPERTIES"}

    Protected Overrides ReadOnly Property FileBaseName As String
        Get
            Return "shc"
        End Get
    End Property

    Friend Sub New()
        MyBase.New(32, 4)
    End Sub

    ''' <summary>
    ''' Reads one entry written by WriteRecord. Every read must return 1, and anything else returns
    ''' False. Tag 0 is a ri record and tag 2 a string list. Fields must be read in exactly the
    ''' order WriteRecord writes them.
    ''' </summary>
    Protected Overrides Function TryReadRecord(ByVal fs As BinaryDataReader, <[In], Out> ByRef i As Object) As Boolean
        Dim tag As Byte
        Dim flags As Byte, kind As Byte
        Dim count As Integer
        Dim info As ri
        Dim key As String
        Dim verbFlags As Byte
        Dim verb As oe
        Dim verbIcon, icon As shll.IndexedPath
        Dim progId As String
        Dim newFlags As Byte
        Dim template As fd
        Dim names As String()
        ' If the tag byte cannot be read, or the tag 2 list cannot be read, control reaches the
        ' final Return False and i is left untouched.
        If fs.rByte(tag) = 1 Then
            Select Case tag
                Case 0
                    ' Record bits: 1 verbs, 2 icon as String, 4 icon as shll.IndexedPath, 8 dc, 16 n,
                    ' 64 r, 128 w. A zero byte is rejected, so a stored record needs at least
                    ' one part.
                    If fs.rByte(flags) <> 1 OrElse flags = 0 Then Return False
                    ' The kind byte goes straight into p without checks. TryLoadValue uses bit 1
                    ' of p for a found default ProgID and bit 2 for an "App\" key.
                    If fs.rByte(kind) <> 1 Then Return False
                    info = New ri()
                    info.p = kind
                    If (flags And 1) = 1 Then
                        ' TryLoadValue creates c only when it adds a verb, so a saved map always
                        ' has at least one entry. A zero count is therefore treated as a damaged
                        ' record.
                        If fs.ReadUInt16(count) <> 1 OrElse count = 0 Then Return False
                        ' Capacity is preset from the stored count. Entries arrive in the order
                        ' WriteRecord took them from the map's Keys and Values arrays.
                        info.c = New SortedArrayMap(Of String, oe)(GraphicsResources.OrdinalStringSorter, count)
                        Do While count > 0
                            ' Verb bits: 1 a, 2 c, 4 n, then one icon form: 8 string, 32 the
                            ' command itself, 16 shll.IndexedPath.
                            If fs.rByte(verbFlags) <> 1 OrElse fs.rStr16(key) <> 1 Then Return False
                            verb = New oe()
                            ' a, c and n are read in this order, the same order WriteRecord writes
                            ' them in. A bit left clear leaves that field Nothing.
                            If (verbFlags And 1) = 1 AndAlso fs.rStr16(verb.a) <> 1 Then Return False
                            If (verbFlags And 2) = 2 AndAlso fs.rStr16(verb.c) <> 1 Then Return False
                            If (verbFlags And 4) = 4 AndAlso fs.rStr16(verb.n) <> 1 Then Return False
                            ' Only the first matching icon bit is honoured, in the order 8, 32,
                            ' 16. WriteRecord sets at most one of them per verb.
                            If (verbFlags And 8) = 8 Then
                                If fs.rStr16(verb.d) <> 1 Then Return False
                            ElseIf (verbFlags And 32) = 32 Then
                                ' This relies on c having been read just above. If bit 32 arrives
                                ' without bit 2, d stays Nothing.
                                verb.d = verb.c
                            ElseIf (verbFlags And 16) = 16 Then
                                verbIcon = New shll.IndexedPath()
                                ' A shll.IndexedPath is stored as its path string followed by its
                                ' Int32 index.
                                If fs.rStr16(verbIcon._path) <> 1 OrElse fs.ReadInt32(verbIcon._index) <> 1 Then Return False
                                verb.d = verbIcon
                            End If
                            info.c.Add(key, verb)
                            count -= 1
                        Loop
                    End If
                    ' Bit 2 wins over bit 4. WriteRecord never sets both, because d is tested as
                    ' either a String or a shll.IndexedPath.
                    If (flags And 2) = 2 Then
                        If fs.rStr16(info.d) <> 1 Then Return False
                    ElseIf (flags And 4) = 4 Then
                        icon = New shll.IndexedPath()
                        If fs.rStr16(icon._path) <> 1 OrElse fs.ReadInt32(icon._index) <> 1 Then Return False
                        info.d = icon
                    End If
                    If (flags And 8) = 8 AndAlso fs.rStr16(info.dc) <> 1 Then Return False
                    If (flags And 16) = 16 AndAlso fs.rStr16(info.n) <> 1 Then Return False
                    If (flags And 64) = 64 Then
                        ' The count is read as UInt16, so at most 65535 names can be stored.
                        If fs.ReadUInt16(count) <> 1 Then Return False
                        ' Only names are stored. Each ad resolves its ri through AppConfig.SH.TryGet on
                        ' first read of r. Unlike the verb list, a zero count is accepted.
                        info.r = New FastList(Of ad(Of ri))(count)
                        Do While count > 0
                            count -= 1
                            If fs.rStr16(progId) <> 1 Then Return False
                            info.r.Add(New ad(Of ri)(progId))
                        Loop
                    End If
                    If (flags And 128) = 128 Then
                        ' WriteRecord writes bit 1 for an item name and at most one template form:
                        ' 2 for a String, 4 for bytes, or 16 and 8 for the two fields of an fd.
                        If fs.rByte(newFlags) <> 1 OrElse newFlags = 0 Then Return False
                        info.w = New cN()
                        If (newFlags And 1) = 1 AndAlso fs.rStr16(info.w.n) <> 1 Then Return False
                        If (newFlags And 2) = 2 Then
                            If fs.rStr16(info.w.t) <> 1 Then Return False
                        ElseIf (newFlags And 4) = 4 Then
                            ' A String template is a ShellNew FileName and a byte array is
                            ' ShellNew Data, as cs builds them.
                            If fs.ReadBytes32(info.w.t) <> 1 Then Return False
                        ElseIf (newFlags And 24) <> 0 Then
                            ' An fd template is stored as its a field (bit 16) before its c field
                            ' (bit 8), the order WriteRecord uses. It is created only if at least
                            ' one of the two bits is set.
                            template = New fd()
                            If (newFlags And 16) = 16 AndAlso fs.rStr16(template.a) <> 1 Then Return False
                            If (newFlags And 8) = 8 AndAlso fs.rStr16(template.c) <> 1 Then Return False
                            info.w.t = template
                        End If
                    End If
                    ' i is assigned only after every part has been read, so a failure part way
                    ' leaves the caller's value unchanged.
                    i = info
                    Return True
                Case 2
                    ' Tag 2 holds a string list, such as the extension list produced for the
                    ' "*\New" key.
                    If fs.rArrStr16(names) = 1 Then
                        i = New FastList(Of String)(names)
                        Return True
                    End If
                Case Else
                    Return False
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes a ri as tag 0 or an FastList(Of String) as tag 2. Any other object writes nothing.
    ''' Parts go out in the order TryReadRecord reads them: verbs, icon, dc, n, r, w.
    ''' </summary>
    Protected Overrides Sub WriteRecord(<[In]> ByVal fs As BinaryDataWriter, <[In]> ByVal o As Object)
        Dim flags As Byte
        Dim index As Integer
        Dim newItem As cN
        Dim key As String
        Dim keys As String()
        Dim count As Integer
        Dim verbs As oe()
        Dim itemCount As Integer
        Dim items As ad(Of ri)()
        Dim itemName As String
        Dim template As Object
        Dim newFlags As Byte
        If TypeOf o Is ri Then
            With DirectCast(o, ri)
                ' flags starts at 0 from its declaration, so each present part only ORs its bit
                ' in.
                If .c IsNot Nothing Then flags = 1
                ' An icon of any type other than String or shll.IndexedPath sets no bit and is not
                ' written, so it is lost after a save and load.
                If .d IsNot Nothing Then
                    If TypeOf .d Is String Then
                        flags = flags Or CByte(2)
                    ElseIf TypeOf .d Is shll.IndexedPath Then
                        flags = flags Or CByte(4)
                    End If
                End If
                If .dc IsNot Nothing Then flags = flags Or CByte(8)
                If .n IsNot Nothing Then flags = flags Or CByte(16)
                If .r IsNot Nothing Then flags = flags Or CByte(64)
                If .w IsNot Nothing Then flags = flags Or CByte(128)
                ' The tag, flags and p are always the first three bytes, which is what
                ' TryReadRecord reads before anything else.
                fs.wByte(0)
                fs.wByte(flags)
                fs.wByte(.p)
                If .c IsNot Nothing Then
                    With .c
                        ' keys and verbs are read as parallel arrays, so keys(index) and
                        ' verbs(index) belong to the same entry. index starts at 0 from its
                        ' declaration.
                        count = .Count
                        keys = .Keys
                        verbs = .Values
                        ' CUShort throws OverflowException for a count above 65535.
                        fs.WriteUInt16(CUShort(.Count))
                        Do While index < count
                            key = keys(index)
                            With verbs(index)
                                ' flags is reused here for the per-verb byte. The record's own
                                ' flag byte was already written above, so reusing the variable
                                ' changes nothing already written.
                                If .a IsNot Nothing Then
                                    flags = 1
                                Else
                                    flags = 0
                                End If
                                If .c IsNot Nothing Then flags = flags Or CByte(2)
                                If .n IsNot Nothing Then flags = flags Or CByte(4)
                                If .d IsNot Nothing Then
                                    If TypeOf .d Is String Then
                                        ' A verb icon that is the very same String object as
                                        ' the command is flagged with bit 32 and not written.
                                        ' TryReadRecord restores it by pointing d back at c. An equal but
                                        ' separate string gets bit 8 and is written in full.
                                        If Object.ReferenceEquals(.d, .c) Then
                                            flags = flags Or CByte(32)
                                        Else
                                            flags = flags Or CByte(8)
                                        End If
                                    ElseIf TypeOf .d Is shll.IndexedPath Then
                                        flags = flags Or CByte(16)
                                    End If
                                End If
                                ' The verb byte and key come first, then the strings in the order
                                ' a, c, n, then the icon, matching TryReadRecord.
                                fs.wByte(flags)
                                fs.wStr16(key)
                                If .a IsNot Nothing Then fs.wStr16(.a)
                                If .c IsNot Nothing Then fs.wStr16(.c)
                                If .n IsNot Nothing Then fs.wStr16(.n)
                                If .d IsNot Nothing Then
                                    If TypeOf .d Is String Then
                                        If Not Object.ReferenceEquals(.d, .c) Then fs.wStr16(DirectCast(.d, String))
                                    ElseIf TypeOf .d Is shll.IndexedPath Then
                                        Dim verbIcon As shll.IndexedPath = DirectCast(.d, shll.IndexedPath)
                                        fs.wStr16(verbIcon._path)
                                        fs.WriteInt32(verbIcon._index)
                                    End If
                                End If
                            End With
                            index += 1
                        Loop
                    End With
                End If
                ' The record icon follows the verb list, matching the read order. An icon of
                ' another type was not flagged and is skipped here too.
                If .d IsNot Nothing Then
                    If TypeOf .d Is String Then
                        fs.wStr16(DirectCast(.d, String))
                    ElseIf TypeOf .d Is shll.IndexedPath Then
                        Dim icon As shll.IndexedPath = DirectCast(.d, shll.IndexedPath)
                        fs.wStr16(icon._path)
                        fs.WriteInt32(icon._index)
                    End If
                End If
                If .dc IsNot Nothing Then fs.wStr16(.dc)
                If .n IsNot Nothing Then fs.wStr16(.n)
                ' Only the first .Count names of ._items are written, not their resolved records. On
                ' load each name is resolved again on first use.
                If .r IsNot Nothing Then
                    With .r
                        itemCount = .Count
                        items = ._items
                        ' CUShort limits this count to 65535 as well.
                        fs.WriteUInt16(CUShort(itemCount))
                        ' index is reset because the verb loop above left it at the verb count.
                        index = 0
                        Do While index < itemCount
                            fs.wStr16(items(index).rn)
                            index += 1
                        Loop
                    End With
                End If
                newItem = .w
                If newItem IsNot Nothing Then
                    ' newFlags starts at 0 from its declaration. Each bit set here is paired with
                    ' one of the writes below, in the same order.
                    If newItem.n IsNot Nothing Then newFlags = 1
                    template = newItem.t
                    If template IsNot Nothing Then
                        If TypeOf template Is String Then
                            newFlags = newFlags Or CByte(2)
                        ElseIf TypeOf template Is Byte() Then
                            newFlags = newFlags Or CByte(4)
                        ElseIf TypeOf template Is fd Then
                            With DirectCast(template, fd)
                                If .a IsNot Nothing Then newFlags = newFlags Or CByte(16)
                                If .c IsNot Nothing Then newFlags = newFlags Or CByte(8)
                            End With
                        End If
                    End If
                    fs.wByte(newFlags)
                    itemName = newItem.n
                    ' The name is written before the template, and TryReadRecord reads it in that
                    ' order.
                    If itemName IsNot Nothing Then fs.wStr16(itemName)
                    If template IsNot Nothing Then
                        If TypeOf template Is String Then
                            fs.wStr16(DirectCast(template, String))
                        ElseIf TypeOf template Is Byte() Then
                            ' These bytes are read back with ReadBytes32, so the two calls must
                            ' agree on how the length is stored.
                            fs.WriteBytes(DirectCast(template, Byte()))
                        ElseIf TypeOf template Is fd Then
                            With DirectCast(template, fd)
                                If .a IsNot Nothing Then fs.wStr16(.a)
                                If .c IsNot Nothing Then fs.wStr16(.c)
                            End With
                        End If
                    End If
                End If
            End With
        ElseIf TypeOf o Is FastList(Of String) Then
            fs.wByte(2)
            With DirectCast(o, FastList(Of String))
                ' Only the first Count entries of ._items are passed, so spare capacity in the
                ' list never reaches the stream.
                fs.wArrStr16(._items, .Count)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds the ShellNew entry of one registry key: a template taken from FileName, Command or
    ''' Data, plus an item name. When it builds nothing it returns Nothing, and TryLoadValue then
    ''' keeps looking for ShellNew data under later keys and roots.
    ''' </summary>
    Private Shared Function cs(ByVal q As RegistryKey) As cN
        Dim item As cN = Nothing
        Dim value As String
        ' When a NullFile value is present, no template is read at all, and the result can carry
        ' only an item name.
        If q.GetValue("NullFile", Nothing, RegistryValueOptions.None) Is Nothing Then
            ' The sources are tried in the order FileName, Command, Data, and only the first
            ' non-empty one is used. Values are read without expanding environment names.
            value = TryCast(q.GetValue("FileName", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
            If Not String.IsNullOrEmpty(value) Then
                item = New cN()
                item.t = value
            Else
                value = TryCast(q.GetValue("Command", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                Dim data As Object
                If Not String.IsNullOrEmpty(value) Then
                    Dim arguments As String
                    ' If NameHelper.xcf rejects the command, the method returns at once and ItemName
                    ' is never read.
                    If Not NameHelper.xcf(value, arguments) Then Return item
                    item = New cN()
                    ' The command is kept as an fd holding value and arguments as they stand after
                    ' the NameHelper.xcf call.
                    item.t = New fd(value, arguments)
                Else
                    data = q.GetValue("Data", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
                    ' A missing Data value returns Nothing at once, so ItemName is not read in
                    ' that case either.
                    If data Is Nothing Then Return item
                    value = TryCast(data, String)
                    If value IsNot Nothing Then
                        ' An empty Data string is treated the same as a missing one.
                        If value.Length <= 0 Then Return item
                        item = New cN()
                        ' A Data string is turned into bytes. t as a String therefore always
                        ' means FileName and Byte() always means Data, which WriteRecord relies on to
                        ' pick bit 2 or 4.
                        item.t = TextEncodings.AsciiEncoding.GetBytes(value)
                    Else
                        ' Data of any other type, such as a DWORD read as Integer, yields Nothing.
                        If Not TypeOf data Is Byte() Then Return item
                        item = New cN()
                        item.t = data
                    End If
                End If
            End If
        End If
        ' ItemName is applied whether or not a template was found, and it creates the cN on its
        ' own when none was. It is kept only if shll.ex returns non-null.
        value = TryCast(q.GetValue("ItemName", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
        If Not String.IsNullOrEmpty(value) Then
            value = shll.ex(value)
            If value IsNot Nothing Then
                If item Is Nothing Then item = New cN()
                item.n = value
            End If
        End If
        Return item
    End Function

    ''' <summary>
    ''' Lists upper-cased file extensions that have a ShellNew key, for the "*\New" key. It returns
    ''' Nothing when no extension qualifies or no root is available, and TryLoadValue then reports a
    ''' failed load.
    ''' </summary>
    Private Shared Function cx() As FastList(Of String)
        Dim types As FastList(Of String) = Nothing
        Dim names As String()
        Dim index As Integer
        Dim root As RegistryKey
        ' The starting root is chosen with the same checks as the kind 0 case of TryLoadValue.
        If RegistryAccess.d() Then
            root = RegistryAccess.s
        ElseIf RegistryAccess.b() Then
            root = RegistryAccess.lu
        ElseIf RegistryAccess.a() Then
            root = RegistryAccess.u
        Else
            Return types
        End If
        Do
            names = root.GetSubKeyNames()
            index = names.Length
            If index <= 0 Then Exit Do
            ' Names are scanned from last to first, so within each root the result lists them in
            ' reverse of the GetSubKeyNames order.
            Do
                index -= 1
                Dim extension As String = names(index)
                ' Only names that start with a dot and are longer than one character count as
                ' extensions. ".LNK" is compared after upper-casing, so ".lnk" is excluded as
                ' well.
                If extension(0) = "."c AndAlso extension.Length > 1 Then
                    extension = GraphicsResources.InvariantTextInfo.ToUpper(extension)
                    If Not String.Equals(extension, ".LNK") Then
                        Dim progId As String
                        Dim extensionKey As RegistryKey = root.OpenSubKey(extension, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                        If extensionKey IsNot Nothing Then
                            Try
                                Dim canCreate As Boolean = False
                                ' A ShellNew key counts whether or not it has any values; it is
                                ' only opened and closed again.
                                Dim typeKey As RegistryKey = extensionKey.OpenSubKey("ShellNew", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                                If typeKey IsNot Nothing Then
                                    typeKey.Close()
                                    canCreate = True
                                Else
                                    ' Without a ShellNew key directly under the extension, the
                                    ' default value names a ProgID. ShellNew is looked for first
                                    ' under the extension key's own subkey of that name, then
                                    ' under the root's key of that name. For example, ".TXT" with
                                    ' default "txtfile" checks ".TXT\txtfile\ShellNew", then
                                    ' "txtfile\ShellNew".
                                    progId = TryCast(extensionKey.GetValue(Nothing, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                                    If Not String.IsNullOrEmpty(progId) Then
                                        typeKey = extensionKey.OpenSubKey(progId, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                                        Dim shellNewKey As RegistryKey
                                        If typeKey IsNot Nothing Then
                                            Try
                                                shellNewKey = typeKey.OpenSubKey("ShellNew", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                                                If shellNewKey IsNot Nothing Then
                                                    shellNewKey.Close()
                                                    canCreate = True
                                                End If
                                            Finally
                                                typeKey.Close()
                                            End Try
                                        End If
                                        If Not canCreate Then
                                            typeKey = root.OpenSubKey(progId, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                                            If typeKey IsNot Nothing Then
                                                Try
                                                    shellNewKey = typeKey.OpenSubKey("ShellNew", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                                                    If shellNewKey IsNot Nothing Then
                                                        shellNewKey.Close()
                                                        canCreate = True
                                                    End If
                                                Finally
                                                    typeKey.Close()
                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                                If canCreate Then
                                    If types Is Nothing Then
                                        types = New FastList(Of String)()
                                        types.Add(extension)
                                    Else
                                        ' AddIfMissing keeps one entry when the same extension
                                        ' qualifies under more than one root.
                                        types.AddIfMissing(extension)
                                    End If
                                End If
                            Finally
                                extensionKey.Close()
                            End Try
                        End If
                    End If
                End If
            Loop While index > 0
            ' Same root order as TryLoadValue, but this walk never reaches RegistryAccess.e.
            If root Is RegistryAccess.s AndAlso RegistryAccess.b() Then
                root = RegistryAccess.lu
            ElseIf (root Is RegistryAccess.s OrElse root Is RegistryAccess.lu) AndAlso RegistryAccess.a() Then
                root = RegistryAccess.u
            Else
                Exit Do
            End If
        Loop
        Return types
    End Function

    ''' <summary>
    ''' Loads one key. Accepted forms are a file extension (".TXT", kind 0), a ProgID (any name not
    ''' starting with a dot, kind 2), "App\name" (kind 3, read from "Applications\name"), "*\Dir"
    ''' (kind 0, read from "Folder") and "*\New" (the extension list from cx). Any other form, an
    ''' empty key or any exception returns False, and t is set only on success.
    ''' </summary>
    Protected Overrides Function TryLoadValue(ByVal y As String, <Out> ByRef t As Object) As Boolean
        Dim kind As Integer
        Dim info As ri = Nothing
        Dim exePath As String = Nothing
        Try
            Dim index As Integer
            Dim count As Integer = y.Length
            index = y.IndexOf("\"c, 0, count)
            Dim key, root As RegistryKey
            If index >= 0 Then
                ' A leading backslash or one at the end is rejected. index is moved one past the
                ' backslash so it points at the rest of the key.
                If index = 0 Then Return False
                index += 1
                If index = count Then Return False
                ' index = 4 means the backslash is the fourth character, as in "App\NOTEPAD.EXE",
                ' which becomes "Applications\NOTEPAD.EXE".
                If index = 4 Then
                    If y(0) = "A"c AndAlso y(1) = "p"c AndAlso y(2) = "p"c Then
                        kind = 3
                        y = "Applications\" & y.Substring(index, count - index)
                    Else
                        Return False
                    End If
                ElseIf index = 2 AndAlso y(0) = "*"c Then
                    kind = 4
                    If count - index <> 3 Then Return False
                    If y(index) = "N"c Then
                        If y(index + 1) = "e"c AndAlso y(index + 2) = "w"c Then
                            Dim newTypes As FastList(Of String) = cx()
                            ' A Nothing list from cx makes the load fail rather than store an
                            ' empty result.
                            If newTypes IsNot Nothing Then
                                t = newTypes
                                Return True
                            End If
                        End If
                        Return False
                    End If
                    If y(index) = "D"c AndAlso y(index + 1) = "i"c AndAlso y(index + 2) = "r"c Then
                        kind = 0
                        ' "*\Dir" reads the Folder key and is then handled like an extension, so
                        ' it also gets OpenWithProgids, OpenWithList and default ProgID handling.
                        y = "Folder"
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            ElseIf y(0) <> "."c Then
                kind = 2
            End If
            ' Only kind 0 may start at RegistryAccess.s. Roots are then walked in the fixed order RegistryAccess.s,
            ' RegistryAccess.lu, RegistryAccess.u, RegistryAccess.e, skipping any whose check returns False.
            If kind = 0 AndAlso RegistryAccess.d() Then
                root = RegistryAccess.s
            ElseIf RegistryAccess.b() Then
                root = RegistryAccess.lu
            ElseIf RegistryAccess.a() Then
                root = RegistryAccess.u
            Else
                Return False
            End If
            ' Each pass opens the same relative path under the current root. Fields already filled
            ' from an earlier root are not overwritten, so earlier roots take precedence.
            Do
                key = root.OpenSubKey(y, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                If key IsNot Nothing Then
                    Try
                        Dim name As String
                        ' This inner loop runs once for kinds 2 and 3. For kind 0 it may run a
                        ' second time, on the subkey named by the default ProgID, with kind set to
                        ' 1.
                        Do
                            Dim names As String()
                            Dim data As Object
                            Dim subKey As RegistryKey
                            Dim newItem As cN
                            ' ShellNew is read only until some key supplies it. A cs result of
                            ' Nothing leaves the field open for later keys.
                            If info Is Nothing OrElse info.w Is Nothing Then
                                subKey = key.OpenSubKey("ShellNew", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                                If subKey IsNot Nothing Then
                                    Try
                                        newItem = cs(subKey)
                                    Finally
                                        subKey.Close()
                                    End Try
                                    If newItem IsNot Nothing Then
                                        If info Is Nothing Then info = New ri()
                                        info.w = newItem
                                    End If
                                End If
                            End If
                            If info Is Nothing OrElse info.d Is Nothing Then
                                subKey = key.OpenSubKey("DefaultIcon", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues)
                                If subKey IsNot Nothing Then
                                    Try
                                        data = subKey.GetValue(Nothing, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
                                    Finally
                                        subKey.Close()
                                    End Try
                                    name = TryCast(data, String)
                                    If Not String.IsNullOrEmpty(name) Then
                                        ' The DefaultIcon string is passed to shll.Z83 and stored
                                        ' only if that call returns non-null, so d holds whatever
                                        ' object it returns.
                                        data = shll.Z83(name)
                                        If data IsNot Nothing Then
                                            If info Is Nothing Then info = New ri()
                                            info.d = data
                                        End If
                                    End If
                                End If
                            End If
                            subKey = key.OpenSubKey("shell", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                            Dim arguments, command, caption As String
                            Dim verbKey, commandKey As RegistryKey
                            Dim position, itemIndex As Integer
                            Dim items As ad(Of ri)()
                            Dim itemCount As Integer
                            Dim moved As ad(Of ri)
                            If subKey IsNot Nothing Then
                                Try
                                    ' The default value of the shell key is the default verb,
                                    ' stored upper-cased in dc.
                                    If info Is Nothing OrElse info.dc Is Nothing Then
                                        name = TryCast(subKey.GetValue(Nothing, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                                        If Not String.IsNullOrEmpty(name) Then
                                            If info Is Nothing Then info = New ri()
                                            info.dc = GraphicsResources.InvariantTextInfo.ToUpper(name)
                                        End If
                                    End If
                                    names = subKey.GetSubKeyNames()
                                    count = names.Length
                                    If count > 0 Then
                                        For index = 0 To count - 1
                                            ' Verb names are upper-cased so they match the kk1
                                            ' entries. The same verb found again under a later
                                            ' root or key is then skipped by the check below, so
                                            ' the first one found is kept.
                                            name = GraphicsResources.InvariantTextInfo.ToUpper(names(index))
                                            If info IsNot Nothing AndAlso info.c IsNot Nothing AndAlso info.c.ContainsKey(name) Then Continue For
                                            verbKey = subKey.OpenSubKey(name, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                                            If verbKey IsNot Nothing Then
                                                Try
                                                    ' A verb without a command subkey is skipped
                                                    ' entirely.
                                                    commandKey = verbKey.OpenSubKey("command", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                                                    If commandKey IsNot Nothing Then
                                                        Try
                                                            data = commandKey.GetValue(Nothing, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
                                                        Finally
                                                            commandKey.Close()
                                                        End Try
                                                        command = TryCast(data, String)
                                                        ' The verb is added only when its command key has a
                                                        ' non-empty default value and NameHelper.xcf accepts it.
                                                        ' Otherwise nothing is stored for that name.
                                                        If Not String.IsNullOrEmpty(command) AndAlso NameHelper.xcf(command, arguments) Then
                                                            Dim standard As Boolean = False
                                                            ' Lengths 4 to 10 span kk1's entry lengths (EDIT to
                                                            ' PROPERTIES). Shorter or longer names skip the
                                                            ' search and are treated as custom verbs.
                                                            position = name.Length
                                                            If position >= 4 AndAlso position <= 10 Then
                                                                ' Only kk1(0) through kk1(7) are searched, so
                                                                ' PRINTTO and PROPERTIES are never found and are
                                                                ' handled as custom verbs. kk1 must stay sorted for
                                                                ' GraphicsResources.OrdinalStringSorter. The test below relies on OPEN being at
                                                                ' index 3 and OPENNEW at 5, so inserting an entry
                                                                ' before them changes which verbs get the executable
                                                                ' caption and icon.
                                                                position = Array.BinarySearch(Of String)(kk1, 0, 8, name, GraphicsResources.OrdinalStringSorter)
                                                                Dim verbIndex As Integer = position
                                                                ' For OPEN and OPENNEW on a ProgID or "App\" key,
                                                                ' the caption is the FileDescription of the file
                                                                ' path that shll.hx returns for the command. The
                                                                ' verb is skipped if that path is Nothing or "%1",
                                                                ' cannot be read, or has no description.
                                                                If verbIndex = 3 OrElse verbIndex = 5 Then
                                                                    Select Case kind
                                                                        Case 2, 3
                                                                            exePath = shll.hx(command, arguments)
                                                                            If exePath Is Nothing OrElse String.Equals(exePath, "%1") Then Continue For
                                                                            Try
                                                                                With FileVersionInfo.GetVersionInfo(exePath)
                                                                                    caption = .FileDescription
                                                                                End With
                                                                            Catch ex As Exception
                                                                                Continue For
                                                                            End Try
                                                                            If String.IsNullOrEmpty(caption) Then Continue For
                                                                        ' For other kinds, OPEN and OPENNEW get no caption
                                                                        ' and no icon.
                                                                        Case Else
                                                                            caption = Nothing
                                                                    End Select
                                                                    Select Case kind
                                                                        Case 2, 3
                                                                            ' The icon is that same path for every ProgID, and
                                                                            ' for "App\" keys only while the record has no icon
                                                                            ' yet.
                                                                            If kind = 2 OrElse info Is Nothing OrElse info.d Is Nothing Then
                                                                                If exePath Is Nothing Then
                                                                                    data = shll.hx(command, arguments)
                                                                                Else
                                                                                    data = exePath
                                                                                End If
                                                                            End If
                                                                        Case Else
                                                                            data = Nothing
                                                                    End Select
                                                                    standard = True
                                                                ElseIf verbIndex >= 0 Then
                                                                    caption = Nothing
                                                                    data = Nothing
                                                                    standard = True
                                                                End If
                                                            End If
                                                            ' Custom verbs take their caption from the verb
                                                            ' key's default value and fall back to MuiVerb, each
                                                            ' passed through shll.ex. They never get an icon.
                                                            If Not standard Then
                                                                caption = TryCast(verbKey.GetValue(Nothing, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                                                                If Not String.IsNullOrEmpty(caption) Then
                                                                    caption = shll.ex(caption)
                                                                Else
                                                                    caption = Nothing
                                                                End If
                                                                If caption Is Nothing Then
                                                                    caption = TryCast(verbKey.GetValue("MuiVerb", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                                                                    If Not String.IsNullOrEmpty(caption) Then
                                                                        caption = shll.ex(caption)
                                                                    Else
                                                                        caption = Nothing
                                                                    End If
                                                                End If
                                                                data = Nothing
                                                            End If
                                                            If info Is Nothing Then info = New ri()
                                                            ' The map is sized for all subkeys of shell, the
                                                            ' most verbs this key can add.
                                                            If info.c Is Nothing Then info.c = New SortedArrayMap(Of String, oe)(GraphicsResources.OrdinalStringSorter, count)
                                                            info.c.Add(name, New oe(command, arguments, caption, data))
                                                            ' exePath is cleared so the next verb does not reuse
                                                            ' this verb's path.
                                                            exePath = Nothing
                                                        End If
                                                    End If
                                                Finally
                                                    verbKey.Close()
                                                End Try
                                            End If
                                        Next
                                    End If
                                Finally
                                    subKey.Close()
                                End Try
                            End If
                            ' Only kind 0 (extensions and Folder) goes on to the association lists
                            ' and the default ProgID below.
                            If kind <> 0 Then Exit Do
                            ' OpenWithProgids lists ProgIDs as value names. Each one is added to r
                            ' only if it is not listed yet and TryGet returns an ri for it.
                            subKey = key.OpenSubKey("OpenWithProgids", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                            If subKey IsNot Nothing Then
                                Try
                                    names = subKey.GetValueNames()
                                Finally
                                    subKey.Close()
                                End Try
                                count = names.Length
                                Do While count > 0
                                    count -= 1
                                    name = names(count)
                                    ' Empty value names, such as the unnamed default value, are
                                    ' skipped.
                                    If Not String.IsNullOrEmpty(name) Then
                                        name = GraphicsResources.InvariantTextInfo.ToUpper(name)
                                        Dim listed As Boolean = False
                                        If info IsNot Nothing AndAlso info.r IsNot Nothing Then
                                            With info.r
                                                items = ._items
                                                itemCount = .Count
                                                itemIndex = 0
                                                Do
                                                    If String.Equals(items(itemIndex).rn, name) Then
                                                        listed = True
                                                        Exit Do
                                                    End If
                                                    itemIndex += 1
                                                Loop While itemIndex < itemCount
                                            End With
                                        End If
                                        If Not listed AndAlso TryGet(name, data) AndAlso TypeOf data Is ri Then
                                            If info Is Nothing Then info = New ri()
                                            ' The capacity is the number of names still left plus
                                            ' the current one.
                                            If info.r Is Nothing Then info.r = New FastList(Of ad(Of ri))(count + 1)
                                            info.r.Add(New ad(Of ri)(name, DirectCast(data, ri)))
                                        End If
                                    End If
                                Loop
                            End If
                            subKey = key.OpenSubKey("OpenWithList", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                            If subKey IsNot Nothing Then
                                Try
                                    names = subKey.GetSubKeyNames()
                                Finally
                                    subKey.Close()
                                End Try
                                count = names.Length
                                Do While count > 0
                                    count -= 1
                                    ' OpenWithList subkeys name executables. They are stored as
                                    ' "App\" keys so they resolve through the kind 3 path; for
                                    ' example, "notepad.exe" becomes "App\NOTEPAD.EXE".
                                    name = "App\" & GraphicsResources.InvariantTextInfo.ToUpper(names(count))
                                    Dim listed As Boolean = False
                                    If info IsNot Nothing AndAlso info.r IsNot Nothing Then
                                        With info.r
                                            items = ._items
                                            itemCount = .Count
                                            itemIndex = 0
                                            Do
                                                If String.Equals(items(itemIndex).rn, name) Then
                                                    listed = True
                                                    Exit Do
                                                End If
                                                itemIndex += 1
                                            Loop While itemIndex < itemCount
                                        End With
                                    End If
                                    If Not listed AndAlso TryGet(name, data) AndAlso TypeOf data Is ri Then
                                        If info Is Nothing Then info = New ri()
                                        If info.r Is Nothing Then info.r = New FastList(Of ad(Of ri))(count + 1)
                                        info.r.Add(New ad(Of ri)(name, DirectCast(data, ri)))
                                    End If
                                Loop
                            End If
                            ' The key's default value names its ProgID. Without one, the work on
                            ' this root's key ends here.
                            name = TryCast(key.GetValue(Nothing, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                            If String.IsNullOrEmpty(name) Then Exit Do
                            name = GraphicsResources.InvariantTextInfo.ToUpper(name)
                            Dim hasDefault As Boolean = False
                            ' If that ProgID is already in r, it is moved to index 0. Otherwise it
                            ' is loaded through TryGet and inserted at index 0, so the default
                            ' ProgID always ends up first.
                            If info IsNot Nothing AndAlso info.r IsNot Nothing Then
                                itemIndex = 0
                                With info.r
                                    Do
                                        If String.Equals(._items(itemIndex).rn, name) Then
                                            If itemIndex <> 0 Then
                                                moved = ._items(itemIndex)
                                                .RemoveAt(itemIndex)
                                                .Insert(0, moved)
                                            End If
                                            hasDefault = True
                                            Exit Do
                                        End If
                                        itemIndex += 1
                                    Loop While itemIndex < .Count
                                End With
                            End If
                            If Not hasDefault AndAlso TryGet(name, data) AndAlso TypeOf data Is ri Then
                                If info Is Nothing Then info = New ri()
                                If info.r Is Nothing Then
                                    info.r = New FastList(Of ad(Of ri))(1)
                                    info.r.Add(New ad(Of ri)(name, DirectCast(data, ri)))
                                Else
                                    info.r.Insert(0, New ad(Of ri)(name, DirectCast(data, ri)))
                                End If
                                hasDefault = True
                            End If
                            ' Bit 1 tells readers that the first entry of r is the default ProgID.
                            If hasDefault Then info.p = info.p Or CByte(1)
                            ' The default ProgID is also looked for as a subkey of the extension
                            ' key itself, not of the root. If found, the inner loop reads its
                            ' ShellNew, DefaultIcon and shell data and then stops, because kind is
                            ' now 1.
                            subKey = key.OpenSubKey(name, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.QueryValues Or RegistryRights.EnumerateSubKeys)
                            If subKey Is Nothing Then Exit Do
                            ' The outer key is closed before it is replaced, and the Finally below
                            ' then closes the subkey.
                            key.Close()
                            key = subKey
                            kind = 1
                        Loop
                        ' Friendly names are read from the key opened for kinds 2 and 3, which
                        ' never switch keys. Kinds 0 and 1 get no name here.
                        Select Case kind
                            Case 3
                                ' For "App\" keys the name comes only from FriendlyAppName.
                                If info Is Nothing OrElse info.n Is Nothing Then
                                    name = TryCast(key.GetValue("FriendlyAppName", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                                    If Not String.IsNullOrEmpty(name) Then
                                        name = shll.ex(name)
                                        If Not String.IsNullOrEmpty(name) Then
                                            If info Is Nothing Then info = New ri()
                                            info.n = name
                                        End If
                                    End If
                                End If
                            ' For ProgIDs, FriendlyTypeName is tried first and the key's default
                            ' value second. Both pass through shll.ex, and empty results are
                            ' ignored.
                            Case 2
                                If info Is Nothing OrElse info.n Is Nothing Then
                                    name = TryCast(key.GetValue("FriendlyTypeName", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                                    If Not String.IsNullOrEmpty(name) Then
                                        name = shll.ex(name)
                                        If Not String.IsNullOrEmpty(name) Then
                                            If info Is Nothing Then info = New ri()
                                            info.n = name
                                        End If
                                    End If
                                End If
                                If info Is Nothing OrElse info.n Is Nothing Then
                                    name = TryCast(key.GetValue(Nothing, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), String)
                                    If Not String.IsNullOrEmpty(name) Then
                                        name = shll.ex(name)
                                        If Not String.IsNullOrEmpty(name) Then
                                            If info Is Nothing Then info = New ri()
                                            info.n = name
                                        End If
                                    End If
                                End If
                        End Select
                    Finally
                        key.Close()
                    End Try
                End If
                ' A root whose check fails is passed over, not retried. For example, from
                ' RegistryAccess.s with b() False, the walk goes to RegistryAccess.u if a() is
                ' True, and otherwise to RegistryAccess.e if c() is True.
                If root Is RegistryAccess.s AndAlso RegistryAccess.b() Then
                    root = RegistryAccess.lu
                ElseIf (root Is RegistryAccess.s OrElse root Is RegistryAccess.lu) AndAlso RegistryAccess.a() Then
                    root = RegistryAccess.u
                ElseIf root IsNot RegistryAccess.e AndAlso RegistryAccess.c() Then
                    root = RegistryAccess.e
                Else
                    Exit Do
                End If
            Loop
            ' A load succeeds only if at least one root contributed something. Records from kind 3
            ' keys are marked with bit 2 of p.
            If info IsNot Nothing Then
                If kind = 3 Then info.p = info.p Or CByte(2)
                t = info
                Return True
            End If
        Catch ex As Exception
        End Try
        ' Any exception, including one from registry access or from an empty key, ends here with
        ' False.
        Return False
    End Function

    ''' <summary>
    ''' One shell association record. p holds flag bits (1: r starts with the default ProgID, 2:
    ''' loaded from an "App\" key), c the verbs keyed by upper-cased name, d the icon, dc the
    ''' upper-cased default verb, n the friendly name, r related ProgIDs and applications, and w the
    ''' ShellNew data. Any field can be Nothing.
    ''' </summary>
    Friend NotInheritable Class ri
        Friend p As Byte
        Friend c As SortedArrayMap(Of String, oe)
        Friend d As Object
        Friend dc As String
        Friend n As String
        Friend r As FastList(Of ad(Of ri))
        Friend w As cN
    End Class

    ''' <summary>
    ''' A command string c and its arguments a, filled from the results of NameHelper.xcf in cs and
    ''' TryLoadValue. It is used on its own as a ShellNew Command template.
    ''' </summary>
    Friend Class fd 'shell_command
        Friend Sub New()
        End Sub
        Friend Sub New(ByVal c As String, ByVal a As String)
            With Me
                .c = c
                .a = a
            End With
        End Sub
        Friend c As String
        Friend a As String
    End Class

    ''' <summary>
    ''' A verb: the command in c and a, a caption n, and an icon d that is a String, a
    ''' shll.IndexedPath or Nothing.
    ''' </summary>
    Friend NotInheritable Class oe : Inherits fd
        Friend Sub New()
        End Sub
        ''' <summary>
        ''' The parameters map in order to c, a, n and d.
        ''' </summary>
        Friend Sub New(ByVal o As String, ByVal p As String,
                       ByVal m As String, ByVal g As Object)
            MyBase.New(o, p)
            n = m
            d = g
        End Sub
        ''' <summary>
        ''' Returns False when both verbs run the same command, comparing c ignoring case and a
        ''' exactly, whatever their caption and icon. Otherwise it returns False only if the
        ''' captions match exactly and the icons match: both Nothing, two strings equal ignoring
        ''' case, or two shll.IndexedPath values not unequal by their &lt;&gt; operator. Example:
        ''' different commands, same caption, icons "A.ICO" and "a.ico" give False.
        ''' </summary>
        Friend Function cE(ByVal r As oe) As Boolean
            If String.Equals(c, r.c, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(a, r.a) Then Return False
            If String.Equals(n, r.n) Then
                If d Is Nothing Then
                    Return r.d IsNot Nothing
                ElseIf r.d Is Nothing Then
                    Return True
                ElseIf TypeOf d Is String Then
                    If Not (TypeOf r.d Is String) Then Return True
                    Return Not String.Equals(CStr(d), CStr(r.d), StringComparison.OrdinalIgnoreCase)
                Else
                    ' Any icon that is not a String is cast to shll.IndexedPath here.
                    Return DirectCast(d, shll.IndexedPath) <> DirectCast(r.d, shll.IndexedPath)
                End If
            End If
            Return True
        End Function
        Friend n As String
        Friend d As Object
    End Class

    ''' <summary>
    ''' A reference to an ri by its key name rn. The value is looked up through AppConfig.SH.TryGet
    ''' on the first read of r only.
    ''' </summary>
    Friend NotInheritable Class ad(Of t)
        Friend ReadOnly Property r As t
            Get
                ' g is set before the lookup, so a miss or a thrown exception is not retried on
                ' later reads.
                If Not g Then
                    g = True
                    Dim o As Object = Nothing
                    ' A value passed to the constructor is replaced only if the lookup finds an
                    ' object of type t; otherwise that value is returned.
                    If AppConfig.SH.TryGet(rn, o) AndAlso TypeOf o Is t Then y = DirectCast(o, t)
                End If
                Return y
            End Get
        End Property
        Friend Sub New(ByVal a As String, ByVal b As t)
            rn = a
            y = b
        End Sub
        Friend Sub New(ByVal a As String)
            rn = a
        End Sub
        Friend Sub New()
        End Sub
        Private g As Boolean
        Friend rn As String
        Private y As t
    End Class

    ''' <summary>
    ''' ShellNew data built by cs. t is the template (a String from FileName, a Byte() from Data or
    ''' an fd from Command), and n is the item name.
    ''' </summary>
    Friend NotInheritable Class cN

        Public Sub New()
        End Sub

        Friend t As Object
        Friend n As String
    End Class
End Class
