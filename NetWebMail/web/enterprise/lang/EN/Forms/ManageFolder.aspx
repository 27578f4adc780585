<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Managefolder" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="CapImgFolders" Src="~/enterprise/controls/uscCapImgFolders.ascx" %>
<html>
<head><title>Folder</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmFolder" runat="server">
<me:CapImgFolders id="UscCapImgFolders" Text="[ME_TXT-Folders]" runat="server" />
<table class="ME_StandardText">
<tr><td colspan="2"><b><asp:Literal id="liWindowTitle" runat="server" /></b></td></tr>
<tr><td>Name</td><td><asp:TextBox id="txtFolderName" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td>Parent folder</td><td><asp:DropDownList id="ddlParentFolder" AutoPostBack="true" CssClass="ME_DropDownList" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Button id="btnOK" Text="OK" CssClass="ME_Button" runat="server" />
<asp:Button id="btnCancel" Text="Cancel" CssClass="ME_Button" runat="server" /></td></tr>
</table>
</form>
</body>
</html>
