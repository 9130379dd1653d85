<%@ Page Language="C#" Inherits="GuestBook.Web.Input" ValidateRequest="false" %>
<%@ Register TagPrefix="gb" TagName="Write" Src="ModuleWrite.ascx" %>
<%@ Register TagPrefix="gb" TagName="SysConfig" Src="ModuleSysConfig.ascx" %>
<%@ Register TagPrefix="gb" TagName="Banner" Src="ModuleBanner.ascx" %>
<%@ Register TagPrefix="gb" TagName="Footer" Src="modules/ModuleFooter.ascx" %>
<html><head><meta charset="utf-8"><title><%= guestbookname %> - 签写留言</title></head>
<body>
<h2><%= guestbookname %></h2>
<gb:SysConfig runat="server" />
<gb:Banner runat="server" />
<form runat="server"><gb:Write id="Write" runat="server" /></form>
<gb:Footer runat="server" />
</body></html>
