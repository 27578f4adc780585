<%@ Control Language="C#" Inherits="NetWebMail.uscStyleHeader" %><asp:Literal id="ltHeader" runat="server" />
