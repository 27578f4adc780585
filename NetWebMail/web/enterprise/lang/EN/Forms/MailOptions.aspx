<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.MailOptions" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<%@ Register TagPrefix="me" TagName="PageBorderStart" Src="~/enterprise/controls/uscPageBorder_Start.ascx" %>
<%@ Register TagPrefix="me" TagName="PageBorderEnd" Src="~/enterprise/controls/uscPageBorder_End.ascx" %>
<html>
<head><title>Options</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmMailOptions" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<asp:Label id="Label1" CssClass="ME_StandardText" Font-Bold="true" Text="Change password" runat="server" />
<asp:Label id="lblFeedback" CssClass="ME_StandardText" runat="server" />
<me:PageBorderStart id="uscPageBorder_Start" Caption="Log in" Width="100%" runat="server" />
<asp:Table id="tblMessage" CssClass="ME_StandardText" runat="server"><asp:TableRow><asp:TableCell>Account:</asp:TableCell><asp:TableCell><asp:Label id="lblAccountName" runat="server" /></asp:TableCell></asp:TableRow></asp:Table>
<asp:Table id="tblPassword" CssClass="ME_StandardText" runat="server">
<asp:TableRow><asp:TableCell>Old password</asp:TableCell><asp:TableCell><asp:TextBox id="LoginPassword" TextMode="Password" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>New password</asp:TableCell><asp:TableCell><asp:TextBox id="NewLoginPassword" TextMode="Password" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Confirm new password</asp:TableCell><asp:TableCell><asp:TextBox id="ConfirmNewLoginPassword" TextMode="Password" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
</asp:Table>
<me:PageBorderEnd id="uscPageBorder_End" runat="server" />
<asp:Table id="tblBottomButtons" runat="server"><asp:TableRow><asp:TableCell><asp:Button id="btnSubmit" Text="Change password" CssClass="ME_Button" runat="server" /></asp:TableCell></asp:TableRow></asp:Table>
</form>
</body>
</html>
