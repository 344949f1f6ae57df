''' <summary>
''' Shortens text for titles and menu items.
''' </summary>
Friend Module TextTruncator

    ''' <summary>
    ''' s when it has at most n characters, else its first n - 1 characters and "…" (n in all).
    ''' </summary>
    Friend Function TruncateText(ByVal s As String, ByVal n As Integer) As String
        If s Is Nothing OrElse s.Length <= n Then Return s
        Return s.Substring(0, n - 1) & "…"
    End Function

End Module
