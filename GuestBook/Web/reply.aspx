<%@ Page Language="C#" Inherits="GuestBook.Web.Reply" %>
<%@ Register TagPrefix="gb" TagName="SysConfig" Src="ModuleSysConfig.ascx" %>
<%@ Register TagPrefix="gb" TagName="Footer" Src="modules/ModuleFooter.ascx" %>
<html><head><meta charset="utf-8"><title><%= guestbookname %> - 回复留言</title></head>
<body>
<h2><%= guestbookname %></h2>
<gb:SysConfig runat="server" />
<form runat="server">
<table style="background:<%= color1 %>">
<tr><td>留言</td><td><asp:Label id="LB" runat="server" /></td></tr>
<tr><td>表情</td><td><% if (emots != null) foreach (string emot in emots) { %>
  <img src="images/emot/<%= emot %>" onclick="document.getElementById('TB').value+='[emot]<%= emot %>[/emot]'"><% } %></td></tr>
<tr><td>回复</td><td><textarea id="TB" name="TB" rows="6" cols="60"><%= Server.HtmlEncode(replytext) %></textarea></td></tr>
<tr><td></td><td><asp:Button id="Button1" Text="回复" runat="server" /> <asp:Button id="Button2" Text="重新载入" runat="server" /></td></tr>
</table>
</form>
<gb:Footer runat="server" />
</body></html>
