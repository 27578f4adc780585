<%@ Control Language="C#" Inherits="NetWebMail.uscCapImg" %>
<table width="100%" cellpadding="0" cellspacing="0" border="0"><tr><asp:Literal id="liCap" runat="server" /></tr></table>
