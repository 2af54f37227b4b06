<%@ Control Language="C#" AutoEventWireup="false" Inherits="WeiXin.Navigate" %>
<table cellpadding="0" cellspacing="0" border="0">
    <tr>
        <asp:Repeater ID="rpt_link" runat="server">
            <ItemTemplate>
                <td><asp:Image ID="img_left" runat="server" ImageUrl="~/images/pagetag/link_left_gray.png" /><asp:Literal ID="ltl_bg" runat="server" /><asp:LinkButton ID="lnk" runat="server" CommandArgument='<%# Eval("div_name") %>' Text='<%# Eval("desc") %>' /></td>
                <td><asp:Image ID="img_right" runat="server" ImageUrl="~/images/pagetag/link_right_gray.png" /><asp:Literal ID="ltl_key" runat="server" Visible="false" Text='<%# Eval("key") %>' /></td>
            </ItemTemplate>
        </asp:Repeater>
    </tr>
</table>
