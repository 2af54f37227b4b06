' Stand-in for the WeChat API (api.weixin.qq.com), which can't be reached here: an HttpListener
' on 127.0.0.1:8081 with the calls test2.aspx makes. Its folder (the first argument) holds
' account.json (appid, secret and followers, read at every call); messages sent are appended to
' messages.txt there, one JSON line each, and the menu created is kept as menu.json. Errors are
' JSON with a non-zero errcode and an errmsg, as WeChat writes them.

Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Issues access tokens that stay valid until the process ends, although each token answer says
''' expires_in 7200, unlike WeChat, where a token lapses after that time.
''' </summary>
Module WeiXinApi

    Private folder As String
    Private ReadOnly tokens As New HashSet(Of String)

    Sub Main(ByVal args As String())
        folder = args(0)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:8081/")
        listener.Start()
        Console.WriteLine("WeChat API stand-in on http://127.0.0.1:8081")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As JObject
            Try
                answer = handle(context.Request)
            Catch ex As JsonException
                answer = result(47001, "data format error")
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer.ToString(Formatting.None))
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function result(ByVal errcode As Integer, ByVal errmsg As String) As JObject
        Return New JObject From {{"errcode", errcode}, {"errmsg", errmsg}}
    End Function

    Private Function handle(ByVal request As HttpListenerRequest) As JObject
        Dim account As JObject = JObject.Parse(File.ReadAllText(Path.Combine(folder, "account.json")))
        Dim query As Specialized.NameValueCollection = request.QueryString
        If request.Url.AbsolutePath = "/cgi-bin/token" Then
            If query("grant_type") <> "client_credential" Then Return result(40002, "invalid grant_type")
            If query("appid") <> CStr(account("appid")) Then Return result(40013, "invalid appid")
            If query("secret") <> CStr(account("secret")) Then Return result(40001, "invalid credential, secret")
            Dim token As String = Guid.NewGuid().ToString("N")
            tokens.Add(token)
            Return New JObject From {{"access_token", token}, {"expires_in", 7200}}
        End If
        If Not tokens.Contains(query("access_token")) Then Return result(40001, "invalid credential, access_token is invalid")

        Dim followers As JArray = account("followers")
        Dim body As String = New StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd()
        Select Case request.Url.AbsolutePath
            Case "/cgi-bin/user/get"
                ' All followers come in one answer and any next_openid in the query is ignored,
                ' unlike WeChat, which gives long lists in pages.
                Dim ids As New JArray(followers.Select(Function(f) f("openid")))
                Return New JObject From {{"total", ids.Count}, {"count", ids.Count}, {"data", New JObject From {{"openid", ids}}},
                                         {"next_openid", If(ids.Count > 0, CStr(ids.Last), "")}}
            Case "/cgi-bin/user/info"
                Dim follower As JObject = find(followers, query("openid"))
                If follower Is Nothing Then Return result(40003, "invalid openid")
                follower("subscribe") = 1
                Return follower
            Case "/cgi-bin/message/custom/send"
                Dim message As JObject = JObject.Parse(body)
                If find(followers, CStr(message("touser"))) Is Nothing Then Return result(40003, "invalid openid")
                ' Only text messages are taken, unlike WeChat, which also accepts images, news and
                ' other types.
                If CStr(message("msgtype")) <> "text" OrElse message.SelectToken("text.content") Is Nothing Then Return result(40008, "invalid message type")
                File.AppendAllText(Path.Combine(folder, "messages.txt"), message.ToString(Formatting.None) & vbLf)
                Return result(0, "ok")
            Case "/cgi-bin/qrcode/create"
                Dim code As JObject = JObject.Parse(body)
                Dim scene As JToken = code.SelectToken("action_info.scene.scene_id")
                ' Only permanent QR_LIMIT_SCENE codes are made, unlike WeChat, which also makes
                ' temporary and string-scene codes.
                If CStr(code("action_name")) <> "QR_LIMIT_SCENE" OrElse scene Is Nothing Then Return result(40053, "invalid action info")
                Dim ticket As String = Convert.ToBase64String(Encoding.UTF8.GetBytes("QR_LIMIT_SCENE:" & CStr(scene)))
                Return New JObject From {{"ticket", ticket}, {"url", "http://weixin.qq.com/q/" & ticket}}
            Case "/cgi-bin/menu/create"
                Dim menu As JObject = JObject.Parse(body)
                Dim buttons As JArray = TryCast(menu("button"), JArray)
                If buttons Is Nothing OrElse buttons.Count = 0 OrElse buttons.Count > 3 Then Return result(40016, "invalid button size")
                File.WriteAllText(Path.Combine(folder, "menu.json"), menu.ToString())
                Return result(0, "ok")
        End Select
        Return result(48001, "api unauthorized")
    End Function

    ''' <summary>
    ''' A copy of the follower with this openid, or Nothing.
    ''' </summary>
    Private Function find(ByVal followers As JArray, ByVal openid As String) As JObject
        For Each follower As JObject In followers
            If CStr(follower("openid")) = openid Then Return CType(follower.DeepClone(), JObject)
        Next
        Return Nothing
    End Function

End Module
