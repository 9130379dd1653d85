<%@ Page Language="C#" Inherits="GuestBook.Web.login" %>
<%@ Register TagPrefix="gb" TagName="Login" Src="modules/ModuleLogin.ascx" %>
<%@ Register TagPrefix="gb" TagName="Footer" Src="modules/ModuleFooter.ascx" %>
<html><head><meta charset="utf-8"><title>管理员登录</title></head>
<body>
<form runat="server"><gb:Login id="Login" runat="server" /></form>
<gb:Footer runat="server" />
</body></html>
