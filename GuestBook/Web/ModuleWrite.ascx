<%@ Control Language="C#" Inherits="GuestBook.Web.WriteModule" %>
<table style="background:<%= color1 %>">
<tr><td>名字</td><td><asp:TextBox id="name" runat="server" />
  <asp:RadioButton id="gg" GroupName="sex" Text="帅哥" Checked="true" runat="server" />
  <asp:RadioButton id="mm" GroupName="sex" Text="美女" runat="server" /></td></tr>
<tr><td>信箱</td><td><asp:TextBox id="email" runat="server" /></td></tr>
<tr><td>QQ</td><td><asp:TextBox id="qq" runat="server" /></td></tr>
<tr><td>主页</td><td><asp:TextBox id="homepage" runat="server" /></td></tr>
<tr><td>标题</td><td><asp:TextBox id="title" runat="server" /></td></tr>
<tr><td>头像</td><td><asp:DropDownList id="face" runat="server" /></td></tr>
<tr><td>表情</td><td><% if (emots != null) foreach (string emot in emots) { %>
  <img src="images/emot/<%= emot %>" onclick="document.getElementById('Content').value+='[emot]<%= emot %>[/emot]'"><% } %></td></tr>
<tr><td>内容</td><td><textarea id="Content" name="Content" rows="8" cols="60"></textarea></td></tr>
<tr><td></td><td><asp:Button id="btnSave" Text="提交留言" runat="server" /></td></tr>
</table>
