Imports System
Imports System.Web
Imports System.Web.Security
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.SqlClient
''' <summary>
''' quavoVia 的摘要说明
''' </summary>
Public Class quavoVia
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every request is logged to a timestamped file under the Log folder: the method, then the
    ''' POST body or any exception; the Finally block writes it whether or not handling succeeded.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim str As New StringBuilder(1024)

        Try
            str.AppendLine(Request.HttpMethod.ToLower())
            ' A POST carries a message and is answered only after the query-string signature
            ' checks out; a GET with a signature is the endpoint verification handshake; other
            ' GETs get an empty response.
            If Request.HttpMethod.ToLower() = "post" Then
                'post请求

                Dim str_post As String = GetPostData()
                str.AppendLine(str_post)
                If CheckSignature() Then
                    reply(str_post)
                Else
                    ' A POST whose signature fails gets the text error instead of any reply XML.
                    Response.Write("error")
                End If
            ElseIf Not Request.QueryString("signature") Is Nothing Then
                'get请求，表明要开始验证。
                Verify()
            End If
        Catch ex As Exception
            str.AppendLine(ex.ToString())
        Finally
            File.WriteAllText(Server.MapPath(".") & "\Log\Log_" & Format(Now, "yyyyMMdd_HHmmss_fff") & ".txt", str.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Parses the posted XML and dispatches on message type, which is lowercased first; the event
    ''' checks are independent Ifs with exact, case-sensitive comparisons, so EventKey "register" or
    ''' "findcenter" is acted on whatever EventType came with it.
    ''' </summary>
    Private Sub reply(ByVal str_post As String)

        Dim request As RequestXML = New RequestXML(str_post)
        Select Case request.MsgType.ToLower()
            Case "text"
                reply_text(request)
            Case "event"
                If request.EventType = "subscribe" Then
                    reply_subscribe(request)
                End If
                If request.EventType = "scan" Then
                    reply_scan(request)
                End If
                If request.EventType = "location" Then
                    save_gps_data(request)
                End If
                If request.EventKey = "register" Then
                    reply_register(request)
                End If
                If request.EventKey = "findcenter" Then
                    reply_near_center(request)
                End If

            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Builds a text reply in which the sender of the incoming message becomes ToUserName and the
    ''' receiving account becomes FromUserName.
    ''' </summary>
    Private Sub send_text(ByVal request_xml As RequestXML, ByVal msg As String)
        Dim str As New StringBuilder(1024)

        str.Append("<xml>")
        str.Append("<ToUserName><![CDATA[" & request_xml.FromUserName & "]]></ToUserName>")
        str.Append("<FromUserName><![CDATA[" & request_xml.ToUserName & "]]></FromUserName>")
        str.Append("<CreateTime>" & comm_fun.ConvertDateTimeInt(System.DateTime.Now).ToString() & "</CreateTime>")
        str.Append("<MsgType><![CDATA[text]]></MsgType>")
        str.Append("<Content><![CDATA[" & msg & "]]></Content>")
        str.Append("<FuncFlag>1</FuncFlag>")
        str.Append("</xml>")

        ' A failed log write is swallowed so the reply below is still sent.
        Try
            File.WriteAllText(Server.MapPath(".") & "\Log\Log_" & Format(Now, "yyyyMMdd_HHmmss_fff") & "_reply.txt", str.ToString())
        Catch ex As Exception

        End Try

        Response.Write(str.ToString())

    End Sub

    Private Sub reply_text(ByVal request_xml As RequestXML)

        ' Every text message gets this same fixed reply; the incoming content is not inspected.
        Dim msg As String = "尊敬的客户，您的维修单号(AP123456)已完成，请及时取机。"
        send_text(request_xml, msg)
    End Sub

    Private Sub reply_subscribe(ByVal request_xml As RequestXML)


        Response.Write(GetWelcomeXml(request_xml))

    End Sub

    Private Sub reply_scan(ByVal request_xml As RequestXML)


        ' Scan events get the same welcome articles as subscribe events.
        Response.Write(GetWelcomeXml(request_xml))

    End Sub

    Private Sub reply_register(ByVal request_xml As RequestXML)

        Response.Write(GetRegisterXml(request_xml))

    End Sub

    Private Sub save_gps_data(ByVal request_xml As RequestXML)

        ' Stores the reported coordinates keyed by the sender, the same key reply_near_center
        ' passes to GPS.find; nothing is written to the response.
        GPS.save(request_xml.FromUserName, request_xml.Location_X, request_xml.Location_Y)

        File.WriteAllText(Server.MapPath(".") & "\Log\Log_" & Format(Now, "yyyyMMdd_HHmmss_fff") & "_gps.txt", request_xml.FromUserName)

    End Sub

    ''' <summary>
    ''' Finds the stored point for the sender, reloads the center list, picks the nearest center and
    ''' replies with two news articles that both open a driving-direction map link from the user to
    ''' that center.
    ''' </summary>
    Private Sub reply_near_center(ByVal request_xml As RequestXML)

        Dim user_point As GPSpoint = GPS.find(request_xml.FromUserName)

        CheckData()

        ' Reads the table that CheckData has just stored under the center cache key.
        Dim t As DataTable = CType(System.Web.HttpContext.Current.Cache("center"), DataTable)

        Dim dist As Decimal = 100000000
        Dim dr_near As DataRow = Nothing
        ' Linear scan keeping the smallest squared distance; the strict < keeps the first of
        ' equally near centers, and the starting bound of 100000000 exceeds any squared degree
        ' difference of real coordinates, at most 180² + 360² = 162000.
        For Each dr As DataRow In t.Rows
            Dim tmp_dist As Decimal = get_distance(user_point.lat, user_point.lng, dr("CE_GPS_LAT").ToString(), dr("CE_GPS_LNG").ToString())
            If tmp_dist < dist Then
                dist = tmp_dist
                dr_near = dr

            End If

        Next

        ' Values come from the chosen row; the description is reused for the map destination name
        ' and for the second article.
        Dim lat As String = dr_near("CE_GPS_LAT").ToString()
        Dim lng As String = dr_near("CE_GPS_LNG").ToString()
        Dim title As String = dr_near("ce_desc").ToString()
        Dim city As String = dr_near("city").ToString()


        '地图链接
        Dim map_url As New StringBuilder(512)
        map_url.Append("http://api.map.baidu.com/direction?origin=latlng:")
        ' The origin is the user's point, with latitude and longitude joined by an encoded comma
        ' and followed by an encoded bar and a fixed encoded name.
        map_url.Append(user_point.lat).Append("%2c").Append(user_point.lng).Append("%7c").Append("name:%e6%88%91%e7%9a%84%e4%bd%8d%e7%bd%ae")
        map_url.Append("&destination=latlng:")
        ' Center title and city pass through UrlEncode so their characters are percent-encoded
        ' inside the query string.
        map_url.Append(lat).Append("%2c").Append(lng).Append("%7c").Append("name:").Append(System.Web.HttpUtility.UrlEncode(title))
        map_url.Append("&mode=driving&region=").Append(System.Web.HttpUtility.UrlEncode(city)).Append("&output=html")


        Dim str As New StringBuilder(1024)
        str.Append("<xml>")
        str.Append("<ToUserName><![CDATA[" & request_xml.FromUserName & "]]></ToUserName>")
        str.Append("<FromUserName><![CDATA[" & request_xml.ToUserName & "]]></FromUserName>")
        str.Append("<CreateTime>" & comm_fun.ConvertDateTimeInt(System.DateTime.Now).ToString() & "</CreateTime>")
        str.Append("<MsgType><![CDATA[news]]></MsgType>")
        ' ArticleCount must equal the number of item elements that follow, two here.
        str.Append("<ArticleCount>2</ArticleCount>")
        str.Append("<Articles>")

        str.Append("<item>")
        str.Append("<Title><![CDATA[为您找到以下服务中心]]></Title>")
        str.Append("<Description><![CDATA[]]></Description>")
        str.Append("<PicUrl><![CDATA[]]></PicUrl>")
        str.Append("<Url><![CDATA[" & map_url.ToString() & "]]></Url>")
        str.Append("</item>")

        str.Append("<item>")
        ' The second article repeats the center description as title and description, with a fixed
        ' picture.
        str.Append("<Title><![CDATA[" & dr_near("ce_desc").ToString() & "(点击进入地图)]]></Title>")
        str.Append("<Description><![CDATA[" & dr_near("ce_desc").ToString() & "]]></Description>")
        str.Append("<PicUrl><![CDATA[http://testing.service.example/weixin/files/map.jpg]]></PicUrl>")
        str.Append("<Url><![CDATA[" & map_url.ToString() & "]]></Url>")
        str.Append("</item>")

        str.Append("</Articles>")
        str.Append("</xml>")

        Response.Write(str.ToString())

    End Sub


    ''' <summary>
    ''' Always reloads the center table, so the cache entry is refreshed on every lookup rather than
    ''' only when missing.
    ''' </summary>
    Private Sub CheckData()

        UpdateData()

    End Sub

    Public Sub UpdateData()

        Dim strSql As String
        ' Only centers with both coordinates are loaded, and each row carries the description of
        ' its city looked up by CE_BELONG_CITY, under the column name city used for the map link's
        ' region.
        strSql = "select (select CBC_DESC from E_CENTER_BELONG_CITY where CBC_CODE=CE_BELONG_CITY) 'city',ce_desc,CE_GPS_LAT,CE_GPS_LNG from E_CENTER where (CE_GPS_LAT is not null) and (CE_GPS_LNG is not null)"
        Dim cn As SqlConnection
        cn = comm_fun.get_si_cn()
        Dim t As DataTable = comm_fun.GetDatatable(strSql, cn)

        cn.Close()
        cn.Dispose()

        ' Absolute expiry is Date.MaxValue, so the entry lasts until 30 minutes pass without it
        ' being read, or until it is replaced.
        System.Web.HttpContext.Current.Cache.Insert("center", t, Nothing, Date.MaxValue, TimeSpan.FromMinutes(30), System.Web.Caching.CacheItemPriority.Normal, Nothing)

    End Sub

    ''' <summary>
    ''' Same nearest-center search as reply_near_center, returning only the map link instead of
    ''' writing a reply.
    ''' </summary>
    Private Function get_near_center_url(ByVal request_xml As RequestXML) As String

        Dim user_point As GPSpoint = GPS.find(request_xml.FromUserName)

        CheckData()

        Dim t As DataTable = CType(System.Web.HttpContext.Current.Cache("center"), DataTable)

        Dim dist As Decimal = 100000000
        Dim dr_near As DataRow = Nothing
        For Each dr As DataRow In t.Rows
            Dim tmp_dist As Decimal = get_distance(user_point.lat, user_point.lng, dr("CE_GPS_LAT").ToString(), dr("CE_GPS_LNG").ToString())
            If tmp_dist < dist Then
                dist = tmp_dist
                dr_near = dr

            End If

        Next

        Dim lat As String = dr_near("CE_GPS_LAT").ToString()
        Dim lng As String = dr_near("CE_GPS_LNG").ToString()
        Dim title As String = dr_near("ce_desc").ToString()
        Dim city As String = dr_near("city").ToString()


        '地图链接
        Dim map_url As New StringBuilder(512)
        map_url.Append("http://api.map.baidu.com/direction?origin=latlng:")
        map_url.Append(user_point.lat).Append("%2c").Append(user_point.lng).Append("%7c").Append("name:%e6%88%91%e7%9a%84%e4%bd%8d%e7%bd%ae")
        map_url.Append("&destination=latlng:")
        map_url.Append(lat).Append("%2c").Append(lng).Append("%7c").Append("name:").Append(System.Web.HttpUtility.UrlEncode(title))
        map_url.Append("&mode=driving&region=").Append(System.Web.HttpUtility.UrlEncode(city)).Append("&output=html")

        Return map_url.ToString()

    End Function

    ''' <summary>
    ''' Returns the squared straight-line distance in degrees with no square root, which is enough
    ''' for ranking since squaring keeps the order: from (31.2, 121.4) to (31.3, 121.6) gives 0.1² +
    ''' 0.2² = 0.05.
    ''' </summary>
    Private Function get_distance(ByVal from_x As Decimal, ByVal from_y As Decimal, ByVal to_x As String, ByVal to_y As String) As Decimal

        Dim dx As Double = Math.Abs(Convert.ToDouble(from_x) - Convert.ToDouble(to_x))
        Dim dy As Double = Math.Abs(Convert.ToDouble(from_y) - Convert.ToDouble(to_y))

        Return Math.Pow(dx, 2) + Math.Pow(dy, 2)

    End Function

    Private Function GetPostData() As String
        Dim request As HttpRequest = HttpContext.Current.Request
        Dim stream As Stream = request.InputStream
        ' The buffer is sized from the stream length, and the bytes are then decoded as UTF-8.
        Dim buffers As Byte() = New Byte(CInt(stream.Length) - 1) {}
        stream.Read(buffers, 0, stream.Length)
        Dim postdata As String = Encoding.UTF8.GetString(buffers)
        If Not String.IsNullOrEmpty(postdata) Then
            Return postdata
        Else
            Return ""
        End If

    End Function

    Private Sub Verify()
        ' On a verified handshake the echostr value is written back unchanged; otherwise the text
        ' error is returned.
        Dim echostr As String = Request.QueryString("echostr").ToString()

        If CheckSignature() Then
            Response.Write(echostr)
        Else
            Response.Write("error")
        End If

    End Sub

    ''' <summary>
    ''' Returns False when timestamp, nonce or signature is missing; otherwise the token, timestamp
    ''' and nonce are sorted as strings, concatenated in that order, hashed with SHA1 and compared
    ''' with the signature after lowercasing it and removing dashes.
    ''' </summary>
    Private Function CheckSignature() As Boolean
        Dim timestamp As String = Request.QueryString("timestamp")
        Dim nonce As String = Request.QueryString("nonce")
        Dim signature As String = Request.QueryString("signature")

        If timestamp Is Nothing OrElse nonce Is Nothing OrElse signature Is Nothing Then
            Return False
        End If

        Dim list As New List(Of String)

        list.Add("YOUR_TOKEN")
        list.Add(timestamp)
        list.Add(nonce)

        '//1）将token、timestamp、nonce三个参数进行sort排序

        list.Sort()

        '//2）将三个参数拼接成一个字符串进行sha1加密

        Dim str1 As String = ""
        For Each str As String In list
            str1 += str
        Next

        Return SHA1(str1) = signature.ToLower().Replace("-", "")

    End Function

    ''' <summary>
    ''' Encodes the text with the system default code page, hashes it and formats the hash as
    ''' lowercase hex without separators, 40 characters for SHA1.
    ''' </summary>
    Public Shared Function SHA1(ByVal toCryString As String) As String
        Dim sha As New SHA1CryptoServiceProvider
        Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(toCryString)
        SHA1 = BitConverter.ToString(sha.ComputeHash(bytes)).ToLower().Replace("-", "")
    End Function

    ''' <summary>
    ''' Fixed three-article welcome reply addressed back to the sender; only the user names and
    ''' CreateTime vary between calls.
    ''' </summary>
    Private Function GetWelcomeXml(ByVal request_xml As RequestXML) As String
        Dim str As New StringBuilder(1024)
        str.Append("<xml>")
        str.Append("<ToUserName><![CDATA[" & request_xml.FromUserName & "]]></ToUserName>")
        str.Append("<FromUserName><![CDATA[" & request_xml.ToUserName & "]]></FromUserName>")
        str.Append("<CreateTime>" & comm_fun.ConvertDateTimeInt(System.DateTime.Now).ToString() & "</CreateTime>")
        str.Append("<MsgType><![CDATA[news]]></MsgType>")
        str.Append("<ArticleCount>3</ArticleCount>")
        str.Append("<Articles>")

        str.Append("<item>")
        str.Append("<Title><![CDATA[示例企业]]></Title>")
        str.Append("<Description><![CDATA[示例企业]]></Description>")
        str.Append("<PicUrl><![CDATA[http://www.service.example/images/main_c2.jpg]]></PicUrl>")
        str.Append("<Url><![CDATA[http://www.service.example/Main.aspx]]></Url>")
        str.Append("</item>")

        str.Append("<item>")
        str.Append("<Title><![CDATA[APPLE 优惠信息" & vbCrLf & "Iphone 5S优惠价4200元]]></Title>")
        str.Append("<Description><![CDATA[APPLE 优惠信息]]></Description>")
        str.Append("<PicUrl><![CDATA[http://www.service.example/IMAGES/iphone2.JPG]]></PicUrl>")
        str.Append("<Url><![CDATA[http://www.service.example/Main.aspx]]></Url>")
        str.Append("</item>")

        str.Append("<item>")
        str.Append("<Title><![CDATA[DELL 优惠信息" & vbCrLf & "15寸笔记本仅需3999元]]></Title>")
        str.Append("<Description><![CDATA[DELL 优惠信息]]></Description>")
        str.Append("<PicUrl><![CDATA[http://www.service.example/IMAGES/DELL2.JPG]]></PicUrl>")
        str.Append("<Url><![CDATA[http://www.service.example/Main.aspx]]></Url>")
        str.Append("</item>")


        str.Append("</Articles>")
        str.Append("</xml>")
        Return str.ToString()
    End Function

    ''' <summary>
    ''' Fixed two-article reply for the register event key, built the same way as the welcome reply.
    ''' </summary>
    Private Function GetRegisterXml(ByVal request_xml As RequestXML) As String
        Dim str As New StringBuilder(1024)
        str.Append("<xml>")
        str.Append("<ToUserName><![CDATA[" & request_xml.FromUserName & "]]></ToUserName>")
        str.Append("<FromUserName><![CDATA[" & request_xml.ToUserName & "]]></FromUserName>")
        str.Append("<CreateTime>" & comm_fun.ConvertDateTimeInt(System.DateTime.Now).ToString() & "</CreateTime>")
        str.Append("<MsgType><![CDATA[news]]></MsgType>")
        str.Append("<ArticleCount>2</ArticleCount>")
        str.Append("<Articles>")

        str.Append("<item>")
        str.Append("<Title><![CDATA[示例企业]]></Title>")
        str.Append("<Description><![CDATA[]]></Description>")
        str.Append("<PicUrl><![CDATA[]]></PicUrl>")
        str.Append("<Url><![CDATA[http://www.service.example/Main.aspx]]></Url>")
        str.Append("</item>")

        str.Append("<item>")
        str.Append("<Title><![CDATA[]]></Title>")
        str.Append("<Description><![CDATA[]]></Description>")
        str.Append("<PicUrl><![CDATA[http://www.service.example/IMAGES/iphone2.JPG]]></PicUrl>")
        str.Append("<Url><![CDATA[http://www.service.example/Main.aspx]]></Url>")
        str.Append("</item>")

        str.Append("</Articles>")
        str.Append("</xml>")
        Return str.ToString()
    End Function
End Class
