<%@ Application Inherits="GuestBook.Web.Global" %>
