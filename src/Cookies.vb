''' <summary>
''' The signed-in user's values, kept in HTTP cookies. Values are UrlEncoded when written, like the
''' PS_PAYROLL_CENTER cookie that login sets, and read back as they are (pagetitle decodes the user's
''' id and name), but for function_right, which its readers split on ",".
''' </summary>
Public Class Cookies

    Private Shared Function get_value(ByVal name As String) As String
        Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies(name)
        If cookie Is Nothing Then
            Return ""
        End If
        Return comm_fun.convert_string(cookie.Value)
    End Function

    Private Shared Sub set_value(ByVal name As String, ByVal value As String)
        HttpContext.Current.Response.Cookies(name).Value = HttpUtility.UrlEncode(value)
    End Sub

    Public Shared Property user_id() As String
        Get
            Return get_value("user_id")
        End Get
        Set(ByVal value As String)
            set_value("user_id", value)
        End Set
    End Property

    Public Shared Property user_name() As String
        Get
            Return get_value("user_name")
        End Get
        Set(ByVal value As String)
            set_value("user_name", value)
        End Set
    End Property

    ''' <summary>
    ''' The user's function codes joined with ",", read back decoded.
    ''' </summary>
    Public Shared Property function_right() As String
        Get
            Return HttpUtility.UrlDecode(get_value("function_right"))
        End Get
        Set(ByVal value As String)
            set_value("function_right", value)
        End Set
    End Property

    Public Shared WriteOnly Property IsPasswordOverdue() As Boolean
        Set(ByVal value As Boolean)
            set_value("IsPasswordOverdue", value.ToString())
        End Set
    End Property

    ''' <summary>
    ''' True when the signed-in user's cookie is missing or empty.
    ''' </summary>
    Public Shared Function IsExpired() As Boolean
        Return user_id = ""
    End Function

End Class
