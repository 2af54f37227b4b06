Imports System.IO
Imports System.Net
Imports System.Net.Http

''' <summary>
''' Sign-in, portal sign-in and forgot password on login.aspx, with the SQL Server stand-in and
''' the mail sink the site starts with.
''' </summary>
Public Class LoginTests

    ''' <summary>
    ''' Presses the image button the way a browser does: ASP.NET tells which image button was
    ''' clicked from its name.x and name.y fields. Because submit fetches the page first, the hidden
    ''' view-state fields go along. An empty code leaves the verify-code box blank.
    ''' </summary>
    Private Shared Function sign_in(ByVal site As Site, ByVal id As String, ByVal password As String, Optional ByVal code As String = "") As HttpResponseMessage
        Return site.submit("login.aspx", "txt_ID", id, "txt_pwd", password, "txt_verify_code", code, "btn_submit.x", "5", "btn_submit.y", "5")
    End Function

    ''' <summary>
    ''' Each call uses a new Site, so no cookie or session from an earlier request carries over. It
    ''' returns the HTML the site shows after the forgot-password image button is pressed.
    ''' </summary>
    Private Shared Function forget(ByVal id As String) As String
        Return Site.body(New Site().submit("login.aspx", "txt_ID", id, "btn_forget_pwd.x", "5", "btn_forget_pwd.y", "5"))
    End Function

    ''' <summary>
    ''' The mail folder is found by climbing three levels from the test binaries. A mail counts when
    ''' its raw text contains a "To: " header with the address, so a unique address keeps other
    ''' tests' mails out of the result.
    ''' </summary>
    Private Shared Function mails_to(ByVal address As String) As List(Of String)
        Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".run", "mail", "new")
        Return Directory.GetFiles(folder).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("To: " & address)).ToList()
    End Function

    ''' <summary>
    ''' Counts trace-log rows for this user with exactly this remark. An empty remark matches only
    ''' rows whose remark is the empty string.
    ''' </summary>
    Private Shared Function trace_rows(ByVal id As String, ByVal remark As String) As Integer
        Return CInt(Db.scalar("select count(*) from E_TRACE_LOG where tl_user_id=@p0 and tl_remark=@p1", id, remark))
    End Function

    <Fact>
    Public Sub sign_in_lands_on_main_with_cookies_trace_and_last_login()
        ' A new random id on every run keeps the trace and usage counts below starting from zero.
        Dim id As String = Db.add_user("a@corp.example")
        ' Granting P001 lets main.aspx admit the user; without any function the user is sent to
        ' noright.htm, as the test below shows.
        Db.scalar("insert into e_payroll_user_function(uf_user_id, uf_fn_code) values(@p0, 'P001')", id)
        Dim site As New Site()
        Dim response As HttpResponseMessage = sign_in(site, id, "Abc123")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.Equal("/main.aspx", response.Headers.Location.ToString())
        Dim cookies As CookieCollection = site.Cookies.GetCookies(New Uri(Site.Root))
        Assert.Equal(id, cookies("user_id").Value)
        ' The site stores function_right URL-encoded, so it is decoded before comparing.
        Assert.Equal("P001", WebUtility.UrlDecode(cookies("function_right").Value))
        Assert.Equal("BJ01", cookies("PS_PAYROLL_CENTER").Value)
        ' A successful sign-in writes exactly one trace row, and that row's remark is empty.
        Assert.Equal(1, trace_rows(id, ""))
        Assert.Equal(1L, Db.scalar("select count(*) from e_user where ur_user_id=@p0 and ur_online=1 and ur_last_login_payroll_time is not null", id))

        Dim main As String = Site.body(site.get_page("main.aspx"))
        Assert.Contains(">工资查询</span>", main)
        Assert.Contains(">测试" & id & "</span>", main)
    End Sub

    <Fact>
    Public Sub sign_in_with_a_password_to_change_goes_to_change_password()
        Dim id As String = Db.add_user("b@corp.example", 1)
        ' With the need-change flag at 1, a correct password redirects to the change-password page
        ' with action=login instead of to main.aspx.
        Assert.Equal("/other/change_password.aspx?action=login", sign_in(New Site(), id, "Abc123").Headers.Location.ToString())
    End Sub

    <Fact>
    Public Sub user_without_the_function_lands_on_noright()
        Dim site As New Site()
        sign_in(site, Db.add_user("c@corp.example"), "Abc123")
        Assert.Equal("/noright.htm", site.get_page("main.aspx").Headers.Location.ToString())
    End Sub

    <Fact>
    Public Sub wrong_verify_code_is_refused_and_traced()
        Dim id As String = Db.add_user("d@corp.example")
        Dim site As New Site()
        ' Loading the image first puts a code in this browser's session, so the sign-in has
        ' something to compare the answer "-1" against.
        site.get_page("VerifyCode.aspx")
        Dim html As String = Site.body(sign_in(site, id, "Abc123", "-1"))
        Assert.Contains("alert(""验证码错误!"")", html)
        Assert.Equal(1, trace_rows(id, "Verify Code Error"))
    End Sub

    <Fact>
    Public Sub unknown_id_is_refused()
        Assert.Contains("员工工号不存在", Site.body(sign_in(New Site(), "NOBODY", "Abc123")))
    End Sub

    <Fact>
    Public Sub wrong_passwords_count_down_then_freeze_the_account()
        Dim id As String = Db.add_user("e@corp.example")
        ' The countdown is kept per account on the server: every attempt uses a new browser, and
        ' the count still falls from 9 after the first failure to 0 after the tenth.
        Assert.Contains("还有 9 次机会", Site.body(sign_in(New Site(), id, "wrong")))
        For i As Integer = 2 To 9
            sign_in(New Site(), id, "wrong")
        Next
        Assert.Contains("还有 0 次机会", Site.body(sign_in(New Site(), id, "wrong")))
        Assert.Equal(10, trace_rows(id, "Wrong Password"))

        ' After ten failures even the right password is refused, because the account is now
        ' inactive. The page names a local HR contact.
        Dim html As String = Site.body(sign_in(New Site(), id, "Abc123"))
        Assert.Contains("请联系当地HR激活账号", html)
        Assert.Contains("HR 李丽,li.li@corp.example", html)
        Assert.Equal(False, Db.scalar("select ur_active from e_user where ur_user_id=@p0", id))
        Assert.Equal(1L, Db.scalar("select count(*) from e_user_usage where us_user_id=@p0 and us_success_login=0", id))
        Assert.Equal(1, trace_rows(id, "User Inactive"))
    End Sub

    <Fact>
    Public Sub portal_sign_in_needs_the_portal_referer()
        Dim site As New Site()
        Dim form As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"txt_UserID", "E001"}})
        ' Only txt_UserID is posted, with no password, and the Referer is the portal's login page
        ' on the same host. That is enough to sign in as E001.
        Dim response As HttpResponseMessage = site.post("login.aspx", form, "http://127.0.0.1:8080/portal/login.aspx")
        Assert.Equal("/main.aspx", response.Headers.Location.ToString())
        Assert.Equal("E001", site.Cookies.GetCookies(New Uri(Site.Root))("user_id").Value)

        form = New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"txt_UserID", "E001"}})
        ' The same form with any other Referer gets no redirect at all.
        Assert.Null(New Site().post("login.aspx", form, "http://elsewhere.example/").Headers.Location)
    End Sub

    <Fact>
    Public Sub forgot_password_refuses_empty_unknown_and_no_email()
        Assert.Contains("请输入员工工号", forget(""))
        Assert.Contains("员工工号不存在", forget("NOBODY"))
        ' E003 must already be a user whose stored e-mail the site rejects.
        Assert.Contains("你的E-mail设置有问题", forget("E003"))
    End Sub

    <Fact>
    Public Sub forgot_password_mails_three_times_a_day()
        ' A random address lets mails_to see only this test's mails in the shared folder.
        Dim address As String = Guid.NewGuid().ToString("N").Substring(0, 8) & "@corp.example"
        Dim id As String = Db.add_user(address)
        For i As Integer = 1 To 3
            Assert.Contains("密码已经发到你的公司邮箱", forget(id))
        Next
        Assert.Contains("你已尝试按'忘记密码'三次", forget(id))
        Dim mails As List(Of String) = mails_to(address)
        Assert.Equal(3, mails.Count)
        Assert.Contains("From: payroll@corp.example", mails(0))
        ' The body starts after the first blank line (two LFs) that ends the headers. It is base64
        ' of UTF-8 text that carries the user's current password.
        Dim body As String = mails(0).Substring(mails(0).IndexOf(vbLf & vbLf) + 2)
        Assert.Contains("你的密码是:Abc123", Text.Encoding.UTF8.GetString(Convert.FromBase64String(body)))
    End Sub

End Class
