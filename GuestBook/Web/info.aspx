<%@ Page Language="C#" %>
<html><head><meta charset="utf-8"><title>留言未能保存</title></head>
<body>
<p>留言未能保存：</p>
<ul>
<% string[] reasons = {"", "没有填写名字", "没有填写留言内容", "不能使用站长的名字留言", "信箱地址不正确", "QQ号码不正确", "发贴太快，请稍后再留言"};
   foreach (string code in (Request.QueryString["ID"] ?? "").Split(','))
     if (code.Length == 1 && code[0] >= '1' && code[0] <= '6') { %>
<li><%= reasons[code[0] - '0'] %></li>
<% } %>
</ul>
<p><a href="javascript:history.back()">返回</a> | <a href="view.aspx">查看留言</a></p>
</body></html>
