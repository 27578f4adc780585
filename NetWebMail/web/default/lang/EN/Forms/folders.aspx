<%@ Page Language="C#" Inherits="NetWebMail.folders" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="ListFolders" Src="~/default/controls/uscListFolders.ascx" %>
<%@ Register TagPrefix="me" TagName="DisplayUsage" Src="~/default/controls/uscDisplayUsage.ascx" %>
<html>
<head><title>Folders</title><me:StyleHeader runat="server" /></head>
<body class="ME_FolderListBackground">
<asp:Table id="tblUser" Width="100%" CssClass="ME_StandardText" runat="server"><asp:TableRow><asp:TableCell><%= Server.HtmlEncode(Session["AUTH_USERNAME"] as string) %></asp:TableCell></asp:TableRow></asp:Table>
<me:ListFolders id="uscListFolders" runat="server" />
<me:DisplayUsage id="uscDisplayUsage" runat="server" />
</body>
</html>
