Imports System.Data.SqlClient

''' <summary>
''' Reads and writes the site's data through the SQL Server stand-in, as the site does.
''' </summary>
Public Class Db
    Public Const Connection As String = "Data Source=127.0.0.1,1433;Initial Catalog=WeiXin;User ID=weixin;Password=weixin;Encrypt=false"

    Public Shared Function scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cn As New SqlConnection(Connection)
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A new active user with password Abc123 in centre BJ01 and this e-mail; returns its id.
    ''' </summary>
    Public Shared Function add_user(ByVal email As String, Optional ByVal need_change_password As Integer = 0) As String
        Dim id As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        scalar("insert into e_user(ur_user_id, ur_name, ur_password, ur_email, ur_active, ur_center, ur_payroll_center, ur_password_last_update, ur_need_change_password) values(@p0, @p1, '065098099049050051', @p2, 1, 'BJ01', 'bj01', @p3, @p4)",
               id, "测试" & id, email, DateTime.Now, need_change_password)
        Return id
    End Function
End Class
