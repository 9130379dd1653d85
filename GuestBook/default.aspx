<%@ Page Language="C#" Inherits="GuestBook.WebForm1" %>
<%@ Register TagPrefix="uc" TagName="header" Src="header.ascx" %>
<%@ Register TagPrefix="uc" TagName="footer" Src="footer.ascx" %>
<%@ Register TagPrefix="webdiyer" Namespace="Wuqi.Webdiyer" Assembly="AspNetPager" %>
<html><head><meta charset="utf-8"><title>留言本</title></head>
<body>
<form id="Form1" runat="server">
<uc:header id="header" runat="server" />
<asp:Repeater id="rpt" runat="server">
<ItemTemplate>
<div class="message">
  <b class="author"><%# Server.HtmlEncode(Convert.ToString(DataBinder.Eval(Container.DataItem, "Author"))) %></b>
  <b class="title"><%# Server.HtmlEncode(Convert.ToString(DataBinder.Eval(Container.DataItem, "Title"))) %></b>
  <%# DataBinder.Eval(Container.DataItem, "PostTime") %><br>
  <%# FormatQQ(Convert.ToString(DataBinder.Eval(Container.DataItem, "QQ"))) %> |
  <%# FormatEmail(Convert.ToString(DataBinder.Eval(Container.DataItem, "Email"))) %> |
  <%# FormatUrl(Convert.ToString(DataBinder.Eval(Container.DataItem, "Url"))) %>
  <p><%# Server.HtmlEncode(Convert.ToString(DataBinder.Eval(Container.DataItem, "Content"))) %></p>
  <%# DataBinder.Eval(Container.DataItem, "Reply") %>
  <asp:LinkButton id="lnkbtnRep" Text="回复" OnCommand="lnkbtnRep_Click" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "ID") %>' runat="server" />
  <asp:LinkButton id="lnkbtnDel" Text="删除" OnCommand="lnkbtnDel_Click" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "ID") %>' runat="server" />
</div><hr>
</ItemTemplate>
</asp:Repeater>
<webdiyer:AspNetPager id="pager" PageSize="5" runat="server" />
<uc:footer id="footer" runat="server" />
</form>
</body></html>
