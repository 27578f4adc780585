<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscAccess" %>
<asp:Table id="tblAccess" CssClass="ME_StandardText" runat="server"><asp:TableRow><asp:TableCell><%= Server.HtmlEncode(Request["URI"] ?? "") %></asp:TableCell></asp:TableRow></asp:Table>
