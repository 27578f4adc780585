<%@ Page Language="C#" Inherits="NetWebMail.listContact" EnableEventValidation="false" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Contacts</title><me:StyleHeader runat="server" /><asp:Literal id="ltHeader" runat="server" /></head>
<body class="ME_Messages">
<form id="frmList" runat="server">
<input type="hidden" name="Action" value="">
<table width="100%" class="ME_ButtonBG"><tr>
<td class="ME_StandardText"><b><asp:Literal id="liRelativeFolder" runat="server" /></b></td>
<td class="ME_StandardText" align="right">Page <asp:DropDownList id="ddlPages" AutoPostBack="true" CssClass="ME_DropDownList" runat="server" />
<asp:Button id="btnGoTo" Text="Go" CssClass="ME_Button" runat="server" /></td>
</tr></table>
<asp:DataGrid id="ContactsGrid" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" Width="100%" CellPadding="2" GridLines="None" CssClass="ME_StandardText" runat="server">
<HeaderStyle CssClass="ME_ButtonBG" />
<ItemStyle CssClass="ME_List0" />
<AlternatingItemStyle CssClass="ME_List1" />
<PagerStyle Visible="false" />
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox id="SelectThis" runat="server" /><asp:Literal id="liMessageID" Visible="false" Text='<%# Server.HtmlEncode(Eval("MessageID", "{0}")) %>' runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Name" SortExpression="FullName"><ItemTemplate><a href="preview.aspx?ID=<%# Server.UrlEncode(Eval("MessageID", "{0}")) %>&amp;Folder=<%# Server.UrlEncode(RelativeFolderPath) %>" target="PreviewPane"><%# Server.HtmlEncode(Eval("FullName", "{0}")) %></a></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="E-mail" SortExpression="Email"><ItemTemplate><%# Eval("Email", "{0}") %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Phone" SortExpression="PhoneW"><ItemTemplate><%# Server.HtmlEncode(Eval("PhoneW", "{0}")) %></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<table width="100%"><asp:Literal id="liMessage" runat="server" /></table>
<asp:DataGrid id="grd" Visible="false" runat="server" />
</form>
</body>
</html>
