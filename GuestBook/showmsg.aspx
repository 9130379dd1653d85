<%@ Page Language="C#" Inherits="GuestBook.showmsg" %>
<html><head><meta charset="utf-8"><title>提示</title></head>
<body>
<form id="Form1" runat="server">
<p><asp:Label id="lblMsg" runat="server" /></p>
<p><a href="default.aspx">返回留言本</a></p>
</form>
</body></html>
