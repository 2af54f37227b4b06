<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeiXin.test2" %>
<!DOCTYPE html>
<html>
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>WeiXin</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Button ID="btn_get_token" runat="server" Text="获取Token" />
        <asp:Button ID="btn_get_user_list" runat="server" Text="获取关注者列表" /><br />
        <asp:ListBox ID="ListBox1" runat="server" Rows="8" Width="300px" />
        <asp:Button ID="btn_send_txt" runat="server" Text="发送文本" /><br />
        <asp:Button ID="btn_create_qrcode" runat="server" Text="生成二维码" />
        <asp:Image ID="Image1" runat="server" />
        <asp:Image ID="Image2" runat="server" /><br />
        <asp:Button ID="btn_get_user_info" runat="server" Text="获取关注者信息" />
        <asp:ListBox ID="list_user_info" runat="server" Rows="8" Width="500px" /><br />
        <asp:Button ID="btn_create_menu" runat="server" Text="创建菜单" />
    </form>
</body>
</html>
