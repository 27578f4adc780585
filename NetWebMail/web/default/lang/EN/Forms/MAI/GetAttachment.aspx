<%@ Page Language="C#" Inherits="NetWebMail.GetAttachment" %>
<html><body><form id="frmGetAttachment" runat="server"></form></body></html>
