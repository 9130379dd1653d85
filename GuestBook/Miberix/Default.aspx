<%@ Page Language="C#" ValidateRequest="false" %>
<%@ Register TagPrefix="Miberix" Namespace="Miberix" Assembly="App" %>
<html><head><meta charset="utf-8"><title>Guestbook</title></head>
<body>
<form id="Form1" runat="server">
<Miberix:Guestbook id="Guestbook1" AdminPassword="miberix" runat="server" />
</form>
</body></html>
