<%@ Page Language="C#" Inherits="NetWebMail.TopCalendar" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Calendar</title><me:StyleHeader runat="server" /></head>
<body class="ME_ButtonBG">
<form id="Form1" runat="server">
<table cellpadding="2" class="ME_StandardText"><tr>
<td><asp:LinkButton id="lbtDay" Text="Day" runat="server" /></td>
<td><asp:LinkButton id="lbtWeek" Text="Week" runat="server" /></td>
<td><asp:LinkButton id="lbtMonth" Text="Month" runat="server" /></td>
<td><asp:LinkButton id="lbtYear" Text="Year" runat="server" /></td>
</tr></table>
</form>
</body>
</html>
