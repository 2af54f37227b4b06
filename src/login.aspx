<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeiXin.login" %>
<!DOCTYPE html>
<html>
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>人事管理系统 - 登录</title>
    <script type="text/javascript">
        function check() {
            if (document.getElementById('txt_ID').value.replace(/\s/g, '') == '') {
                alert('请填写工号!');
                return false;
            }
            return true;
        }
    </script>
</head>
<body>
    <form id="Form1" runat="server">
        <table>
            <tr><td>工号</td><td><asp:TextBox ID="txt_ID" runat="server" /></td></tr>
            <tr><td>密码</td><td><asp:TextBox ID="txt_pwd" runat="server" TextMode="Password" /></td></tr>
            <tr>
                <td>验证码</td>
                <td>
                    <asp:TextBox ID="txt_verify_code" runat="server" />
                    <img src="VerifyCode.aspx" alt="验证码" />
                    <asp:LinkButton ID="LinkButton1" runat="server" Text="看不清,换一张" />
                </td>
            </tr>
            <tr>
                <td></td>
                <td>
                    <asp:ImageButton ID="btn_submit" runat="server" AlternateText="登录" />
                    <asp:ImageButton ID="btn_forget_pwd" runat="server" AlternateText="忘记密码" />
                </td>
            </tr>
        </table>
    </form>
</body>
</html>
