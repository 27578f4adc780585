<%@ Control Language="C#" Inherits="NetWebMail.uscTabBarMessage" %>
<asp:Literal id="litTabBar" runat="server" />
