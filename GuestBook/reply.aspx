<%@ Page Language="C#" Inherits="GuestBook.reply" %>
<html><head><meta charset="utf-8"><title>回复留言</title></head>
<body>
<form id="Form1" runat="server">
<p><asp:TextBox id="txtReply" TextMode="MultiLine" Rows="6" Columns="60" runat="server" />
<asp:RequiredFieldValidator id="rfvtxtReply" ControlToValidate="txtReply" ErrorMessage="请填写回复内容" runat="server" /></p>
<p><asp:Button id="btnReply" Text="回复" runat="server" /> <asp:Button id="btnBack" Text="返回" CausesValidation="false" runat="server" /></p>
</form>
</body></html>
