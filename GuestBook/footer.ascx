<%@ Control Language="C#" Inherits="GuestBook.footer" %>
<p>留言本</p>
