<%@ Page Language="C#" Inherits="NetWebMail.AutoResponse" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/default/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Options</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmAutoResponse" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<asp:Literal id="litAllowedStatus" runat="server" />
<div class="ME_StandardText"><asp:Literal id="ltStatus" runat="server" /></div>
<table class="ME_StandardText">
<tr><td>Enabled</td><td><asp:CheckBox id="chkEnableAutoResponse" runat="server" /></td></tr>
<tr><td><asp:Label id="lblSubject" Text="Subject" runat="server" /></td><td><asp:TextBox id="txtSubject" CssClass="ME_Input" Columns="50" runat="server" /></td></tr>
<tr><td><asp:Label id="lblMessage" Text="Message" runat="server" /></td><td><asp:TextBox id="txtAutoResponse" TextMode="MultiLine" Rows="10" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
</table>
<asp:Button id="btnSubmit" Text="Update" CssClass="ME_Button" runat="server" />
</form>
</body>
</html>
