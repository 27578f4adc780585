<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscDisplayUsage" %>
<%@ Register TagPrefix="me" TagName="CapImgFolders" Src="~/enterprise/controls/uscCapImgFolders.ascx" %>
<me:CapImgFolders id="UscCapImgFolders" Text="[ME_TXT-Mailbox]" runat="server" />
<div id="divUsage" style="<%= GetStyleHeight() %>">
<asp:Table id="tblUser" Width="100%" CellPadding="0" CellSpacing="0" runat="server"><asp:TableRow><asp:TableCell>
<asp:Table id="tblShowUsage" Width="100%" CssClass="ME_StandardText" runat="server" />
</asp:TableCell></asp:TableRow></asp:Table>
</div>
