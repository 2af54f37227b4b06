Imports Microsoft.VisualBasic


Imports System.Data.SqlClient
Imports System.Web
Public Class SystemParameter

    ''' <summary>
    ''' Reads only the first row of e_system and caches the requested column's text under CacheName
    ''' with no expiry set, so later calls with the same key skip the database; a DBNull column is
    ''' cached as an empty string.
    ''' </summary>
    Private Shared Function GetSystemCache(ByVal CacheName As String, ByVal ColumnName As String) As String
        If System.Web.HttpContext.Current.Cache(CacheName) Is Nothing Then
            Dim cn As SqlConnection = comm_fun.get_cn()
            cn.Open()
            Try
                Dim dr As SqlDataReader = comm_fun.getdr("select * from e_system", cn, Nothing, Nothing)
                If dr.Read Then
                    HttpContext.Current.Cache.Insert(CacheName, dr(ColumnName).ToString())
                    Return dr(ColumnName).ToString()
                End If
            Catch ex As Exception
                ' On a query or column error nothing is cached and Nothing is returned, so the
                ' next call with this key goes to the database again.
                Return Nothing
            Finally
                ' Runs on every exit path, including the Return inside Try, so the connection is
                ' released before the value leaves the method.
                cn.Close()
                cn.Dispose()
            End Try
        End If
        Return System.Web.HttpContext.Current.Cache(CacheName).ToString()

    End Function

    ''' <summary>
    ''' Same flow as GetSystemCache but reads the first row of E_SYSTEM_PARAMETER; both helpers
    ''' share one application cache, so a cache name has to stay distinct across the two.
    ''' </summary>
    Private Shared Function GetSystemParameterCache(ByVal CacheName As String, ByVal ColumnName As String) As String
        If System.Web.HttpContext.Current.Cache(CacheName) Is Nothing Then
            Dim cn As SqlConnection = comm_fun.get_cn()
            cn.Open()
            Try
                Dim dr As SqlDataReader = comm_fun.getdr("select * from E_SYSTEM_PARAMETER", cn, Nothing, Nothing)
                If dr.Read Then
                    HttpContext.Current.Cache.Insert(CacheName, dr(ColumnName).ToString())
                    Return dr(ColumnName).ToString()
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                cn.Close()
                cn.Dispose()
            End Try
        End If
        Return System.Web.HttpContext.Current.Cache(CacheName).ToString()

    End Function

    ' 获取系管理员 

    Public Shared Function Administrator() As String
        Return GetSystemParameterCache("PAYROLL_SY_ADMINISTRATOR", "SYS_ADMINISTRATOR")
    End Function

    Public Shared Function Admin_Email() As String
        Return GetSystemParameterCache("PAYROLL_SY_ADMINISTRATOR_EMAIL", "SYS_ADMINISTRATOR_EMAIL")
    End Function

    '密码有效期
    Public Shared Function Password_Period() As String
        Return GetSystemCache("PAYROLL_SY_PASSWORD_PERIOD", "SY_PASSWORD_PERIOD")
    End Function

    '密码有效期
    Public Shared Function PWD() As String
        ' Uses the same cache key and column as Password_Period, so whichever is called first
        ' fills the value both return.
        Return GetSystemCache("PAYROLL_SY_PASSWORD_PERIOD", "SY_PASSWORD_PERIOD")
    End Function


    'SMTP服务器
    Public Shared Function SmtpServer() As String
        Return GetSystemCache("PAYROLL_SY_SMTP", "SY_SMTP")
    End Function

End Class
