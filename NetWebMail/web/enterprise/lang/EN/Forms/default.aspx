<%@ Page Language="C#" Inherits="NetWebMail.Enterprise._default" %>
<html><head><title>Web Mail</title></head>
<frameset rows="100%">
  <frame name="main" src="main.aspx" frameborder="0">
</frameset>
</html>
