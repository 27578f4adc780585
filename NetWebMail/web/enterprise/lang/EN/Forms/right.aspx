<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.right" %>
<html><head><title>Web Mail</title></head>
<% if (CurrentView == "MAI") { %>
<frameset rows="70,45%,*">
  <frame name="top" src="top.aspx?View=MAI&ID=<%= Server.UrlEncode(Request["ID"]) %>" scrolling="no">
  <frame name="Messages" src="MAI/list.aspx?ID=<%= Server.UrlEncode(Request["ID"]) %>&URI=<%= Server.UrlEncode(Request["URI"]) %>" <%= GetScrollingMode("Messages") %>>
  <frame name="PreviewPane" src="MAI/preview.aspx">
</frameset>
<% } else { %>
<frameset rows="70,*">
  <frame name="top" src="top.aspx?View=<%= CurrentView %>" scrolling="no">
  <frame name="Messages" src="<%= CurrentView %>/list.aspx?URI=<%= Server.UrlEncode(Request["URI"]) %>" <%= GetScrollingMode("Messages") %>>
</frameset>
<% } %>
</html>
