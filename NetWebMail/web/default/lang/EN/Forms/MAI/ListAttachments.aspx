<%@ Page Language="C#" Inherits="NetWebMail.listAttachments" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBarMessage" Src="~/default/controls/uscTabBarMessage.ascx" %>
<%@ Register TagPrefix="me" TagName="ListAttachments" Src="~/default/controls/uscListAttachments.ascx" %>
<html>
<head><title><%= WindowTitle %></title><me:StyleHeader runat="server" />
<script type="text/javascript">
function loader(src) { var i = new Image(); i.src = src; return i; }
function SubmitToPage(url) { window.location = url; }
</script>
</head>
<body class="ME_Messages">
<form name="ofrmReply" id="ofrmReply" action="compose.aspx" method="get"><input type="hidden" name="Mode" value="Reply"><input type="hidden" name="ID" value="<%= Server.HtmlEncode(MessageID) %>"><input type="hidden" name="Folder" value="<%= Server.HtmlEncode(RelativeFolderPath) %>"></form>
<form name="ofrmReplyToAll" id="ofrmReplyToAll" action="compose.aspx" method="get"><input type="hidden" name="Mode" value="ReplyAll"><input type="hidden" name="ID" value="<%= Server.HtmlEncode(MessageID) %>"><input type="hidden" name="Folder" value="<%= Server.HtmlEncode(RelativeFolderPath) %>"></form>
<form name="ofrmForward" id="ofrmForward" action="compose.aspx" method="get"><input type="hidden" name="Mode" value="Forward"><input type="hidden" name="ID" value="<%= Server.HtmlEncode(MessageID) %>"><input type="hidden" name="Folder" value="<%= Server.HtmlEncode(RelativeFolderPath) %>"></form>
<form name="ofrmDelete" id="ofrmDelete" action="read.aspx" method="get"><input type="hidden" name="Mode" value="Delete"><input type="hidden" name="ID" value="<%= Server.HtmlEncode(MessageID) %>"><input type="hidden" name="Folder" value="<%= Server.HtmlEncode(RelativeFolderPath) %>"></form>
<me:TabBarMessage id="uscTabBarRead" runat="server" />
<me:TabBarMessage id="uscTabBarCompose" runat="server" />
<% if (Request["Mode"] == "Read") { %>
<table class="ME_ButtonBG" width="100%" cellpadding="2"><tr>
<td align="center"><asp:HyperLink id="hlReply" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgReply" name="imgReply" runat="server" /><br><asp:Label id="lblReply" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlReplyAll" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgReplyAll" name="imgReplyAll" runat="server" /><br><asp:Label id="lblReplyAll" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlForward" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgForward" name="imgForward" runat="server" /><br><asp:Label id="lblForward" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlDelete" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgDelete" name="imgDelete" runat="server" /><br><asp:Label id="lblDelete" runat="server" /></asp:HyperLink></td>
<td width="100%"></td>
</tr></table>
<% } %>
<form id="frmAttachments" enctype="multipart/form-data" runat="server">
<div class="ME_StandardText"><asp:Label id="lblFeedback" runat="server" /><asp:Label id="lblAttachFeedback" runat="server" />
<me:ListAttachments id="uscListAttachments" runat="server" />
<% if (Request["Mode"] != "Read") { %>
<p>Attach a file: <input type="file" id="txtFile" runat="server" /> <input type="submit" class="ME_Button" value="Attach" /></p>
<% } %></div>
</form>
</body>
</html>
