<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscListAttachments" %>
<asp:DataList id="DataList1" CssClass="ME_StandardText" runat="server"><ItemTemplate>
<a href="GetAttachment.aspx?MessageID=<%# Server.UrlEncode(gMessageID) %>&amp;Seq=<%# Eval("ContentCount") %>&amp;Folder=<%# Server.UrlEncode(gRelativeFolderPath) %>&amp;FileName=<%# Server.UrlEncode(Eval("ContentDepositionFileName", "{0}")) %>" target="_blank"><%# Server.HtmlEncode(Eval("ContentDepositionFileName", "{0}")) %></a>
<%# Eval("ContentType") %> <%# Server.HtmlEncode(Eval("ContentID", "{0}")) %>
</ItemTemplate></asp:DataList>
<%= lblAttachFeedback.Text %>
