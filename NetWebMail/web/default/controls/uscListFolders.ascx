<%@ Control Language="C#" Inherits="NetWebMail.uscListFolders" %>
<asp:Literal id="liMessage" runat="server" />
<table width="100%" class="ME_StandardText">
<asp:Repeater id="rptFolders" runat="server">
<ItemTemplate>
<tr>
<td width="20"><%# GetFolderImage(Eval("FolderParentRelativePath", "{0}") + Eval("FolderName", "{0}")) %></td>
<td><a href="<%# (Eval("FolderParentRelativePath", "{0}") + Eval("FolderName", "{0}")).ToUpper() == "\\CONTACTS" ? "VCF/list.aspx" : "MAI/list.aspx?ID=" + Server.UrlEncode(Eval("FolderParentRelativePath", "{0}") + Eval("FolderName", "{0}")) %>" target="Messages" onclick="window.parent.right.frames[0].location='top.aspx?View=<%# (Eval("FolderParentRelativePath", "{0}") + Eval("FolderName", "{0}")).ToUpper() == "\\CONTACTS" ? "VCF" : "MAI" %>'" title="<%# Eval("NumMessages") %>"><%# Server.HtmlEncode(GetFolderDisplayName(Eval("FolderName", "{0}"))) %></a> (<%# Eval("NumUnReadMessages") %>)</td>
</tr>
</ItemTemplate>
</asp:Repeater>
</table>
