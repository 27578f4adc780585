<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Notify" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<html>
<head><title>New mail</title><me:StyleHeader runat="server" />
<script type="text/javascript">
setTimeout(function () { window.close(); }, <%= NotificationDisplayTime %>);
</script>
</head>
<body>
<table width="100%" height="100%" class="ME_StandardText"><tr><td align="center"><b>You have new mail.</b></td></tr></table>
</body>
</html>
