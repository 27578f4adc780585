<%@ Page Language="C#" Inherits="NetWebMail.Filtering" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Options</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmFiltering" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<asp:Label id="Label1" CssClass="ME_StandardText" Font-Bold="true" Text="Filtering" runat="server" />
<p class="ME_StandardText"><asp:Literal id="litFilteringStatus" runat="server" /> <asp:Button id="btnActivate" CssClass="ME_Button" runat="server" /></p>
<asp:Label id="Label2" CssClass="ME_StandardText" Text="Filters" runat="server" /><br>
<asp:ListBox id="lbxFilters" Rows="6" Width="300" CssClass="ME_Input" runat="server" /><br>
<asp:Button id="btnAdd" Text="Add" CssClass="ME_Button" runat="server" />
<asp:Button id="btnEdit" Text="Edit" CssClass="ME_Button" runat="server" />
<asp:Button id="btnDelete" Text="Delete" CssClass="ME_Button" runat="server" />
<p class="ME_StandardText"><asp:Literal id="litNote" runat="server" /></p>
</form>
</body>
</html>
