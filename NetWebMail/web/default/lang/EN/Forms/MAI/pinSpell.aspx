<%@ Page Language="C#" Inherits="NetWebMail.pinSpell" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="rs" Namespace="Com.Keyoti.RapidSpell" Assembly="RapidSpell" %>
<html>
<head><title>Check spelling</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmSpell" runat="server">
<rs:RapidSpellWeb id="rapidSpellWeb" CssClass="ME_StandardText" runat="server" />
</form>
</body>
</html>
