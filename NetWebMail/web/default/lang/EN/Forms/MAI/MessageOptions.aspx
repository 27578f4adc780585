<%@ Page Language="C#" Inherits="NetWebMail.MessageOptions" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBarMessage" Src="~/default/controls/uscTabBarMessage.ascx" %>
<% byte High = 1, Normal = 3, Low = 5; bool On = true; %>
<html>
<head><title><%= WindowTitle %></title><me:StyleHeader runat="server" />
<script type="text/javascript">
function loader(src) { var i = new Image(); i.src = src; return i; }
function SubmitToPage(url) { var f = document.forms['frmOptions']; f.action = url; f.submit(); }
</script>
</head>
<body class="ME_Messages">
<form name="ofrmReply" id="ofrmReply" action="compose.aspx" method="get"><input type="hidden" name="Mode" value="Reply"><input type="hidden" name="ID" value="<%= Server.HtmlEncode(MessageID) %>"><input type="hidden" name="Folder" value="<%= Server.HtmlEncode(RelativeFolderPath) %>"></form>
<form name="ofrmReplyToAll" id="ofrmReplyToAll" action="compose.aspx" method="get"><input type="hidden" name="Mode" value="ReplyAll"><input type="hidden" name="ID" value="<%= Server.HtmlEncode(MessageID) %>"><input type="hidden" name="Folder" value="<%= Server.HtmlEncode(RelativeFolderPath) %>"></form>
<form name="ofrmForward" id="ofrmForward" action="compose.aspx" method="get"><input type="hidden" name="Mode" value="Forward"><input type="hidden" name="ID" value="<%= Server.HtmlEncode(MessageID) %>"><input type="hidden" name="Folder" value="<%= Server.HtmlEncode(RelativeFolderPath) %>"></form>
<form name="ofrmDelete" id="ofrmDelete" action="read.aspx" method="get"><input type="hidden" name="Mode" value="Delete"><input type="hidden" name="ID" value="<%= Server.HtmlEncode(MessageID) %>"><input type="hidden" name="Folder" value="<%= Server.HtmlEncode(RelativeFolderPath) %>"></form>
<me:TabBarMessage id="uscTabBarRead" runat="server" />
<me:TabBarMessage id="uscTabBarCompose" runat="server" />
<table class="ME_ButtonBG" width="100%" cellpadding="2"><tr>
<td align="center"><asp:HyperLink id="hlReply" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgReply" name="imgReply" runat="server" /><br><asp:Label id="lblReply" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlReplyAll" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgReplyAll" name="imgReplyAll" runat="server" /><br><asp:Label id="lblReplyAll" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlForward" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgForward" name="imgForward" runat="server" /><br><asp:Label id="lblForward" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlDelete" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgDelete" name="imgDelete" runat="server" /><br><asp:Label id="lblDelete" runat="server" /></asp:HyperLink></td>
<td width="100%"></td>
</tr></table>
<form name="frmOptions" id="frmOptions" method="post" action="MessageOptions.aspx">
<table class="ME_StandardText" cellpadding="2">
<tr><td>Priority:</td><td><select name="PRIORITY" class="ME_DropDownList">
<option value="1"<%= SetSelectedListItem(ref FrmPriority, ref High) %>>High</option>
<option value="3"<%= SetSelectedListItem(ref FrmPriority, ref Normal) %>>Normal</option>
<option value="5"<%= SetSelectedListItem(ref FrmPriority, ref Low) %>>Low</option>
</select></td></tr>
<tr><td>Read receipt:</td><td><input type="checkbox" name="READ-RECEIPT"<%= SetCheckedItem(ref FrmReadReceipt, ref On) %>> Ask for a read receipt</td></tr>
</table>
</form>
</body>
</html>
