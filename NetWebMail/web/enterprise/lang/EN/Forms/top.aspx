<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.top" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="CharSet" Src="~/enterprise/controls/uscCharSet.ascx" %>
<html>
<head><title>Web Mail</title><me:CharSet runat="server" /><me:StyleHeader runat="server" />
<script type="text/javascript">
function OpenNewWindow(url, w, h) {
  window.open(url, '_blank', 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes');
}
</script>
</head>
<body class="ME_ButtonBG">
<table cellpadding="4" cellspacing="0" class="ME_StandardText">
<tr align="center">
<td><asp:HyperLink id="hlCompose" runat="server"><asp:Image id="imgCompose" runat="server" /><br>Compose</asp:HyperLink></td>
<td><asp:HyperLink id="hlCheckInbox" runat="server"><asp:Image id="imgCheckInbox" runat="server" /><br>Check mail</asp:HyperLink></td>
<% if (bEnableCalendar) { %><td><asp:HyperLink id="hlCalendar" runat="server"><asp:Image id="imgCalendar" runat="server" /><br>Calendar</asp:HyperLink></td><% } %>
<td><asp:HyperLink id="hlContacts" runat="server"><asp:Image id="imgContacts" runat="server" /><br>Contacts</asp:HyperLink></td>
<td><asp:HyperLink id="hlFolders" runat="server"><asp:Image id="imgFolders" runat="server" /><br>Folders</asp:HyperLink></td>
<td><asp:HyperLink id="hlOptions" runat="server"><asp:Image id="imgOptions" runat="server" /><br>Options</asp:HyperLink></td>
<td><asp:HyperLink id="hlLogoff" Target="_top" runat="server"><asp:Image id="imgLogoff" runat="server" /><br>Log off</asp:HyperLink></td>
</tr>
</table>
</body>
</html>
