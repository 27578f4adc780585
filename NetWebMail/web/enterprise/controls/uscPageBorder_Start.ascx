<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscPageBorder_Start" %>
<table class="ME_ButtonBG" cellpadding="4" cellspacing="0"<%= GetWidth() %>><tr><td class="ME_StandardText"><b><%= Server.HtmlEncode(Caption ?? "") %></b></td></tr><tr><td>
