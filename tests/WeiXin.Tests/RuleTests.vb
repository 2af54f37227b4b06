Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json.Linq

''' <summary>
''' The rules the jobs rest on: message parsing, GPS points, signatures, validators, converters.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub request_xml_reads_event_keys_and_location()
        ' MsgType and Event come back lower-cased. A qrscene_ key is turned into a city name by
        ' its scene number, so scene 1 and scene 0 give different cities.
        Dim scan As New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>EVENT</MsgType><Event>SCAN</Event><EventKey>qrscene_1</EventKey></xml>")
        Assert.Equal("event", scan.MsgType)
        Assert.Equal("scan", scan.EventType)
        Assert.Equal("广州", scan.EventKey)
        Assert.Equal("北京", New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>event</MsgType><Event>subscribe</Event><EventKey>qrscene_0</EventKey></xml>").EventKey)
        ' CLICK keys are lower-cased as well.
        Assert.Equal("findcenter", New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>event</MsgType><Event>CLICK</Event><EventKey>FindCenter</EventKey></xml>").EventKey)

        ' A LOCATION event's Latitude and Longitude are kept as strings in Location_X and
        ' Location_Y, and EventKey is empty when the message has none.
        Dim location As New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>event</MsgType><Event>LOCATION</Event><Latitude>23.1</Latitude><Longitude>113.3</Longitude></xml>")
        Assert.Equal("23.1", location.Location_X)
        Assert.Equal("113.3", location.Location_Y)
        Assert.Equal("", location.EventKey)
    End Sub

    <Fact>
    Public Sub request_xml_refuses_a_message_without_sender_or_bad_xml()
        ' Construction throws in three cases: a missing FromUserName, XML that does not parse, and
        ' a LOCATION event without coordinates.
        Assert.ThrowsAny(Of Exception)(Function() New RequestXML("<xml><ToUserName>gh</ToUserName><CreateTime>1</CreateTime><MsgType>text</MsgType></xml>"))
        Assert.ThrowsAny(Of Exception)(Function() New RequestXML("<xml><MsgType>text"))
        Assert.ThrowsAny(Of Exception)(Function() New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>event</MsgType><Event>location</Event></xml>"))
    End Sub

    <Fact>
    Public Sub gps_keeps_one_point_per_sender_whatever_the_case()
        Assert.Null(GPS.find("o_rule_nobody"))
        ' The two saves differ only in case, so the second overwrites the first. The point is then
        ' found under a third casing and compared as decimals.
        GPS.save("O_Rule_Gps", "23.1", "113.3")
        GPS.save("o_rule_gps", "39.9", "116.4")
        Dim point As GPSpoint = GPS.find("O_RULE_GPS")
        Assert.Equal(39.9D, point.lat)
        Assert.Equal(116.4D, point.lng)
        ' An empty latitude throws, and no point is left behind for that sender.
        Assert.ThrowsAny(Of Exception)(Sub() GPS.save("o_rule_bad", "", "1"))
        Assert.Null(GPS.find("o_rule_bad"))

        ' 20000 saves run in parallel, each for a different sender. Every one of them must be
        ' findable afterwards, so saving must not lose entries under concurrent calls.
        Threading.Tasks.Parallel.For(0, 20000, Sub(i) GPS.save("o_rule_many_" & i, "23.1", "113.3"))
        For i As Integer = 0 To 19999
            Assert.NotNull(GPS.find("o_rule_many_" & i))
        Next
    End Sub

    <Fact>
    Public Sub signature_hash_is_lower_hex_sha1()
        ' The expected value is the standard SHA-1 digest of "abc", written in lowercase hex.
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", quavoVia.SHA1("abc"))
    End Sub

    <Fact>
    Public Sub unix_time_round_trips_and_json_is_well_formed()
        Dim moment As New DateTime(2024, 5, 6, 7, 8, 9)
        ' Converting to Unix seconds and back must give the same DateTime to the second. Text that
        ' is not a number throws.
        Assert.Equal(moment, comm_fun.UnixTimeToTime(comm_fun.ConvertDateTimeInt(moment).ToString()))
        Assert.ThrowsAny(Of Exception)(Function() comm_fun.UnixTimeToTime("12a"))

        Dim message As JObject = JObject.Parse(comm_fun.GetJasonTxt("o1", "你好"))
        Assert.Equal("o1", CStr(message("touser")))
        Assert.Equal("你好", CStr(message("text")("content")))
        ' scene_id must come out as the number 7 from the string "7".
        Assert.Equal(7, CInt(JObject.Parse(comm_fun.GetJasonQRcode("7"))("action_info")("scene")("scene_id")))
    End Sub

    <Fact>
    Public Sub email_format_rules()
        ' An empty result means valid. Addresses may be joined with semicolons, and an empty input
        ' also passes.
        Assert.Equal("", comm_fun.check_email_format("li.lei@corp.example"))
        Assert.Equal("", comm_fun.check_email_format("a@b.example;c_d@e.example"))
        Assert.Equal("", comm_fun.check_email_format(""))
        ' Rejected forms, in order: a double dot, a plus sign, two @ signs, no @, a leading dot, a
        ' trailing dot, and a bad second address after the semicolon.
        For Each bad As String In {"a..b@c.example", "a+b@c.example", "a@b@c", "ab.example", ".a@b.example", "a@b.example.", "a@b.example;x@"}
            Assert.Equal("Invalid Email format.", comm_fun.check_email_format(bad))
        Next
    End Sub

    <Fact>
    Public Sub number_rules()
        ' An empty input passes, and the bounds are inclusive: 10 passes with max 10, while 11
        ' fails. "5.0" is refused as a decimal, not as out of range.
        Assert.Equal("", comm_fun.check_integer("", "Qty", 1, 10))
        Assert.Equal("", comm_fun.check_integer("10", "Qty", 1, 10))
        Assert.Contains("between 1 and 10", comm_fun.check_integer("11", "Qty", 1, 10))
        Assert.Contains("decimal", comm_fun.check_integer("5.0", "Qty", 1, 10))
        Assert.Contains("numeric", comm_fun.check_integer("five", "Qty", 1, 10))
        ' check_decimal also has inclusive bounds: 2.5 passes with max 2.5, while -0.1 falls below
        ' 0.
        Assert.Equal("", comm_fun.check_decimal("2.5", "Rate", 0, 2.5))
        Assert.Contains("between", comm_fun.check_decimal("-0.1", "Rate", 0, 2.5))
        Assert.Contains("numeric", comm_fun.check_decimal("x", "Rate", 0, 2.5))
        ' Text that is only blanks counts as empty, and the message quotes the field name.
        Assert.Contains("'Name'", comm_fun.check_empty("  ", "Name"))
    End Sub

    <Fact>
    Public Sub date_rules()
        ' A leap day is valid only in a leap year. Dates before 1900 get their own message, and
        ' month 13 fails the yyyy-mm check.
        Assert.Equal("", comm_fun.check_date("2024-02-29", "Day"))
        Assert.Contains("format is wrong", comm_fun.check_date("2023-02-29", "Day"))
        Assert.Contains("1900", comm_fun.check_date("1899-12-31", "Day"))
        Assert.Equal("", comm_fun.check_ym("2024-07", "Month"))
        Assert.Contains("yyyy-mm", comm_fun.check_ym("2024-13", "Month"))

        ' The first date is compared to the second with the given operator, and an empty result
        ' means the relation holds. Each operator has its own wording. When the second value is
        ' not a date, the message names the second field, 'Start'.
        Assert.Equal("", comm_fun.check_date_range("2024-05-05", "2024-05-03", "End", "Start", ">="))
        Assert.Equal("", comm_fun.check_date_range("2024-05-03", "2024-05-03", "End", "Start", ">="))
        Assert.Contains("greater than or equal", comm_fun.check_date_range("2024-05-03", "2024-05-05", "End", "Start", ">="))
        Assert.Contains("greater than", comm_fun.check_date_range("2024-05-03", "2024-05-03", "End", "Start", ">"))
        Assert.Contains("earlier than", comm_fun.check_date_range("2024-05-03", "2024-05-03", "End", "Start", "<"))
        Assert.Contains("equal to", comm_fun.check_date_range("2024-05-04", "2024-05-03", "End", "Start", "="))
        Assert.Contains("'Start'", comm_fun.check_date_range("2024-05-04", "soon", "End", "Start", "<="))
    End Sub

    <Fact>
    Public Sub password_rules()
        Dim fun As New comm_fun()
        ' check_pwd is an instance method. Its rules: at least 6 characters, not all the same
        ' character, at least one upper-case letter, and no Chinese characters.
        Assert.Equal("", fun.check_pwd("Abc123"))
        Assert.Contains("6", fun.check_pwd("Ab1"))
        Assert.Contains("相同", fun.check_pwd("aaaaaaa"))
        Assert.Contains("大写", fun.check_pwd("abc123"))
        Assert.Contains("无效", fun.check_pwd("Abc123中"))
        Assert.False(fun.check_chinese("plain"))
    End Sub

    <Fact>
    Public Sub converters_turn_empty_values_into_defaults()
        ' DBNull becomes empty text, and strings are trimmed. convert_to_zero trims numbers and
        ' turns text that is not numeric into "0". Blank-only input becomes DBNull.
        Assert.Equal("", comm_fun.convert_string(DBNull.Value))
        Assert.Equal("x", comm_fun.convert_string("  x "))
        Assert.Equal("0", comm_fun.convert_to_zero(DBNull.Value))
        Assert.Equal("0", comm_fun.convert_to_zero("abc"))
        Assert.Equal("12.5", comm_fun.convert_to_zero(" 12.5 "))
        Assert.False(comm_fun.convert_to_boolean(""))
        Assert.True(comm_fun.convert_to_boolean("true"))
        Assert.Equal(DBNull.Value, comm_fun.convert_to_null("  "))

        ' The DateTime for 1 Jan 1900 is shown as empty, and the default format is yyyy-MM-dd
        ' HH:mm. With DateOrDatetimeType, 00:30 shows only the date, while 13:30 keeps its time.
        Assert.Equal("", comm_fun.convert_date(New DateTime(1900, 1, 1), ""))
        Assert.Equal("2024-05-06 07:08", comm_fun.convert_date(New DateTime(2024, 5, 6, 7, 8, 0), ""))
        Assert.Equal("2024-05-06", comm_fun.convert_date(New DateTime(2024, 5, 6, 0, 30, 0), "yyyy-MM-dd HH:mm", comm_fun.DateType.DateOrDatetimeType))
        Assert.Equal("2024-05-06 13:30", comm_fun.convert_date(New DateTime(2024, 5, 6, 13, 30, 0), "yyyy-MM-dd HH:mm", comm_fun.DateType.DateOrDatetimeType))

        ' Traced: the encoded <BR> is dropped, the tab becomes a comma, & becomes the full-width
        ' ＆, and the double quote becomes a single quote. So "&lt;BR&gt;a<tab>b&c\"" gives
        ' "a,b＆c'".
        Assert.Equal("a,b＆c'", comm_fun.Change_string("&lt;BR&gt;a" & vbTab & "b&c"""))
    End Sub

    <Fact>
    Public Sub checkbox_values_join_and_split_with_slash()
        Dim list As New CheckBoxList()
        list.Items.Add("A")
        list.Items.Add("B")
        list.Items.Add("C")
        ' The values "A/C" select A and C and leave B unselected. Reading the list back joins the
        ' selected values with "/".
        comm_fun.set_checkboxlist("A/C", list)
        Assert.Equal("A/C", comm_fun.get_checkboxlist_value(list))
        Assert.False(list.Items(1).Selected)
    End Sub

    <Fact>
    Public Sub checkbox_list_binds_with_sql_parameters()
        Dim list As New CheckBoxList()
        ' The group parameter goes in as a SqlParameter. Group B must hold exactly P001 and P002,
        ' which come back in fn_code order.
        comm_fun.bind_checkboxlist("select fn_code, fn_desc from e_payroll_function where fn_group=@g order by fn_code", list, "fn_desc", "fn_code", New SqlConnection(Db.Connection), False, {New SqlParameter("@g", "B")})
        Assert.Equal(2, list.Items.Count)
        Assert.Equal("P001", list.Items(0).Value)
        Assert.Equal("P002", list.Items(1).Value)
    End Sub

    <Fact>
    Public Sub execute_scalar_closes_its_connection_and_passes_errors_on()
        Dim cn As New SqlConnection(Db.Connection)
        Dim parameters As New Queue(Of SqlParameter)
        parameters.Enqueue(New SqlParameter("@c", "GZ01"))
        ' The connection is closed after a successful call and after a failed one, and the SQL
        ' error reaches the caller.
        Assert.Equal("GZ01", comm_fun.ExecuteScalar("select ce_code from e_center where ce_code=@c", cn, parameters))
        Assert.Equal(ConnectionState.Closed, cn.State)
        Assert.ThrowsAny(Of Exception)(Function() comm_fun.ExecuteScalar("select ce_code from no_such_table", cn))
        Assert.Equal(ConnectionState.Closed, cn.State)
    End Sub

    <Fact>
    Public Sub script_registers_under_its_own_name_after_an_alert()
        Dim page As New System.Web.UI.Page()
        ' An alert is registered first, and the named script must still be registered as a startup
        ' script under its own key.
        comm_fun.mesbox(page, "hello")
        comm_fun.RegisterScript(page, "focus", "document.body.focus();")
        Assert.True(page.ClientScript.IsStartupScriptRegistered(page.GetType(), "focus"))
    End Sub

    <Fact>
    Public Sub text_encoding_follows_the_byte_order_mark()
        ' The result is chosen by the leading bytes: FF FE means UTF-16 little-endian even with
        ' bytes after it, FE FF means big-endian, and EF BB BF means UTF-8. Anything else falls
        ' back to the system default.
        Assert.Equal(Text.Encoding.Unicode, comm_fun.GetTxtEncoding(New Byte() {&HFF, &HFE, 0}))
        Assert.Equal(Text.Encoding.BigEndianUnicode, comm_fun.GetTxtEncoding(New Byte() {&HFE, &HFF}))
        Assert.Equal(Text.Encoding.UTF8, comm_fun.GetTxtEncoding(New Byte() {&HEF, &HBB, &HBF}))
        Assert.Equal(Text.Encoding.Default, comm_fun.GetTxtEncoding(New Byte() {65, 66, 67}))
    End Sub

End Class
