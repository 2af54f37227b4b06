Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Talks HTTP to the running site, as `bash site.sh test` starts it on 127.0.0.1:8080. Each
''' instance is one browser: its own cookies, redirects not followed.
''' </summary>
Public Class Site
    Public Const Root As String = "http://127.0.0.1:8080/"
    Public Const IEAgent As String = "Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.1)"

    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly client As HttpClient

    Public Sub New(Optional ByVal agent As String = IEAgent)
        Dim handler As New HttpClientHandler()
        handler.AllowAutoRedirect = False
        handler.CookieContainer = Cookies
        client = New HttpClient(handler)
        client.DefaultRequestHeaders.TryAddWithoutValidation("User-Agent", agent)
    End Sub

    Public Function get_page(ByVal path As String) As HttpResponseMessage
        Return client.GetAsync(Root & path).Result
    End Function

    Public Function post(ByVal path As String, ByVal content As HttpContent, Optional ByVal referer As String = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(HttpMethod.Post, Root & path)
        request.Content = content
        If referer IsNot Nothing Then request.Headers.Referrer = New Uri(referer)
        Return client.SendAsync(request).Result
    End Function

    Public Shared Function body(ByVal response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Opens the page, then posts its form back with the page's hidden fields and the given ones.
    ''' </summary>
    Public Function submit(ByVal path As String, ByVal ParamArray fields() As String) As HttpResponseMessage
        Return post_back(path, body(get_page(path)), fields)
    End Function

    ''' <summary>
    ''' Posts back the form of a page already shown, with its hidden fields and the given ones.
    ''' </summary>
    Public Function post_back(ByVal path As String, ByVal html As String, ByVal ParamArray fields() As String) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return post(path, New FormUrlEncodedContent(form))
    End Function

    Public Sub set_cookie(ByVal name As String, ByVal value As String)
        Cookies.Add(New Cookie(name, value, "/", "127.0.0.1"))
    End Sub
End Class
