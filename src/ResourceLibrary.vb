' Loads a native module and exposes its icon groups as images. Open loads the module and runs the
' constructor, which enumerates group resources through EnumNameCallback. Each callback reads a
' group directory, records each member's ImageInfo in the inherited Entries map, and stores the
' member keys under the group name. GetImage resolves a group, picks a member key with
' FindBestKey, and LoadImageByName copies that resource's bytes for LoadImage to decode.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports ResID = System.IntPtr, lPtr = System.IntPtr
Imports D7 = AldaRix.ImageCache(Of System.String), lCon = AldaRix.SortedArrayMap(Of System.String, AldaRix.FastList(Of System.String))

''' <summary>
''' Enumerates every resource name of type AppConfig.ResourceTypeGroupIcon during construction. Each group's
''' member keys go into _groups and each member's ImageInfo goes into Entries. Numeric IDs are keyed
''' in the "#id" form.
''' </summary>
Friend NotInheritable Class ResourceLibrary
Inherits D7
   Friend Const ArrowCursorId As String = "#32512"
   Private _groups As lCon, _currentName As String
   Private _module As lPtr

   <DllImport("kernel32.dll", EntryPoint:="EnumResourceNamesW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False), SuppressUnmanagedCodeSecurity>
   Private Shared Function EnumResourceNames(h As lPtr, tI As lPtr, c As AppConfig.QuadNativeCallback, z As lPtr) As Boolean
   End Function

   <DllImport("kernel32.dll", EntryPoint:="SizeofResource", ExactSpelling:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=False), SuppressUnmanagedCodeSecurity>
   Private Shared Function SizeofResource(h As lPtr, p As ResID) As Integer
   End Function

   <DllImport("kernel32.dll", EntryPoint:="LoadResource", ExactSpelling:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=False), SuppressUnmanagedCodeSecurity>
   Private Shared Function LoadResource(h As lPtr, p As ResID) As lPtr
   End Function

   <DllImport("kernel32.dll", EntryPoint:="FindResourceW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False), SuppressUnmanagedCodeSecurity>
   Private Shared Function FindResource(h As lPtr, nm As String, tp As lPtr) As ResID
   End Function

   ''' <summary>
   ''' A negative index is an ID: -3 looks up key "#3" and uses that group's sorted position. A
   ''' non-negative index is used as the position directly, and one at or past Count yields Nothing.
   ''' </summary>
   Friend Function GetImage(index As Integer, width As Integer, height As Integer) As Image
      Dim groups As lCon = _groups
      If index < 0 Then
         index = groups.IndexOf("#" & (-index).ToString)
         If index < 0 Then Return Nothing
      ElseIf index >= groups.Count Then
         Return Nothing
      End If
      Return LoadImageByName(FindBestKey(groups.Values(index), width, height), width, height)
   End Function

   Friend Function LoadImageByName(name As String, rw As Integer, rh As Integer) As Image
      ' Returns Nothing when the resource is missing, empty or fails to load. Otherwise the whole
      ' resource is copied into a managed array and decoded at the requested size.
      Dim res As ResID = FindResource(_module, name, AppConfig.ProcAddress5)
      If res <> IntPtr.Zero Then
         Dim dsize As Integer = SizeofResource(_module, res)
         If dsize > 0 Then
            res = LoadResource(_module, res)
            If res <> IntPtr.Zero Then
               Dim data(dsize - 1) As Byte : DynamicMemoryCopy.CopyPointerToBytes.Invoke(data, res, dsize)
               Return LoadImage(data, rw, rh)
            End If
         End If
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Fallback for directory entries with a zero width, height or bit count. It copies at most the
   ''' first 37 bytes of the member resource but passes the full size to ParseEntry.
   ''' </summary>
   Private Shared Function TryReadImageInfo(hh As lPtr, name As String, ByRef x As ImageInfo) As Boolean
      Dim res As ResID = FindResource(hh, name, AppConfig.ProcAddress5)
      If res <> IntPtr.Zero Then
         Dim s As Integer = SizeofResource(hh, res)
         If s > 0 Then
            Dim pin As lPtr = LoadResource(hh, res)
            If pin <> IntPtr.Zero Then
               Dim data(If(s > 37, 37, s) - 1) As Byte : DynamicMemoryCopy.CopyPointerToBytes.Invoke(data, pin, data.Length)
               x = ParseEntry(data, s)
               Return True
            End If
         End If
      End If
      Return False
   End Function

   ''' <summary>
   ''' Overlays a name pointer so its low word and upper bits can be tested apart. On 32-bit the
   ''' upper four bytes stay zero because the local is default-initialised.
   ''' </summary>
   <StructLayout(LayoutKind.Explicit, Size:=8)> Private Structure ResourceNameOrId
      <FieldOffset(0)> Friend Value As lPtr
      <FieldOffset(0)> Friend OrdinalId As UInt16
      <FieldOffset(2)> Friend HighWord As UInt16
      <FieldOffset(4)> Friend HighDoubleWord As UInt32
   End Structure

   ''' <summary>
   ''' Runs once per group name. Returning False stops the enumeration, so one unreadable group
   ''' makes the constructor throw.
   ''' </summary>
   Private Function EnumNameCallback(hMod As lPtr, resType As lPtr, namePtr As lPtr, param As lPtr) As Boolean
      Dim id As ResourceNameOrId : id.Value = namePtr
      ' A value with only the low 16 bits set is an integer ID, formatted like "#7". Otherwise it
      ' points to a string name.
      If id.HighWord = Nothing AndAlso id.HighDoubleWord = Nothing Then
         _currentName = "#" & id.OrdinalId.ToString
      Else
         _currentName = Marshal.PtrToStringUni(namePtr)
         If _currentName Is Nothing OrElse _currentName.Length = Nothing Then Return False
      End If
      Dim hLibrary As lPtr = _module, rH As ResID = FindResource(hLibrary, _currentName, AppConfig.ResourceTypeGroupIcon)
      If rH <> IntPtr.Zero Then
         Dim s As Integer = SizeofResource(hLibrary, rH)
         ' The 6-byte header plus one 14-byte entry makes 20 bytes the smallest usable directory.
         If s >= 20 Then
            Dim pin As lPtr = LoadResource(hLibrary, rH)
            If pin <> IntPtr.Zero Then
               Dim hs As Integer = s - 1, data(hs) As Byte : DynamicMemoryCopy.CopyPointerToBytes.Invoke(data, pin, s)
               Dim names As New FastList(Of String)((s - 6) \ 14), info As ImageInfo
               For l As Integer = 6 To hs - 1 Step 14
                  ' In each entry, bytes 0 and 1 are width and height, the word at offset 6 is the
                  ' bit count and the word at offset 12 is the member ID.
                  Dim name As String = "#" & BitConverter.ToUInt16(data, l + 12).ToString, bits As UInt16 = BitConverter.ToUInt16(data, l + 6)
                  If bits <> Nothing AndAlso data(l) <> Nothing AndAlso data(l + 1) <> Nothing Then
                     ' Bit counts 1, 4, 8, 16 and 24 are stored one higher, so 24 becomes 25. A
                     ' count of 32 is kept, and any other value aborts.
                     Select Case bits
                        Case 1, 4, 8, 16, 24
                           bits += 1US
                        Case 32
                        Case Else
                           Return False
                     End Select
                     info = New ImageInfo(data(l), data(l + 1), CByte(bits))
                  ElseIf Not TryReadImageInfo(hLibrary, name, info) Then
                     Return False
                  End If
                  Entries.Add(name, info) : names.Add(name)
               Next
               _groups.Add(_currentName, names) : Return True
            End If
         End If
      End If
      Return False
   End Function

   Private Sub New(hH As lPtr)
      MyBase.New(GraphicsResources.OrdinalStringSorter) : _groups = New lCon(GraphicsResources.OrdinalStringSorter, 4) : _module = hH
      If Not EnumResourceNames(hH, AppConfig.ResourceTypeGroupIcon, AddressOf EnumNameCallback, IntPtr.Zero) Then Throw New InvalidDataException
   End Sub

   Friend Shared Function Open(p As String) As ResourceLibrary
      ' The load flags depend on OsVersionIndex. If construction throws, the handle is freed
      ' before rethrowing, and a failed load becomes an exception built from the last Win32 error.
      Dim lastError As Integer, hLib As ResID = API.LoadLibraryEx(FileHelper.aNC(p), IntPtr.Zero, If(SystemMonitor.OsVersionIndex > 2, 96UI, 2UI))
      Try
         If hLib <> IntPtr.Zero Then Return New ResourceLibrary(hLib)
         lastError = Marshal.GetLastWin32Error()
      Catch
         If hLib <> IntPtr.Zero Then API.FreeLibrary(hLib)
         Throw
      End Try
      Throw API.gle(lastError)
   End Function

   Protected Overrides Sub ReleaseResources()
      ' Frees the module handle taken in Open and drops the group lists.
      If _module <> IntPtr.Zero Then API.FreeLibrary(_module)
      _groups = Nothing
   End Sub
End Class
