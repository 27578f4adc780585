<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.AutoResponse" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Options</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmAutoResponse" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<asp:Label id="Label1" CssClass="ME_StandardText" Font-Bold="true" Text="Auto response" runat="server" />
<div class="ME_StandardText"><asp:Literal id="litUpdateStatus" runat="server" /></div>
<table class="ME_StandardText">
<tr><td><asp:Label id="lblAutoResponseEnabled" Text="Enabled" runat="server" /></td><td><asp:CheckBox id="chkEnableAutoResponse" runat="server" /></td></tr>
<tr><td><asp:Label id="lblSubject" Text="Subject" runat="server" /></td><td><asp:TextBox id="txtSubject" CssClass="ME_Input" Columns="50" runat="server" /></td></tr>
<tr><td><asp:Label id="lblMessage" Text="Message" runat="server" /></td><td><asp:TextBox id="txtAutoResponse" TextMode="MultiLine" Rows="10" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
</table>
<asp:Button id="btnSubmit" Text="Update" CssClass="ME_Button" runat="server" />
</form>
</body>
</html>
