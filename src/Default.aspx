<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeiXin._Default" %>
<!DOCTYPE html>
<html>
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>WeiXin</title>
</head>
<body>
    <form id="form1" runat="server">
        <div>WeiXin</div>
    </form>
</body>
</html>
