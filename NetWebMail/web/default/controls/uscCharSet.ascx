<%@ Control Language="C#" Inherits="NetWebMail.uscCharSet" %><asp:Literal id="liCharSet" runat="server" />
