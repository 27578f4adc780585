<%@ Page Language="C#" Inherits="NetWebMail.Action" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>New mail</title><me:StyleHeader runat="server" />
<script type="text/javascript">
var count = <%= NewMessageCount %>, last = (location.search.match(/Last=(\d+)/) || [0, 0])[1];
if (count > last) window.open('Notify.aspx', 'Notify', 'width=300,height=150');
setTimeout(function () { location.replace('Action.aspx?Last=' + count); }, <%= Frequency %>);
</script>
</head>
<body class="ME_FolderListBackground">
<span class="ME_StandardText">Unread messages in the Inbox: <%= NewMessageCount %></span>
</body>
</html>
