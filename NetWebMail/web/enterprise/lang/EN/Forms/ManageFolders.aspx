<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.ManageFolders" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="CapImgFolders" Src="~/enterprise/controls/uscCapImgFolders.ascx" %>
<html>
<head><title>Folders</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<% ClientScript.GetPostBackEventReference(lbFolders, ""); %>
<form id="frmFolders" runat="server">
<me:CapImgFolders id="UscCapImgFolders" Text="[ME_TXT-Folders]" runat="server" />
<table class="ME_StandardText">
<tr><td><asp:ListBox id="lbFolders" Rows="15" Width="300" CssClass="ME_Input" runat="server" /></td>
<td valign="top">
<asp:Button id="btnAdd" Text="Add" CssClass="ME_Button" runat="server" /><br>
<asp:Button id="btnEdit" Text="Rename" CssClass="ME_Button" runat="server" /><br>
<asp:Button id="btnDelete" Text="Delete" CssClass="ME_Button" runat="server" />
</td></tr>
</table>
</form>
</body>
</html>
