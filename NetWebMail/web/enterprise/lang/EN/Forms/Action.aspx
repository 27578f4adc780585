<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Action" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<% int nNew = 0; int.TryParse(NewMessageCount, out nNew); %>
<html>
<head><title>Web Mail</title><me:StyleHeader runat="server" />
<script type="text/javascript">
setTimeout(function () { window.location.replace('Action.aspx'); }, <%= Frequency %>);
var nNew = <%= nNew %>, oTop = window.top;
if (nNew > 0 && nNew > (oTop.meNewMessageCount || 0)) {
  window.open('Notify.aspx', 'Notify', 'width=300,height=120');
}
oTop.meNewMessageCount = nNew;
</script>
</head>
<body class="ME_FolderListBackground">
<% if (nNew > 0) { %><b><%= nNew %> new message<%= nNew == 1 ? "" : "s" %></b><% } %>
</body>
</html>
