<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Headers" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<html>
<head><title><%= WindowTitle %></title><me:StyleHeader runat="server" /></head>
<body>
<form id="Form1" runat="server">
<table width="100%" class="ME_StandardText">
<tr><td><asp:TextBox id="txtHeaders" TextMode="MultiLine" ReadOnly="true" Rows="16" Width="100%" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td align="right"><asp:Button id="btnClose" Text="Close" CssClass="ME_Button" runat="server" /></td></tr>
</table>
</form>
</body>
</html>
