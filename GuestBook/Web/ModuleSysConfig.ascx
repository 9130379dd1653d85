<%@ Control Language="C#" Inherits="GuestBook.Web.SystemConfig" %>
<p><a href="<%= homepage %>">首页</a> | <a href="Input.aspx">签写留言</a> | <a href="view.aspx">查看留言</a>
| <a href="login.aspx"><%= log %></a><% if (ismanager) { %> | <a href="setup.aspx">系统设置</a><% } %>
| <a href="mailto:<%= email %>">联系站长</a></p>
