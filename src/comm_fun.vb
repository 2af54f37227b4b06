' Shared helpers for an ASP.NET site. They open SQL Server connections from appSettings, run
' queries and commands with optional parameters and transactions, bind the results to list
' controls, turn database values into display strings, check form input and uploaded files, post
' to URLs, build JSON message bodies, register client scripts and send HTML mail. Callers get a
' connection from get_cn or get_si_cn and pass it into the data methods. getdr leaves that
' connection open, ExecuteNonQuery and ExecuteScalar close it unless told not to, and
' CloseConnection releases it. Every check_* function that returns a String returns "" when the
' input passes and an error message otherwise.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing

Public Class comm_fun

    ''' <summary>
    ''' Chooses the default format in convert_date when the caller passes a blank format, and
    ''' whether a time in hour zero is cut down to the date alone.
    ''' </summary>
    Public Enum DateType As Integer
        IsOnlyDateType = 0
        IsOnlyDateTimeType = 1
        DateOrDatetimeType = 2  '只有在小时为0的时候显示yyyy-mm-dd格式
    End Enum

    ''' <summary>
    ''' fn_convert_to_file_extension_string turns each member into lowercase, dot-prefixed
    ''' extensions joined by ";". The combined members (Word, PowerPoint, Excel, GeneralImage) cover
    ''' several extensions, and None becomes "".
    ''' </summary>
    Public Enum enumFileExtensionType As Short
        None = 0
        GeneralImage
        Word
        PowerPoint
        Excel
        Word03
        PowerPoint03
        Excel03
        Word07
        PowerPoint07
        Excel07
        PDF
    End Enum


    ''' <summary>
    ''' convert_date uses the first two formats when its caller passes a blank format. In the price
    ''' format the part after ";" applies to negative values, so 1234.5 gives "1,234.50" and -1234.5
    ''' gives "(1,234.50)".
    ''' </summary>
    Public Const GstrDateTimeFormat As String = "yyyy-MM-dd HH:mm"
    Public Const GstrDateFormat As String = "yyyy-MM-dd"
    Public Const GstrPriceFormat As String = "#,##0.00;(#,##0.00)"

    '内部使用
    Private mStrmessage As String

    Public Sub New()
        mStrmessage = ""
    End Sub
    ''' <summary>
    ''' Subtracts the epoch, converted to local time, from a local DateTime, so the result is whole
    ''' seconds since the epoch. A time one minute after that local epoch returns 60. The implicit
    ''' Double-to-Integer conversion rounds half to even and throws OverflowException beyond the
    ''' Integer range.
    ''' </summary>
    Public Shared Function ConvertDateTimeInt(ByVal time As DateTime) As Integer
        Dim startTime As DateTime = TimeZone.CurrentTimeZone.ToLocalTime(New DateTime(1970, 1, 1))
        Return (time - startTime).TotalSeconds
    End Function
    ''' <summary>
    ''' This is the inverse of ConvertDateTimeInt. The seconds arrive as decimal text and become
    ''' ticks by appending seven zeros, since there are 10,000,000 ticks per second. For example,
    ''' "60" becomes 600000000 ticks, which is 60 seconds after the local epoch, and "-5" gives five
    ''' seconds before it.
    ''' </summary>
    Public Shared Function UnixTimeToTime(ByVal timeStamp As String) As DateTime
        Dim startTime As DateTime = TimeZone.CurrentTimeZone.ToLocalTime(New DateTime(1970, 1, 1))
        ' Int64.Parse throws FormatException for text that is not an integer and OverflowException
        ' once the appended zeros push it past the Long range.
        Dim l As Long = Int64.Parse(timeStamp & "0000000")
        Dim t As New TimeSpan(l)
        Return startTime.Add(t)
    End Function
    ''' <summary>
    ''' Sends a request and returns the whole response body as text. A non-empty post_data makes it
    ''' a form-encoded POST. Otherwise the request keeps its default method, which is GET for HTTP
    ''' URLs. Errors from the request or response, including HTTP error statuses, reach the caller.
    ''' </summary>
    Public Shared Function GetDataFromUrl(ByVal url As String, ByVal post_data As String) As String
        Dim str As String
        Dim myWebRequest As System.Net.WebRequest = System.Net.WebRequest.Create(url)
        Dim myWebResponse As System.Net.WebResponse
        Dim myStream As System.IO.Stream
        Dim mySreader As System.IO.StreamReader
        ' VB string comparison treats Nothing as "", so a Nothing post_data also sends no body.
        If post_data <> "" Then
            myWebRequest.Method = "POST"
            Dim bys As Byte() = System.Text.Encoding.UTF8.GetBytes(post_data)

            myWebRequest.ContentType = "application/x-www-form-urlencoded"
            ' The length is the UTF-8 byte count, not the character count. A CJK character counts
            ' as three bytes here.
            myWebRequest.ContentLength = bys.Length
            Dim curReqStream As IO.Stream = myWebRequest.GetRequestStream()
            curReqStream.Write(bys, 0, bys.Length)
            curReqStream.Close()
        End If
        ' The reader, stream and response are closed only when reading succeeds. An exception here
        ' or in ReadToEnd skips the Close calls below.
        myWebResponse = myWebRequest.GetResponse()
        myStream = myWebResponse.GetResponseStream()
        mySreader = New System.IO.StreamReader(myStream)
        str = mySreader.ReadToEnd()
        mySreader.Close()
        myStream.Close()
        myWebResponse.Close()
        Return str
    End Function
    ''' <summary>
    ''' Reads token.txt from the folder that MapPath(".") resolves for the current request, so it
    ''' needs a live HttpContext. The text is returned unchanged, including any trailing line break
    ''' in the file.
    ''' </summary>
    Public Shared Function GetToken() As String
        Dim str As String
        str = System.IO.File.ReadAllText(System.Web.HttpContext.Current.Server.MapPath(".") & "\token.txt")
        Return str

    End Function
    ''' <summary>
    ''' Builds a text-message body with touser, msgtype "text" and text.content. to_user and msg are
    ''' placed between quotes exactly as given, with no JSON escaping applied.
    ''' </summary>
    Public Shared Function GetJasonTxt(ByVal to_user As String, ByVal msg As String) As String
        Dim str As New System.Text.StringBuilder(1024)
        str.Append("{")
        str.Append("""touser"": """ & to_user & """,")
        str.Append("""msgtype"": ""text"",")
        str.Append("""text"": {")
        str.Append("""content"": """ & msg & """")
        str.Append("}")
        str.Append("}")
        Return str.ToString
    End Function
    ''' <summary>
    ''' scene_id goes in without quotes, so the caller's text becomes a JSON number. For example,
    ''' "12" produces {"action_name": "QR_LIMIT_SCENE","action_info": {"scene": {"scene_id":12}}}.
    ''' </summary>
    Public Shared Function GetJasonQRcode(ByVal scene_id As String) As String
        Dim str As New System.Text.StringBuilder(1024)
        str.Append("{")
        str.Append("""action_name"": ""QR_LIMIT_SCENE"",")
        str.Append("""action_info"": {")
        str.Append("""scene"": {""scene_id"":" & scene_id & "}")
        str.Append("}")
        str.Append("}")
        Return str.ToString
    End Function
    ''' <summary>
    ''' Each call returns a new, unopened connection built from the "data" appSetting. The caller
    ''' owns it and releases it with CloseConnection.
    ''' </summary>
    Public Shared Function get_cn() As SqlClient.SqlConnection
        Return New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.AppSettings("data"))
    End Function

    ''' <summary>
    ''' Same as get_cn, but reads the "data_si" appSetting.
    ''' </summary>
    Public Shared Function get_si_cn() As SqlClient.SqlConnection
        Return New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.AppSettings("data_si"))
    End Function

    ''' <summary>
    ''' Closes the connection if it is open, then disposes it. A Nothing connection does nothing,
    ''' and any exception is swallowed. The caller's variable still points at the disposed object
    ''' afterwards.
    ''' </summary>
    Public Shared Sub CloseConnection(ByRef cn As Data.SqlClient.SqlConnection)
        Try
            If Not IsNothing(cn) Then
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
                cn.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs a query and returns an open SqlDataReader. The connection is opened here if needed and
    ''' stays open after returning, so the caller must close the reader and then the connection.
    ''' When myTrans is given, the command joins that transaction, so cn must be the transaction's
    ''' connection.
    ''' </summary>
    Public Shared Function getdr(ByVal Mstrsql As String, ByVal cn As SqlConnection, Optional ByVal list As SqlClient.SqlParameter() = Nothing, Optional ByRef myTrans As SqlClient.SqlTransaction = Nothing) As SqlClient.SqlDataReader
        Dim comm As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Dim i As Integer

        If myTrans Is Nothing Then
            comm = New SqlClient.SqlCommand(Mstrsql, cn)
        Else
            comm = New SqlClient.SqlCommand(Mstrsql, cn, myTrans)
        End If

        If Not list Is Nothing Then
            For i = 0 To list.Length - 1
                ' Nothing entries are skipped, so callers may pass an array with unused slots.
                If Not list(i) Is Nothing Then
                    comm.Parameters.Add(list(i))
                End If
            Next
        End If

        ' The state test lets the same open connection be reused across several calls without a
        ' second Open, which would throw.
        If cn.State <> ConnectionState.Open Then
            cn.Open()
        End If

        dr = comm.ExecuteReader

        ' A SqlParameter may belong to only one parameter collection at a time. Clearing here lets
        ' the caller add the same parameter objects to another command afterwards without an
        ' ArgumentException.
        comm.Parameters.Clear()

        comm.Dispose()

        Return dr

    End Function

    ''' <summary>
    ''' Fills a DataSet from one query. No Open is needed, because SqlDataAdapter.Fill opens a
    ''' closed connection and closes it again, and leaves an open one open.
    ''' </summary>
    Public Shared Function getds(ByVal Mstrsql As String, ByVal cn As SqlConnection, Optional ByVal list As SqlClient.SqlParameter() = Nothing, Optional ByVal mStrTableName As String = "", Optional ByRef myTrans As SqlClient.SqlTransaction = Nothing) As DataSet

        Dim comm As SqlClient.SqlCommand
        Dim ad As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim i As Integer

        If myTrans Is Nothing Then
            comm = New SqlClient.SqlCommand(Mstrsql, cn)
        Else
            comm = New SqlClient.SqlCommand(Mstrsql, cn, myTrans)
        End If

        If Not list Is Nothing Then
            For i = 0 To list.Length - 1
                If Not list(i) Is Nothing Then
                    comm.Parameters.Add(list(i))
                End If
            Next
        End If

        ad = New SqlClient.SqlDataAdapter(comm)
        ds = New DataSet

        ' With a blank name, Fill names the first table "Table". With a name, callers can find the
        ' table by that name in ds.Tables.
        If Trim(mStrTableName) = "" Then
            ad.Fill(ds)
        Else
            ad.Fill(ds, mStrTableName)
        End If

        ' Clears the parameters so the same objects can be attached to later commands.
        comm.Parameters.Clear()

        Return ds
    End Function

    ''' <summary>
    ''' Same as the array overload, but parameters come from a queue. parm_que must not be Nothing.
    ''' </summary>
    Public Shared Function getds(ByVal mStrsql As String, ByVal cn As SqlConnection, ByVal parm_que As Queue(Of SqlClient.SqlParameter), Optional ByVal mStrTableName As String = "", Optional ByRef myTrans As SqlClient.SqlTransaction = Nothing) As DataSet

        Dim comm As New SqlClient.SqlCommand(mStrsql, cn)
        Dim ad As SqlClient.SqlDataAdapter
        Dim ds As DataSet

        If myTrans Is Nothing Then
            comm = New SqlClient.SqlCommand(mStrsql, cn)
        Else
            comm = New SqlClient.SqlCommand(mStrsql, cn, myTrans)
        End If

        ' Dequeue empties the caller's queue, so the queue cannot be passed to a second call
        ' without refilling it.
        Do While parm_que.Count > 0
            comm.Parameters.Add(parm_que.Dequeue)
        Loop

        ad = New SqlClient.SqlDataAdapter(comm)
        ds = New DataSet

        If Trim(mStrTableName) = "" Then
            ad.Fill(ds)
        Else
            ad.Fill(ds, mStrTableName)
        End If

        comm.Parameters.Clear()

        Return ds
    End Function

    ''' <summary>
    ''' Runs several ";"-separated queries, filling one named table each from mArrMultiTableName in
    ''' order. For example, "select a from t1;select b from t2" with {"A","B"} fills tables A and B.
    ''' Every ";" splits, including one inside a quoted literal.
    ''' </summary>
    Public Shared Function getds(ByVal MstrMultisql As String, ByVal cn As SqlConnection, ByVal mArrMultiTableName() As String, Optional ByVal list As SqlClient.SqlParameter() = Nothing, Optional ByRef myTrans As SqlClient.SqlTransaction = Nothing) As DataSet
        Dim comm As SqlClient.SqlCommand
        Dim ds As DataSet
        Dim strSqlArr() As String
        Dim i As Integer
        Dim mStrTableName As String
        Dim k As Integer
        Dim ad As SqlClient.SqlDataAdapter


        ' RemoveEmptyEntries drops only zero-length pieces. "select 1; " still yields two pieces,
        ' the second one a space, which then fails the count check below.
        strSqlArr = MstrMultisql.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)

        ds = New DataSet

        ' A mismatch returns an empty DataSet instead of throwing. Callers can detect it by
        ' Tables.Count = 0.
        If strSqlArr.Length <> mArrMultiTableName.Length Then
            Return ds
        End If

        For i = 0 To strSqlArr.Length - 1
            mStrTableName = mArrMultiTableName(i)
            If myTrans Is Nothing Then
                comm = New SqlClient.SqlCommand(strSqlArr(i), cn)
            Else
                comm = New SqlClient.SqlCommand(strSqlArr(i), cn, myTrans)
            End If

            If Not list Is Nothing Then
                For k = 0 To list.Length - 1
                    If Not list(k) Is Nothing Then
                        comm.Parameters.Add(list(k))
                    End If
                Next
            End If

            ad = New SqlClient.SqlDataAdapter(comm)

            ' Every statement shares the one DataSet, so repeating a table name merges rows into
            ' the same table.
            ad.Fill(ds, mStrTableName)

            ' The same parameter objects are added to the next statement's command, so they must
            ' leave this one first.
            comm.Parameters.Clear()
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Fills a DataSet whose table is named "temp", from a list of parameters, with no transaction.
    ''' Unlike getds, Nothing entries in the list are not skipped.
    ''' </summary>
    Public Shared Function GetDataSet(ByVal sql As String, ByVal cn As SqlConnection, ByVal que As List(Of SqlParameter)) As DataSet
        Dim cmd As New SqlClient.SqlCommand(sql, cn)
        cmd.CommandText = sql
        cmd.Connection = cn
        If Not que Is Nothing Then
            For Each temp As SqlClient.SqlParameter In que

                cmd.Parameters.Add(temp)
            Next
        End If

        Dim da As New SqlClient.SqlDataAdapter(cmd)
        Dim ds As New DataSet
        da.Fill(ds, "temp")
        cmd.Parameters.Clear()
        da.Dispose()
        Return ds
    End Function

    ''' <summary>
    ''' Returns the first table that Fill creates. If the SQL returns no result set, the DataSet has
    ''' no tables and Tables(0) throws.
    ''' </summary>
    Public Shared Function GetDatatable(ByVal sql As String, ByVal cn As SqlConnection) As DataTable
        Dim cmd As New SqlClient.SqlCommand(sql, cn)
        cmd.CommandText = sql
        cmd.Connection = cn
        Dim da As New SqlClient.SqlDataAdapter(cmd)
        Dim ds As New DataSet
        da.Fill(ds, "temp")
        cmd.Parameters.Clear()
        da.Dispose()
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Same as the overload above, with parameters added from a list that may itself be Nothing.
    ''' </summary>
    Public Shared Function GetDatatable(ByVal sql As String, ByVal cn As SqlConnection, ByVal que As List(Of SqlParameter)) As DataTable
        Dim cmd As New SqlClient.SqlCommand(sql, cn)
        cmd.CommandText = sql
        cmd.Connection = cn
        If Not que Is Nothing Then
            For Each temp As SqlClient.SqlParameter In que

                cmd.Parameters.Add(temp)
            Next
        End If

        Dim da As New SqlClient.SqlDataAdapter(cmd)
        Dim ds As New DataSet
        da.Fill(ds, "temp")
        cmd.Parameters.Clear()
        da.Dispose()
        Return ds.Tables(0)
    End Function


    ''' <summary>
    ''' Runs a command and returns True only when it reports more than zero affected rows. For
    ''' example, an UPDATE matching no rows returns False, and so does a procedure running with SET
    ''' NOCOUNT ON, which reports -1. Exceptions are caught and also give False. With the default
    ''' bNeedCloseConn = True the connection is closed on every path, so pass False when running
    ''' several commands inside a transaction.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByRef Mstrsql As String, ByVal command_type As CommandType, ByVal cn As SqlConnection, Optional ByVal List As Queue(Of SqlParameter) = Nothing, Optional ByVal myTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal bNeedCloseConn As Boolean = True) As Boolean
        Dim Mcmd As SqlClient.SqlCommand

        If myTrans Is Nothing Then
            Mcmd = New SqlClient.SqlCommand(Mstrsql, cn)
        Else
            Mcmd = New SqlClient.SqlCommand(Mstrsql, cn, myTrans)
        End If

        ' With CommandType.StoredProcedure, Mstrsql is the procedure name.
        Mcmd.CommandType = command_type


        ' The queue is drained, leaving it empty for the caller.
        If Not List Is Nothing Then
            Do While List.Count > 0
                Mcmd.Parameters.Add(List.Dequeue)
            Loop
        End If

        Try
            If cn.State <> ConnectionState.Open Then
                cn.Open()
            End If

            ' Success and zero rows differ only here. Both branches clear the parameters so the
            ' objects can be reused.
            If Mcmd.ExecuteNonQuery > 0 Then
                If bNeedCloseConn Then
                    Mcmd.Dispose()
                    cn.Close()
                End If

                Mcmd.Parameters.Clear()

                Return True
            Else
                If bNeedCloseConn Then
                    Mcmd.Dispose()
                    cn.Close()
                End If

                Mcmd.Parameters.Clear()

                Return False
            End If

        Catch ex As Exception
            ' The exception is discarded, so a caller cannot tell a failure from an update that
            ' touched no rows.
            If bNeedCloseConn Then
                Mcmd.Dispose()
                cn.Close()
            End If
            Mcmd.Parameters.Clear()
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Never opens or closes cn, so the caller must open it first. A closed connection makes
    ''' ExecuteNonQuery throw, which ends in False. True means the command ran, whatever the row
    ''' count. Parameters are cleared only on success.
    ''' </summary>
    Public Shared Function Execute_comm(ByVal sql_text As String, ByVal command_type As CommandType, ByVal cn As SqlConnection, ByVal que As List(Of SqlParameter)) As Boolean
        Dim cmd As New SqlClient.SqlCommand(sql_text, cn)
        cmd.CommandType = command_type
        If Not que Is Nothing Then
            For Each temp As SqlClient.SqlParameter In que

                cmd.Parameters.Add(temp)
            Next
        End If

        Try
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as trimmed text. The open happens outside the Try,
    ''' so an open failure reaches the caller without closing anything. On success the command is
    ''' always disposed and the connection is closed only when bNeedCloseConn is True.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByRef Mstrsql As String, ByVal cn As SqlConnection, Optional ByVal List As Queue(Of SqlParameter) = Nothing, Optional ByVal myTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal bNeedCloseConn As Boolean = True) As String
        Dim Mcmd As SqlClient.SqlCommand
        Dim strResult As String
        If myTrans Is Nothing Then
            Mcmd = New SqlClient.SqlCommand(Mstrsql, cn)
        Else
            Mcmd = New SqlClient.SqlCommand(Mstrsql, cn, myTrans)
        End If


        If Not List Is Nothing Then
            Do While List.Count > 0
                Mcmd.Parameters.Add(List.Dequeue)
            Loop
        End If

        ' Opening only when not already open lets callers that pass bNeedCloseConn = False reuse
        ' one open connection.
        If cn.State <> ConnectionState.Open Then
            cn.Open()
        End If

        Try
            ' NULL, DBNull and an empty result all become "". Errors are passed on to the caller.
            strResult = comm_fun.convert_string(Mcmd.ExecuteScalar)
            Mcmd.Parameters.Clear()
            Mcmd.Dispose()
            If bNeedCloseConn Then
                cn.Close()
            End If

            Return strResult
        Catch ex As Exception
            If bNeedCloseConn Then
                Mcmd.Dispose()
                cn.Close()
            End If

            ' A bare Throw rethrows the original exception with its stack trace, after the cleanup
            ' above.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The value is stored as a String, and the provider converts it to mParaType when the command
    ''' runs. For example, "12" can go to an Int parameter.
    ''' </summary>
    Public Shared Sub AddSqlPara(ByVal mStrParaName As String, ByVal mStrParaValue As String, ByVal mParaType As SqlDbType, ByVal mCmd As SqlClient.SqlCommand)
        Dim mPara As SqlClient.SqlParameter

        mPara = New SqlClient.SqlParameter(mStrParaName, mParaType)
        mPara.Value = mStrParaValue
        mCmd.Parameters.Add(mPara)

    End Sub

    ''' <summary>
    ''' Binds the first table of a query to a DropDownList. Tables.Count &gt; 0 holds even when the
    ''' query returns no rows, so the blank item is still inserted into an empty list.
    ''' </summary>
    Public Shared Sub bind_dropdownlist(ByVal Mstrsql As String, ByRef ddl_obj As DropDownList, ByVal text_field As String, ByVal value_field As String, ByVal cn As SqlClient.SqlConnection, ByVal IsInsertBlank As Boolean, Optional ByVal list As SqlClient.SqlParameter() = Nothing)
        Dim mds As New Data.DataSet
        mds = comm_fun.getds(Mstrsql, cn, list)
        If mds.Tables.Count > 0 Then
            ddl_obj.DataSource = mds.Tables(0)
            ddl_obj.DataTextField = text_field
            ddl_obj.DataValueField = value_field
            ddl_obj.DataBind()
            If IsInsertBlank Then
                ' Insert(0, "") adds an item whose text and value are both "", at the top.
                ddl_obj.Items.Insert(0, "")
            End If
        Else
            ddl_obj.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the SQL overload, an empty table leaves DataSource unset and skips the blank item.
    ''' DataBind then rebinds whatever source was already assigned.
    ''' </summary>
    Public Shared Sub bind_dropdownlist(ByRef Mdb As DataTable, ByRef ddl_obj As DropDownList, ByVal text_field As String, ByVal value_field As String, ByVal IsInsertBlank As Boolean)

        If Mdb.Rows.Count > 0 Then
            ddl_obj.DataSource = Mdb
            ddl_obj.DataTextField = text_field
            ddl_obj.DataValueField = value_field
            ddl_obj.DataBind()
            If IsInsertBlank Then
                ddl_obj.Items.Insert(0, "")
            End If
        Else
            ddl_obj.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Same as the SQL-based bind_dropdownlist, applied to a ListBox.
    ''' </summary>
    Public Shared Sub bind_listbox(ByVal Mstrsql As String, ByRef ddl_obj As ListBox, ByVal text_field As String, ByVal value_field As String, ByVal cn As SqlClient.SqlConnection, ByVal IsInsertBlank As Boolean, Optional ByVal list As SqlClient.SqlParameter() = Nothing)
        Dim mds As New Data.DataSet
        mds = comm_fun.getds(Mstrsql, cn, list)
        If mds.Tables.Count > 0 Then
            ddl_obj.DataSource = mds.Tables(0)
            ddl_obj.DataTextField = text_field
            ddl_obj.DataValueField = value_field
            ddl_obj.DataBind()
            If IsInsertBlank Then
                ddl_obj.Items.Insert(0, "")
            End If
        Else
            ddl_obj.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Same as the SQL-based bind_dropdownlist, applied to a CheckBoxList. With IsInsertBlank the
    ''' first checkbox has an empty label.
    ''' </summary>
    Public Shared Sub bind_checkboxlist(ByVal Mstrsql As String, ByRef chkl_obj As CheckBoxList, ByVal text_field As String, ByVal value_field As String, ByVal cn As SqlClient.SqlConnection, ByVal IsInsertBlank As Boolean, Optional ByVal list As SqlClient.SqlParameter() = Nothing)
        Dim mds As New Data.DataSet
        mds = comm_fun.getds(Mstrsql, cn, list)
        If mds.Tables.Count > 0 Then
            chkl_obj.DataSource = mds.Tables(0)
            chkl_obj.DataTextField = text_field
            chkl_obj.DataValueField = value_field
            chkl_obj.DataBind()
            If IsInsertBlank Then
                chkl_obj.Items.Insert(0, "")
            End If
        Else
            chkl_obj.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Joins the values of the selected items with "/". For example, with A, B and C where A and C
    ''' are selected, it returns "A/C". With nothing selected it returns "". set_checkboxlist reads
    ''' this format back.
    ''' </summary>
    Public Shared Function get_checkboxlist_value(ByRef CheckList As CheckBoxList) As String
        Dim i As Integer = 0
        Dim strresult As New System.Text.StringBuilder("")
        For i = 0 To CheckList.Items.Count - 1
            If CheckList.Items(i).Selected Then
                ' The separator depends on the built text's length, not the item count. Selected
                ' values "" and "B" therefore give "B", not "/B".
                If strresult.ToString.Length > 0 Then
                    strresult.Append("/")
                End If
                strresult.Append(CheckList.Items(i).Value)
            End If
        Next
        Return strresult.ToString
    End Function

    ''' <summary>
    ''' Same as get_checkboxlist_value, but joins the Text of each selected item.
    ''' </summary>
    Public Shared Function get_checkboxlist_text(ByRef CheckList As CheckBoxList) As String
        Dim i As Integer = 0
        Dim strresult As New System.Text.StringBuilder("")
        For i = 0 To CheckList.Items.Count - 1
            If CheckList.Items(i).Selected Then
                If strresult.ToString.Length > 0 Then
                    strresult.Append("/")
                End If
                strresult.Append(CheckList.Items(i).Text)
            End If
        Next
        Return strresult.ToString
    End Function


    ''' <summary>
    ''' Reverses get_checkboxlist_value. Every item is first cleared, then selected when its Value
    ''' exactly equals one "/"-separated piece. The match is case-sensitive and not trimmed, so
    ''' "A/C" selects A and C but "a/ C" selects neither.
    ''' </summary>
    Public Shared Sub set_checkboxlist(ByVal strCode As String, ByRef CheckList As CheckBoxList)
        Dim i As Integer = 0
        Dim k As Integer = 0
        Dim strs() As String = Split(strCode, "/")

        For i = 0 To CheckList.Items.Count - 1
            CheckList.Items(i).Selected = False
            For k = 0 To strs.Length - 1
                If CheckList.Items(i).Value = strs(k) Then
                    CheckList.Items(i).Selected = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends new copies of every item (text and value) to ddl_to without clearing it first.
    ''' Selection is not copied.
    ''' </summary>
    Public Shared Sub copy_dropdownlist(ByRef ddl_from As DropDownList, ByVal ddl_to As DropDownList)
        Dim i As Integer = 0

        For i = 0 To ddl_from.Items.Count - 1
            ddl_to.Items.Add(New ListItem(ddl_from.Items(i).Text, ddl_from.Items(i).Value))
        Next
    End Sub


    ''' <summary>
    ''' Moves the selected items, or all of them when bln_all is True, from cbo_from to the end of
    ''' cbo_to.
    ''' </summary>
    Public Shared Sub RemoveItemBetweenList(ByVal cbo_from As ListBox, ByVal cbo_to As ListBox, ByVal bln_all As Boolean)
        Dim i As Integer = 0

        Dim Marr As New List(Of Integer)
        Dim m_item As ListItem

        For i = 0 To cbo_from.Items.Count - 1
            m_item = cbo_from.Items(i)
            If m_item.Selected Or bln_all = True Then
                cbo_to.Items.Add(New ListItem(m_item.Text, m_item.Value))
                ' Inserting at the front keeps the indices in descending order. With items 1 and 3
                ' selected, Marr is {3,1}. Removing 3 first leaves index 1 valid, whereas removing
                ' 1 first would shift the old item 3 to index 2.
                Marr.Insert(0, i)
            End If
        Next

        For Each temp As Integer In Marr
            cbo_from.Items.RemoveAt(temp)
        Next
    End Sub

    ''' <summary>
    ''' DBNull, Nothing and whitespace-only values become "". Anything else becomes its trimmed
    ''' ToString, so " ab " returns "ab".
    ''' </summary>
    Public Shared Function convert_string(ByVal Mobj_str As Object) As String
        If IsDBNull(Mobj_str) Then
            Return ""
        End If

        If Mobj_str Is Nothing OrElse Mobj_str.ToString.Trim.Equals("") Then
            Return ""
        End If

        Return Trim(Mobj_str.ToString)
    End Function

    ''' <summary>
    ''' Formats a database or text date. DBNull, Nothing and blank give "". Any value whose year is
    ''' 1900 also gives "". A blank format falls back to date and time for IsOnlyDateTimeType, and
    ''' to date only for the other two types.
    ''' </summary>
    Public Shared Function convert_date(ByVal Mobj_str As Object, ByVal Format_string As String, Optional ByVal Mstrtype As DateType = DateType.IsOnlyDateTimeType) As String
        Dim Mdte As DateTime

        If IsDBNull(Mobj_str) Then
            Return ""
        End If

        If Mobj_str Is Nothing OrElse Mobj_str.ToString.Trim().Equals("") Then
            Return ""
        End If

        ' CDate parses text with the current culture and throws InvalidCastException for text it
        ' cannot read.
        Mobj_str = CDate(Mobj_str)

        If Year(Mobj_str) = 1900 Then
            Return ""
        End If

        ' With DateOrDatetimeType and a blank format, the fallback is the date-only format. The
        ' reparsed value below then always has hour 0, so the result is always date only.
        If Trim(Format_string) = "" Then
            If Mstrtype = DateType.IsOnlyDateTimeType Then
                Format_string = GstrDateTimeFormat
            Else
                Format_string = GstrDateFormat
            End If
        End If

        ' Formats, reparses and tests only the hour. A value at 00:30 with "yyyy-MM-dd HH:mm"
        ' comes out as date only, while 14:05 keeps its time.
        If Mstrtype = DateType.DateOrDatetimeType Then
            Mdte = CDate(Format(Mobj_str, Format_string))
            If Mdte.Hour = 0 Then
                Return Format(Mobj_str, GstrDateFormat)
            Else
                Return Format(Mobj_str, Format_string)
            End If
        Else
            Return Format(Mobj_str, Format_string)
        End If
    End Function

    ''' <summary>
    ''' DBNull, Nothing, blank and non-numeric input give "0". Numeric input comes back as its
    ''' trimmed original text, not reformatted, so " 12.50 " returns "12.50".
    ''' </summary>
    Public Shared Function convert_to_zero(ByVal Mobj_str As Object) As String
        If IsDBNull(Mobj_str) Then
            Return "0"
        End If

        If Mobj_str Is Nothing OrElse Mobj_str.ToString.Trim().Equals("") Then
            Return "0"
        End If

        If Not IsNumeric(Mobj_str) Then
            Return "0"
        End If

        Return Trim(Mobj_str.ToString)

    End Function

    ''' <summary>
    ''' DBNull, Nothing and blank give False. A Boolean value becomes "True" or "False" and converts
    ''' back.
    ''' </summary>
    Public Shared Function convert_to_boolean(ByVal Mobj_str As Object) As Boolean
        If IsDBNull(Mobj_str) Then
            Return False
        End If

        If Mobj_str Is Nothing OrElse Mobj_str.ToString.Trim().Equals("") Then
            Return False
        End If
        ' Convert.ToBoolean on a string accepts only "True" or "False", ignoring case. An integer
        ' value such as 1 becomes "1" and throws FormatException.
        Return Convert.ToBoolean(Mobj_str.ToString)
    End Function


    ''' <summary>
    ''' Turns blank or whitespace-only text, including Nothing, into DBNull.Value for use as a
    ''' parameter value. Other text is returned untrimmed.
    ''' </summary>
    Public Shared Function convert_to_null(ByVal Mstr_data As String) As Object
        If Trim(Mstr_data) = "" Then
            Return DBNull.Value
        Else
            Return Mstr_data
        End If
    End Function


    ''' <summary>
    ''' Flattens text for single-line output. It removes the listed entities and "&lt;br&gt;"
    ''' (lowercase only), turns tabs and line breaks into commas, turns any remaining "&amp;" into a
    ''' full-width ampersand, and turns double quotes into single quotes. For example, "A&amp;amp;B"
    ''' becomes "AB", while "A&amp;B" becomes "A＆B".
    ''' </summary>
    Public Shared Function Change_string(ByVal Mstr_data As Object) As String
        If IsDBNull(Mstr_data) = True Then
            Return ""
        End If

        Mstr_data = Trim(LTrim(RTrim(Mstr_data)))

        If Trim(Mstr_data) = "" Then
            Return ""
        End If
        Mstr_data = Mstr_data.Replace("&nbsp;", "")
        ' The whole "&lt;BR&gt;" and "&lt;P&gt;" sequences are removed before the bare "&lt;" and
        ' "&gt;". In the reverse order the letters BR and P would be left behind.
        Mstr_data = Mstr_data.Replace("&lt;BR&gt;", "")
        Mstr_data = Mstr_data.Replace("&lt;P&gt;", "")
        Mstr_data = Mstr_data.Replace("&lt;", "")
        Mstr_data = Mstr_data.Replace("&gt;", "")
        Mstr_data = Mstr_data.Replace("<br>", "")
        Mstr_data = Mstr_data.Replace("&quot;", "")
        Mstr_data = Mstr_data.Replace("&amp;", "")

        ' Chr(13) is replaced before vbCrLf, so the CRLF pair never matches. "a" CR LF "b" becomes
        ' "a,,b".
        Mstr_data = Mstr_data.Replace(Chr(9), ",")
        Mstr_data = Mstr_data.Replace(Chr(13), ",")
        Mstr_data = Mstr_data.Replace(vbCrLf, ",")
        Mstr_data = Mstr_data.Replace(Chr(10), ",")

        ' This runs after the entity removals, so only ampersands that were not part of a removed
        ' entity are converted.
        Mstr_data = Mstr_data.Replace("&", "＆")

        Mstr_data = Mstr_data.Replace(Chr(34), "'")

        Return Mstr_data
    End Function

    ''' <summary>
    ''' Picks an encoding from the leading bytes. It returns Unicode for FF FE, BigEndianUnicode for
    ''' FE FF and UTF8 for EF BB BF. Any other start, or fewer than two bytes, returns
    ''' Encoding.Default.
    ''' </summary>
    Public Shared Function GetTxtEncoding(ByVal bytes As Byte()) As System.Text.Encoding

        If bytes.Length < 2 Then
            Return System.Text.Encoding.[Default]
        End If

        ' Hex gives uppercase digits without a leading zero. The values compared are all
        ' two-digit, so that makes no difference here.
        Dim first As String = Hex(bytes(0))
        Dim second As String = Hex(bytes(1))


        If first = "FF" And second = "FE" Then
            Return System.Text.Encoding.Unicode
        End If

        If first = "FE" And second = "FF" Then
            Return System.Text.Encoding.BigEndianUnicode
        End If

        If bytes.Length < 3 Then
            Return System.Text.Encoding.[Default]
        End If

        Dim third As String = Hex(bytes(2))
        If first = "EF" And second = "BB" And third = "BF" Then
            Return System.Text.Encoding.UTF8
        End If

        Return System.Text.Encoding.[Default]
    End Function

    ''' <summary>
    ''' Same test as the byte overload. It reads the whole file into memory first and throws if the
    ''' path does not exist.
    ''' </summary>
    Public Shared Function GetTxtEncoding(ByVal path As String) As System.Text.Encoding
        Dim bytes As Byte() = System.IO.File.ReadAllBytes(path)

        If bytes.Length < 2 Then
            Return System.Text.Encoding.[Default]
        End If

        Dim first As String = Hex(bytes(0))
        Dim second As String = Hex(bytes(1))


        If first = "FF" And second = "FE" Then
            Return System.Text.Encoding.Unicode
        End If

        If first = "FE" And second = "FF" Then
            Return System.Text.Encoding.BigEndianUnicode
        End If

        If bytes.Length < 3 Then
            Return System.Text.Encoding.[Default]
        End If

        Dim third As String = Hex(bytes(2))
        If first = "EF" And second = "BB" And third = "BF" Then
            Return System.Text.Encoding.UTF8
        End If

        Return System.Text.Encoding.[Default]
    End Function

    ''' <summary>
    ''' Whitespace-only counts as empty. str_text must not be Nothing, because .Trim is called on it
    ''' directly.
    ''' </summary>
    Public Shared Function check_empty(ByVal str_text As String, ByVal field_name As String) As String
        If Len(str_text.Trim) = 0 Then
            Return "Please fill in '" & field_name & "'"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Empty text always passes. Length is measured in bytes of Encoding.Default, not characters.
    ''' Under a double-byte code page, six CJK characters count as 12 and fail a limit of 10. The
    ''' message reports both the limit and that byte count.
    ''' </summary>
    Public Shared Function check_len(ByVal mstr As String, ByVal mintLength As Integer, ByVal mstrFieldName As String) As String
        If mstr = "" Then
            Return ""
        End If

        If System.Text.Encoding.Default.GetByteCount(mstr) > mintLength Then
            Return "Invalid '" & mstrFieldName & "' .the max. character you can fill is " & mintLength & "  now you have " & System.Text.Encoding.Default.GetByteCount(mstr) & "."
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Empty text passes. Otherwise the text must parse as a date in the current culture, contain
    ''' only single-byte characters and have a year of 1900 or later.
    ''' </summary>
    Public Shared Function check_date(ByVal mstrdate As String, ByVal mfieldname As String) As String
        If mstrdate = "" Then
            Return ""
        End If
        If IsDate(mstrdate) Then
            ' A byte count larger than the character count means some character took more than one
            ' byte, such as a full-width digit. That produces the input-mode message.
            If System.Text.Encoding.Default.GetByteCount(mstrdate) <> Len(mstrdate) Then
                Return "Invalid '" & mfieldname & "'. Please switch to English mode to input date."
            Else
                If Year(CDate(mstrdate)) < 1900 Then
                    Return "Invalid '" & mfieldname & "'.Year should later than 1900."
                End If
            End If
            Return ""
        Else
            Return "Invalid '" & mfieldname & "' or date format is wrong.(Date format is yyyy-mm-dd)"
        End If
    End Function

    ''' <summary>
    ''' Compares two dates by day count using the operator in mCompareSign. An empty mstrdate
    ''' passes, but an empty compare date fails IsDate and is reported. An unknown operator passes.
    ''' </summary>
    Public Shared Function check_date_range(ByVal mstrdate As String, ByVal mstrCompareDate As String, ByVal mfieldname As String, ByVal mCompareFieldName As String, ByVal mCompareSign As String) As String
        Dim mstrSign As String


        If mstrdate = "" Then
            Return ""
        End If
        If Not IsDate(mstrdate) Then
            Return "Invalid '" & mfieldname & "'.Format should be yyyy-mm-dd."
        End If

        If Not IsDate(mstrCompareDate) Then
            Return "Invalid '" & mCompareFieldName & "'.Format should be yyyy-mm-dd."
        End If

        mstrSign = mCompareSign

        ' DateDiff returns compare date minus mstrdate in days. With mstrdate on the 10th and the
        ' compare date on the 12th, the result is 2, so ">=" and ">" fail while "<=" and "<" pass.
        If mstrSign = ">=" Then
            If DateDiff(DateInterval.Day, CDate(mstrdate), CDate(mstrCompareDate)) > 0 Then
                Return "'" & mfieldname & "' should greater than or equal to '" & mCompareFieldName & "'."
            End If
        ElseIf mstrSign = ">" Then
            If DateDiff(DateInterval.Day, CDate(mstrdate), CDate(mstrCompareDate)) >= 0 Then
                Return "'" & mfieldname & "' should greater than  '" & mCompareFieldName & "'."
            End If
        ElseIf mstrSign = "<=" Then
            If DateDiff(DateInterval.Day, CDate(mstrdate), CDate(mstrCompareDate)) < 0 Then
                Return "'" & mfieldname & "' should earlier than or equal to '" & mCompareFieldName & "'."
            End If
        ElseIf mstrSign = "<" Then
            If DateDiff(DateInterval.Day, CDate(mstrdate), CDate(mstrCompareDate)) <= 0 Then
                Return "'" & mfieldname & "' should earlier than  '" & mCompareFieldName & "'."
            End If
        ElseIf mstrSign = "=" Then
            If Not DateDiff(DateInterval.Day, CDate(mstrdate), CDate(mstrCompareDate)) = 0 Then
                Return "'" & mfieldname & "' should equal to '" & mCompareFieldName & "'."
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Checks yyyy-mm input by appending "-01" to make the first day of the month. Unlike
    ''' check_date, the year is tested before the single-byte check.
    ''' </summary>
    Public Shared Function check_ym(ByVal mstrdate As String, ByVal mfieldname As String) As String
        If mstrdate = "" Then
            Return ""
        End If
        ' The error messages below show the field as typed, but every test uses this extended
        ' text.
        mstrdate = mstrdate & "-01"
        If IsDate(mstrdate) Then
            If Year(CDate(mstrdate)) < 1900 Then
                Return "Invalid '" & mfieldname & "'. Year should later than 1900."
            End If
            If System.Text.Encoding.Default.GetByteCount(mstrdate) <> Len(mstrdate) Then
                Return "Invalid '" & mfieldname & "'. please switch to English mode to input date. "
            End If
            Return ""
        Else
            Return "Invalid '" & mfieldname & "'.Format should be yyyy-mm."
        End If
    End Function

    ''' <summary>
    ''' Empty passes. Otherwise the text must be numeric, a whole number and within intMin..intMax
    ''' inclusive. A value beyond the Long range makes CLng throw.
    ''' </summary>
    Public Shared Function check_integer(ByVal mstrqty As String, ByVal mfieldname As String, ByVal intMin As Integer, ByVal intMax As Integer) As String
        If mstrqty = "" Then
            Return ""
        End If
        If IsNumeric(mstrqty) Then
            ' The text must equal its own Long form exactly. "12.5" becomes "12" and gets the
            ' decimal message. " 12", "012" and "+5" also differ from their Long form, so they get
            ' that message too.
            If mstrqty = CStr(CLng(mstrqty)) Then
                If CDbl(mstrqty) >= intMin And CDbl(mstrqty) <= intMax Then
                    Return ""
                Else
                    Return "Invalid '" & mfieldname & "'.it should between " & intMin & " and " & intMax
                End If
            Else
                Return "Invalid '" & mfieldname & "'.It should not have decimal."
            End If
        Else
            Return "Invalid '" & mfieldname & "'.It should be numeric."
        End If
    End Function

    ''' <summary>
    ''' Empty passes. Otherwise the text must be numeric and within intMin..intMax inclusive,
    ''' compared as Double, with no limit on decimal places.
    ''' </summary>
    Public Shared Function check_decimal(ByVal mstrqty As String, ByVal mfieldname As String, ByVal intMin As Double, ByVal intMax As Double) As String
        If mstrqty = "" Then
            Return ""
        End If
        If IsNumeric(mstrqty) Then
            If CDbl(mstrqty) >= intMin And CDbl(mstrqty) <= intMax Then
                Return ""
            Else
                Return "Invalid '" & mfieldname & "'.It should between " & intMin & " and " & intMax
            End If
        Else
            Return "Invalid '" & mfieldname & "'.It should be numeric"
        End If
    End Function

    ''' <summary>
    ''' Returns True when any character is above U+00FF. An empty string returns False.
    ''' </summary>
    Public Function check_chinese(ByVal str As String) As Boolean
        Dim Chinese As Boolean = False
        Dim uc As New System.Text.UnicodeEncoding()
        Dim bs As Byte() = uc.GetBytes(str)
        ' The i += 1 in the body plus the loop step visit only the odd indices 1, 3, 5, which are
        ' the high bytes of each UTF-16LE character. "aé" gives zeros there and returns False,
        ' while "a中" hits a non-zero byte and returns True.
        For i As Integer = 0 To bs.Length - 1 Step +1
            i += 1
            If bs(i) <> 0 Then
                Chinese = True
                Exit For
            Else
                Chinese = False
            End If
        Next
        Return Chinese
    End Function

    ''' <summary>
    ''' Returns "" for an acceptable password, otherwise the first failing rule's message. The
    ''' checks run in a fixed order: characters above U+00FF, then at least six characters, then not
    ''' all the same character, then at least one ASCII digit, uppercase and lowercase letter.
    ''' "Abc123" passes, while "abc123" fails for lack of an uppercase letter.
    ''' </summary>
    Public Function check_pwd(ByVal str_pwd As String) As String
        If Me.check_chinese(str_pwd) Then
            Return "密码中有无效字符"
        End If

        ' Length is counted in characters. check_chinese has already refused characters above
        ' U+00FF.
        Dim length As Integer = str_pwd.Length

        If length < 6 Then
            Return "密码最小的长度为6位 "
        End If
        '判断是否全部字符重复
        Dim i As Integer = 1
        ' c starts at 1 for the first character itself and counts later positions equal to it.
        ' "aaaaaa" reaches c = 6 = length and is rejected.
        Dim c As Integer = 1
        While i <= length - 1
            If str_pwd.Chars(0) = str_pwd.Chars(i) Then
                c = c + 1
            End If
            i = i + 1
        End While

        If c = length Then
            Return "密码不能全部字符相同. "
        End If

        Dim b_number As Boolean = False
        Dim b_eng_lower As Boolean = False
        Dim b_eng_upper As Boolean = False
        i = 0
        While i <= length - 1
            ' The Asc ranges are the ASCII codes of '0'–'9', 'A'–'Z' and 'a'–'z'. Full-width
            ' digits or letters therefore do not count.
            If Asc(str_pwd.Chars(i)) >= 48 And Asc(str_pwd.Chars(i)) <= 57 And b_number = False Then
                b_number = True
            End If
            If Asc(str_pwd.Chars(i)) >= 65 And Asc(str_pwd.Chars(i)) <= 90 And b_eng_upper = False Then
                b_eng_upper = True
            End If
            If Asc(str_pwd.Chars(i)) >= 97 And Asc(str_pwd.Chars(i)) <= 122 And b_eng_lower = False Then
                b_eng_lower = True
            End If
            i = i + 1
        End While

        ' All three flags must be set. One missing class is enough to fail.
        If b_number = False Or b_eng_upper = False Or b_eng_lower = False Then
            Return "密码组合至少存在一位大写英文字母、一位小写英文字母和数字."
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Checks one address or a ";"-separated list and returns the first error found. ".." anywhere
    ''' fails at once.
    ''' </summary>
    Public Shared Function check_email_format(ByVal mStrEmail As String) As String
        Dim Marr_string As Array
        Dim mstrError As String
        Marr_string = Nothing
        If InStr(mStrEmail, "..") > 0 Then
            Return "Invalid Email format."
        End If
        If InStr(mStrEmail, ";") > 0 Then
            Marr_string = Split(mStrEmail, ";")
            For Each mstrone In Marr_string
                mstrError = comm_fun.CheckSingleEmail(CStr(mstrone))
                If mstrError.Trim() <> "" Then
                    Return mstrError
                End If
            Next
        Else
            Return comm_fun.CheckSingleEmail(mStrEmail)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Requires exactly one "@" with non-empty text on both sides. Each side may hold only ASCII
    ''' letters, digits and "_", "-", "." or ";", and must not start or end with ".". The domain
    ''' needs no dot, so "a@b" passes, while "a@.c" fails. Empty input passes.
    ''' </summary>
    Public Shared Function CheckSingleEmail(ByVal MstrEmail As String) As String
        Dim Marr_String As Array
        Dim mstrtmp As String
        Dim c As String
        Dim k As Integer
        Marr_String = Nothing
        If MstrEmail = "" Then
            Return ""
        End If
        Marr_String = Split(MstrEmail, "@")
        ' UBound of 1 means exactly two parts. "a@b@c" gives 2 and fails.
        If UBound(Marr_String) <> 1 Then
            Return "Invalid Email format."
        End If
        For Each mstrtmp In Marr_String
            If Len(mstrtmp) <= 0 Then
                Return "Invalid Email format."
            Else
                For k = 1 To Len(mstrtmp)
                    c = LCase(Mid(mstrtmp, k, 1))
                    ' LCase lets uppercase letters pass. IsNumeric on a single character accepts
                    ' the digits.
                    If InStr("abcdefghijklmnopqrstuvwxyz_-.;", c) <= 0 And Not IsNumeric(c) Then
                        Return "Invalid Email format."
                    End If
                Next
                ' Together with the ".." test in check_email_format, this rules out empty
                ' dot-separated labels.
                If Left(mstrtmp, 1) = "." Or Right(mstrtmp, 1) = "." Then
                    Return "Invalid Email format."
                End If
            End If
        Next
        Return ""
    End Function


    ''' <summary>
    ''' Turns an enumFileExtensionType into the ";"-joined, lowercase, dot-prefixed list that
    ''' fn_check_upload_file compares against.
    ''' </summary>
    Private Shared Function fn_convert_to_file_extension_string(ByVal enumFileExtension As enumFileExtensionType) As String
        Dim strFileExtensions As String = ""

        If enumFileExtension = enumFileExtensionType.GeneralImage Then
            strFileExtensions = ".bmp;.jpg;.jpeg;.gif;.png"
        ElseIf enumFileExtension = enumFileExtensionType.Word Then
            strFileExtensions = ".doc;.docx"
        ElseIf enumFileExtension = enumFileExtensionType.PowerPoint Then
            strFileExtensions = ".ppt;.pptx"
        ElseIf enumFileExtension = enumFileExtensionType.Excel Then
            strFileExtensions = ".xls;.xlsx"
        ElseIf enumFileExtension = enumFileExtensionType.Word03 Then
            strFileExtensions = ".doc"
        ElseIf enumFileExtension = enumFileExtensionType.PowerPoint03 Then
            strFileExtensions = ".ppt"
        ElseIf enumFileExtension = enumFileExtensionType.Excel03 Then
            strFileExtensions = ".xls"
        ElseIf enumFileExtension = enumFileExtensionType.Word07 Then
            strFileExtensions = ".docx"
        ElseIf enumFileExtension = enumFileExtensionType.PowerPoint07 Then
            strFileExtensions = ".pptx"
        ElseIf enumFileExtension = enumFileExtensionType.Excel07 Then
            strFileExtensions = ".xlsx"
        ElseIf enumFileExtension = enumFileExtensionType.PDF Then
            strFileExtensions = ".pdf"
        Else
            strFileExtensions = ""
        End If

        Return strFileExtensions
    End Function


    ''' <summary>
    ''' 进行上传控件文件检查，返回错误消息
    ''' </summary>
    ''' <param name="bfu_upload_file">上传控件</param>
    ''' <param name="str_allowed_extensions">运行上传的文件扩展名，用";"分隔,填空则不检查扩展名</param>
    ''' <param name="dbl_file_size_kb">允许的文件大小KB，填0则不检查大小</param>
    ''' <returns>空白为成功，不等于空则返回错误描述</returns>
    Public Shared Function fn_check_upload_file(ByRef bfu_upload_file As HtmlControls.HtmlInputFile, ByVal str_allowed_extensions As String, ByVal dbl_file_size_kb As Double) As String
        Dim strReturn As String = ""
        ' With no file chosen, the function returns a prompt message instead of "".
        If bfu_upload_file.PostedFile.FileName.Length > 0 Then

            '第0步，进行exe可执行文件的检查
            If CheckIsEXE(bfu_upload_file) Then

                strReturn = "上传文件为可执行文件，禁止上传"
                Return strReturn
            End If

            '第一步进行扩展名检查
            Dim strFullFileName As String = bfu_upload_file.PostedFile.FileName
            ' GetExtension keeps the dot and is lowercased here, so "Photo.JPG" gives ".jpg". The
            ' allowed entries are compared case-sensitively, so they must also be lowercase with a
            ' leading dot.
            Dim strUploadExtensionName As String = System.IO.Path.GetExtension(strFullFileName).ToLower()
            If Not String.IsNullOrEmpty(str_allowed_extensions) Then
                Dim blnAllowedExtension As Boolean = False
                ' Blank entries from doubled ";" are dropped. An empty or Nothing list skips this
                ' check entirely.
                Dim strArrAllowedExtensions() As String = str_allowed_extensions.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each strTempExtension As String In strArrAllowedExtensions
                    If strTempExtension.Equals(strUploadExtensionName) Then
                        blnAllowedExtension = True
                        Exit For
                    End If
                Next

                If Not blnAllowedExtension Then
                    strReturn = "上传文件类型仅限" & str_allowed_extensions.Replace(";", " ")
                    Return strReturn
                End If
            End If


            '第2步，进行文件名敏感检查
            Dim blnCanUpload As Boolean = True
            ' These entries are searched for anywhere in the lowercased full name, not only at the
            ' end. "data.rar.txt" and "x.aspx" (which contains ".asp") are both refused.
            Dim strArrSensitiveName() As String = ".asp;;.php;;.exe;;.cgi;;.asa;;.bat;;.zip;;.rar;;.7z".Split(New String() {";;"}, StringSplitOptions.RemoveEmptyEntries)
            For Each temp_item As String In strArrSensitiveName
                ' The test runs on the posted file name, which may include the client's path, so a
                ' matching folder name also refuses the file.
                If strFullFileName.ToLower().IndexOf(temp_item) <> -1 Then
                    blnCanUpload = False
                    Exit For

                End If
            Next

            If Not blnCanUpload Then
                strReturn = "上传文件的文件名含有敏感字符，请修改文件名重试。"
                Return strReturn
            End If

            'End 第2步，进行文件名敏感检查


            Dim strArrImageExtensions() As String = fn_convert_to_file_extension_string(enumFileExtensionType.GeneralImage).Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
            ' Any image extension appearing anywhere in the name triggers the content check.
            ' "a.jpg.pdf" must decode as an image even though its extension is .pdf.
            For Each temp_image_ext As String In strArrImageExtensions
                If strFullFileName.ToLower().IndexOf(temp_image_ext) <> -1 Then

                    If Not CheckIsImage(bfu_upload_file) Then
                        strReturn = "上传文件扩展名为图片类型，但文件并非为图片，禁止上传"
                        Return strReturn
                    End If
                End If
            Next


            '第三步，进行文件大小检查
            '上传的文件大小 单位byte
            If dbl_file_size_kb > 0 AndAlso bfu_upload_file.PostedFile.ContentLength > dbl_file_size_kb * 1024 Then
                Dim dbl_file_size_mb As Double = 0
                ' The message uses whole megabytes once the limit reaches 1024 KB, rounding down.
                ' A 1536 KB limit is reported as "1MB". Below 1024 KB, as with 500, it is reported
                ' in KB.
                dbl_file_size_mb = Math.Floor(dbl_file_size_kb / 1024)
                If dbl_file_size_mb > 0 Then
                    strReturn = "上传文件大小限制为" & dbl_file_size_mb & "MB"
                    Return strReturn
                Else
                    strReturn = "上传文件大小限制为" & dbl_file_size_kb & "KB"
                    Return strReturn
                End If
            End If

        Else
            strReturn = "请选择文件上传"
            Return strReturn
        End If


        ' Reaching this point means every check passed, and strReturn is still "".
        Return strReturn
    End Function

    ''' <summary>
    ''' 进行上传控件文件检查，返回错误消息
    ''' </summary>
    ''' <param name="bfu_upload_file">上传控件</param>
    ''' <param name="enumFileExtension">允许上传的文件扩展名</param>
    ''' <param name="dbl_file_size_kb">允许的文件大小KB，填0则不检查大小</param>
    ''' <returns>空白为成功，不等于空则返回错误描述</returns>
    Public Shared Function fn_check_upload_file(ByRef bfu_upload_file As HtmlControls.HtmlInputFile, ByVal enumFileExtension As enumFileExtensionType, ByVal dbl_file_size_kb As Double) As String
        ' A None argument maps to "", which turns off the extension check in the string overload.
        Dim strAllowedExtensions As String = ""
        strAllowedExtensions = fn_convert_to_file_extension_string(enumFileExtension)
        Return fn_check_upload_file(bfu_upload_file, strAllowedExtensions, dbl_file_size_kb)
    End Function

    ''' <summary>
    ''' Returns True when System.Drawing can decode an image from the posted stream. Any exception,
    ''' or an empty file name, gives False.
    ''' </summary>
    Public Shared Function CheckIsImage(ByVal txt_file As HtmlControls.HtmlInputFile) As Boolean

        Try
            If txt_file.PostedFile.FileName.Length > 0 Then
                Dim myImage As System.Drawing.Image
                ' FromStream reads from the stream's current position, so any bytes already read
                ' from InputStream are not seen here.
                myImage = System.Drawing.Image.FromStream(txt_file.PostedFile.InputStream)
                myImage.Dispose()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the first two bytes match one of the fixed signatures. The length test is
    ''' on the file name, not the content.
    ''' </summary>
    Public Shared Function CheckIsEXE(ByVal txt_file As HtmlControls.HtmlInputFile) As Boolean
        If txt_file.PostedFile.FileName.Length <= 2 Then
            Return False
        End If
        Dim bytesFileType(1) As Byte
        ' Reading advances the InputStream position by up to two bytes. If fewer bytes arrive, the
        ' unfilled array entries stay zero.
        txt_file.PostedFile.InputStream.Read(bytesFileType, 0, 2)
        Dim bytesSpecialFileType() As String = {"4D5A", "4E45", "4C45", "4C58", "5045"}
        ' "X2" gives two uppercase hex digits per byte, matching the four-character entries in the
        ' list.
        Dim bytesRealFileType As String = bytesFileType(0).ToString("X2") & bytesFileType(1).ToString("X2")
        For Each temp_key As String In bytesSpecialFileType
            If temp_key = bytesRealFileType Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Registers msg once per page type and script_name. The True argument adds the script tags, so
    ''' msg must be bare script.
    ''' </summary>
    Public Shared Sub RegisterScript(ByVal p As Web.UI.Page, ByVal script_name As String, ByVal msg As String)
        Dim cstype As Type = p.GetType()
        Dim cs As ClientScriptManager = p.ClientScript
        If Not cs.IsStartupScriptRegistered(cstype, script_name) Then
            cs.RegisterStartupScript(cstype, script_name, msg, True)
        End If
    End Sub

    ''' <summary>
    ''' Shows a browser alert when the page loads, for example alert("Saved");. str_msg is placed
    ''' between double quotes as given.
    ''' </summary>
    Public Shared Sub mesbox(ByVal p As System.Web.UI.Page, ByVal str_msg As String)
        Dim cstype As Type = p.GetType()
        Dim cs As ClientScriptManager = p.ClientScript
        ' The fixed key "" means only the first mesbox call in a request registers its alert.
        ' Later calls see the key as already registered.
        If Not cs.IsStartupScriptRegistered(cstype, "") Then
            cs.RegisterStartupScript(cstype, "", "alert(""" & str_msg & """);", True)
        End If
    End Sub

    ''' <summary>
    ''' Sends an HTML, UTF-8 mail through SystemParameter.SmtpServer(). A blank sender is replaced
    ''' by SystemParameter.Administrator(). Send runs synchronously and its exceptions reach the
    ''' caller.
    ''' </summary>
    Public Shared Sub SendMailHtml(ByVal EmailFrom As String, ByVal EmailTo As String, ByVal EmailSubject As String, ByVal EmailBody As String)
        Dim PWD As String = SystemParameter.PWD()
        Dim smtpServer As String = SystemParameter.SmtpServer()
        If EmailFrom = "" Then
            EmailFrom = SystemParameter.Administrator()
        End If

        Dim mSmtp As New System.Net.Mail.SmtpClient
        mSmtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
        mSmtp.Host = smtpServer
        ' The sender address doubles as the SMTP user name, with SystemParameter.PWD() as the
        ' password.
        mSmtp.Credentials = New System.Net.NetworkCredential(EmailFrom, PWD)

        Dim mMessage As New System.Net.Mail.MailMessage()
        mMessage.From = New System.Net.Mail.MailAddress(EmailFrom)

        Dim MailMultiEmails() As String
        ' Recipients are ";"-separated and blank pieces are skipped. A malformed address makes
        ' MailAddress throw before anything is sent.
        MailMultiEmails = Split(EmailTo, ";")
        Dim c As Integer
        For c = 0 To UBound(MailMultiEmails)
            If MailMultiEmails(c) <> "" Then
                ' Recipients are trimmed here, but the attachment overload adds them untrimmed.
                mMessage.To.Add(New System.Net.Mail.MailAddress((MailMultiEmails(c)).Trim()))
            End If
        Next c


        mMessage.Subject = EmailSubject
        mMessage.SubjectEncoding = System.Text.Encoding.UTF8
        mMessage.Body = EmailBody
        mMessage.BodyEncoding = System.Text.Encoding.UTF8
        mMessage.IsBodyHtml = True
        mSmtp.Send(mMessage)
    End Sub

    ''' <summary>
    ''' Same as the overload above, plus attachments. Entries that are blank or name a missing file
    ''' are skipped silently. Attachments must not be Nothing.
    ''' </summary>
    Public Shared Sub SendMailHtml(ByVal EmailFrom As String, ByVal EmailTo As String, ByVal EmailSubject As String, ByVal EmailBody As String, ByVal Attachments As List(Of String))
        Dim PWD As String = SystemParameter.PWD()
        Dim smtpServer As String = SystemParameter.SmtpServer()
        If EmailFrom = "" Then
            EmailFrom = SystemParameter.Administrator()
        End If

        Dim mSmtp As New System.Net.Mail.SmtpClient
        mSmtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
        mSmtp.Host = smtpServer
        mSmtp.Credentials = New System.Net.NetworkCredential(EmailFrom, PWD)

        Dim mMessage As New System.Net.Mail.MailMessage()
        mMessage.From = New System.Net.Mail.MailAddress(EmailFrom)

        Dim MailMultiEmails() As String
        MailMultiEmails = Split(EmailTo, ";")
        Dim c As Integer
        For c = 0 To UBound(MailMultiEmails)
            If MailMultiEmails(c) <> "" Then
                ' Unlike the overload without attachments, each recipient is used exactly as
                ' split, spaces included.
                mMessage.To.Add(New System.Net.Mail.MailAddress(MailMultiEmails(c)))
            End If
        Next c


        ' Each Attachment opens its file. The files stay open until the message is disposed.
        For Each temp As String In Attachments
            If Not temp = "" Then

                If (System.IO.File.Exists(temp)) Then
                    mMessage.Attachments.Add(New System.Net.Mail.Attachment(temp))
                End If
            End If
        Next

        mMessage.Subject = EmailSubject
        mMessage.SubjectEncoding = System.Text.Encoding.UTF8
        mMessage.Body = EmailBody
        mMessage.BodyEncoding = System.Text.Encoding.UTF8
        mMessage.IsBodyHtml = True
        mSmtp.Send(mMessage)
        ' Disposing the message releases the attachment file handles. It runs only after Send
        ' succeeds.
        mMessage.Dispose()
    End Sub

End Class
