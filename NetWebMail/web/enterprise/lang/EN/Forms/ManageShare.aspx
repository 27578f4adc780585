<%@ Page Language="C#" Inherits="NetWebMail.ManageShare" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Share</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmShare" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<table class="ME_StandardText">
<tr><td>Folder</td><td><asp:DropDownList id="Resource" AutoPostBack="true" CssClass="ME_DropDownList" runat="server" />
<asp:Button id="btnShare" Text="Share" CssClass="ME_Button" runat="server" /></td></tr>
<tr><td>Mailbox</td><td><input type="text" name="ME_MAILBOX_NAME" class="ME_Input">
<select name="ME_ACCESS" class="ME_DropDownList"><option value="READ">Read only</option><option value="FULL">Full access</option></select>
<asp:Button id="btnAdd" Text="Grant" CssClass="ME_Button" runat="server" />
<asp:CheckBox id="CheckBox1" Visible="false" runat="server" /><asp:CheckBox id="CheckBox2" Visible="false" runat="server" /></td></tr>
</table>
<asp:DataGrid id="dgConnections" AutoGenerateColumns="false" OnItemCommand="dgConnections_Command" CellPadding="2" GridLines="None" CssClass="ME_StandardText" runat="server">
<HeaderStyle CssClass="ME_ButtonBG" />
<Columns>
<asp:BoundColumn DataField="USER" HeaderText="Mailbox" />
<asp:TemplateColumn HeaderText="Access"><ItemTemplate><%# GetACLText(Convert.ToString(DataBinder.Eval(Container.DataItem, "ACL"))) %></ItemTemplate></asp:TemplateColumn>
<asp:ButtonColumn ButtonType="LinkButton" CommandName="Delete" Text="Remove" />
</Columns>
</asp:DataGrid>
<%= GetShareAnnotation() %>
<asp:DataGrid id="DataGrid1" Visible="false" runat="server" />
<asp:Button id="btnBack" Text="Back" CssClass="ME_Button" runat="server" />
</form>
</body>
</html>
