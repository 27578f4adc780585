<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.GetAttachment" %>
<html><body><form id="frmGetAttachment" runat="server"></form></body></html>
