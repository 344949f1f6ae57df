' Builds HTTP GET or POST requests that share one cookie container and one cache-bypass cache
' policy across calls, and downloads a response body as text. TryDownload gets its request from
' CreateRequest, reads the response stream in 16 KB chunks into memory and decodes it. It returns
' True only for status 200 or 206 with a non-empty body. The shared fields are created on the
' first request.
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Runtime.InteropServices

Module WebRequestHelper
    ''' <summary>
    ''' Kept for the module's lifetime, so cookies set by one response are sent with later requests.
    ''' </summary>
    Private requestCookies As CookieContainer
    Private requestCachePolicy As HttpRequestCachePolicy

    Friend Function CreateRequest(ByVal url As String, ByVal data As String, Optional ByVal post As Boolean = False) As HttpWebRequest
        If Not post AndAlso data IsNot Nothing Then
            ' No separator is inserted when the URL already has a query, so "a?x=1" with data
            ' "y=2" becomes "a?x=1y=2".
            url = If(url.IndexOf("?"c) >= 0, url & data, url & "?" & data)
        End If

        Dim r = CType(WebRequest.Create(url), HttpWebRequest)
        If requestCachePolicy Is Nothing Then requestCachePolicy = New HttpRequestCachePolicy(HttpRequestCacheLevel.BypassCache)
        If requestCookies Is Nothing Then requestCookies = New CookieContainer

        r.CachePolicy = requestCachePolicy
        r.CookieContainer = requestCookies
        r.AllowAutoRedirect = True
        r.MaximumAutomaticRedirections = 2
        r.AllowWriteStreamBuffering = True
        r.UseDefaultCredentials = True
        r.Timeout = 30000
        r.KeepAlive = False

        If post Then
            r.Method = "POST"

            If data IsNot Nothing Then
                Dim lenght = TextEncodings.Utf8Encoding.GetBytes(data)
                Dim count As Integer = lenght.Length
                r.ContentType = "application/x-www-form-urlencoded"
                ' ContentLength is the encoded byte count and is set before the request stream is
                ' opened.
                r.ContentLength = CLng(count)

                ' The body is sent here, so callers of CreateRequest only need to call
                ' GetResponse.
                Using requestStream As Stream = r.GetRequestStream()
                    requestStream.Write(lenght, 0, count)
                End Using
            End If
        Else
            r.Method = "GET"
        End If

        Return r
    End Function

    Friend Function TryDownload(ByVal url As String, ByVal data As String, <Out()> ByRef result As String, Optional ByVal post As Boolean = False) As Boolean
        Dim b As Integer
        Dim Buffer() As Byte = Nothing
        Dim readLimit As Integer
        Dim request As HttpWebRequest

        request = CreateRequest(url, data, post)

        Try
            Using r = request.GetResponse
                b = CInt(CType(r, HttpWebResponse).StatusCode)

                If (b = 200 OrElse b = 206) Then

                    Using s = r.GetResponseStream
                        Buffer = New Byte(16383) {}
                        b = s.Read(Buffer, 0, 16384)

                        ' An empty first read means an empty body, which sets result to Nothing
                        ' and ends in False.
                        If b = 0 Then
                            result = Nothing
                            GoTo Last
                        End If

                        Using ms As New MemoryStream(16384)
                            Do
                                ms.Write(Buffer, 0, b)
                                b = s.Read(Buffer, 0, 16384)
                            Loop While (b > 0)

                            readLimit = CInt(ms.Length)
                            ' GetBuffer returns the whole backing array, which can be longer than
                            ' the data, so only readLimit bytes are decoded.
                            Buffer = ms.GetBuffer
                            result = TextEncodings.Utf8Encoding.GetString(Buffer, 0, readLimit)
                            GoTo Last
                        End Using
                    End Using
                End If
            End Using
        Catch ex1 As WebException
            ' Web errors end in False without assigning result.
            GoTo lc
        End Try
lc:
        Return False

Last:
        If result Is Nothing OrElse result.Length <= 0 Then Return False

        Return True
    End Function
End Module
