Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Each button calls one endpoint under the WeiXinApiUrl setting and writes the reply or the
''' exception text into the page. ListBox1 is shared state: btn_get_user_list fills it with open
''' IDs, and the send and user-info buttons loop over it, so the list must be loaded first.
''' </summary>
Public Class test2
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub

    Protected Sub btn_get_token_Click(sender As Object, e As EventArgs) Handles btn_get_token.Click
        Try
            ' The token request passes an empty query string and echoes the raw reply before
            ' parsing it.
            Dim url As String = System.Configuration.ConfigurationManager.AppSettings("WeiXinApiUrl") & "/cgi-bin/token?grant_type=client_credential&appid=YOUR_APP_ID&secret=YOUR_APP_SECRET"
            Dim query As String = ""
            Dim ret As String = comm_fun.GetDataFromUrl(url, query)
            Response.Write(ret & "<br>" & vbCrLf)

            Dim token As AccessToken
            ' Newtonsoft matches JSON names to the public fields, and any field missing from the
            ' reply keeps the empty string set by the constructor.
            token = JsonConvert.DeserializeObject(Of AccessToken)(ret)

            Response.Write(token.access_token & "<br>" & vbCrLf)
            Response.Write(token.expires_in & "<br>" & vbCrLf)

            ' Overwrites token.txt in the page's own folder with the new token.
            File.WriteAllText(Server.MapPath(".") & "\token.txt", token.access_token)
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub

    Private Sub btn_send_txt_Click(sender As Object, e As EventArgs) Handles btn_send_txt.Click
        Try
            Dim token As String
            Dim json As String
            Dim result As ActionResult
            Dim ans As String
            Dim url As String

            For Each item As ListItem In ListBox1.Items
                Dim open_id As String = item.Value
                ' A token is fetched again for every recipient in the list.
                token = GetToken()
                json = GetJasonTxt(open_id, "示例商贸公司本月将有多项优惠活动，详情请访问网站查看，谢谢！")
                url = System.Configuration.ConfigurationManager.AppSettings("WeiXinApiUrl") & "/cgi-bin/message/custom/send?access_token=" & token
                ans = GetDataFromUrl(url, json)
                result = JsonConvert.DeserializeObject(Of ActionResult)(ans)
                ' Only errcode "0" is reported as sent; any other value, including "" when the
                ' reply carries no errcode, is reported as failed.
                If result.errcode = "0" Then
                    Response.Write(open_id & "=" & ans & "=发送成功<br>" & vbCrLf)
                Else
                    Response.Write(open_id & "=" & ans & "=发送失败<br>" & vbCrLf)
                End If
            Next
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub

    Protected Sub btn_create_qrcode_Click(sender As Object, e As EventArgs) Handles btn_create_qrcode.Click
        Try
            ' Scene ids "0" and "1" produce two separate codes, shown in Image1 and Image2.
            create_qr_code(Image1, "0")
            create_qr_code(Image2, "1")
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub

    Private Sub create_qr_code(ByVal img As Image, ByVal scene_id As String)
        Dim json, ans As String
        Dim token, url As String
        Dim code As QRcodeTicket

        token = GetToken()
        json = GetJasonQRcode(scene_id)
        url = System.Configuration.ConfigurationManager.AppSettings("WeiXinApiUrl") & "/cgi-bin/qrcode/create?access_token=" & token

        ans = GetDataFromUrl(url, json)
        code = JsonConvert.DeserializeObject(Of QRcodeTicket)(ans)

        ' The ticket is URL-encoded so it survives as a query-string value.
        img.ImageUrl = "https://mp.weixin.qq.com/cgi-bin/showqrcode?ticket=" & HttpUtility.UrlEncode(code.ticket)
    End Sub


    ''' <summary>
    ''' Mirrors the reply's nesting of data.openid. The instances created up front let the loop
    ''' simply add nothing when the reply has no data.
    ''' </summary>
    Private Class OpenList
        Public total As String
        Public count As String
        Public data As OpenIdData = New OpenIdData
        Public next_openid As String
    End Class
    Private Class OpenIdData
        Public openid As List(Of String) = New List(Of String)
    End Class

    Protected Sub btn_get_user_list_Click(sender As Object, e As EventArgs) Handles btn_get_user_list.Click
        Try
            Dim token As String = GetToken()
            Dim url As String = System.Configuration.ConfigurationManager.AppSettings("WeiXinApiUrl") & "/cgi-bin/user/get?access_token=" & token
            Dim query As String = ""
            Dim ret As String = GetDataFromUrl(url, query)
            Dim openlist As OpenList
            openlist = JsonConvert.DeserializeObject(Of OpenList)(ret)

            Response.Write("total=" & openlist.total & "<br>" & vbCrLf)
            Response.Write("count=" & openlist.count & "<br>" & vbCrLf)
            Response.Write("next_openid=" & openlist.next_openid & "<br><br>" & vbCrLf)

            ' Clearing first means the list holds only the IDs from this reply.
            ListBox1.Items.Clear()
            For Each item As String In openlist.data.openid
                ListBox1.Items.Add(item)
            Next

        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub

    Protected Sub btn_get_user_info_Click(sender As Object, e As EventArgs) Handles btn_get_user_info.Click
        Try
            list_user_info.Items.Clear()
            For Each item As ListItem In ListBox1.Items
                Dim open_id As String = item.Value
                Dim token As String = GetToken()
                ' The open ID is placed straight into the query string.
                Dim url As String = System.Configuration.ConfigurationManager.AppSettings("WeiXinApiUrl") & "/cgi-bin/user/info?access_token=" & token & "&openid=" & open_id & "&lang=zh_CN"
                Dim query As String = ""
                Dim ret As String = GetDataFromUrl(url, query)
                Dim info As UserInfo
                info = JsonConvert.DeserializeObject(Of UserInfo)(ret)
                info.subscribe_time_format = Format(UnixTimeToTime(info.subscribe_time), "yyyy-MM-dd HH:mm:ss")
                ' Users whose subscribe is not "1" are skipped.
                If info.subscribe = "1" Then
                    list_user_info.Items.Add(info.openid & " = " & info.nickname & " = " & info.sex & " = " & info.subscribe_time_format)
                End If
            Next
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub

    Private Function GetMenuJson() As String
        Dim jsonfile As String
        Dim ans As String
        ' The menu JSON comes from menu.txt beside the page. Only Environment.NewLine sequences
        ' are removed, so any lone line feed stays in the text.
        jsonfile = Server.MapPath(".") & "\menu.txt"
        ans = File.ReadAllText(jsonfile)
        ans = ans.Replace(Environment.NewLine, "")
        Return ans
    End Function


    Protected Sub btn_create_menu_Click(sender As Object, e As EventArgs) Handles btn_create_menu.Click
        Try
            Dim token As String = GetToken()
            Dim json As String = GetMenuJson()
            Dim url As String = System.Configuration.ConfigurationManager.AppSettings("WeiXinApiUrl") & "/cgi-bin/menu/create?access_token=" & token
            Dim ans As String = GetDataFromUrl(url, json)
            Dim result As ActionResult = JsonConvert.DeserializeObject(Of ActionResult)(ans)
            ' Same success rule as sending: only errcode "0" counts.
            If result.errcode = "0" Then
                Response.Write(ans & "=创建菜单成功<br>" & vbCrLf)
            Else
                Response.Write(ans & "=创建菜单失败<br>" & vbCrLf)
            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub


End Class
