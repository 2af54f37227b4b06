<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="pagetitle" Src="pagetitle.ascx" %>
<%@ Register TagPrefix="uc" TagName="Navigate" Src="Navigate.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>人事管理系统</title>
</head>
<body>
    <form id="form1" runat="server">
        <uc:pagetitle ID="pagetitle1" runat="server" FunctionCode="P001,P002" text="工资查询,个人资料" />
        <uc:Navigate ID="Navigate1" runat="server" Tabs="工资查询,pnl_salary,salary|个人资料,pnl_profile,profile" />
        <asp:Panel ID="pnl_salary" runat="server">工资查询</asp:Panel>
        <asp:Panel ID="pnl_profile" runat="server" Visible="false">个人资料</asp:Panel>
    </form>
</body>
</html>
