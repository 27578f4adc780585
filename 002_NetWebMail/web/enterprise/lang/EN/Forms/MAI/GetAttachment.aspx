<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.GetAttachment" %>
<html>
<head><title>Attachment</title></head>
<body>
<form id="frmGetAttachment" runat="server"></form>
</body>
</html>
