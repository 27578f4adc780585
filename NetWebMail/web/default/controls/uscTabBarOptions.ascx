<%@ Control Language="C#" Inherits="NetWebMail.uscTabBarOptions" %>
<asp:Literal id="ltTabBar" runat="server" />
