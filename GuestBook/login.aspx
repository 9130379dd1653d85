<%@ Page Language="C#" Inherits="GuestBook.login" %>
<html><head><meta charset="utf-8"><title>管理员登录</title></head>
<body>
<form id="Form1" runat="server">
<p>管理员名称：<asp:TextBox id="txtUsername" runat="server" /></p>
<p>密码：<asp:TextBox id="txtPassword" TextMode="Password" runat="server" /></p>
<p><asp:Button id="btnLogin" Text="登录" runat="server" /></p>
</form>
</body></html>
