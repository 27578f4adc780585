<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscConnections" %>
<%@ Register TagPrefix="me" TagName="CapImgFolders" Src="~/enterprise/controls/uscCapImgFolders.ascx" %>
<me:CapImgFolders id="UscCapImgFolders" runat="server" />
<div id="divConnections">
<asp:DataGrid id="dgConnections" AutoGenerateColumns="false" ShowHeader="false" GridLines="None" Width="100%" CssClass="ME_FolderListBackground" runat="server">
<Columns>
<asp:TemplateColumn><ItemTemplate><img src="<%# Session["skin"] + GetConnectionIcon(Convert.ToString(DataBinder.Eval(Container.DataItem, "URI"))) %>" alt=""> <a href="right.aspx?URI=<%# Server.UrlEncode(Convert.ToString(DataBinder.Eval(Container.DataItem, "URI"))) %>" target="right"><%# Server.HtmlEncode(Convert.ToString(DataBinder.Eval(Container.DataItem, "DESCRIPTION"))) %></a></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<a href="Connections.aspx" target="right">Manage connections</a>
</div>
