<%@ Control Language="C#" Inherits="GuestBook.Web.modules.LoginModule" %>
<p>管理员密码：<asp:TextBox id="password" TextMode="Password" runat="server" />
<asp:Button id="Button1" Text="登录" runat="server" />
<asp:Label id="Label1" ForeColor="Red" runat="server" /></p>
