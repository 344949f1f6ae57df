''' <summary>
''' Loads one translation table from a language XML file chosen by the stored setting or the UI
''' culture, and switches the process to right-to-left layout when the table's title begins with a
''' right-to-left embedding mark. Translate falls back to the given text whenever no table is loaded
''' or a string has no entry.
''' </summary>
Friend Module Localizer
    Friend LocalizedStrings As SortedArrayMap(Of String, String), RTL, IsLoaded As Boolean, LayoutStyle As MsgBoxStyle, LanguageCode As String

    Friend Sub LoadLanguage()

        ' Any failure is swallowed and leaves IsLoaded False, so Translate returns its input
        ' unchanged.
        Try
            Dim N As String = Nothing
            Dim Found As Boolean

            ' Without a stored "lang" setting the UI culture picks the file. English returns at
            ' once with nothing loaded, and the three-letter code is tried before the two-letter
            ' one.
            If Not AppConfig.Database.TryGetValue(Of String)("lang", LanguageCode) Then
                LanguageCode = GraphicsResources.InvariantTextInfo.ToUpper(GraphicsResources.UiCulture.ThreeLetterISOLanguageName)
                If String.Equals(LanguageCode, "ENG") Then Exit Sub
                ' A file is used only when KZ yields at least 4096 for it; N is then what
                ' ExtractTags parses.
                If FileHelper.KZ(NameHelper.C1E & LanguageCode & ".xml", N) >= 4096 Then
                    Found = True
                Else
                    LanguageCode = GraphicsResources.InvariantTextInfo.ToUpper(GraphicsResources.UiCulture.TwoLetterISOLanguageName)
                End If
            End If

            If Found OrElse FileHelper.KZ(NameHelper.C1E & LanguageCode & ".xml", N) >= 4096 Then
                Dim OD As SortedArrayMap(Of String, String) = HtmlText.ExtractTags(N)
                ' Tables with 1024 or more entries are ignored.
                If OD IsNot Nothing AndAlso OD.Count < 1024 Then
                    If OD.TryGetValue("title", N) AndAlso Not String.IsNullOrEmpty(N) AndAlso N(0) = ChrW(&H202B) Then
                        ' U+202B is the right-to-left embedding character.
                        API.SetProcessDefaultLayout(1)
                        RTL = True
                        LayoutStyle = MsgBoxStyle.MsgBoxRight Or MsgBoxStyle.MsgBoxRtlReading
                    End If

                    LocalizedStrings = OD
                    IsLoaded = True
                End If
            End If

        Catch
        End Try
    End Sub

    Friend Function Translate(ByVal b As String) As String

        If IsLoaded Then
            Dim V As String = Nothing

            ' Entries are keyed by the CompactHash of the English text, not by the text itself.
            If LocalizedStrings.TryGetValue(HashUtil.CompactHash(b), V) Then Return V
            ' In a right-to-left layout, untranslated text gets a U+202A left-to-right embedding
            ' prefix so English still reads left to right.
            If RTL Then Return ChrW(&H202A) & b
        End If

        Return b
    End Function
End Module
