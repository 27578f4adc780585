<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.listContact" EnableEventValidation="false" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="Access" Src="~/enterprise/controls/uscAccess.ascx" %>
<html>
<head><title>Contacts</title><me:StyleHeader runat="server" /><asp:Literal id="ltHeader" runat="server" />
<script type="text/javascript">
function OpenNewWindow(url, w, h) { window.open(url, '_blank', 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
</script>
</head>
<body class="ME_Messages">
<form id="frmList" runat="server">
<me:Access id="uscAccess" runat="server" />
<asp:Table id="tblContactSource" Width="100%" CssClass="ME_ButtonBG" runat="server"><asp:TableRow><asp:TableCell CssClass="ME_StandardText">
<b><asp:Literal id="liRelativeFolder" runat="server" /></b>
Show <asp:DropDownList id="dlSource" AutoPostBack="true" CssClass="ME_DropDownList" runat="server" />
</asp:TableCell></asp:TableRow></asp:Table>
<asp:Table id="tblContactFunctions" Width="100%" runat="server"><asp:TableRow><asp:TableCell CssClass="ME_StandardText">
<asp:Image id="imgAddContact" runat="server" /> <asp:LinkButton id="lbtAddContact" runat="server">Add contact</asp:LinkButton>
<asp:Image id="imgImportContacts" runat="server" /> <asp:LinkButton id="lbtImportContacts" runat="server">Import contacts</asp:LinkButton>
<asp:Image id="imgDeleteSelected" runat="server" /> <asp:LinkButton id="lbtDeleteSelected" OnClick="DeleteSelectedContacts" runat="server">Delete selected</asp:LinkButton>
</asp:TableCell></asp:TableRow></asp:Table>
<asp:Table id="tblContactNavigation" Width="100%" runat="server"><asp:TableRow><asp:TableCell CssClass="ME_StandardText" HorizontalAlign="Right">
Page <asp:DropDownList id="ddlPages" AutoPostBack="true" CssClass="ME_DropDownList" runat="server" />
<asp:Button id="btnGoTo" Text="Go" CssClass="ME_Button" runat="server" />
</asp:TableCell></asp:TableRow></asp:Table>
<asp:DataGrid id="ContactsGrid" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" Width="100%" CellPadding="2" GridLines="None" CssClass="ME_StandardText" runat="server">
<HeaderStyle CssClass="ME_ButtonBG" />
<ItemStyle CssClass="ME_List0" />
<AlternatingItemStyle CssClass="ME_List1" />
<PagerStyle Visible="false" />
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox id="SelectThis" runat="server" /><asp:Literal id="liMessageID" Visible="false" Text='<%# Server.HtmlEncode(Eval("MessageID", "{0}")) %>' runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Name" SortExpression="FullName"><ItemTemplate><a href="#" onclick="<%# Server.HtmlEncode(GetContactViewURL(Server.UrlEncode(Eval("MessageID", "{0}")))) %>"><%# Server.HtmlEncode(Eval("FullName", "{0}")) %></a></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="E-mail" SortExpression="Email"><ItemTemplate><%# Eval("Email", "{0}") %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Phone" SortExpression="PhoneW"><ItemTemplate><%# Server.HtmlEncode(Eval("PhoneW", "{0}")) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><a href="#" onclick="<%# Server.HtmlEncode(GetContactEditURL(Server.UrlEncode(Eval("MessageID", "{0}")))) %>">Edit</a></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<table width="100%"><asp:Literal id="liMessage" runat="server" /></table>
<asp:DataGrid id="grd" Visible="false" runat="server" />
</form>
</body>
</html>
