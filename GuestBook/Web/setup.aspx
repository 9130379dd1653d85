<%@ Page Language="C#" Inherits="GuestBook.Web.setup" %>
<%@ Register TagPrefix="gb" TagName="SysConfig" Src="ModuleSysConfig.ascx" %>
<%@ Register TagPrefix="gb" TagName="Footer" Src="modules/ModuleFooter.ascx" %>
<html><head><meta charset="utf-8"><title>系统设置</title></head>
<body>
<gb:SysConfig runat="server" />
<form runat="server">
<table>
<tr><td>名称</td><td><asp:TextBox id="s1" runat="server" /></td></tr>
<tr><td>首页</td><td><asp:TextBox id="s2" runat="server" /></td></tr>
<tr><td>公告</td><td><asp:TextBox id="s3" TextMode="MultiLine" runat="server" /></td></tr>
<tr><td>站长</td><td><asp:TextBox id="s4" runat="server" /></td></tr>
<tr><td>信箱</td><td><asp:TextBox id="s5" runat="server" /></td></tr>
<tr><td>新密码</td><td><asp:TextBox id="s6" TextMode="Password" runat="server" /></td></tr>
<tr><td>确认密码</td><td><asp:TextBox id="s6y" TextMode="Password" runat="server" />
  <asp:CompareValidator id="CompareValidator1" ControlToValidate="s6y" ControlToCompare="s6" ErrorMessage="两次输入的密码不同" runat="server" /></td></tr>
<tr><td>标题颜色</td><td><asp:TextBox id="s7" runat="server" /> <input id="color1" type="text" size="2" runat="server" /></td></tr>
<tr><td>时间栏颜色</td><td><asp:TextBox id="s8" runat="server" /> <input id="color2" type="text" size="2" runat="server" /></td></tr>
<tr><td>留言内容颜色</td><td><asp:TextBox id="s9" runat="server" /> <input id="color3" type="text" size="2" runat="server" /></td></tr>
<tr><td>回复内容颜色</td><td><asp:TextBox id="s10" runat="server" /> <input id="color4" type="text" size="2" runat="server" /></td></tr>
<tr><td>表格前景</td><td><asp:TextBox id="s11" runat="server" /> <input id="color5" type="text" size="2" runat="server" /></td></tr>
<tr><td>允许HTML</td><td><asp:DropDownList id="s12" runat="server"><asp:ListItem Value="YES">是</asp:ListItem><asp:ListItem Value="NO">否</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>允许查看IP</td><td><asp:DropDownList id="s14" runat="server"><asp:ListItem Value="YES">是</asp:ListItem><asp:ListItem Value="NO">否</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>发贴间隔（秒）</td><td><asp:TextBox id="s15" runat="server" /></td></tr>
<tr><td>留言长度</td><td><asp:TextBox id="s16" runat="server" /></td></tr>
<tr><td>每页留言数</td><td><asp:TextBox id="s17" runat="server" /></td></tr>
<tr><td></td><td><asp:Button id="Button1" Text="保存" runat="server" /> <asp:Button id="Button2" Text="恢复默认" CausesValidation="false" runat="server" /></td></tr>
</table>
</form>
<gb:Footer runat="server" />
</body></html>
