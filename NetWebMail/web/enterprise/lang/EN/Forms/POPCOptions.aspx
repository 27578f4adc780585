<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.POPCOptions" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Options</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmPOPCOptions" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<asp:Label id="Label1" CssClass="ME_StandardText" Font-Bold="true" Text="POP retrieval" runat="server" />
<div class="ME_StandardText"><asp:Literal id="liValidateStatus" runat="server" /></div>
<asp:Table id="tblMain" Width="100%" CssClass="ME_StandardText" runat="server">
<asp:TableHeaderRow CssClass="ME_ButtonBG"><asp:TableHeaderCell>Mail server</asp:TableHeaderCell><asp:TableHeaderCell>Port</asp:TableHeaderCell><asp:TableHeaderCell>User name</asp:TableHeaderCell><asp:TableHeaderCell>Status</asp:TableHeaderCell><asp:TableHeaderCell /></asp:TableHeaderRow>
</asp:Table>
<asp:Table id="tblAdd" CssClass="ME_StandardText" runat="server">
<asp:TableRow><asp:TableCell ColumnSpan="2"><asp:Label id="lblPrompt" Text="Enter the details of the remote POP3 account." runat="server" /> <asp:Label id="lblDetailsStatus" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Mail server</asp:TableCell><asp:TableCell><asp:TextBox id="txtMailServer" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Port</asp:TableCell><asp:TableCell><asp:TextBox id="txtPort" CssClass="ME_Input" Columns="6" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>User name</asp:TableCell><asp:TableCell><asp:TextBox id="txtUsername" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Password</asp:TableCell><asp:TableCell><asp:TextBox id="txtPassword" CssClass="ME_Input" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell ColumnSpan="2"><asp:CheckBox id="chkAPOPAuth" Text="Use APOP authentication" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell ColumnSpan="2"><asp:CheckBox id="chkDownldNew" Text="Download new messages only and leave them on the server" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell ColumnSpan="2"><asp:CheckBox id="chkEnabled" Text="Enabled" runat="server" /></asp:TableCell></asp:TableRow>
</asp:Table>
<asp:Table id="tblDelete" CssClass="ME_StandardText" runat="server">
<asp:TableRow><asp:TableCell ColumnSpan="2">Delete this POP retrieval account?</asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Mail server</asp:TableCell><asp:TableCell><asp:Label id="lblMailServer" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Port</asp:TableCell><asp:TableCell><asp:Label id="lblPort" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>User name</asp:TableCell><asp:TableCell><asp:Label id="lblUsername" runat="server" /></asp:TableCell></asp:TableRow>
</asp:Table>
<asp:Table id="tblBottomButtons" runat="server"><asp:TableRow><asp:TableCell><asp:Button id="btnAction" CssClass="ME_Button" runat="server" /> <asp:Button id="btnCancel" CssClass="ME_Button" runat="server" /></asp:TableCell></asp:TableRow></asp:Table>
</form>
</body>
</html>
