<%@ Control Language="C#" AutoEventWireup="false" Inherits="WeiXin.pagetitle" %>
<table width="100%">
    <tr>
        <td><asp:Label ID="lbl_fun_title" runat="server" /></td>
        <td align="right">
            <asp:Label ID="lbl_user_center" runat="server" />
            <asp:Label ID="lbl_user_name" runat="server" />
            <a id="hy_help" runat="server" target="_blank"><asp:Label ID="lbl_help" runat="server" Text="帮助" /></a>
        </td>
    </tr>
</table>
<asp:HiddenField ID="hid_function_code" runat="server" />
<asp:HiddenField ID="hid_fun_title" runat="server" />
