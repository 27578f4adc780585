<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscListAttachmentsWithAction" %>
<asp:DataList id="DataList1" CssClass="ME_StandardText" runat="server"><ItemTemplate>
<a href="<%# gActionURL %>MessageID=<%# Server.UrlEncode(gMessageID) %>&amp;Seq=<%# Eval("ContentCount") %>&amp;Folder=<%# Server.UrlEncode(gRelativeFolderPath) %>&amp;FileName=<%# Server.UrlEncode(Eval("ContentDepositionFileName", "{0}")) %>"><%# Server.HtmlEncode(Eval("ContentDepositionFileName", "{0}")) %></a>
<%# Eval("ContentType") %> <%# Server.HtmlEncode(Eval("ContentID", "{0}")) %>
</ItemTemplate></asp:DataList>
<%= lblAttachFeedback.Text %>
