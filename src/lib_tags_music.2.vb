Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports AldaRix.mam

Friend NotInheritable Class lib_tags_music
    Inherits mu(Of lib_tags_music.DEQ)
    '
    Private Shared Function DEH(<[In]> ByVal AI As Stream, <[In]> ByVal AL() As Byte, <Out> ByRef l As Int32) As Boolean
        ' Reads a 6-byte ID3v2.2 frame header into AL. Bytes 0 to 2 are the frame ID and bytes 3
        ' to 5 a 24-bit big-endian size, so 00 01 02 gives 258. A short read, an exception or a
        ' zero size (such as padding after the last frame) returns False, and that ends the frame
        ' loop in ZCT.
        Try
            If AI.Read(AL, 0, 6) = 6 Then
                l = (CInt(AL(3)) << 16) Or (CInt(AL(4)) << 8) Or CInt(AL(5))
                Return (l > 0)
            End If
        Catch
        End Try
        Return False
    End Function
    '
    Private Shared Function DEC(<[In]> ByVal AI As Stream, <[In]> ByVal AL() As Byte, <Out> ByRef l As Int32, <Out> ByRef f As Int16, ByVal v As Byte) As Boolean
        ' Reads a 10-byte ID3v2.3/2.4 frame header: four ID bytes, a 4-byte size and two flag
        ' bytes. Size bytes 00 00 02 01 give 2<<7 Or 1 = 257 when v is 4, and 2<<8 Or 1 = 513
        ' otherwise. A short read, an exception or a zero size returns False.
        Try
            If AI.Read(AL, 0, 10) = 10 Then
                ' v2.4 sizes are synchsafe (7 bits a byte), v2.3 sizes plain big-endian.
                l = If(v = 4, (CInt(AL(4)) << 21) Or (CInt(AL(5)) << 14) Or (CInt(AL(6)) << 7), (CInt(AL(4)) << 24) Or (CInt(AL(5)) << 16) Or (CInt(AL(6)) << 8)) Or CInt(AL(7))
                If l > 0 Then
                    ' BitConverter takes the flag word from bytes 8 and 9 in the machine's byte
                    ' order, and gEC tests its bits.
                    f = BitConverter.ToInt16(AL, 8)
                    Return True
                End If
            End If
        Catch
        End Try
        Return False
    End Function
    '
    Private Shared Function gEH(<[In]> ByVal AI As Stream, <[In]> ByRef AL() As Byte, ByVal f As Int16, ByVal l As Int32, ByRef bl As Int32, ByRef k As Int32) As Boolean
        ' Reads an l-byte v2.2 frame body into AL and reports the usable length in k. AL is ByRef
        ' and bl holds its current length, so the buffer only grows and the caller keeps the
        ' larger array for later frames.
        If l > 0 Then
            If bl < l Then
                bl = l
                ' ReDim without Preserve drops the old contents, which does no harm because the
                ' whole body is read afresh next.
                ReDim AL(l - 1)
            End If
            If AI.Read(AL, 0, l) = l Then
                ' Here f is the tag header's flag byte, so bit &H80 applies to every frame of the
                ' tag. When it is set, the body is rewritten through the loop below into the
                ' scratch array aJ, and each byte 255 is examined together with the byte after it.
                ' m counts the bytes kept and never exceeds l.
                If (f And &H80) = &H80 Then
                    Dim aJ(l - 1) As Byte
                    Dim n As Int32
                    Dim m As Int32
                    Do
                        If AL(n) = 255 Then
                            If n < l - 1 Then
                                n += 1
                                If AL(n) <> 0 Then
                                    aJ(m) = 255
                                    m += 1
                                    aJ(m) = AL(n)
                                    m += 1
                                End If
                            Else
                                ' A 255 in the last position is not copied to the output.
                                Exit Do
                            End If
                        Else
                            aJ(m) = AL(n)
                            m += 1
                        End If
                        If n < l - 1 Then
                            n += 1
                        Else
                            Exit Do
                        End If
                    Loop
                    ' Only the first m bytes of AL are valid after the copy, because later bytes
                    ' are left over from before; that is why k gets m and not l.
                    Array.Copy(aJ, AL, m)
                    k = m
                Else
                    k = l
                End If
                Return True
            End If
        End If
        Return False
    End Function
    '
    Private Shared Function gEC(<[In]> ByVal AI As Stream, <[In]> ByRef AL() As Byte, ByVal f As Int16, ByVal l As Int32, ByRef bl As Int32, ByRef k As Int32) As Boolean
        ' Reads a v2.3/2.4 frame body. If flag bit 1 is set, the first four body bytes hold a
        ' 7-bit-per-byte decoded length, so 00 00 01 00 gives 128. That length goes to k and is
        ' taken out of l before the rest is read.
        If (f And 1) = 1 Then
            If AI.Read(AL, 0, 4) <> 4 Then
                Return False
            End If
            k = (CInt(AL(0)) << 21) Or (CInt(AL(1)) << 14) Or (CInt(AL(2)) << 7) Or CInt(AL(3))
            l -= 4
        End If
        If l > 0 Then
            If bl < l Then
                bl = l
                ReDim AL(l - 1)
            End If
            If AI.Read(AL, 0, l) = l Then
                ' When the dt_g bits are set, the same 255-byte filter as in gEH runs, and l
                ' shrinks to the filtered length.
                If (f And dt_g) = dt_g Then
                    Dim aJ(l - 1) As Byte
                    Dim n As Int32
                    Dim m As Int32
                    Do
                        If AL(n) = 255 Then
                            If n < l - 1 Then
                                n += 1
                                If AL(n) <> 0 Then
                                    aJ(m) = 255
                                    m += 1
                                    aJ(m) = AL(n)
                                    m += 1
                                End If
                            Else
                                Exit Do
                            End If
                        Else
                            aJ(m) = AL(n)
                            m += 1
                        End If
                        If n < l - 1 Then
                            n += 1
                        Else
                            Exit Do
                        End If
                    Loop
                    Array.Copy(aJ, AL, m)
                    l = m
                End If
                ' When dt_g is set, the body is also inflated into AL. k must already hold the
                ' expected size, so a frame without the length prefix (k still 0 from the caller)
                ' is rejected.
                If (f And dt_g) = dt_g Then
                    ' zlib data: the 2-byte header is skipped; Read may return less than asked.
                    If k <= 0 OrElse l < 2 Then Return False
                    ' The source is a clone of AL because AL itself receives the output and may be
                    ' reallocated below. The stream skips the first 2 bytes and covers the l - 2
                    ' bytes after them.
                    Dim oO As New DeflateStream(New MemoryStream(CType(AL.Clone(), Byte()), 2, l - 2), CompressionMode.Decompress)
                    Try
                        If bl < k Then
                            bl = k
                            ReDim AL(k - 1)
                        End If
                        l = 0
                        ' One Read may return fewer bytes than asked, so the loop continues until
                        ' k bytes arrive or the stream runs dry.
                        Do
                            Dim r As Int32 = oO.Read(AL, l, k - l)
                            If r <= 0 Then Exit Do
                            l += r
                        Loop While l < k
                    Finally
                        oO.Dispose()
                    End Try
                    ' Success requires exactly k output bytes. A shorter stream fails the frame,
                    ' and ZCT then gives up on the whole file.
                    Return (k = l)
                Else
                    ' For an uncompressed body, the filtered body length is the text length.
                    k = l
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    '
    Private Shared Function yX(<[In]> ByVal AL() As Byte, ByVal k As Int32, ByVal tx As Boolean, ByRef z As String) As Boolean
        ' 0 - Latin-1, 1 - UCS-2, 2 - UTF-16BE, byte
        ' 3 - UTF-8
        If tx Then
            ' AL(0) is the encoding byte listed above, and the text runs from offset 1 to k, so k
            ' includes that byte. For encoding 1, an FF FE mark is skipped and the rest decoded as
            ' little-endian UTF-16; other encoding 1 text goes to srf.OA. An unknown encoding byte
            ' fails.
            Select Case AL(0)
                Case 0
                    z = srf.C5X.GetString(AL, 1, k - 1)
                Case 1
                    ' Encoding 1 with k of 2 or less is rejected, even though it could only be
                    ' empty text.
                    If k > 2 Then
                        If AL(1) = &HFF AndAlso AL(2) = &HFE Then
                            z = System.Text.Encoding.Unicode.GetString(AL, 3, k - 3)
                        Else
                            z = srf.OA.GetString(AL, 1, k - 1)
                        End If
                    Else
                        Return False
                    End If
                Case 2
                    z = srf.C55.GetString(AL, 1, k - 1)
                Case 3
                    z = srf.C54.GetString(AL, 1, k - 1)
                Case Else
                    Return False
            End Select
        Else
            ' Without tx, all k bytes are text and there is no encoding byte.
            z = srf.C5X.GetString(AL, 0, k)
        End If
        Return True
    End Function
    '
    Private Shared Function yEC(<[In]> ByVal AI As Stream, <[In]> ByRef AL() As Byte, ByVal f As Int16, ByVal l As Int32, ByRef bl As Int32, ByRef z As String, Optional ByVal tx As Boolean = True) As Boolean
        Dim yXPX As Int32
        ' yXPX starts at 0, so a compressed frame without a length prefix fails in gEC. z is
        ' assigned only when both steps succeed.
        If Not gEC(AI, AL, f, l, bl, yXPX) OrElse Not yX(AL, yXPX, tx, z) Then
            Return False
        End If
        Return True
    End Function
    '
    Private Shared Function yEH(<[In]> AI As Stream, <[In]> ByRef AL() As Byte, ByVal f As Int16, ByVal l As Int32, ByRef bl As Int32, ByRef z As String, Optional ByVal tx As Boolean = True) As Boolean
        Dim yXPX As Int32
        ' Same as yEC, but for v2.2 frames read through gEH.
        If Not gEH(AI, AL, f, l, bl, yXPX) OrElse Not yX(AL, yXPX, tx, z) Then
            Return False
        End If
        Return True
    End Function
    '
    Protected Overrides Function ZCT(ByVal z934 As String, <Out> ByRef zt As DEQ) As Boolean
        ' The working buffer starts at 128 bytes, enough for the ID3v1 block; b tracks its length
        ' as gEH and gEC enlarge it.
        Dim AL(&H7F) As Byte : Dim b As Int32 = AL.Length
        Dim s As String = Nothing
        zt = New DEQ()
        Try
            Dim AI As Stream = IOL.tw(z934)
            Try
                ' The first 10 bytes are the ID3v2 tag header: "ID3", the major version in byte 3
                ' and the flags in byte 5. The tag's own size field is not used; frames are read
                ' one after another until a header read fails.
                If AI.Read(AL, 0, 10) = 10 Then
                    If AL(0) = &H49S AndAlso AL(1) = &H44S AndAlso AL(2) = &H33S Then
                        Select Case AL(3)
                            Case 2 ' ID3, v2.2
                                Dim z As Int32
                                ' v2.2 frames have no flags of their own, so the header flag byte
                                ' is passed to every frame.
                                Dim f As Int16 = AL(5)
                                Dim l As UInt32
                                Do While DEH(AI, AL, z)
                                    ' BitConverter reads four bytes. On a little-endian machine
                                    ' the top byte is the first size byte, and shifting left by 8
                                    ' drops it, leaving only the three ID characters in the upper
                                    ' bytes for the comparisons below.
                                    l = BitConverter.ToUInt32(AL, 0) << 8
                                    If l = &H32545400UI Then ' TT2
                                        If Not yEH(AI, AL, f, z, b, zt.CL, True) Then GoTo lIO
                                    ElseIf l = &H31505400UI Then ' TP1
                                        If Not yEH(AI, AL, f, z, b, zt.DER, True) Then GoTo lIO
                                    ElseIf l = &H4C415400UI Then ' TAL
                                        If Not yEH(AI, AL, f, z, b, zt.DEY, True) Then GoTo lIO
                                    ElseIf l = &H45595400UI Then ' TYE
                                        If Not yEH(AI, AL, f, z, b, s, True) Then GoTo lIO
                                        ' Only a 4-character year is parsed; any other length
                                        ' leaves the year at 0.
                                        If s.Length = 4 Then zt.DE0(s)
                                    ElseIf l = &H4B525400UI Then ' TRK
                                        If Not yEH(AI, AL, f, z, b, s, True) Then GoTo lIO
                                        zt.DEV(s)
                                    Else
                                        ' Unknown frames are skipped by moving the position past
                                        ' their body. A stream that cannot seek throws here, and
                                        ' the catch below handles it.
                                        AI.Position += z
                                    End If
                                Loop
                                ' Reaching the end of the frames, even when none matched, leads to
                                ' the result check and never to the ID3v1 lookup.
                                GoTo lAV
                            Case 3, 4
                                ' ID3, v2.3, v2.4 (32-bit)
                                Dim z As Int32
                                Dim f As Int16
                                Dim l As UInt32
                                ' The major version decides how DEC decodes frame sizes.
                                Dim v As Byte = AL(3)
                                Do While DEC(AI, AL, z, f, v)
                                    l = BitConverter.ToUInt32(AL, 0)
                                    If l = &H32544954UI Then ' TIT2
                                        If Not yEC(AI, AL, f, z, b, zt.CL, True) Then GoTo lIO
                                    ElseIf l = &H31455054UI OrElse l = &H32455054UI Then ' TPE1, TPE2
                                        ' TPE2 also writes the artist, so whichever of the two
                                        ' frames comes later in the tag wins.
                                        If Not yEC(AI, AL, f, z, b, zt.DER, True) Then GoTo lIO
                                    ElseIf l = &H424C4154UI Then ' TALB
                                        If Not yEC(AI, AL, f, z, b, zt.DEY, True) Then GoTo lIO
                                    ElseIf l = &H52455954UI Then ' TYER
                                        If Not yEC(AI, AL, f, z, b, s, True) Then GoTo lIO
                                        If s.Length = 4 Then zt.DE0(s)
                                    ElseIf l = &H4B435254UI Then ' TRCK
                                        If Not yEC(AI, AL, f, z, b, s, True) Then GoTo lIO
                                        zt.DEV(s)
                                    Else
                                        AI.Position += z
                                    End If
                                Loop
                                GoTo lAV
                        End Select
                    End If
                    ' ID3v1
                    If AI.Seek(-128, SeekOrigin.End) > 128 AndAlso AI.Read(AL, 0, 127) = 127 AndAlso String.Equals(srf.C5X.GetString(AL, 0, 3), "TAG") Then
                        zt.CL = srf.C5X.GetString(AL, 3, &H1E) : zt.DER = srf.C5X.GetString(AL, &H21, &H1E) : zt.DEY = srf.C5X.GetString(AL, &H3F, &H1E)
                        ' This is the ID3v1.1 layout: a zero at offset 125 means offset 126 holds
                        ' the track number.
                        If AL(&H7D) = 0 Then zt.DEZ = AL(&H7E)
                        GoTo lAV
                    End If
                End If
                ' No readable tag was found, so the method fails.
                GoTo lIO
            Finally
                AI.Dispose()
            End Try
        Catch
            ' Any exception, including one from a damaged frame, discards the partial result.
            GoTo lIO
        End Try
lAV:
        ' A tag that yielded no field at all counts as failure. Otherwise an empty title is filled
        ' from NG.ZGE applied to the path.
        If Not zt.u Then
            If String.IsNullOrEmpty(zt.CL) Then _
            zt.CL = NG.ZGE(z934)
            Return True
        End If
lIO:
        zt = Nothing : Return False
    End Function
    '
    Protected Overrides Function ZL(<[In]> ByVal f As mam, <Out> ByRef i As DEQ) As Boolean
        Dim eJ As Byte
        If f.rByte(eJ) = 2 AndAlso eJ <> 0 Then
            i = New DEQ()
            ' The mask byte says which fields follow, in the fixed order VF, DEZ, VE, DER, CL,
            ' DEY. ZQ writes the same order, so the two must change together. A zero mask, or any
            ' read not returning 2, fails, and i may then be left partly filled.
            If (eJ And 1) = 1 Then If f.rUInt16(i.VF) <> 2 Then Return False
            If (eJ And 2) = 2 Then If f.rUInt16(i.DEZ) <> 2 Then Return False
            If (eJ And 4) = 4 Then If f.rUInt16(i.VE) <> 2 Then Return False
            If (eJ And 8) = 8 Then If f.rStr16(i.DER) <> 2 Then Return False
            If (eJ And 16) = 16 Then If f.rStr16(i.CL) <> 2 Then Return False
            If (eJ And 32) = 32 Then If f.rStr16(i.DEY) <> 2 Then Return False
            Return True
        End If
        Return False
    End Function
    '
    ' если изменяется количество пунктов по сравнению с предыдущей версией, то увеличить версию
    Protected Overrides Sub ZQ(<[In]> ByVal fs As mwm, <[In]> ByVal i As DEQ)
        Dim eJ As Int32
        ' The mask uses the same tests as the writes below. For example, DEZ = 3 plus a title
        ' gives 2 Or 16 = 18, written as one byte, then 3 as UInt16, then the title.
        If i.VF > 0UI Then eJ = 1
        If i.DEZ > 0UI Then eJ = eJ Or 2
        If i.VE > 0UI Then eJ = eJ Or 4
        If Not String.IsNullOrEmpty(i.DER) Then eJ = eJ Or 8
        If Not String.IsNullOrEmpty(i.CL) Then eJ = eJ Or 16
        If Not String.IsNullOrEmpty(i.DEY) Then eJ = eJ Or 32
        '
        fs.wByte(CByte(eJ))
        If i.VF > 0UI Then fs.wUInt16(i.VF)
        If i.DEZ > 0UI Then fs.wUInt16(i.DEZ)
        If i.VE > 0UI Then fs.wUInt16(i.VE)
        If (eJ And 8) = 8 Then fs.wStr16(i.DER)
        If (eJ And 16) = 16 Then fs.wStr16(i.CL)
        If (eJ And 32) = 32 Then fs.wStr16(i.DEY)
    End Sub
    '
    Protected Overrides ReadOnly Property nm() As String
        Get
            Return "mtg"
        End Get
    End Property
    '
    Friend Sub New()
        MyBase.New(64, 24)
        '
    End Sub
    '
    Friend NotInheritable Class DEQ
        Public Sub New()
        End Sub
        '
        Friend Function u() As Boolean
            ' True when no field was found; ZCT treats such a record as no tag.
            Return String.IsNullOrEmpty(CL) AndAlso String.IsNullOrEmpty(DER) AndAlso String.IsNullOrEmpty(DEY) AndAlso DEZ = 0US AndAlso VF = 0US AndAlso VE = 0US
        End Function
        '
        ' год
        Friend Sub DE0(ByVal VE As String)
            ' A failed parse sets the year to 0, and ZQ then omits it.
            If Not UInt16.TryParse(VE, Me.VE) Then Me.VE = 0US
        End Sub
        '
        ' номер трека (номер/всего)
        Friend Sub DEV(ByVal VF As String)
            ' Parses "track/total", so "3/12" gives DEZ = 3 and VF = 12. A bad total also clears
            ' the track. A value with no slash, such as "5", leaves both fields unchanged.
            Dim t As Int32 = VF.IndexOf("/"c)
            With Me
                If t >= 0 Then
                    If UInt16.TryParse(VF.Substring(0, t), .DEZ) Then
                        If Not UInt16.TryParse(VF.Substring(t + 1, VF.Length - t - 1), .VF) Then .DEZ = 0US
                    Else
                        .DEZ = 0US
                    End If
                End If
            End With
        End Sub
        '
        Public VF, DEZ, VE As UInt16 ' total, track, year
        Public DER, CL, DEY As String ' artist, title, album
    End Class
End Class
