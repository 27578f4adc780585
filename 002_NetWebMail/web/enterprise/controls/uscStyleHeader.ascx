<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscStyleHeader" %><asp:Literal id="ltHeader" runat="server" />
