' Reads Windows shell link files into compact DEN records and creates shortcuts from paths or
' shell ID lists, using the shell link COM object through three aliased interfaces. ZCT loads a
' file and takes either an ID-list target whose display name starts with "::" or a filesystem
' path. It also collects working folder, arguments, icon and show command, marking each present
' field with a bit in DEN.f. ZQ and ZL write and read a DEN on a stream, handling only the fields
' whose bits are set, in one fixed order both must share.
Imports System.Runtime.InteropServices
Imports SL = AldaRix.lib_shortcut.ZSL
Imports SLW = AldaRix.lib_shortcut.ILW
Imports SLF = AldaRix.lib_shortcut.IPP

Partial Friend NotInheritable Class lib_shortcut
    Inherits muP(Of lib_shortcut.DEN)

    ''' <summary>
    ''' Holds one shortcut's target and optional extras; two records are equal only when all seven
    ''' fields match, with strings compared ordinally and two Nothing strings counting as equal.
    ''' </summary>
    Friend NotInheritable Class DEN
        Implements IEquatable(Of DEN)

        Friend E0 As String                        ' path/location
        ''' <summary>
        ''' Besides the type bits 2 and 1, bits 4, 32, 128, 64 and 16 mark that DEK, JR, ZIX, ZIC
        ''' and EM hold data, and only those fields are serialized.
        ''' </summary>
        Friend f As Byte                           ' 2=path, 1=pidl

        Friend DEK As String
        Friend JR As String
        Friend ZIX As Integer
        Friend ZIC As String                       ' ico location: may be path to file, path to resource, idx to icon resource
        Friend EM As Byte

        ''' <summary>
        ''' Goes through the = operator so it agrees with the field-by-field comparison; a Nothing
        ''' argument yields False.
        ''' </summary>
        Friend Function e(ByVal o As DEN) _
                                        As Boolean Implements IEquatable(Of DEN).Equals

            If o Is Nothing OrElse Not Me = o Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Exact negation of =: true as soon as any one field differs.
        ''' </summary>
        Overloads Shared Operator <>(ByVal a As DEN, ByVal b As DEN) As Boolean

            If a.ZIX <> b.ZIX OrElse a.f <> b.f OrElse a.EM <> b.EM OrElse
                    Not String.Equals(a.E0, b.E0) OrElse
                    Not String.Equals(a.ZIC, b.ZIC) OrElse
                    Not String.Equals(a.DEK, b.DEK) OrElse
                    Not String.Equals(a.JR, b.JR) Then Return True

            Return False
        End Operator

        Overloads Shared Operator =(ByVal a As DEN, ByVal b As DEN) As Boolean

            If a.ZIX = b.ZIX AndAlso a.f = b.f AndAlso a.EM = b.EM AndAlso
                    String.Equals(a.E0, b.E0) AndAlso
                    String.Equals(a.ZIC, b.ZIC) AndAlso
                    String.Equals(a.DEK, b.DEK) AndAlso
                    String.Equals(a.JR, b.JR) Then Return True

            Return False
        End Operator

        ''' <summary>
        ''' Only E0 and f are set; the optional fields stay Nothing or 0 until ZCT or ZL fill them,
        ''' and the default type 2 marks a filesystem path.
        ''' </summary>
        Sub New(ByVal p As String, Optional ByVal t As Byte = 2)

            E0 = p
            f = t
        End Sub

    End Class

    Public Sub New()
        MyBase.New(64, 24)
    End Sub

    ''' <summary>
    ''' Returns True with Z7a2 filled when DEX loads as a link; a failed Load, an unusable path, or
    ''' any exception swallowed by the empty Catch reaches E0 and returns False. Field bits collect
    ''' in fl and are merged into Z7a2.f only at E1.
    ''' </summary>
    Protected Overrides Function ZCT(ByVal DEX As String, ByRef Z7a2 As DEN) As Boolean

        Try
            Dim s As SL
            Dim i1 As SLF
            Dim i2 As SLW
            Dim fl As Byte
            Dim iip As IntPtr
            Dim i As Integer

            s = New SL()
            i1 = s
            ' A zero result means success here and for every later call on these interfaces.
            If i1.Load(DEX, 0) = 0 Then
                i2 = s

                Dim p As String = Nothing
                Dim dn As Boolean
                Try
                    ' The ID list is freed in Finally whether or not shll.DIA succeeds, and iip is
                    ' reset so it can carry the string buffer next.
                    dn = i2.GetIDList(iip) = 0 AndAlso shll.DIA(iip, p)
                Finally
                    If IntPtr.Zero <> iip Then API.ILFree(iip)
                    iip = IntPtr.Zero
                End Try
                ' A display name such as "::X" marks a shell-only target: the prefix is dropped
                ' and "X" is stored with type 1.
                If dn AndAlso p.Length > 1 AndAlso p(0) = ":"c AndAlso p(1) = ":"c Then
                    p = p.Substring(2)
                    Z7a2 = New DEN(p, 1)
                    iip = API.GlobalAlloc(0, lb.tBN)
                    Try
                        If i2.GetIconLocation(iip, 32768, i) = 0 Then
                            Dim _ip As String
                            _ip = Marshal.PtrToStringUni(iip)
                            ' isr is true only for a non-empty icon path that passes
                            ' NameHelper.zm.
                            Dim isr As Boolean = If(_ip.Length > 0 AndAlso NameHelper.zm(_ip), True, False)
                            If isr OrElse i <> 0 Then
                                Dim ii As Integer
                                ' Nothing about the icon is kept unless shll.cxi succeeds; the
                                ' index is stored only when nonzero and different from the ii it
                                ' reports, the path only when it differs from p.
                                If shll.cxi(shll.cf(p), p, ii) Then
                                    If i <> 0 AndAlso ii <> i Then
                                        Z7a2.ZIX = i
                                        fl = fl Or 128
                                    End If
                                    If isr Then
                                        If Not String.Equals(_ip, p) Then
                                            Z7a2.ZIC = _ip
                                            fl = fl Or 64
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Finally
                        API.GlobalFree(iip)
                    End Try
                Else
                    ' For filesystem targets the path must be non-empty and pass NameHelper.zm,
                    ' otherwise no further field is read and False is returned.
                    iip = API.GlobalAlloc(0, lb.tBN)
                    Try
                        If i2.GetPath(iip, 32768, IntPtr.Zero, 4) = 0 Then
                            p = Marshal.PtrToStringUni(iip)
                            If p.Length > 0 AndAlso NameHelper.zm(p) Then
                                Z7a2 = New DEN(p, 2)
                                Dim _s As String
                                If i2.GetWorkingDirectory(iip, 32768) = 0 Then
                                    _s = Marshal.PtrToStringUni(iip)
                                    If _s.Length > 0 AndAlso NameHelper.zm(_s) Then
                                        _s = NameHelper.ZCb(_s)
                                        ' The working folder is stored only when it differs from
                                        ' the folder NameHelper.ZDN derives from the target.
                                        If Not String.Equals(_s, NameHelper.ZDN(p)) Then
                                            Z7a2.DEK = _s
                                            fl = fl Or 4
                                        End If
                                    End If
                                End If
                                ' Arguments are kept verbatim whenever non-empty, with no zm
                                ' check.
                                If i2.GetArguments(iip, 32768) = 0 Then
                                    _s = Marshal.PtrToStringUni(iip)
                                    If _s.Length > 0 Then
                                        Z7a2.JR = _s
                                        fl = fl Or 32
                                    End If
                                End If
                                If i2.GetIconLocation(iip, 32768, i) = 0 Then
                                    _s = Marshal.PtrToStringUni(iip)
                                    If _s.Length > 0 AndAlso NameHelper.zm(_s) Then
                                        If Not String.Equals(_s, p) Then
                                            Z7a2.ZIC = _s
                                            fl = fl Or 64
                                        End If
                                    End If
                                    ' Icon index 0 is not stored, so an entry without bit 128
                                    ' reads back with ZIX 0.
                                    If i <> 0 Then
                                        Z7a2.ZIX = i
                                        fl = fl Or 128
                                    End If
                                End If
                            Else
                                ' A shortcut whose path is empty or fails NameHelper.zm produces no entry.
                                GoTo E0
                            End If
                        Else
                            GoTo E0
                        End If
                    Finally
                        API.GlobalFree(iip)
                    End Try
                End If

                ' Only show-command values 2, 3 and 7 are kept; any other value skips to E1, leaving
                ' flag 16 unset and EM at 0.
                If i2.GetShowCmd(i) = 0 Then            ' OK
                    Select Case i
                        Case 2, 3, 7
                        Case Else
                            GoTo E1
                    End Select
                    Z7a2.EM = CByte(i)
                    fl = fl Or 16
                End If
E1:
                ' OR keeps the type bit 1 or 2 set by the constructor; for example type 2 with
                ' arguments and a working folder ends as 2 Or 32 Or 4 = 38.
                Z7a2.f = Z7a2.f Or fl
                Return True
            End If
        Catch
        End Try

' Reached by GoTo E0 from ZCT's path checks or by falling through after a caught exception.
E0:
        Return False
    End Function

    Friend Overloads Function DEW(ByVal DEX As String, ByRef AQ As String, _
                                            Optional ByVal s As ULong = 0UL) As Boolean
        Dim _s As DEN = Nothing

        ' Only a path-type record (bit 2) yields AQ; _s is read only when the base overload's
        ' result is not 1, and ID-list entries return False.
        If DEW(DEX, _s, s) <> 1 AndAlso (_s.f And 2) = 2 Then
            AQ = _s.E0
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds a link to the path DH6 and saves it as DH7; a failed SetPath or any exception leaves
    ''' nothing saved, and the error is swallowed.
    ''' </summary>
    Friend Sub JI(ByVal DH6 As String, ByVal DH7 As String)

        Try
            Dim s As SL
            Dim i1 As SLW
            Dim i2 As SLF

            s = New SL()
            i1 = s
            If i1.SetPath(DH6) = 0 Then

                i2 = s

                ' nu receives the file name and a path-type DEN before Save runs.
                nu(DH7, New DEN(DH6))
                i2.Save(DH7, False)
            End If
        Catch
        End Try
    End Sub

    Friend Sub JQ(ByVal N As String, ByVal DH7 As String)
        Dim ppl As IntPtr

        Try
            Dim _n As String = N
            ' Names longer than 40 characters are parsed with a "shell:" prefix, while shorter
            ' ones go to SHParseDisplayName unchanged.
            If _n.Length > 40 Then _n = String.Concat("shell:", _n)
            If API.SHParseDisplayName(_n, IntPtr.Zero, ppl, 0, IntPtr.Zero) = 0 Then
                ' The unprefixed N loses its first two characters, matching the "::" that ZCT
                ' strips, so both sides store the same E0; N needs at least two characters, and
                ' with no Catch here a failure propagates after Finally frees ppl.
                JI(ppl, N.Substring(2), DH7)
            End If
        Finally
            If IntPtr.Zero <> ppl Then API.ILFree(ppl)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the path overload but targets an ID list and records N as a type-1 entry.
    ''' </summary>
    Friend Sub JI(ByVal DH6 As IntPtr, ByVal N As String, ByVal DH7 As String)

        Try
            Dim s As SL
            Dim i1 As SLW
            Dim i2 As SLF

            s = New SL()
            i1 = s
            If i1.SetIDList(DH6) = 0 Then

                i2 = s

                nu(DH7, New DEN(N, 1))
                i2.Save(DH7, False)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the flag byte, E0 and every flagged field were read successfully,
    ''' each read reporting 2 on success.
    ''' </summary>
    Protected Overrides Function ZL(ByVal fs As mam, ByRef i As DEN) As Boolean

        Dim fl As Byte = Nothing
        Dim s As String = Nothing
        ' A flag byte with neither type bit set is rejected before E0 is read.
        If fs.rByte(fl) = 2 AndAlso (fl And 3) <> 0 AndAlso fs.rStr16(s) = 2 Then

            i = New DEN(s, fl)

            ' AndAlso binds tighter than OrElse, so each field is read only when its bit is set,
            ' and the first failed read returns False; the order 4, 32, 128, 64, 16 must match ZQ.
            If (fl And 4) = 4 AndAlso fs.rStr16(i.DEK) <> 2 _
                    OrElse (fl And 32) = 32 AndAlso fs.rStr16(i.JR) <> 2 _
                    OrElse (fl And 128) = 128 AndAlso fs.rInt32(i.ZIX) <> 2 _
                    OrElse (fl And 64) = 64 AndAlso fs.rStr16(i.ZIC) <> 2 _
                    OrElse (fl And 16) = 16 AndAlso fs.rByte(i.EM) <> 2 Then Return False

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Writes the flag byte and E0 first, then the flagged fields in the order ZL reads them, not
    ''' in bit order.
    ''' </summary>
    Protected Overrides Sub ZQ(ByVal fs As mwm, ByVal i As DEN)

        fs.wByte(i.f)
        fs.wStr16(i.E0)

        If (i.f And 4) = 4 Then fs.wStr16(i.DEK)

        If (i.f And 32) = 32 Then fs.wStr16(i.JR)
        If (i.f And 128) = 128 Then fs.wInt32(i.ZIX)
        If (i.f And 64) = 64 Then fs.wStr16(i.ZIC)
        If (i.f And 16) = 16 Then fs.wByte(i.EM)
    End Sub

    ''' <summary>
    ''' Gives the base class the fixed name "lnk".
    ''' </summary>
    Protected Overrides ReadOnly Property nm() As String
        Get
            Return "lnk"
        End Get
    End Property
End Class
