Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' The jobs that need no database, run against the site.
''' </summary>
Public Class PageTests

    ''' <summary>
    ''' Signs the URL the way a WeChat server check is signed: token, timestamp and nonce are
    ''' sorted, joined, hashed with SHA-1 and written as lowercase hex without dashes. With the
    ''' fixed values the sorted order is "1700000000", "42", "YOUR_TOKEN", because digits sort
    ''' before letters. The site accepts the URL only if it hashes with the same token.
    ''' </summary>
    Private Shared Function signed(ByVal page As String) As String
        Dim timestamp As String = "1700000000"
        Dim nonce As String = "42"
        Dim parts As New List(Of String) From {"YOUR_TOKEN", timestamp, nonce}
        ' An ordinal sort compares raw character codes, so the order cannot change with the
        ' culture the tests run under.
        parts.Sort(StringComparer.Ordinal)
        Dim hash As Byte() = SHA1.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(String.Join("", parts)))
        Dim signature As String = BitConverter.ToString(hash).Replace("-", "").ToLower()
        Return page & "?signature=" & signature & "&timestamp=" & timestamp & "&nonce=" & nonce
    End Function

    Public Shared Function wechat_post(ByVal xml As String) As String
        Dim site As New Site()
        ' Each message goes from a new browser to the signed URL, as a UTF-8 text/xml body.
        Return Site.body(site.post(signed("quavoVia.aspx"), New StringContent(xml, Text.Encoding.UTF8, "text/xml")))
    End Function

    Public Shared Function wechat_event(ByVal sender As String, ByVal inner As String) As String
        ' Wraps the given event elements in a fixed envelope with MsgType event; sender becomes
        ' FromUserName.
        Return wechat_post("<xml><ToUserName>gh_weixin</ToUserName><FromUserName>" & sender & "</FromUserName><CreateTime>1700000000</CreateTime><MsgType>event</MsgType>" & inner & "</xml>")
    End Function

    <Fact>
    Public Sub default_page_shows_its_markup()
        Dim response As HttpResponseMessage = New Site().get_page("Default.aspx")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("id=""form1""", Site.body(response))
    End Sub

    <Fact>
    Public Sub verify_code_is_a_png_kept_in_the_session()
        Dim site As New Site()
        Dim response As HttpResponseMessage = site.get_page("VerifyCode.aspx")
        Assert.Equal("image/png", response.Content.Headers.ContentType.MediaType)
        Dim bytes As Byte() = response.Content.ReadAsByteArrayAsync().Result
        ' The first four bytes, 137 followed by "PNG", are the PNG file signature.
        Assert.Equal(New Byte() {137, 80, 78, 71}, bytes.Take(4).ToArray())
        Assert.NotNull(site.Cookies.GetCookies(New Uri(Site.Root))("ASP.NET_SessionId"))

        ' RndNumber gives space-separated tokens. When the middle one is "x" the answer is the
        ' product of the first and third tokens; otherwise it is their sum. The last token must
        ' not equal that answer, so the shown text never gives the result away.
        Dim question As String() = Split(VerifyCode.RndNumber(), " ")
        Dim answer As Integer = If(question(1) = "x", CInt(question(0)) * CInt(question(2)), CInt(question(0)) + CInt(question(2)))
        Assert.NotEqual(answer.ToString(), question.Last())
    End Sub

    <Fact>
    Public Sub url_check_echoes_only_a_good_signature()
        Dim site As New Site()
        ' A good signature gets echostr back unchanged; a bad one gets "error" instead.
        Assert.Equal("hello", Site.body(site.get_page(signed("quavoVia.aspx") & "&echostr=hello")))
        Assert.Equal("error", Site.body(site.get_page("quavoVia.aspx?signature=bad&timestamp=1700000000&nonce=42&echostr=hello")))
    End Sub

    <Fact>
    Public Sub unsigned_message_gets_error()
        Dim site As New Site()
        ' A post with no signature, timestamp or nonce in the query is refused with "error".
        Dim response As HttpResponseMessage = site.post("quavoVia.aspx", New StringContent("<xml/>"))
        Assert.Equal("error", Site.body(response))
    End Sub

    <Fact>
    Public Sub text_message_gets_the_fixed_reply_and_both_are_logged()
        Dim sender As String = "o_" & Guid.NewGuid().ToString("N")
        Dim reply As String = wechat_post("<xml><ToUserName>gh_weixin</ToUserName><FromUserName>" & sender & "</FromUserName><CreateTime>1700000000</CreateTime><MsgType>text</MsgType><Content>hi</Content></xml>")
        Assert.Contains("<ToUserName><![CDATA[" & sender & "]]></ToUserName>", reply)
        Assert.Contains("<MsgType><![CDATA[text]]></MsgType>", reply)
        Assert.Contains("AP123456", reply)

        ' Each message is logged under src/Log as Log_*.txt. The file holding the incoming text
        ' does not end in _reply.txt; the one holding the answer does. The test needs one file of
        ' each kind to mention this sender.
        Dim logs As String() = Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "src", "Log"), "Log_*.txt")
        Dim logged = logs.Where(Function(f) File.ReadAllText(f).Contains(sender)).Select(Function(f) f.EndsWith("_reply.txt")).ToList()
        Assert.Contains(True, logged)
        Assert.Contains(False, logged)
    End Sub

    <Fact>
    Public Sub subscribe_and_scan_get_the_welcome_news()
        Dim reply As String = wechat_event("o_new", "<Event>subscribe</Event>")
        ' The welcome news carries three articles. A SCAN event with a scene key gets the same
        ' news.
        Assert.Contains("<ArticleCount>3</ArticleCount>", reply)
        Assert.Contains("DELL", reply)
        Assert.Contains("DELL", wechat_event("o_new", "<Event>SCAN</Event><EventKey>qrscene_1</EventKey>"))
    End Sub

    <Fact>
    Public Sub click_register_gets_the_register_news()
        Dim reply As String = wechat_event("o_reg", "<Event>CLICK</Event><EventKey>register</EventKey>")
        Assert.Contains("<MsgType><![CDATA[news]]></MsgType>", reply)
        Assert.Contains("iphone2.JPG", reply)
        Assert.DoesNotContain("DELL", reply)
        Assert.Contains("<ArticleCount>2</ArticleCount>", reply)
        ' The number of item elements must agree with ArticleCount.
        Assert.Equal(2, Regex.Matches(reply, "<item>").Count)
    End Sub

    <Fact>
    Public Sub location_then_findcenter_gets_the_nearest_centre_with_a_map_link()
        Dim sender As String = "o_" & Guid.NewGuid().ToString("N")
        ' The location is stored under the sender, and the click is then sent with the sender
        ' upper-cased. The lookup therefore has to ignore case.
        wechat_event(sender, "<Event>LOCATION</Event><Latitude>39.9</Latitude><Longitude>116.4</Longitude>")
        Dim reply As String = wechat_event(sender.ToUpper(), "<Event>CLICK</Event><EventKey>findcenter</EventKey>")
        Assert.Contains("<Title><![CDATA[北京朝阳服务中心(点击进入地图)]]></Title>", reply)
        ' The site writes its URL escapes in lowercase (%2c for a comma, %7c for a pipe), so the
        ' expected city names are lower-cased after encoding too.
        Assert.Contains("origin=latlng:39.9%2c116.4%7c", reply)
        ' From 39.9,116.4 the nearest centre chosen is the one at 39.921,116.443.
        Assert.Contains("destination=latlng:39.921%2c116.443%7cname:" & WebUtility.UrlEncode("北京朝阳服务中心").ToLower(), reply)
        Assert.Contains("region=" & WebUtility.UrlEncode("北京").ToLower(), reply)
    End Sub

    <Fact>
    Public Sub main_sends_a_visitor_without_sign_in_to_login()
        Dim response As HttpResponseMessage = New Site().get_page("main.aspx")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.EndsWith("/login.aspx", response.Headers.Location.ToString())

        ' A postback with no sign-in cookie is redirected to login just like a plain GET.
        Dim postback As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"__EVENTTARGET", ""}})
        Assert.EndsWith("/login.aspx", New Site().post("main.aspx", postback).Headers.Location.ToString())
    End Sub

    <Fact>
    Public Sub main_shows_title_user_and_switches_panels()
        Dim site As New Site()
        ' Sign-in is faked by setting the cookies directly, URL-encoded as the site writes them.
        ' With rights P002,X1 the first view shows the salary panel.
        site.set_cookie("user_id", "E9001")
        site.set_cookie("user_name", WebUtility.UrlEncode("王五"))
        site.set_cookie("function_right", WebUtility.UrlEncode("P002,X1"))
        Dim html As String = Site.body(site.get_page("main.aspx"))
        Assert.Contains(">个人资料</span>", html)
        Assert.Contains(">王五</span>", html)
        Assert.Contains("id=""pnl_salary""", html)
        Assert.DoesNotContain("id=""pnl_profile""", html)

        ' Naming the second repeater link (ctl01) as __EVENTTARGET switches the page to the
        ' profile panel and hides the salary one.
        html = Site.body(site.submit("main.aspx", "__EVENTTARGET", "Navigate1$rpt_link$ctl01$lnk"))
        Assert.Contains("id=""pnl_profile""", html)
        Assert.DoesNotContain("id=""pnl_salary""", html)

        Dim part_of_a_code As New Site()
        part_of_a_code.set_cookie("user_id", "E9001")
        ' "P00" is only the start of a function code, and it must not count as a right: rights
        ' match whole codes.
        part_of_a_code.set_cookie("function_right", "P00")
        Assert.EndsWith("/noright.htm", part_of_a_code.get_page("main.aspx").Headers.Location.ToString())
    End Sub

End Class
