<%@ Page Language="C#" Inherits="NetWebMail.folders2" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="CharSet" Src="~/enterprise/controls/uscCharSet.ascx" %>
<%@ Register TagPrefix="me" TagName="DisplayUsage" Src="~/enterprise/controls/uscDisplayUsage.ascx" %>
<%@ Register TagPrefix="me" TagName="ListFolders" Src="~/enterprise/controls/uscListFolders.ascx" %>
<%@ Register TagPrefix="me" TagName="Connections" Src="~/enterprise/controls/uscConnections.ascx" %>
<html>
<head><title>Folders</title><me:CharSet runat="server" /><me:StyleHeader runat="server" /></head>
<body class="ME_FolderListBackground">
<form id="Form1" runat="server">
<table width="100%" cellpadding="2" cellspacing="0">
<tr><td><asp:Image id="imgCorpLogo" AlternateText="" runat="server" /></td></tr>
<tr><td><asp:Table id="tblUser" Width="100%" CssClass="ME_StandardText" runat="server"><asp:TableRow><asp:TableCell><%= Server.HtmlEncode(Convert.ToString(Session["AUTH_USERNAME"])) %></asp:TableCell></asp:TableRow></asp:Table></td></tr>
<tr><td><me:DisplayUsage id="uscDisplayUsage" runat="server" /></td></tr>
<tr><td><me:ListFolders id="uscListMailboxFolders" Type="Mailbox" ManageMode="0" runat="server" /></td></tr>
<tr><td><me:ListFolders id="uscListPublicFolders" Type="Public" ManageMode="1" runat="server" /></td></tr>
<tr><td><me:Connections id="uscConnections" runat="server" /></td></tr>
<tr><td><iframe name="Action" src="Action.aspx" width="100%" height="40" frameborder="0" scrolling="no"></iframe></td></tr>
</table>
</form>
</body>
</html>
