<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Connections" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Connections</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmConnections" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<asp:Table id="tblConnectionList" CssClass="ME_StandardText" runat="server"><asp:TableRow><asp:TableCell>
<asp:DataGrid id="dgConnections" AutoGenerateColumns="false" OnItemCommand="dgConnections_Command" CellPadding="2" GridLines="None" CssClass="ME_StandardText" runat="server">
<HeaderStyle CssClass="ME_ButtonBG" />
<Columns>
<asp:BoundColumn DataField="URI" HeaderText="Resource" />
<asp:TemplateColumn HeaderText="Connection"><ItemTemplate><img src="<%# Session["skin"] + GetConnectionIcon(Convert.ToString(DataBinder.Eval(Container.DataItem, "URI"))) %>" alt=""> <%# Server.HtmlEncode(Convert.ToString(DataBinder.Eval(Container.DataItem, "DESCRIPTION"))) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton CommandName="Delete" Text="Disconnect" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</asp:TableCell></asp:TableRow></asp:Table>
<table class="ME_StandardText">
<tr><td>Mailbox</td><td><input type="text" name="ME_MAILBOX_NAME" class="ME_Input"></td></tr>
<tr><td>Resource</td><td><select name="ME_MBXFOLDERTYPE" class="ME_DropDownList"><option value="INBOX">Inbox</option><option value="FLD">Folder</option><option value="VCF">Contacts</option><option value="CAL">Calendar</option></select>
<input type="text" name="ME_MBX_FOLDER" class="ME_Input"></td></tr>
<tr><td colspan="2"><asp:Button id="btnAdd" Text="Connect" CssClass="ME_Button" runat="server" /></td></tr>
</table>
</form>
</body>
</html>
