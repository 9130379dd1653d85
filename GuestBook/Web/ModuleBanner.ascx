<%@ Control Language="C#" Inherits="GuestBook.Web.BannerModule" %>
<p>公告：<%= notice %></p>
