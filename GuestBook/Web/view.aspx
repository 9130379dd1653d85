<%@ Page Language="C#" Inherits="GuestBook.Web.View" %>
<%@ Register TagPrefix="gb" TagName="SysConfig" Src="ModuleSysConfig.ascx" %>
<%@ Register TagPrefix="gb" TagName="Banner" Src="ModuleBanner.ascx" %>
<%@ Register TagPrefix="gb" TagName="Footer" Src="modules/ModuleFooter.ascx" %>
<html><head><meta charset="utf-8"><title><%= guestbookname %></title></head>
<body>
<h2 style="color:<%= color1 %>"><%= guestbookname %></h2>
<gb:SysConfig runat="server" />
<gb:Banner runat="server" />
<asp:DataList id="DailyPickList" DataSource="<%# ItemList %>" Width="100%" runat="server">
<ItemTemplate>
<table width="100%" style="background:<%= color5 %>">
<tr style="color:<%= color2 %>"><td><img src="face/<%# Eval("头像") %>"> <b class="author"><%# Eval("作者") %></b> (<%# Eval("性别") %>)
  <b class="title"><%# Eval("标题") %></b> <span class="time"><%# Eval("时间") %></span></td></tr>
<tr><td>信箱：<%# Eval("信箱") %> QQ：<%# Eval("QQ") %> 主页：<a href="<%# Eval("主页").ToString().StartsWith("http://") || Eval("主页").ToString().StartsWith("https://") ? Eval("主页") : "" %>"><%# Eval("主页") %></a>
  <% if (Manager || SysConfigRow["允许查看IP"].ToString() == "True") { %>IP：<%# Eval("IP") %><% } %></td></tr>
<tr><td style="color:<%= color3 %>" class="content"><%# GuestBook.Common.CommonFun.SqBCode(Eval("内容").ToString()) %></td></tr>
<tr><td style="color:<%= color4 %>" class="reply">站长回复：<%# GuestBook.Common.CommonFun.SqBCode(Eval("回复").ToString()) %></td></tr>
<% if (Manager) { %><tr><td><a href="reply.aspx?id=<%# Eval("ID") %>&page=<%= CurrentPage %>">回复</a>
  <a href="view.aspx?del=<%# Eval("ID") %>&key=<%= Session["delkey"] %>">删除</a></td></tr><% } %>
</table>
</ItemTemplate>
</asp:DataList>
<p>第 <%= CurrentPage %> 页：<% for (int i = 1; i <= SumPages; i++) { %> <a href="view.aspx?page=<%= i %>"><%= i %></a><% } %></p>
<gb:Footer runat="server" />
</body></html>
