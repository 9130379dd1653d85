<%@ Control Language="C#" Inherits="GuestBook.Web.modules.FooterModule" %>
<p><%= executetime() %></p>
