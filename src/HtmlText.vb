Imports System.Text.RegularExpressions

''' <summary>
''' Plain reading of markup: the flat tag files (language files, theme config.xml) and the text of
''' HTML and XML documents for the similarity search.
''' </summary>
Friend Module HtmlText

    ''' <summary>
    ''' An element holding only text: its name, then its text up to the matching end tag.
    ''' </summary>
    Private ReadOnly LeafPattern As New Regex("<([A-Za-z0-9_][\w.\-]*)(?:\s[^<>]*)?>([^<]*)</\1\s*>", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    Private ReadOnly SkipPattern As New Regex("<!--.*?-->|<(script|style)\b[^>]*>.*?</\1\s*>", RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    Private ReadOnly TagPattern As New Regex("<[^>]*>", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    Private ReadOnly SpacePattern As New Regex("\s+", RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Every element of s that holds only text, as tag name (case kept) to its text with entities
    ''' decoded. Elements that hold other elements are passed over, so a root element does not
    ''' matter. The first of two equal names wins. Nothing for Nothing.
    ''' </summary>
    Friend Function ExtractTags(ByVal s As String) As SortedArrayMap(Of String, String)
        If s Is Nothing Then Return Nothing
        Dim tags As New SortedArrayMap(Of String, String)(GraphicsResources.OrdinalStringSorter, 64)
        Dim m As Match = LeafPattern.Match(s)
        While m.Success
            tags.Put(m.Groups(1).Value, Net.WebUtility.HtmlDecode(m.Groups(2).Value))
            m = m.NextMatch()
        End While
        Return tags
    End Function

    ''' <summary>
    ''' The readable text of an HTML or XML document: comments, scripts and styles dropped, every
    ''' tag turned into a space, entities decoded and runs of white space made one space.
    ''' </summary>
    Friend Function NormalizeHtml(ByVal s As String) As String
        If s Is Nothing Then Return Nothing
        s = SkipPattern.Replace(s, " ")
        s = TagPattern.Replace(s, " ")
        s = Net.WebUtility.HtmlDecode(s)
        Return SpacePattern.Replace(s, " ").Trim()
    End Function

End Module
