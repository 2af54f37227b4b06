Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Public MustInherit Class pagetitle
    Inherits System.Web.UI.UserControl

    Private Gobj As New comm_fun

    Protected WithEvents lbl_fun_title As System.Web.UI.WebControls.Label
    Protected WithEvents lbl_help As System.Web.UI.WebControls.Label
    Protected WithEvents lbl_user_center As System.Web.UI.WebControls.Label
    Protected WithEvents lbl_user_name As System.Web.UI.WebControls.Label
    Protected WithEvents hy_help As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents hid_function_code As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hid_fun_title As System.Web.UI.WebControls.HiddenField

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'en 由 Visual Basic 设计器所必需的。
        InitializeComponent()
        'en 如果在初始化用户控件时需要任何设计器所不支持的，将其添加到此处。 
        '检查session有效性2012年1月11日

        If Cookies.IsExpired() Then
            ' Response.Redirect ends the current response, so the right check below is not reached
            ' for an expired session.
            Response.Redirect("~/login.aspx")
        End If
        '检查权限2012年1月11日
        Dim list As New List(Of String)
        list = fn_get_user_function_right_list()
        Dim bl_has_right As Boolean = False
        For Each str_user_fun_right As String In list
            ' Wrapping both sides in commas matches whole codes only: with FunctionCode "A01,A02",
            ' right "A02" finds ",A02," while right "A0" does not; when several rights match, the
            ' title of the last one is kept.
            If ("," & Me.FunctionCode & ",").IndexOf("," & str_user_fun_right & ",") <> -1 Then
                bl_has_right = True
                Me.lbl_fun_title.Text = fn_get_function_desc(str_user_fun_right)
            End If
        Next

        If bl_has_right = False Then
            ' Reached only when none of the cookie rights appears in FunctionCode.
            Response.Redirect("~/noright.htm")
        End If

        ' The cookie values are URL-decoded for display, so for example "%20" is shown as a space.
        Me.lbl_user_center.Text = Server.UrlDecode(Cookies.user_id)
        Me.lbl_user_name.Text = Server.UrlDecode(Cookies.user_name)
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub


#End Region
    ''' <summary>
    ''' 获取和设置功能代码
    ''' </summary>
    Public Property FunctionCode() As String
        Get
            ' Comma-separated list of codes; Page_Init grants access if the user holds any one of
            ' them.
            Return Me.hid_function_code.Value
        End Get
        Set(ByVal value As String)
            Me.hid_function_code.Value = value
        End Set
    End Property
    ''' <summary>
    ''' 获取和设置标题
    ''' </summary>
    Public Property text() As String
        Get
            ' Comma-separated titles matched by position to the codes in FunctionCode, read by
            ' fn_get_function_desc.
            Return Me.hid_fun_title.Value
        End Get
        Set(ByVal value As String)
            Me.hid_fun_title.Value = value
        End Set
    End Property

    ''' <summary>
    ''' 获取和设置帮助地址
    ''' </summary>
    Public Property helpURL() As String
        Get
            Return Me.hy_help.HRef
        End Get
        Set(ByVal value As String)
            Me.hy_help.HRef = value
        End Set
    End Property
    ''' <summary>
    ''' 获取用户中心标题
    ''' </summary>
    Public ReadOnly Property UserCenter() As String
        Get
            Return Me.lbl_user_center.Text
        End Get
    End Property
    ''' <summary>
    ''' 获取用户名
    ''' </summary>
    Public ReadOnly Property UserName() As String
        Get
            Return Me.lbl_user_name.Text
        End Get
    End Property

    Private Function fn_get_user_function_right_list() As List(Of String)
        Dim strs() As String
        Dim list As New List(Of String)
        ' Empty entries are dropped, so a blank cookie or stray commas yield an empty list and
        ' therefore no rights.
        strs = Cookies.function_right.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        list.AddRange(strs)
        Return list
    End Function

    ''' <summary>
    ''' Finds the position of str_fun_code among the FunctionCode entries and returns the title at
    ''' that position in text; a code not found falls back to position 0, and a position past the
    ''' last title uses the last title.
    ''' </summary>
    Private Function fn_get_function_desc(ByVal str_fun_code As String)

        Dim str_result As String = ""
        Dim strs() As String = Me.FunctionCode.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim strs_text() As String = Me.text.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Dim index As Integer = 0
        ' If either list is empty the result stays an empty string.
        If strs.Length > 0 And strs_text.Length > 0 Then
            For i As Integer = 0 To strs.Length - 1
                If str_fun_code.Equals(strs(i)) Then
                    index = i
                    Exit For
                End If
            Next
            ' With FunctionCode "A,B,C", text "X,Y" and code "C", index is 2, past the last title
            ' index 1, so "Y" is returned.
            If index > strs_text.Length - 1 Then
                str_result = strs_text(strs_text.Length - 1)
            Else
                str_result = strs_text(index)
            End If
        End If
        Return str_result
    End Function

End Class
