<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscListAttachments" %>
<asp:DataList id="DataList1" CssClass="ME_StandardText" CellPadding="2" runat="server">
<ItemTemplate><img src="<%# Session["skin"] %>PaperClip.gif" alt="">
<a href="GetAttachment.aspx?MessageID=<%# Server.UrlEncode(gMessageID) %>&amp;Seq=<%# Eval("ContentCount") %>&amp;Folder=<%# Server.UrlEncode(gRelativeFolderPath) %>&amp;FileName=<%# Server.UrlEncode(Eval("ContentDepositionFileName", "{0}")) %>"><%# Server.HtmlEncode(Eval("ContentDepositionFileName", "{0}")) %></a>
(<%# Server.HtmlEncode(Eval("ContentType", "{0}")) %>)</ItemTemplate>
</asp:DataList>
<span class="ME_StandardText"><%= lblAttachFeedback.Text %></span>
