<%@ Page Language="C#" Inherits="NetWebMail.preview" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="Access" Src="~/enterprise/controls/uscAccess.ascx" %>
<html>
<head><title><%= Subject %></title><me:StyleHeader runat="server" />
<meta http-equiv="Content-Type" content="text/html; charset=<%= sCharset %>">
<script type="text/javascript">
function loader(src) { var i = new Image(); i.src = src; return i; }
function OpenNewWindow(url, w, h) { window.open(url, '_blank', 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
</script>
</head>
<body class="ME_Messages">
<me:Access id="uscAccess" runat="server" />
<table class="ME_ButtonBG" width="100%" cellpadding="2"><tr>
<td align="center"><asp:HyperLink id="hlReply" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgReply" name="imgReply" runat="server" /><br><asp:Label id="lblReply" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlReplyAll" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgReplyAll" name="imgReplyAll" runat="server" /><br><asp:Label id="lblReplyAll" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlForward" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgForward" name="imgForward" runat="server" /><br><asp:Label id="lblForward" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlDelete" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgDelete" name="imgDelete" runat="server" /><br><asp:Label id="lblDelete" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlPrint" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgPrint" name="imgPrint" runat="server" /><br><asp:Label id="lblPrint" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlHeaders" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgHeaders" name="imgHeaders" runat="server" /><br><asp:Label id="lblHeaders" runat="server" /></asp:HyperLink></td>
<td width="100%"></td>
</tr></table>
<table class="ME_StandardText" width="100%" cellpadding="2">
<tr><td valign="top"><b>From:</b></td><td width="100%"><%= Server.HtmlEncode(sFromAlias) %> &lt;<%= Server.HtmlEncode(sFromEmail) %>&gt;</td></tr>
<tr><td valign="top"><b>To:</b></td><td><%= Server.HtmlEncode(ToRecipients) %></td></tr>
<tr><td valign="top"><b>Cc:</b></td><td><%= Server.HtmlEncode(CCRecipients) %></td></tr>
<tr><td valign="top"><b>Date:</b></td><td><%= FixDate(Received) %></td></tr>
<tr><td valign="top"><b>Subject:</b></td><td><b><%= Subject %></b></td></tr>
</table>
<hr>
<div class="ME_StandardText"><%= Body %></div>
<asp:Literal id="liImageAttachments" runat="server" />
</body>
</html>
