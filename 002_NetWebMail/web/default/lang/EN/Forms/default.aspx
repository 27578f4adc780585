<%@ Page Language="C#" Inherits="NetWebMail._default" %>
<html><head><title>Web Mail</title></head>
<frameset cols="200,*">
  <frameset rows="70,*">
    <frame name="logo" src="leftFrame.aspx" scrolling="no">
    <frame name="left" src="folders.aspx">
  </frameset>
  <frame name="right" src="main.htm">
</frameset>
</html>
