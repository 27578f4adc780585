<%@ Page Language="C#" Inherits="NetWebMail.Timeout" %>
<html><head><title>Web Mail</title></head>
<body>
<p>Your session has ended. Please log in again.</p>
<p><a href="login.aspx" target="_top">Log in</a></p>
</body></html>
