Imports System.Security.Cryptography

''' <summary>
''' Hash keys: CompactHash names places, rules, thumbnails and translations, so it must give the
''' same key for the same text on every run and every machine.
''' </summary>
Friend Module HashUtil

    Private Const Digits As String = "0123456789abcdefghijklmnopqrstuvwxyz"

    ''' <summary>
    ''' A short key for s: the first 64 bits of the MD5 of its UTF-16 bytes, written in base 36 with
    ''' lower-case letters, so it is safe in file names on case-insensitive file systems and as a
    ''' tag name. Nothing hashes like the empty string.
    ''' </summary>
    Friend Function CompactHash(ByVal s As String) As String
        Dim digest As Byte()
        Using hasher As MD5 = MD5.Create()
            digest = hasher.ComputeHash(TextEncodings.UnicodeEncoding.GetBytes(If(s, String.Empty)))
        End Using
        Dim hash As ULong = BitConverter.ToUInt64(digest, 0)
        Dim key(12) As Char, index As Integer = 13
        Do
            index -= 1
            key(index) = Digits(CInt(hash Mod 36UL))
            hash \= 36UL
        Loop While hash <> 0UL
        Return New String(key, index, 13 - index)
    End Function

    ''' <summary>
    ''' The SHA-512 of s's UTF-16 bytes as 128 lower-case hex digits.
    ''' </summary>
    Friend Function Sha512Hex(ByVal s As String) As String
        Dim digest As Byte()
        Using sha As SHA512 = SHA512.Create()
            digest = sha.ComputeHash(TextEncodings.UnicodeEncoding.GetBytes(If(s, String.Empty)))
        End Using
        Dim text As New Text.StringBuilder(128)
        For Each b As Byte In digest
            text.Append(b.ToString("x2", Globalization.CultureInfo.InvariantCulture))
        Next
        Return text.ToString()
    End Function

End Module
