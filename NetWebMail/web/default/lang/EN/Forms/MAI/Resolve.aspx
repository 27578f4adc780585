<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Resolve" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Send</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<div class="ME_StandardText"><asp:Literal id="litMessage" runat="server" />
<p><a href="javascript:history.back()">Back to the message</a></p></div>
</body>
</html>
