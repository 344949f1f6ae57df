Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Whole-file reads and writes, folder checks and the long-path forms the native calls take.
''' Errors are left to the callers (API.eR) unless a member says otherwise.
''' </summary>
Friend NotInheritable Class FileHelper

    Private Declare Unicode Function CreateFile Lib "kernel32.dll" Alias "CreateFileW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal access As UInteger, ByVal share As UInteger, ByVal security As IntPtr, ByVal disposition As UInteger, ByVal flags As UInteger, ByVal template As IntPtr) As IntPtr

    ''' <summary>
    ''' A growable in-memory stream; KW writes its Length bytes to a file.
    ''' </summary>
    Friend NotInheritable Class MemoryBuffer : Inherits MemoryStream
        Friend Sub New(ByVal capacity As Long)
            MyBase.New(CInt(capacity))
        End Sub
    End Class

    ''' <summary>
    ''' Opens path for reading, letting others read and write it. A missing file, or a missing
    ''' folder, throws FileNotFoundException, which the settings store and the caches take as "no
    ''' data yet".
    ''' </summary>
    Friend Shared Function tw(ByVal path As String) As Stream
        If Not File.Exists(path) Then Throw New FileNotFoundException(Nothing, path)
        Return New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
    End Function

    ''' <summary>
    ''' Opens path for reading; the file stays open until the stream is closed.
    ''' </summary>
    Friend Shared Function fI(ByVal path As String) As Stream
        Return New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
    End Function

    ''' <summary>
    ''' Reads up to n bytes from the start of path into buffer and returns how many were read.
    ''' </summary>
    Friend Shared Function r(ByVal path As String, ByVal buffer As Byte(), ByVal n As Integer) As Integer
        Using stream As Stream = fI(path)
            Dim total, count As Integer
            Do While total < n
                count = stream.Read(buffer, total, n - total)
                If count <= 0 Then Exit Do
                total += count
            Loop
            Return total
        End Using
    End Function

    ''' <summary>
    ''' The image in path, decoded from memory so the file is not kept open, with Tag set to its
    ''' ImageInfo.
    ''' </summary>
    Friend Shared Function qI(ByVal path As String) As Image
        Dim bytes As Byte() = File.ReadAllBytes(path)
        Return ImageTransforms.LoadImageBytes(bytes, 0, bytes.Length)
    End Function

    ''' <summary>
    ''' The image in path at its own size, Tag set to its ImageInfo.
    ''' </summary>
    Friend Shared Function rI(ByVal path As String) As Image
        Return qI(path)
    End Function

    ''' <summary>
    ''' The image in path fitted inside w x h (ImageTransforms.LoadImageStreamFit), Tag set to its
    ''' ImageInfo.
    ''' </summary>
    Friend Shared Function rI(ByVal path As String, ByVal w As Integer, ByVal h As Integer) As Image
        Dim bytes As Byte() = File.ReadAllBytes(path)
        Return ImageTransforms.LoadImageBytesFit(bytes, 0, bytes.Length, w, h)
    End Function

    ''' <summary>
    ''' Replaces path with text, written as UTF-16 with its byte-order mark (what KZ reads back).
    ''' </summary>
    Friend Shared Sub KW(ByVal path As String, ByVal text As String)
        KW(path, TextEncodings.UnicodeEncoding.GetPreamble().Concat(TextEncodings.UnicodeEncoding.GetBytes(text)).ToArray())
    End Sub

    ''' <summary>
    ''' Replaces path with data.
    ''' </summary>
    Friend Shared Sub KW(ByVal path As String, ByVal data As Byte())
        Using stream As New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Read)
            stream.Write(data, 0, data.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces path with the Length bytes of buffer.
    ''' </summary>
    Friend Shared Sub KW(ByVal path As String, ByVal buffer As MemoryBuffer)
        Using stream As New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Read)
            stream.Write(buffer.GetBuffer(), 0, CInt(buffer.Length))
        End Using
    End Sub

    ''' <summary>
    ''' Writes the Length bytes of buffer into the existing file path at offset and cuts the file
    ''' there, so an appended block ends it. A missing file throws.
    ''' </summary>
    Friend Shared Sub KW(ByVal path As String, ByVal offset As Long, ByVal buffer As MemoryBuffer)
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Write, FileShare.Read)
            stream.Position = offset
            stream.Write(buffer.GetBuffer(), 0, CInt(buffer.Length))
            stream.SetLength(stream.Position)
        End Using
    End Sub

    ''' <summary>
    ''' Reads the whole of path as text, its encoding taken from its byte-order mark
    ''' (TextEncodings.DetectEncoding). Returns the file's size in bytes: 0 for an empty file, -1
    ''' for a missing one, which leaves text unchanged.
    ''' </summary>
    Friend Shared Function KZ(ByVal path As String, ByRef text As String) As Long
        If Not File.Exists(path) Then Return -1
        Dim bytes As Byte() = File.ReadAllBytes(path)
        Dim length As Integer = bytes.Length, mark As Integer
        If length = 0 Then
            text = String.Empty
            Return 0
        End If
        Dim encoding As Text.Encoding = TextEncodings.DetectEncoding(length, bytes, mark)
        text = encoding.GetString(bytes, mark, length - mark)
        Return length
    End Function

    ''' <summary>
    ''' Text probe: reads at most n bytes from the start of path as text (encoding as in KZ) into
    ''' text and returns its length in characters. A file that is missing, empty, or holds a NUL
    ''' character (not text) gives 0 and leaves text unchanged.
    ''' </summary>
    Friend Shared Function MV(ByVal path As String, ByVal n As Integer, ByRef text As String) As Integer
        If Not File.Exists(path) Then Return 0
        Dim bytes As Byte(), length As Integer
        Using stream As Stream = fI(path)
            ReDim bytes(CInt(Math.Min(stream.Length, n)) - 1)
            length = bytes.Length
            Dim total, count As Integer
            Do While total < length
                count = stream.Read(bytes, total, length - total)
                If count <= 0 Then Exit Do
                total += count
            Loop
            length = total
        End Using
        If length = 0 Then Return 0
        Dim mark As Integer
        Dim value As String = TextEncodings.DetectEncoding(length, bytes, mark).GetString(bytes, mark, length - mark)
        If value.IndexOf(ChrW(0)) >= 0 Then Return 0
        text = value
        Return value.Length
    End Function

    ''' <summary>
    ''' Creates path as an empty file (a marker). False when it cannot be written.
    ''' </summary>
    Friend Shared Function CB(ByVal path As String) As Boolean
        Try
            File.Create(path).Close()
            Return True
        Catch ex As Exception
            If Not API.eR(ex) Then Throw
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the folder path exists.
    ''' </summary>
    Friend Shared Function K5(ByVal path As String) As Boolean
        Return Directory.Exists(path)
    End Function

    ''' <summary>
    ''' Makes sure the folder path exists, creating it (and its parents) with attributes added
    ''' (8192 is "not content indexed"). True when the folder is there afterwards.
    ''' </summary>
    Friend Shared Function HP(ByVal path As String, ByVal attributes As Integer) As Boolean
        If Directory.Exists(path) Then Return True
        Try
            Directory.CreateDirectory(path)
        Catch ex As Exception
            If Not API.eR(ex) Then Throw
            Return False
        End Try
        Try
            File.SetAttributes(path, File.GetAttributes(path) Or CType(attributes, FileAttributes))
        Catch
            ' The attribute is only a hint to the indexer; the folder is made either way.
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The absolute form of a stored path: environment variables expanded, and a relative path
    ''' (NameHelper.Z5a's form) put under the program's folder.
    ''' </summary>
    Friend Shared Function EM(ByVal path As String) As String
        path = Environment.ExpandEnvironmentVariables(path)
        If path.Length > 0 AndAlso Not IO.Path.IsPathRooted(path) Then path = NameHelper.ZDN(NameHelper.CXO) & path
        Return path
    End Function

    ''' <summary>
    ''' The "\\?\" form of a drive or share path that is longer than a folder name may be
    ''' (AppConfig.MaxNameLength); shorter paths are returned as they are.
    ''' </summary>
    Friend Shared Function aNC(ByVal path As String) As String
        If path.Length < AppConfig.MaxNameLength Then Return path
        Return aNr(path)
    End Function

    ''' <summary>
    ''' The "\\?\" form of a drive ("C:\…") or share ("\\server\…") path, whatever its length. Any
    ''' other path, or one already in that form, is returned as it is.
    ''' </summary>
    Friend Shared Function aNr(ByVal path As String) As String
        If path.Length > 2 AndAlso path(1) = ":"c AndAlso path(2) = "\"c Then Return "\\?\" & path
        If path.Length > 2 AndAlso path.StartsWith("\\") AndAlso path(2) <> "?"c AndAlso path(2) <> "."c Then Return "\\?\UNC\" & path.Substring(2)
        Return path
    End Function

    ''' <summary>
    ''' Opens the folder path for ReadDirectoryChangesW (list access, shared, backup semantics,
    ''' overlapped). Returns AppConfig.InvalidHandleValue (INVALID_HANDLE_VALUE) when it cannot.
    ''' </summary>
    Friend Shared Function HX(ByVal path As String) As IntPtr
        Return CreateFile(aNr(path), 1UI, 7UI, IntPtr.Zero, 3UI, &H42000000UI, IntPtr.Zero)
    End Function

    ''' <summary>
    ''' Adds the picture file path to a theme package as "&lt;tag&gt;Base64&lt;/tag&gt;". Returns
    ''' 1 when added, 0 when its size is not a whole multiple of w x h (nothing is added), -1 when
    ''' the file is missing.
    ''' </summary>
    Friend Shared Function bm(ByVal path As String, ByVal tag As String, ByVal buffer As CharBuffer, ByVal w As Integer, ByVal h As Integer) As Integer
        If Not File.Exists(path) Then Return -1
        Dim bytes As Byte() = File.ReadAllBytes(path)
        Using picture As Image = ImageTransforms.LoadImageBytes(bytes, 0, bytes.Length)
            If picture.Width = 0 OrElse picture.Height = 0 OrElse picture.Width Mod w <> 0 OrElse picture.Height Mod h <> 0 Then Return 0
        End Using
        buffer.Append("<" & tag & ">")
        buffer.Append(Convert.ToBase64String(bytes))
        buffer.Append("</" & tag & ">")
        Return 1
    End Function

End Class
