<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.AliasListingCalendar" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Choose a date</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="Form1" runat="server">
<asp:Calendar id="Calendar" CssClass="ME_StandardText" runat="server" />
<asp:Button id="btnUpdate" Text="OK" CssClass="ME_Button" runat="server" /> <asp:Button id="btnCancel" Text="Cancel" CssClass="ME_Button" runat="server" />
</form>
</body>
</html>
