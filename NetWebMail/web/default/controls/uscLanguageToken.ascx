<%@ Control Language="C#" Inherits="NetWebMail.uscLanguageToken" %><asp:Literal id="ltToken" runat="server" />
