<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscLanguageToken" %><asp:Literal id="ltToken" runat="server" />
