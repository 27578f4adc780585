<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscListFolders" %>
<%@ Register TagPrefix="me" TagName="CapImgFolders" Src="~/enterprise/controls/uscCapImgFolders.ascx" %>
<me:CapImgFolders id="UscCapImgFolders" runat="server" />
<div id="divFolders_<%= sFolderType %>">
<% GetFolders(); %>
<asp:Table id="tblManage" Width="100%" runat="server"><asp:TableRow><asp:TableCell><a href="ManageFolders.aspx?Root=PUBLIC" target="Messages">Manage public folders</a></asp:TableCell></asp:TableRow></asp:Table>
</div>
