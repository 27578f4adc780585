<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.ListCalendar" %>
<html><head><title>Calendar</title></head>
<frameset rows="30,*">
  <frame name="TopCalendar" src="TopCalendar.aspx?URI=<%= Server.UrlEncode(Request["URI"] ?? "") %>" scrolling="no">
  <frame name="Appointments" src="Appointments.aspx?URI=<%= Server.UrlEncode(Request["URI"] ?? "") %>" scrolling="auto">
</frameset>
</html>
