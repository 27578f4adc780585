<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Failure" %>
<html><head><title>Web Mail</title></head>
<body>
<p>The user name or password is not valid, or web mail is not enabled for this mailbox.</p>
<p><a href="login.aspx" target="_top">Log in</a></p>
</body></html>
