Imports System.Web
Imports System.Web.Security.FormsAuthentication
Imports WeiXin.comm_fun
Imports WeiXin.Cookies
Imports System.Security.Cryptography
Imports System.Text
Imports System.Drawing
Imports System.Data.SqlClient
Imports Password_Encrypt_ASC.Password_Encrypt_ASC
Imports System.Configuration
Imports Newtonsoft.Json

''' <summary>
''' Authenticates an employee ID either from the page's own form (ID, password, verification code)
''' or from a user ID posted by a configured referring page, and records every attempt in a trace
''' log. Page_Load opens the shared connection Gobj_cn, which RedirectLogin and the forgot-password
''' handler reuse and Page_Unload closes. On success RedirectLogin writes user, system and mail
''' settings into cookies, stores the comma-joined function rights, issues the forms-authentication
''' ticket and redirects based on the query string or the password's age. Failed passwords are
''' counted from the trace log, and reaching ten makes the submit handler call an account-status
''' procedure.
''' </summary>
Public Class login
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Opened in Page_Load on every request and closed in Page_Unload; RedirectLogin and the
    ''' forgot-password handler run their queries on it, so it must be open before either of them
    ''' runs.
    ''' </summary>
    Public Gobj_cn As SqlConnection

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' The connection is opened before the postback check so that the referer login below
            ' and the later event handlers find it already open.
            Gobj_cn = get_cn()
            Gobj_cn.Open()
            If Not IsPostBack Then

                Dim browserCapabilities As HttpBrowserCapabilities
                browserCapabilities = Request.Browser
                ' Non-IE browsers only get a warning here and the page still renders, unlike the
                ' submit handler, which stops for them.
                If browserCapabilities.Browser.ToUpper.Equals("IE") Or _
                   browserCapabilities.Browser.ToUpper.Equals("INTERNETEXPLORER") Then
                Else
                    mesbox(Me, "Please use IE browser\n(请使用IE浏览器)")
                End If

                ' Session.Timeout is in minutes, so a session expires after 20 idle minutes.
                Session.Timeout = 20

                ' Returning the result of the client-side check() lets it cancel the postback by
                ' returning false.
                btn_submit.Attributes.Item("onclick") = "javascript:return check();"

                ' Pressing Enter in either box clicks the submit button through script, so the
                ' verification-code check in btn_submit_Click still runs.
                txt_ID.Attributes.Add("onkeydown", "if(event.keyCode==13){ event.keyCode=9; document.getElementById('btn_submit').click();}")
                txt_pwd.Attributes.Add("onkeydown", "if(event.keyCode==13){ event.keyCode=9; document.getElementById('btn_submit').click();}")
            End If
            ' Both settings must exist, because a missing one makes ToLower below throw and the
            ' outer Catch reports it. The referer must equal one of them exactly after trimming
            ' and lower-casing, so any added query string or path means no match.
            Dim url As String = ConfigurationManager.AppSettings("App_LoginURL")
            Dim ip As String = ConfigurationManager.AppSettings("App_LoginIP")
            If Not Request.ServerVariables("HTTP_REFERER") Is Nothing Then
                Dim referer As String = Request.ServerVariables("HTTP_REFERER").Trim().ToLower()
                If Not referer.Equals("") Then

                    If referer = url.ToLower() OrElse referer = ip.ToLower() Then

                        ' This runs on GETs and postbacks alike. The first form field named
                        ' txt_UserID is passed to RedirectLogin as an external login, and Exit Sub
                        ' ends Page_Load. An empty posted value falls back to txt_ID inside
                        ' RedirectLogin.
                        For index As Integer = 0 To Request.Form.Keys.Count - 1
                            If Request.Form.Keys.Item(index) = "txt_UserID" Then
                                RedirectLogin(Request.Form.Item(index))
                                Exit Sub
                            End If
                        Next index
                    End If

                End If

            End If
        Catch ex As Exception
            ' Any failure, including a failed open, writes the exception text into the response
            ' before the alert is shown.
            Response.Write(ex.ToString)
            mesbox(Me, "操作失败,请抓取页面与管理员联系!")
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the page's own submit (UserID empty) and the referer login (UserID posted). It
    ''' needs Gobj_cn open and ends in a redirect on success; each failure path logs through action
    ''' and shows an alert instead.
    ''' </summary>
    Private Sub RedirectLogin(ByVal UserID As String)

        Try
            Dim LoginUserID As String '用户工号

            If UserID.Equals("") Then
                LoginUserID = Me.txt_ID.Text.Trim
            Else
                LoginUserID = UserID
            End If

            If LoginUserID = "" Then
                mesbox(Me, "请填写工号!")
                Exit Sub
            End If


            ' One round trip returns three result sets: the user row (table 0), a wx_system row
            ' (table 1) and an e_system row (table 2). The success path reads row 0 of tables 1
            ' and 2, so both tables need at least one row.
            Dim sb As New System.Text.StringBuilder(256)
            sb.Append("select * from wx_user where ur_user_id=@ur_user_id")
            sb.Append(";select * from wx_system")
            sb.Append(";select * from e_system")
            Dim cmd As SqlCommand
            Dim par As List(Of SqlParameter) = New List(Of SqlParameter)()
            par.Add(New SqlParameter("@ur_user_id", LoginUserID))
            Dim ds As DataSet = GetDataSet(sb.ToString, Gobj_cn, par)
            Dim dt_user As DataTable = ds.Tables(0)

            ' 没有找到用户
            If dt_user.Rows.Count = 0 Then
                action("LOGIN", False, "User Not Found", Gobj_cn)
                mesbox(Me, "登陆失败,员工工号不存在!")
                Exit Sub
            End If
            Dim dr_user As DataRow = dt_user.Rows(0)
            '被冻结的 非活跃员工
            If dr_user("ur_active") = False Then

                ' For an inactive account the message lists the contact and email of the parent of
                ' the user's centre, found through the nested select. If no parent is found, the
                ' message ends with an empty contact.
                Dim U_center As String = dr_user("ur_center")
                Dim sql_HR As String = "select ce_contact,ce_email from e_center where ce_code=" & _
                              "(select ce_upper_level_center_code from e_center where ce_code=@ce_code)"
                Dim par_HR As New List(Of SqlParameter)
                par_HR.Add(New SqlParameter("@ce_code", U_center))
                Dim dt_HR As DataTable = GetDatatable(sql_HR, Gobj_cn, par_HR)
                Dim HR_Email As String = ""
                If dt_HR.Rows.Count > 0 Then
                    Dim dr_HR As DataRow = dt_HR.Rows(0)
                    HR_Email = dr_HR("ce_contact").ToString + "," + dr_HR("ce_email").ToString
                End If
                Dim str_msg As String = "登录密码错误超过10次或者帐号未激活。\n请联系当地HR激活账号:\n" + HR_Email
                ' A usage row with success 0, a blank password and zero duration records the
                ' blocked attempt with the client address; the trace log entry follows it.
                Dim usage_param As New List(Of SqlParameter)
                usage_param.Add(New SqlParameter("@us_user_id", LoginUserID))
                usage_param.Add(New SqlParameter("@us_password", ""))
                usage_param.Add(New SqlParameter("@us_success_login", 0))
                usage_param.Add(New SqlParameter("@us_access_date", DateTime.Now))
                usage_param.Add(New SqlParameter("@us_access_duration", 0))
                usage_param.Add(New SqlParameter("@us_access_ip", Request.ServerVariables("REMOTE_ADDR")))
                Dim sql_usage As String = "insert into e_user_usage(us_user_id,us_password,us_success_login,us_access_date,us_access_duration,us_access_ip) values(@us_user_id,@us_password,@us_success_login,@us_access_date,@us_access_duration,@us_access_ip)"
                Dim cmd_usage As New SqlCommand(sql_usage, Gobj_cn)
                For Each par_temp As SqlParameter In usage_param
                    cmd_usage.Parameters.Add(par_temp)
                Next
                cmd_usage.ExecuteNonQuery()
                action("LOGIN", False, "User Inactive", Gobj_cn)
                mesbox(Me, str_msg)
                Exit Sub
            End If

            '本页登录或用户密码不为空时验证 - 手机登录不验证密码
            If UserID.Equals("") OrElse txt_pwd.Text.Trim <> "" Then
                ' Entered only when the page's own form is used or a password was typed. The
                ' stored value is run through get_password_ASC and compared with the trimmed
                ' input; a stored value that get_password_ASC cannot process ends the login with
                ' an alert.
                Dim objP As New Password_Encrypt_ASC.Password_Encrypt_ASC
                Dim confirm_ASCII As String = ""
                Try
                    confirm_ASCII = objP.get_password_ASC(Trim(convert_string(dr_user("ur_password"))))
                Catch ex_encrpt_password As Exception
                    mesbox(Me, "您的密码有问题，请联系系统管理员重置您的密码，您的邮箱将会收到邮件通知。")
                    Exit Sub
                End Try
                '验证密码错误计数
                If confirm_ASCII <> txt_pwd.Text.Trim Then
                    ' The failure is logged before counting, so the count read next already
                    ' includes this attempt. Example: the fourth wrong password today gives times
                    ' 4 and left_times 6, while a count of 12 is capped at 10 and gives 0.
                    action("LOGIN", False, "Wrong Password", Gobj_cn)
                    Dim times As Integer = get_login_pwd_error_times(Gobj_cn)
                    If times > 10 Then
                        times = 10
                    End If
                    Dim left_times As Integer = 10 - times
                    Dim str_msg As String = "您的登录密码输入错误，还有 " & left_times & " 次机会。" & _
                        "\n如果你忘记密码, 请点击 '忘记密码' 并通过邮箱取回密码。" & _
                        "\n如仍不能登录系统， 请联系人事部门同事。"

                    mesbox(Me, str_msg)
                    Exit Sub
                End If
            End If
            ' From here on the user counts as logged in, and a success entry is written before the
            ' cookies and redirects.
            action("LOGIN", True, "", Gobj_cn)

            user_id = convert_string(dr_user("ur_user_id"))
            user_name = convert_string(dr_user("ur_name"))

            ' Cookie values are URL-encoded, and the payroll centre is also upper-cased.
            Response.Cookies("PS_PAYROLL_CENTER").Value = Server.UrlEncode(UCase(convert_string(dr_user("UR_PAYROLL_CENTER"))))

            Dim dr As DataRow = ds.Tables(1).Rows(0)
            Response.Cookies("ps_sys_payroll_status").Value = Server.UrlEncode(convert_string(dr("sys_payroll_status")))
            Response.Cookies("sys_administrator").Value = Server.UrlEncode(convert_string(dr("sys_administrator")))
            Response.Cookies("sys_contact_email").Value = Server.UrlEncode(convert_string(dr("sys_contact_email")))
            Response.Cookies("ps_export_path").Value = Server.UrlEncode(convert_string(dr("sys_export_path")))
            Response.Cookies("ps_import_path").Value = Server.UrlEncode(convert_string(dr("sys_import_path")))

            Dim dr_mail As DataRow = ds.Tables(2).Rows(0)
            Response.Cookies("SY_SMTP").Value = Server.UrlEncode(convert_string(dr_mail("SY_SMTP")))
            Response.Cookies("SY_SEND_MAIL_USER_EMAIL").Value = Server.UrlEncode(convert_string(dr_mail("SY_SEND_MAIL_USER_EMAIL")))

            Dim dt_fun As DataTable
            Dim sql_fun_right As String = "select fn_group,fn_code,(fn_code+' '+fn_desc) as fn_desc,fn_file_location from e_payroll_function" & _
            " where fn_group<>'A' and fn_code in (select distinct uf_fn_code from e_payroll_user_function where uf_user_id=@uf_user_id)"
            Dim par_fun As New List(Of SqlParameter)
            par_fun.Add(New SqlParameter("@uf_user_id", LoginUserID))

            dt_fun = GetDatatable(sql_fun_right, Gobj_cn, par_fun)
            Dim temp_fn_code As String = ""
            ' Builds a comma list of the granted function codes, excluding group A. Example: codes
            ' P01 and P02 give "P01,P02," and the trailing comma is cut to leave "P01,P02"; with
            ' no codes the result is an empty string.
            For Each row_fun As DataRow In dt_fun.Rows
                temp_fn_code = temp_fn_code & row_fun("fn_code").ToString & ","
            Next
            If temp_fn_code = "" Then
                function_right = ""
            Else
                function_right = temp_fn_code.Substring(0, temp_fn_code.Length - 1)
            End If
            ' Passing False issues a non-persistent forms-authentication cookie for the ID; the
            ' update and redirects below come after it.
            RedirectFromLoginPage(LoginUserID, False)

            '更新最后登入的时间
            Dim update_time As String = "update e_user set ur_last_login_payroll_time=getdate(),ur_online=1 where ur_user_id=@ur_user_id"

            ' Records the login time and sets ur_online to 1 in e_user, which is a different table
            ' from the wx_user table the login was checked against.
            cmd = New SqlCommand(update_time, Gobj_cn)
            cmd.Parameters.AddWithValue("@ur_user_id", LoginUserID)
            cmd.ExecuteNonQuery()

            ' The query-string keys are checked in the order key, key_apply_history, key_assess,
            ' skey. The first one present decides the target, and its value is re-encoded before
            ' it is passed on.
            Dim str_key As String = Request.QueryString("key")
            If Not IsNothing(str_key) Then
                Response.Redirect("hr/hr_view_detail.aspx?key=" & HttpUtility.UrlEncode(str_key))
                Exit Sub
            End If

            Dim str_key_apply_history As String = Request.QueryString("key_apply_history")
            If Not IsNothing(str_key_apply_history) Then
                Response.Redirect("hr/hr_apply_history.aspx?key_apply_history=" & HttpUtility.UrlEncode(str_key_apply_history))
                Exit Sub
            End If

            Dim str_key_assess As String = Request.QueryString("key_assess")
            If Not IsNothing(str_key_assess) Then
                Response.Redirect("probation_assess/assess_recording_detail.aspx?key_assess=" & HttpUtility.UrlEncode(str_key_assess))
                Exit Sub
            End If

            Dim str_Skey As String = Request.QueryString("skey")
            If Not IsNothing(str_Skey) Then
                ' For skey, this second call uses a persistent cookie and leaves the target to
                ' forms authentication's return or default URL.
                RedirectFromLoginPage(LoginUserID, True)
                Exit Sub
            End If

            '密码超过有效期未更新或需要重置时,系统强制用户更新
            Dim pw_update_time As Date = IIf(convert_date(dr_user("UR_PASSWORD_LAST_UPDATE"), "", DateType.IsOnlyDateTimeType) = "", "1990-1-1", convert_date(dr_user("UR_PASSWORD_LAST_UPDATE"), "", DateType.IsOnlyDateTimeType))
            ' A blank last-update date is treated as 1990-01-01, and a set ur_need_change_password
            ' flag forces the change regardless of date.
            Dim pw_change_reset As Boolean = convert_to_zero(convert_string(dr_user("ur_need_change_password")))
            Dim pw_period As Integer = convert_to_zero(convert_string(dr_mail("sy_password_period")))

            IsPasswordOverdue = False
            ' Example: with sy_password_period 90 and a password last changed 100 days ago, the
            ' date plus 90 days falls before Now, so the user goes to the change-password page. A
            ' period of 0 makes any past update overdue.
            If DateAdd(DateInterval.Day, pw_period, pw_update_time) < Now Or pw_change_reset = True Then
                IsPasswordOverdue = True
                Response.Redirect("other/change_password.aspx?action=login")
            Else
                IsPasswordOverdue = False
                Response.Redirect("main.aspx")
            End If
        Catch ex As Exception
            ' Any exception on this path, such as a missing system row, writes its text into the
            ' response before the alert.
            Response.Write(ex.ToString)
            mesbox(Me, "操作失败,请抓取页面与管理员联系!")
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connection opened in Page_Load; the empty Catch hides errors such as the field
    ''' being Nothing when get_cn failed.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        Try
            Gobj_cn.Close()
            Gobj_cn.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' On a postback Page_Load has already run, and may already have completed a referer login,
    ''' before this handler is reached.
    ''' </summary>
    Private Sub btn_submit_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btn_submit.Click
        Dim cn As SqlConnection = Nothing
        Try

            ' A wrong verification code is rejected before any password check. Non-IE browsers are
            ' turned away without a log entry, while IE users get a "Verify Code Error" entry
            ' written on a short-lived connection.
            If Not check_code() = True Then
                Dim browserCapabilities As HttpBrowserCapabilities
                browserCapabilities = Request.Browser
                If browserCapabilities.Browser.ToUpper.Equals("IE") Or _
                   browserCapabilities.Browser.ToUpper.Equals("INTERNETEXPLORER") Then
                Else
                    mesbox(Me, "Please use IE browser\n(请使用IE浏览器)")
                    Exit Sub
                End If
                cn = get_cn()
                cn.Open()

                action("LOGIN", False, "Verify Code Error", cn)

                cn.Close()
                cn.Dispose()
                mesbox(Me, "验证码错误!")
                Exit Sub
            End If
            cn = get_cn()
            cn.Open()

            ' Ten or more counted failures call pr_user_active_edit for the typed ID before the
            ' login attempt, and its result is not examined. RedirectLogin then re-reads the user
            ' row.
            Dim times As Integer = get_login_pwd_error_times(cn)
            If times >= 10 Then
                change_active(cn)
            End If

            cn.Close()
            cn.Dispose()

            ' An empty UserID makes RedirectLogin read txt_ID and always check the password. It
            ' runs on Gobj_cn, not on the local connection closed just above.
            RedirectLogin("")

        Catch ex As Exception
            Response.Write(ex.ToString)
        Finally
            CloseConnection(cn)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the ID, logs a FORGET PWD entry and mails the user's address, from the system
    ''' sender address, a body built from the name, the stored password passed through
    ''' get_password_ASC and a timestamp.
    ''' </summary>
    Private Sub btn_forget_pwd_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btn_forget_pwd.Click
        Try
            If txt_ID.Text = "" Then
                mesbox(Me, "请输入员工工号")
                Exit Sub
            End If

            Dim ds As DataSet
            Dim dt_user, dt As DataTable
            Dim active As Integer
            Dim sql As String
            Dim par As List(Of SqlParameter)
            Dim dr_user, dr As DataRow
            Dim str_userName, str_pwd, str_userEmail, str_adminEmail, str_content, str_msg As String
            sql = "select ur_active,ur_name,ur_password,ur_email from e_user where ur_user_id=@ur_user_id;select sy_password_period,sy_smtp,sy_send_mail_user_email from e_system"
            par = New List(Of SqlParameter)
            par.Add(New SqlParameter("@ur_user_id", txt_ID.Text.Trim))
            ds = GetDataSet(sql, Gobj_cn, par)
            dt_user = ds.Tables(0)
            dt = ds.Tables(1)
            If dt_user.Rows.Count() = 0 Then
                mesbox(Me, "员工工号不存在!")
                Exit Sub
            End If

            dr_user = dt_user.Rows(0)
            '提取员工信息
            str_userName = convert_string(dr_user("ur_name"))
            str_pwd = convert_string(dr_user("ur_password"))
            str_userEmail = convert_string(dr_user("ur_email"))
            active = dr_user("ur_active")

            ' Without an email address, a failure entry is logged on a fresh connection that is
            ' assigned to Gobj_cn, replacing the one opened in Page_Load.
            If Trim(str_userEmail) = "" Then
                Gobj_cn = get_cn()
                Gobj_cn.Open()
                str_msg = "你的E-mail设置有问题,请联系系统管理员!"
                action("FORGET PWD", False, str_msg, Gobj_cn)
                Gobj_cn.Close()
                Gobj_cn.Dispose()

                mesbox(Me, str_msg)
                Exit Sub
            End If

            Gobj_cn = get_cn()
            Gobj_cn.Open()
            ' action returns the stored procedure's @result, and the value "1" stops the request
            ' with the three-tries message and no mail.
            Dim times As String = action("FORGET PWD", True, "", Gobj_cn)
            Gobj_cn.Close()
            Gobj_cn.Dispose()

            If times = "1" Then
                mesbox(Me, "你已尝试按'忘记密码'三次，如果还是不能收到邮件，请发邮件到itsupport@helpdesk.example")
                Exit Sub
            End If

            ' This needs at least one e_system row, whose sender address is used as the From
            ' address of the mail.
            dr = dt.Rows(0)
            str_adminEmail = convert_string(dr("sy_send_mail_user_email"))

            Dim objP As New Password_Encrypt_ASC.Password_Encrypt_ASC
            '拼接邮件内容
            str_content = "Dear," & Trim(str_userName) & vbCrLf & vbLf & vbCr & Space(2) & _
            "你的密码是:" & objP.get_password_ASC(Trim(str_pwd)) & vbCrLf & vbLf & vbCrLf & vbLf & "Best regards," & vbLf & "Northwind Company" _
            & vbCr & Format(Date.Now, "yyyy-MM-dd HH:mm")

            SendMailHtml(str_adminEmail, str_userEmail, "您在人事管理系统中的密码", str_content)
            mesbox(Me, "密码已经发到你的公司邮箱,请查收.")
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Counts failed LOGIN entries for the typed ID, ignoring inactive and wrong-code entries, from
    ''' the later of today's midnight and ur_last_active_date. Example: last active today at 09:30
    ''' counts from 09:30, while last active yesterday, never, or an unknown ID counts from 00:00
    ''' today.
    ''' </summary>
    Private Function get_login_pwd_error_times(ByVal cn As SqlConnection) As Integer
        Dim par As New List(Of SqlParameter)
        par.Add(New SqlParameter("@ur_user_id", txt_ID.Text))
        Dim sql_user As String = "select ur_last_active_date from e_user where ur_user_id=@ur_user_id"
        Dim dt_user As DataTable = GetDatatable(sql_user, cn, par)
        Dim lastActiveDate As String = ""
        If dt_user.Rows.Count > 0 Then
            lastActiveDate = convert_string(dt_user.Rows(0)("UR_LAST_ACTIVE_DATE"))
        End If
        Dim todayDate As String = Format(Now, "yyyy-MM-dd 00:00:00")
        Dim sql As String = ""
        If lastActiveDate = "" Then
            sql = "select count(*) as login_count from E_TRACE_LOG where tl_user_id=@user_id and tl_function='LOGIN' and tl_success=0 and tl_create_date>=@today_date and tl_remark not in ('User Inactive','Verify Code Error')"
        Else
            Dim date_lastActiveDate As Date = lastActiveDate
            ' Both sides are formatted as yyyy-MM-dd 00:00:00, so this string comparison orders by
            ' day.
            If Format(date_lastActiveDate, "yyyy-MM-dd 00:00:00") < todayDate Then
                sql = "select count(*) as login_count from E_TRACE_LOG where tl_user_id=@user_id and tl_function='LOGIN' and tl_success=0 and tl_create_date>=@today_date and tl_remark not in ('User Inactive','Verify Code Error')"
            Else
                sql = "select count(*) as login_count from E_TRACE_LOG left join e_user on tl_user_id=ur_user_id where tl_user_id=@user_id and tl_function='LOGIN' and tl_success=0 and tl_create_date>=UR_LAST_ACTIVE_DATE and tl_remark not in ('User Inactive','Verify Code Error')"
            End If
        End If
        Dim par2 As New List(Of SqlParameter)
        par2.Add(New SqlParameter("@user_id", txt_ID.Text))
        par2.Add(New SqlParameter("@today_date", todayDate))
        Dim dt_log As DataTable = GetDatatable(sql, cn, par2)
        ' count(*) always returns exactly one row, and the value is converted implicitly to
        ' Integer.
        Return dt_log.Rows(0)("login_count")

    End Function
    Private Function change_active(ByVal cn As SqlConnection) As String

        Dim result As String
        Dim cmd As New SqlCommand("pr_user_active_edit", cn)
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ur_user_id", SqlDbType.VarChar).Value = txt_ID.Text.Trim
        cmd.Parameters.Add("@result", SqlDbType.VarChar, 6).Direction = ParameterDirection.Output
        cmd.ExecuteNonQuery()
        result = CType(cmd.Parameters("@result").Value, String)
        Return result
    End Function

    Private Function action(ByVal str_type As String, ByVal bln_success As Boolean, ByVal str_remark As String, ByVal cn As SqlConnection) As String

        Dim result As String
        Dim int_success As Integer = 0
        Dim str_ip As String = Request.ServerVariables("REMOTE_ADDR")
        Dim cmd As New SqlCommand("pr_trace_log_add", cn)
        Dim begin_time, end_time As Date
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@TL_FUNCTION", SqlDbType.VarChar).Value = str_type
        cmd.Parameters.Add("@TL_USER_ID", SqlDbType.VarChar).Value = txt_ID.Text.Trim
        cmd.Parameters.Add("@TL_IP", SqlDbType.VarChar).Value = str_ip
        If bln_success Then
            int_success = 1
        End If
        cmd.Parameters.Add("@TL_SUCCESS", SqlDbType.VarChar).Value = int_success
        cmd.Parameters.Add("@TL_REMARK", SqlDbType.VarChar).Value = str_remark

        ' The range is built by formatting today's date in the current culture and parsing it
        ' back, running from 00:00:00 to 23:59:59.
        begin_time = CType(DateTime.Now.ToShortDateString & " 00:00:00", Date)
        end_time = CType(DateTime.Now.ToShortDateString & " 23:59:59", Date)
        cmd.Parameters.Add("@begin_time", SqlDbType.SmallDateTime).Value = begin_time
        cmd.Parameters.Add("@end_time", SqlDbType.SmallDateTime).Value = end_time

        cmd.Parameters.Add("@result", SqlDbType.VarChar, 6).Direction = ParameterDirection.Output
        cmd.ExecuteNonQuery()
        result = CType(cmd.Parameters("@result").Value, String)
        Return result
    End Function

    ''' <summary>
    ''' Returns True when the typed ID has at least one row in E_PAYROLL_USER_FUNCTION. On an
    ''' exception it writes the error and returns the Boolean default, False.
    ''' </summary>
    Private Function check_function(ByVal cn As SqlConnection) As Boolean

        Try
            Dim dt As DataTable
            Dim fun_count As Integer

            Dim par As New List(Of SqlParameter)
            par.Add(New SqlParameter("@user_id", txt_ID.Text))
            Dim sql As String = "select count(*) as fun_count from E_PAYROLL_USER_FUNCTION where uf_user_id=@user_id"
            dt = GetDatatable(sql, cn, par)
            fun_count = dt.Rows(0)("fun_count")

            If fun_count = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Compares the typed verification code with Session("VerifyChar") and returns True only when
    ''' they are equal.
    ''' </summary>
    Function check_code() As Boolean
        Dim str_temp As String
        str_temp = Session("VerifyChar")
        check_code = False
        If Me.txt_verify_code.Text <> str_temp Then
            check_code = False
        Else
            check_code = True
        End If
    End Function
End Class
