Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

''' <summary>
''' The WeChat admin page, test2.aspx, against the WeChat API stand-in the site starts with.
''' Each test clicks through the page as a user does, each click posting back the page before.
''' </summary>
Public Class WeChatAdminTests

    ''' <summary>
    ''' The repository root is three levels up from the test binaries. Under .run/wechat are
    ''' messages.txt, account.json and menu.json, which the tests read as the API's record of what
    ''' the site sent.
    ''' </summary>
    Private Shared ReadOnly root As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..")
    Private Shared ReadOnly wechat As String = Path.Combine(root, ".run", "wechat")

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own browser and page state.
    ''' </summary>
    Private ReadOnly site As New Site()
    Private html As String

    ''' <summary>
    ''' The first click loads the page. Every later click posts back the HTML from the previous
    ''' click, so view state carries on from one click to the next. Posting the button's name with
    ''' any value makes ASP.NET raise that button's click.
    ''' </summary>
    Private Function click(ByVal button As String) As String
        If html Is Nothing Then html = Site.body(site.get_page("test2.aspx"))
        html = Site.body(site.post_back("test2.aspx", html, button, "x"))
        Return html
    End Function

    Private Shared Function messages() As String()
        Dim file_name As String = Path.Combine(wechat, "messages.txt")
        ' An empty array is returned when no message has been recorded yet.
        Return If(File.Exists(file_name), File.ReadAllLines(file_name), New String() {})
    End Function

    <Fact>
    Public Sub get_token_keeps_and_shows_it()
        Dim page As String = click("btn_get_token")
        ' The token must be kept in src/token.txt as 32 lowercase hex digits. It is shown followed
        ' by its 7200-second lifetime, and a direct request for the file must be forbidden.
        Dim token As String = File.ReadAllText(Path.Combine(root, "src", "token.txt"))
        Assert.Matches("^[0-9a-f]{32}$", token)
        Assert.Contains(token & "<br>", page)
        Assert.Contains("7200<br>", page)
        Assert.Equal(Net.HttpStatusCode.Forbidden, site.get_page("token.txt").StatusCode)
    End Sub

    <Fact>
    Public Sub followers_get_the_text_and_an_unknown_one_fails()
        click("btn_get_token")
        Dim page As String = click("btn_get_user_list")
        Assert.Contains("total=3<br>", page)
        Assert.Contains("<option value=""oWX003wangwu"">oWX003wangwu</option>", page)

        ' Lines are counted before the send, so only the new ones are checked: one per follower.
        Dim before As Integer = messages().Length
        page = click("btn_send_txt")
        Assert.Equal(3, Regex.Matches(page, "=发送成功<br>").Count)
        Dim sent As String() = messages().Skip(before).ToArray()
        Assert.Equal(3, sent.Length)
        Assert.Contains("示例商贸公司", CStr(JObject.Parse(sent(0))("text")("content")))

        ' The last follower is removed from the account file, and the original text is written
        ' back in Finally even if the click throws. The site still sends to its earlier list, so
        ' that follower fails with invalid openid.
        Dim account_file As String = Path.Combine(wechat, "account.json")
        Dim account As String = File.ReadAllText(account_file)
        Try
            Dim fewer As JObject = JObject.Parse(account)
            fewer("followers").Last.Remove()
            File.WriteAllText(account_file, fewer.ToString())
            page = click("btn_send_txt")
        Finally
            File.WriteAllText(account_file, account)
        End Try
        Assert.Equal(2, Regex.Matches(page, "=发送成功<br>").Count)
        Assert.Contains("oWX003wangwu={""errcode"":40003,""errmsg"":""invalid openid""}=发送失败<br>", page)
    End Sub

    <Fact>
    Public Sub qr_codes_carry_tickets_for_scenes_0_and_1()
        click("btn_get_token")
        Dim page As String = click("btn_create_qrcode")
        Dim tickets As MatchCollection = Regex.Matches(page, "showqrcode\?ticket=([^""]+)""")
        Assert.Equal(2, tickets.Count)
        ' Each ticket is URL-decoded, then base64-decoded, and must name its scene, 0 or 1.
        Assert.Equal("QR_LIMIT_SCENE:0", Text.Encoding.UTF8.GetString(Convert.FromBase64String(Net.WebUtility.UrlDecode(tickets(0).Groups(1).Value))))
        Assert.Equal("QR_LIMIT_SCENE:1", Text.Encoding.UTF8.GetString(Convert.FromBase64String(Net.WebUtility.UrlDecode(tickets(1).Groups(1).Value))))
    End Sub

    <Fact>
    Public Sub follower_info_lists_nickname_sex_and_subscribe_time()
        click("btn_get_token")
        click("btn_get_user_list")
        Dim page As String = click("btn_get_user_info")
        ' The expected time is built with the site's own UnixTimeToTime, so the time zone matches.
        ' The 2 is the follower's sex field.
        Dim expected As String = "oWX002lisi = 李四 = 2 = " & Format(comm_fun.UnixTimeToTime("1710000000"), "yyyy-MM-dd HH:mm:ss")
        Assert.Contains("<option value=""" & expected & """>", page)
        Assert.Equal(3, Regex.Matches(page, "<option value=""oWX\w+ = ").Count)
    End Sub

    <Fact>
    Public Sub create_menu_sends_menu_txt()
        click("btn_get_token")
        ' click also stores the page in html, which the next line checks. menu.json must equal
        ' src/menu.txt as JSON, so formatting and whitespace do not matter.
        Assert.Contains("""errcode"":0", click("btn_create_menu"))
        Assert.Contains("=创建菜单成功<br>", html)
        Dim menu As JObject = JObject.Parse(File.ReadAllText(Path.Combine(wechat, "menu.json")))
        Assert.True(JToken.DeepEquals(JObject.Parse(File.ReadAllText(Path.Combine(root, "src", "menu.txt"))), menu))
    End Sub

End Class
