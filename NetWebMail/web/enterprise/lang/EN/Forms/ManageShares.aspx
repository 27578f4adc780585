<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.ManageShares" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Shares</title><link rel="stylesheet" type="text/css" href="<%= GetCSSURL() %>"></head>
<body class="ME_Messages">
<form id="frmShares" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<table class="ME_StandardText">
<tr><td><asp:ListBox id="Shares" Rows="10" Width="300" CssClass="ME_Input" runat="server" /><%= GetSharesAnnotation() %></td>
<td valign="top">
<asp:Button id="btnAdd" Text="Add" CssClass="ME_Button" runat="server" /><br>
<asp:Button id="btnEdit" Text="Edit" CssClass="ME_Button" runat="server" /><br>
<asp:Button id="btnDelete" Text="Delete" CssClass="ME_Button" runat="server" /><br>
<asp:Button id="btnBack" Text="Back" CssClass="ME_Button" OnClientClick="history.back();return false;" runat="server" />
</td></tr>
</table>
</form>
</body>
</html>
