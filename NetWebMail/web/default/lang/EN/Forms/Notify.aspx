<%@ Page Language="C#" Inherits="NetWebMail.Notify" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>New mail</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages" onload="setTimeout(function () { window.close(); }, <%= NotificationDisplayTime %>)">
<table width="100%" class="ME_StandardText"><tr><td align="center"><br>You have new mail.<br><br>
<input type="button" class="ME_Button" value="Close" onclick="window.close()"></td></tr></table>
</body>
</html>
