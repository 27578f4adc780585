<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscTabBarOptions" %>
<asp:Literal id="ltTabBar" runat="server" />
