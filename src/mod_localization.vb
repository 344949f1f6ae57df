''' <summary>
''' Loads a translation table through CKE, and CKN then translates strings with it. The language
''' comes from the stored lang setting, else the user's three-letter ISO code, where ENG loads
''' nothing, else the two-letter code. A file is used when IOL.KZ returns at least 4096 and the
''' parsed table has fewer than 1024 entries.
''' </summary>
Friend Module mod_localization
    Friend CKH As Dictionary(Of String, String)
	Friend RTL, CKC As Boolean
	Friend MRL As MsgBoxStyle
    Friend CKD As String

    Friend Sub CKE()
        Try
            Dim c As String
            Dim f As Boolean
            If Not lb.C5B.E9("lang", CKD) Then
                CKD = mvr.cco.ToUpper(mvr.ccc.ThreeLetterISOLanguageName)
                If String.Equals(CKD, "ENG") Then Exit Sub
                f = IOL.KZ(NG.C1E & CKD & ".xml", c) >= 4096L
                If Not f Then
                    CKD = mvr.cco.ToUpper(mvr.ccc.TwoLetterISOLanguageName)
                End If
            End If
            If f OrElse IOL.KZ(NG.C1E & CKD & ".xml", c) >= 4096L Then
                Dim cp As Dictionary(Of String, String) = mdpr.N6(c)
                If cp IsNot Nothing AndAlso cp.Count < 1024 Then
					' A title starting with U+202B switches the process layout and message box
					' style to right-to-left.
					If cp.TryGetValue("title", c) AndAlso Not String.IsNullOrEmpty(c) AndAlso c(0) = ChrW(&H202B) Then
						API.SetProcessDefaultLayout(1)
						RTL = True : MRL = MsgBoxStyle.MsgBoxRight Or MsgBoxStyle.MsgBoxRtlReading
					End If
					CKH = cp : CKC = True
                End If
            End If
        Catch
        End Try
    End Sub

    Friend Function CKN(ByVal b As String) As String
        If CKC Then
            Dim c As String
            If CKH.TryGetValue(nsh.C1H(b), c) Then Return c
            ' In RTL mode, untranslated text is prefixed with U+202A.
            If RTL Then Return ChrW(&H202A) & b
        End If
        Return b
    End Function

End Module
