<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.composeContact" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="Access" Src="~/enterprise/controls/uscAccess.ascx" %>
<html>
<head><title><%= WindowTitle %></title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmContact" runat="server">
<me:Access id="uscAccess" runat="server" />
<div class="ME_StandardText"><b><%= WindowTitle %></b><%= WindowMessage %></div>
<asp:Table id="tblDetails" CssClass="ME_StandardText" CellPadding="2" runat="server">
<asp:TableRow><asp:TableCell>E-mail</asp:TableCell><asp:TableCell><asp:TextBox id="txtEmail" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Full name</asp:TableCell><asp:TableCell><asp:TextBox id="txtFullName" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Title</asp:TableCell><asp:TableCell><asp:TextBox id="txtTitle" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>First name</asp:TableCell><asp:TableCell><asp:TextBox id="txtFirstName" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Middle name</asp:TableCell><asp:TableCell><asp:TextBox id="txtMiddleName" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Last name</asp:TableCell><asp:TableCell><asp:TextBox id="txtLastName" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Nickname</asp:TableCell><asp:TableCell><asp:TextBox id="txtNickname" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Work phone</asp:TableCell><asp:TableCell><asp:TextBox id="txtPhoneW" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Home phone</asp:TableCell><asp:TableCell><asp:TextBox id="txtPhoneH" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Mobile phone</asp:TableCell><asp:TableCell><asp:TextBox id="txtPhoneM" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Company</asp:TableCell><asp:TableCell><asp:TextBox id="txtBusiness" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Department</asp:TableCell><asp:TableCell><asp:TextBox id="txtDepartment" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
</asp:Table>
<asp:Button id="btnSave" Text="Save" CssClass="ME_Button" runat="server" />
<asp:Button id="btnCancel" Text="Cancel" CssClass="ME_Button" runat="server" />
</form>
</body>
</html>
