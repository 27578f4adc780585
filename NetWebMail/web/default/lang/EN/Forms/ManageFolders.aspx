<%@ Page Language="C#" Inherits="NetWebMail.ManageFolders" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="CapImg" Src="~/default/controls/uscCapImg.ascx" %>
<html>
<head><title>Folders</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmFolders" runat="server">
<me:CapImg id="UscCapImg" runat="server" />
<table class="ME_StandardText">
<tr><td><asp:ListBox id="lbFolders" Rows="15" Width="300" CssClass="ME_Input" runat="server" /></td>
<td valign="top">
<asp:Button id="btnAdd" Text="Add" CssClass="ME_Button" runat="server" /><br>
<asp:Button id="btnEdit" Text="Rename" CssClass="ME_Button" runat="server" /><br>
<asp:Button id="btnDelete" Text="Delete" CssClass="ME_Button" runat="server" />
</td></tr>
<tr><td colspan="2"><asp:LinkButton id="LinkButton1" runat="server" /></td></tr>
</table>
</form>
</body>
</html>
