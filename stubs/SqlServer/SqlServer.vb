' Stand-in for SQL Server, which can't be had here. It speaks enough TDS 7.4 on 127.0.0.1:1433 for
' Mono's System.Data.SqlClient (prelogin without encryption, login, SQL batches, RPC calls of
' sp_executesql and of stored procedures) and keeps the data in SQLite (Mono.Data.Sqlite, in
' memory). At start it runs the T-SQL scripts named on its command line, batches split on GO.
' Of T-SQL it takes only the forms the project's SQL uses: getdate(), + joining strings,
' @@rowcount, and CREATE PROCEDURE ... AS BEGIN ... END, whose body runs statement by statement
' (statements end with ;) with declare @v, set @v = ... and select @v = ....

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Keeps all data in an in-memory SQLite database and all procedures in a dictionary, both filled
''' by the startup scripts and then by clients, so nothing outlives the process, unlike SQL Server,
''' which keeps databases and procedures on disk. Result columns are described from the values
''' SQLite returns, not from declared column types.
''' </summary>
Module SqlServer

    Private Class Procedure
        Public parameters As New List(Of String)
        Public body As String
    End Class

    ''' <summary>
    ''' A result column: its TDS type (INTN, BITN, FLTN, DATETIMN, DECIMALN or NVARCHAR), the
    ''' size of an INTN and the scale of a DECIMALN.
    ''' </summary>
    Private Class Column
        Public name As String
        Public type As Byte = &HE7
        Public size As Byte = 4
        Public scale As Byte = 0
    End Class

    Private Const PacketSize As Integer = 4096
    ''' <summary>
    ''' Chinese_PRC_CI_AS (LCID 0x0804): varchar values are in code page 936.
    ''' </summary>
    Private ReadOnly collation As Byte() = {&H4, &H8, &HD0, &H0, &H0}
    Private ReadOnly ansi As Encoding = Encoding.GetEncoding(936)
    Private ReadOnly procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
    Private db As SqliteConnection

    Sub Main(ByVal args As String())
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        For Each script As String In args
            For Each batch As String In Regex.Split(File.ReadAllText(script), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                build(Sub(w) run_batch(batch, new_variables(), w, &HFD))
            Next
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Function new_variables() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

    Private Function build(ByVal write As Action(Of BinaryWriter)) As Byte()
        Dim output As New MemoryStream()
        write(New BinaryWriter(output))
        Return output.ToArray()
    End Function

    Private Sub serve(ByVal client As TcpClient)
        Try
            Using stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message As Byte() = read_message(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12
                            send_message(stream, prelogin_answer())
                        Case &H10
                            send_message(stream, login_answer())
                        Case &H1, &H3
                            send_message(stream, answer(type, message))
                        Case &H6
                            send_message(stream, build(Sub(w) write_done(w, &HFD, &H20, 0)))
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
        client.Close()
    End Sub

    ''' <summary>
    ''' Reads one message, joining its packets up to the one marked end of message. Nothing when
    ''' the client has gone.
    ''' </summary>
    Private Function read_message(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = read_exact(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body As Byte() = read_exact(stream, header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function read_exact(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n <= 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Private Sub send_message(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packet_id As Integer = 1
        Do
            Dim length As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + length = data.Length
            Dim header As Byte() = {4, If(last, 1, 0), (length + 8) >> 8, (length + 8) And &HFF, 0, 0, packet_id Mod 256, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, length)
            offset += length
            packet_id += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Function prelogin_answer() As Byte()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS
        Dim options As Byte()() = {New Byte() {14, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Return build(Sub(w)
                         Dim offset As Integer = options.Length * 5 + 1
                         For i As Integer = 0 To options.Length - 1
                             w.Write(New Byte() {i, offset >> 8, offset And &HFF, 0, options(i).Length})
                             offset += options(i).Length
                         Next
                         w.Write(CByte(&HFF))
                         For Each value As Byte() In options
                             w.Write(value)
                         Next
                     End Sub)
    End Function

    ''' <summary>
    ''' The login message is never read: any user name and password are accepted and the database is
    ''' always reported as master, unlike SQL Server, which checks the login (failing it with error
    ''' 18456) and switches to the database the client asked for.
    ''' </summary>
    Private Function login_answer() As Byte()
        Return build(Sub(w)
                         token(w, &HE3, build(Sub(b)
                                                  b.Write(CByte(1))
                                                  b_varchar(b, "WeiXin")
                                                  b_varchar(b, "master")
                                              End Sub))
                         token(w, &HE3, build(Sub(b)
                                                  b.Write(New Byte() {7, 5})
                                                  b.Write(collation)
                                                  b.Write(CByte(0))
                                              End Sub))
                         token(w, &HE3, build(Sub(b)
                                                  b.Write(CByte(4))
                                                  b_varchar(b, PacketSize.ToString())
                                                  b_varchar(b, PacketSize.ToString())
                                              End Sub))
                         token(w, &HAD, build(Sub(b)
                                                  b.Write(New Byte() {1, &H74, 0, 0, 4})
                                                  b_varchar(b, "SqlServer")
                                                  b.Write(New Byte() {14, 0, 0, 0})
                                              End Sub))
                         write_done(w, &HFD, 0, 0)
                     End Sub)
    End Function

    ''' <summary>
    ''' Runs a SQL batch (type 1) or an RPC call (type 3) and answers with its tokens; an error
    ''' ends the answer with an ERROR token.
    ''' </summary>
    Private Function answer(ByVal type As Byte, ByVal message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Return build(Sub(w)
                         Try
                             SyncLock db
                                 If type = 1 Then
                                     run_batch(Encoding.Unicode.GetString(r.ReadBytes(message.Length)), new_variables(), w, &HFD)
                                     write_done(w, &HFD, 0, 0)
                                 Else
                                     run_rpc(r, w)
                                 End If
                             End SyncLock
                         Catch ex As Exception
                             token(w, &HAA, build(Sub(b)
                                                      b.Write(50000)
                                                      b.Write(New Byte() {1, 16})
                                                      b.Write(CUShort(ex.Message.Length))
                                                      b.Write(Encoding.Unicode.GetBytes(ex.Message))
                                                      b_varchar(b, "SqlServer")
                                                      b_varchar(b, "")
                                                      b.Write(1)
                                                  End Sub))
                             write_done(w, If(type = 1, &HFD, &HFE), 2, 0)
                         End Try
                     End Sub)
    End Function

    ''' <summary>
    ''' sp_executesql (ProcID 10: statement, declarations, then the named values) or a stored
    ''' procedure by name; output parameters go back as RETURNVALUE tokens.
    ''' </summary>
    Private Sub run_rpc(ByVal r As BinaryReader, ByVal w As BinaryWriter)
        Dim name_length As Integer = r.ReadUInt16()
        Dim name As String = "sp_executesql"
        If name_length = &HFFFF Then
            r.ReadUInt16()
        Else
            name = Encoding.Unicode.GetString(r.ReadBytes(name_length * 2))
        End If
        r.ReadUInt16()
        Dim unnamed As New List(Of Object)
        Dim variables As Dictionary(Of String, Object) = new_variables()
        Dim outputs As New Dictionary(Of String, Integer)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim parameter As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            Dim status As Byte = r.ReadByte()
            Dim value As Object = read_value(r)
            If parameter = "" Then
                unnamed.Add(value)
            Else
                variables(parameter) = value
            End If
            If (status And 1) = 1 Then outputs(parameter) = unnamed.Count + variables.Count - 1
        End While

        ' The declarations string that sp_executesql gets as its second argument is not read, so
        ' each parameter keeps the type its TDS value had, unlike SQL Server, which takes
        ' parameter types from that string.
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            run_batch(CStr(unnamed(0)), variables, w, &HFF)
        Else
            Dim proc As Procedure = Nothing
            If Not procedures.TryGetValue(name, proc) Then Throw New Exception("Could not find stored procedure '" & name & "'.")
            For Each parameter As String In proc.parameters
                ' A parameter the caller leaves out becomes NULL, and defaults written in the
                ' procedure header are dropped, unlike SQL Server, which uses a missing
                ' parameter's default and fails the call when it has none.
                If Not variables.ContainsKey(parameter) Then variables(parameter) = DBNull.Value
            Next
            run_batch(proc.body, variables, w, &HFF)
        End If

        w.Write(CByte(&H79))
        ' The return status is always 0, unlike SQL Server, which sends the value the procedure
        ' returned.
        w.Write(0)
        For Each output As KeyValuePair(Of String, Integer) In outputs
            Dim value As Object = variables(output.Key)
            Dim col As Column = column_for(output.Key, New List(Of Object()) From {New Object() {value}}, 0)
            w.Write(CByte(&HAC))
            w.Write(CUShort(output.Value))
            b_varchar(w, output.Key)
            w.Write(CByte(1))
            w.Write(0)
            w.Write(CUShort(1))
            write_type(w, col)
            write_value(w, col, value)
        Next
        write_done(w, &HFE, 0, 0)
    End Sub

    ''' <summary>
    ''' A parameter's TYPE_INFO and value, as a value for SQLite: text, whole number, real, or a
    ''' date as "yyyy-MM-dd HH:mm:ss.fff" text.
    ''' </summary>
    Private Function read_value(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF
                If r.ReadUInt16() = &HFFFF Then Throw New NotSupportedException("Values over 8000 bytes are not supported.")
                r.ReadBytes(5)
                Dim length As Integer = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Dim text As Byte() = r.ReadBytes(length)
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, ansi).GetString(text)
            Case &H6A, &H6C
                r.ReadBytes(2)
                Dim scale As Byte = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As Byte() = r.ReadBytes(length - 1)
                Array.Resize(magnitude, 16)
                ' Decimal and numeric parameters reach SQLite as Double, so digits beyond what a
                ' Double holds are lost, unlike SQL Server, which keeps them exact.
                Return CDbl(New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale))
            Case &H26, &H68, &H6D, &H6F
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim bytes As Byte() = r.ReadBytes(length)
                If type = &H6D Then
                    Return If(length = 4, BitConverter.ToSingle(bytes, 0), BitConverter.ToDouble(bytes, 0))
                ElseIf type = &H6F AndAlso length = 4 Then
                    Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(bytes, 0)).AddMinutes(BitConverter.ToUInt16(bytes, 2)).ToString("yyyy-MM-dd HH:mm:ss.fff")
                ElseIf type = &H6F Then
                    Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) / 0.3).ToString("yyyy-MM-dd HH:mm:ss.fff")
                End If
                Select Case length
                    Case 1
                        Return CLng(bytes(0))
                    Case 2
                        Return CLng(BitConverter.ToInt16(bytes, 0))
                    Case 4
                        Return CLng(BitConverter.ToInt32(bytes, 0))
                    Case Else
                        Return BitConverter.ToInt64(bytes, 0)
                End Select
            Case Else
                Throw New NotSupportedException("TDS type " & type & " is not supported.")
        End Select
    End Function

    Private Sub run_batch(ByVal sql As String, ByVal variables As Dictionary(Of String, Object), ByVal w As BinaryWriter, ByVal done_token As Byte)
        sql = Regex.Replace(sql, "--[^\r\n]*", "")
        Dim proc As Match = Regex.Match(sql, "^\s*create\s+proc(?:edure)?\s+(\w+)(.*?)\bas\s+begin\b(.*)\bend\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If proc.Success Then
            Dim kept As New Procedure With {.body = proc.Groups(3).Value}
            For Each parameter As Match In Regex.Matches(proc.Groups(2).Value, "@\w+")
                kept.parameters.Add(parameter.Value)
            Next
            procedures(proc.Groups(1).Value) = kept
            write_done(w, done_token, &H1, 0)
            Return
        End If
        For Each statement As String In split_statements(sql)
            run_statement(statement, variables, w, done_token)
        Next
    End Sub

    ''' <summary>
    ''' Splits on ; outside quoted text, dropping empty statements.
    ''' </summary>
    Private Function split_statements(ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim quoted As Boolean = False
        Dim start As Integer = 0
        For i As Integer = 0 To sql.Length
            If i = sql.Length OrElse (sql(i) = ";"c AndAlso Not quoted) Then
                If sql.Substring(start, i - start).Trim() <> "" Then result.Add(sql.Substring(start, i - start))
                start = i + 1
            ElseIf sql(i) = "'"c Then
                quoted = Not quoted
            End If
        Next
        Return result
    End Function

    Private Sub run_statement(ByVal statement As String, ByVal variables As Dictionary(Of String, Object), ByVal w As BinaryWriter, ByVal done_token As Byte)
        Dim declared As Match = Regex.Match(statement, "^\s*declare\s+(@\w+)", RegexOptions.IgnoreCase)
        If declared.Success Then
            variables(declared.Groups(1).Value) = DBNull.Value
            Return
        End If
        Dim assign As Match = Regex.Match(statement, "^\s*(?:set|select)\s+(@\w+)\s*=(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If assign.Success Then statement = "select " & assign.Groups(2).Value
        Using command As SqliteCommand = db.CreateCommand()
            command.CommandText = Regex.Replace(translate(statement), "@\w+", Function(m) bind(command, m.Value, variables))
            Using reader As SqliteDataReader = command.ExecuteReader()
                If assign.Success Then
                    variables(assign.Groups(1).Value) = If(reader.Read(), reader.GetValue(0), DBNull.Value)
                ElseIf reader.FieldCount > 0 Then
                    write_rows(reader, w, done_token)
                Else
                    write_done(w, done_token, &H11, reader.RecordsAffected)
                End If
            End Using
        End Using
    End Sub

    Private Function translate(ByVal sql As String) As String
        ' getdate() becomes local time as text here, not a datetime value as in SQL Server.
        sql = Regex.Replace(sql, "getdate\(\)", "strftime('%Y-%m-%d %H:%M:%f','now','localtime')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "@@rowcount", "changes()", RegexOptions.IgnoreCase)
        ' A + beside a string literal joins strings.
        Return Regex.Replace(Regex.Replace(sql, "'\s*\+", "'||"), "\+\s*'", "||'")
    End Function

    ''' <summary>
    ''' Binds a variable the statement names, under one spelling whatever its case in the text.
    ''' </summary>
    Private Function bind(ByVal command As SqliteCommand, ByVal name As String, ByVal variables As Dictionary(Of String, Object)) As String
        If Not variables.ContainsKey(name) Then Return name
        Dim bound As String = name.ToLowerInvariant()
        If Not command.Parameters.Contains(bound) Then command.Parameters.Add(New SqliteParameter(bound, variables(name)))
        Return bound
    End Function

    Private Sub write_rows(ByVal reader As SqliteDataReader, ByVal w As BinaryWriter, ByVal done_token As Byte)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim columns As New List(Of Column)
        ' Column types are guessed from the returned values, so a column holding only NULLs, or
        ' any column of a result with no rows, is sent as nvarchar, unlike SQL Server, which sends
        ' each column's declared type.
        For i As Integer = 0 To reader.FieldCount - 1
            columns.Add(column_for(reader.GetName(i), rows, i))
        Next
        w.Write(CByte(&H81))
        w.Write(CUShort(columns.Count))
        For Each col As Column In columns
            w.Write(0)
            w.Write(CUShort(1))
            write_type(w, col)
            b_varchar(w, col.name)
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To columns.Count - 1
                write_value(w, columns(i), row(i))
            Next
        Next
        write_done(w, done_token, &H11, rows.Count)
    End Sub

    ''' <summary>
    ''' The column's type follows its first value that is not NULL; a decimal column takes the
    ''' largest scale of its values.
    ''' </summary>
    Private Function column_for(ByVal name As String, ByVal rows As List(Of Object()), ByVal index As Integer) As Column
        Dim col As New Column With {.name = name}
        Dim typed As Boolean = False
        For Each row As Object() In rows
            Dim value As Object = row(index)
            If value Is Nothing OrElse IsDBNull(value) Then Continue For
            If TypeOf value Is Decimal Then
                col.type = &H6A
                col.scale = Math.Max(col.scale, (Decimal.GetBits(CDec(value))(3) >> 16) And &HFF)
            ElseIf typed Then
                Continue For
            ElseIf TypeOf value Is Boolean Then
                col.type = &H68
            ElseIf TypeOf value Is Long Then
                col.type = &H26
                col.size = 8
            ElseIf TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Byte Then
                col.type = &H26
            ElseIf TypeOf value Is Double OrElse TypeOf value Is Single Then
                col.type = &H6D
            ElseIf TypeOf value Is DateTime Then
                col.type = &H6F
            End If
            typed = True
        Next
        Return col
    End Function

    Private Sub write_type(ByVal w As BinaryWriter, ByVal col As Column)
        w.Write(col.type)
        Select Case col.type
            Case &H26
                w.Write(col.size)
            Case &H68
                w.Write(CByte(1))
            Case &H6D, &H6F
                w.Write(CByte(8))
            Case &H6A
                w.Write(New Byte() {17, 38, col.scale})
            Case Else
                w.Write(CUShort(8000))
                w.Write(collation)
        End Select
    End Sub

    Private Sub write_value(ByVal w As BinaryWriter, ByVal col As Column, ByVal value As Object)
        If value Is Nothing OrElse IsDBNull(value) Then
            If col.type = &HE7 Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
            Return
        End If
        Select Case col.type
            Case &H26
                w.Write(col.size)
                If col.size = 8 Then w.Write(Convert.ToInt64(value)) Else w.Write(Convert.ToInt32(value))
            Case &H68
                w.Write(New Byte() {1, If(Convert.ToBoolean(value), 1, 0)})
            Case &H6D
                w.Write(CByte(8))
                w.Write(Convert.ToDouble(value))
            Case &H6F
                Dim moment As DateTime = Convert.ToDateTime(value)
                w.Write(CByte(8))
                w.Write(CInt((moment.Date - New DateTime(1900, 1, 1)).TotalDays))
                w.Write(CUInt(Math.Round((moment - moment.Date).TotalMilliseconds * 0.3)))
            Case &H6A
                Dim number As Decimal = Convert.ToDecimal(value)
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(number) * CDec(10 ^ col.scale)))
                w.Write(New Byte() {17, If(number < 0, 0, 1)})
                w.Write(bits(0))
                w.Write(bits(1))
                w.Write(bits(2))
                w.Write(0)
            Case Else
                Dim text As Byte() = Encoding.Unicode.GetBytes(value.ToString())
                w.Write(CUShort(text.Length))
                w.Write(text)
        End Select
    End Sub

    ''' <summary>
    ''' DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF); status 1 more, 2 error,
    ''' &amp;H10 count, &amp;H20 attention.
    ''' </summary>
    Private Sub write_done(ByVal w As BinaryWriter, ByVal done_token As Byte, ByVal status As Integer, ByVal count As Long)
        w.Write(done_token)
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Sub token(ByVal w As BinaryWriter, ByVal type As Byte, ByVal data As Byte())
        w.Write(type)
        w.Write(CUShort(data.Length))
        w.Write(data)
    End Sub

    Private Sub b_varchar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

End Module
