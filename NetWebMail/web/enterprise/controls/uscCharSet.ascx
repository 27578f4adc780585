<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscCharSet" %><asp:Literal id="liCharSet" runat="server" />
