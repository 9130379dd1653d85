<%@ Control Language="C#" Inherits="GuestBook.header" %>
<h2><asp:Label id="lblGuestBookName" runat="server" /></h2>
<p><asp:Label id="lblGuestBookTitle" runat="server" /> <a href="default.aspx">首页</a> | <a href="login.aspx">管理员登录</a></p>
