<%@ Page Language="C#" Inherits="NetWebMail.PrintPreview" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title><%= Subject %></title><me:StyleHeader runat="server" />
<meta http-equiv="Content-Type" content="text/html; charset=<%= sCharset %>"></head>
<body class="ME_Messages">
<table class="ME_ButtonBG" width="100%"><tr><td align="right"><input type="button" class="ME_Button" value="Print" onclick="window.print()"> <input type="button" class="ME_Button" value="Close" onclick="window.close()"></td></tr></table>
<table class="ME_StandardText" width="100%" cellpadding="2">
<tr><td valign="top"><b>From:</b></td><td width="100%"><%= Server.HtmlEncode(sFromAlias) %></td></tr>
<tr><td valign="top"><b>To:</b></td><td><%= Server.HtmlEncode(ToRecipients) %></td></tr>
<tr><td valign="top"><b>Cc:</b></td><td><%= Server.HtmlEncode(CCRecipients) %></td></tr>
<tr><td valign="top"><b>Date:</b></td><td><%= Server.HtmlEncode(Received) %></td></tr>
<tr><td valign="top"><b>Subject:</b></td><td><b><%= Subject %></b></td></tr>
</table>
<hr>
<div class="ME_StandardText"><%= Body %></div>
<asp:Literal id="litImgAttachments" runat="server" />
</body>
</html>
