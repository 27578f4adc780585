<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.main" %>
<html><head><title>Web Mail</title></head>
<frameset cols="<%= GetFrameColumnWidth("left") %>,*">
  <frame name="left" src="Folders2.aspx" <%= GetScrollingMode("left") %>>
  <frame name="right" src="right.aspx?ID=%5CInbox">
</frameset>
</html>
