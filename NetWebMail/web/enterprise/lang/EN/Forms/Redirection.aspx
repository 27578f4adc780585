<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Redirection" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Options</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmRedirection" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<asp:Label id="Label1" CssClass="ME_StandardText" Font-Bold="true" Text="Mailbox redirection" runat="server" />
<div class="ME_StandardText"><asp:Literal id="LiResultMesg" runat="server" /></div>
<asp:Table id="tblMain" CssClass="ME_StandardText" runat="server">
<asp:TableRow><asp:TableCell ColumnSpan="2"><asp:CheckBox id="chkRedirect" Text="Redirect my mail" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>To address</asp:TableCell><asp:TableCell><asp:TextBox id="txtRedirect" CssClass="ME_Input" Columns="40" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell ColumnSpan="2"><asp:CheckBox id="chkKeepCopy" Text="Keep a copy in this mailbox" runat="server" /></asp:TableCell></asp:TableRow>
</asp:Table>
<asp:Table id="tblBottomButtons" runat="server"><asp:TableRow><asp:TableCell><asp:Button id="btnUpdate" Text="Update" CssClass="ME_Button" runat="server" /></asp:TableCell></asp:TableRow></asp:Table>
</form>
</body>
</html>
