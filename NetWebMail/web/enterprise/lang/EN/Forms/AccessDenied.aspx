<%@ Page Language="C#" Inherits="NetWebMail.AccessDenied" %>
<html><head><title>Web Mail</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label id="Label1" runat="server">You do not have access to this resource.</asp:Label>
</form>
</body></html>
