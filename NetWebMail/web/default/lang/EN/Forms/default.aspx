<%@ Page Language="C#" Inherits="NetWebMail._default" %>
<html><head><title>Web Mail</title></head>
<frameset cols="200,*">
  <frameset rows="70,*,0">
    <frame name="logo" src="leftFrame.aspx" scrolling="no">
    <frame name="left" src="folders.aspx">
    <frame name="action" src="Action.aspx" scrolling="no">
  </frameset>
  <frame name="right" src="main.htm">
</frameset>
</html>
