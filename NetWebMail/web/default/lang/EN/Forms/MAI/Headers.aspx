<%@ Page Language="C#" Inherits="NetWebMail.Headers" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Headers - <%= Subject %></title><me:StyleHeader runat="server" />
<meta http-equiv="Content-Type" content="text/html; charset=UTF-8"></head>
<body class="ME_Messages">
<table class="ME_ButtonBG" width="100%"><tr><td class="ME_StandardText"><b><%= Subject %></b></td>
<td align="right"><input type="button" class="ME_Button" value="Close" onclick="window.close()"></td></tr></table>
<pre><%= Server.HtmlEncode(b) %></pre>
</body>
</html>
