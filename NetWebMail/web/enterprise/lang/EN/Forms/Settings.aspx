<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Settings" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Options</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmSettings" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<asp:Label id="Label1" CssClass="ME_StandardText" Font-Bold="true" Text="Settings" runat="server" />
<div class="ME_StandardText"><asp:Literal id="ltStatus" runat="server" /></div>
<table class="ME_StandardText">
<tr><td><asp:Label id="lblFriendlyName" Text="Display name" Visible="false" runat="server" /></td><td><asp:TextBox id="txtFriendlyName" Visible="false" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td>Default address</td><td><asp:DropDownList id="dlDefaultAddress" CssClass="ME_DropDownList" runat="server" /></td></tr>
<tr><td>Character set</td><td><asp:DropDownList id="dlCharSet" CssClass="ME_DropDownList" runat="server" /></td></tr>
<tr><td>Time zone</td><td><asp:DropDownList id="dlTimeZone" CssClass="ME_DropDownList" runat="server" /></td></tr>
<tr><td>Message format</td><td><asp:DropDownList id="ddlMessageFormat" CssClass="ME_DropDownList" runat="server" /></td></tr>
<tr><td>Messages per page</td><td><asp:TextBox id="txtNumberOfMessagesDisplayed" CssClass="ME_Input" Columns="4" runat="server" /></td></tr>
<tr><td colspan="2"><asp:CheckBox id="chkMoveDeletedMessages" Text="Move deleted messages to Deleted Items" runat="server" /></td></tr>
<tr><td colspan="2"><asp:CheckBox id="chkClearDeletedItems" Text="Empty Deleted Items when I log off" runat="server" /></td></tr>
<tr><td colspan="2"><asp:CheckBox id="chkAllowNewWindows" Text="Open messages in new windows" runat="server" /><asp:CheckBox id="chkAlloNewWindows" Visible="false" runat="server" /></td></tr>
<tr><td colspan="2"><asp:CheckBox id="chkAutoSignature" Text="Add my signature to new messages" runat="server" /></td></tr>
<tr><td>Signature</td><td><asp:TextBox id="txtAutoSignature" TextMode="MultiLine" Rows="5" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
</table>
<asp:Button id="btnSubmit" Text="Update" CssClass="ME_Button" runat="server" />
</form>
</body>
</html>
